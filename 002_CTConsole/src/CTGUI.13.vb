Imports System.IO
Imports LanviTra

Partial Public Class CTGUI
	Inherits System.Windows.Forms.Form

#Region " Class variables"

	''' <summary>
	''' Assigned only when worker threads are started, and shared by all of them.
	''' </summary>
	Private WithEvents moTRUtil As TRUtil

#End Region

#Region " Methods that run test routines"

	''' <summary>
	''' The Java path launches a separate JVM and returns at once. The other entry points queue one
	''' thread-pool work item for each thread.
	''' </summary>
	Private Sub TRRunTest(oInputParamsAL As ArrayList, sInstanceName As String, sAppName As String, sRoutine As String, iNumThreads As Integer, iNumCalls As Integer, bSingleCall As Boolean, sEntryPoint As String, sJavaHome As String, sJavaOptions As String)

		Dim sProgress As String = String.Empty
		Dim sError As String = String.Empty

		If sEntryPoint = "Java" Then

			Try

				'Build command-line arguments
				sProgress = "Building command-line arguments"

				' The process id keeps result files from separate console instances apart when
				' they are started at the same time.
				Dim sTestResultsSpecificPathAndFile As String = msTestResultsPath + Common.DateTime1ToString(Now) + "_" + System.Diagnostics.Process.GetCurrentProcess().Id.ToString() + ".txt"
				Dim oCommandArgsSB As New System.Text.StringBuilder
				oCommandArgsSB.Append(sJavaOptions)
				oCommandArgsSB.Append(" com.obvezo.TestRoutineClient ")

				'TestCase variables (these may or may not be needed within the Java client)
				oCommandArgsSB.Append("""" + msRootDataDirectory + "Development" + Path.DirectorySeparatorChar + "TestCases" + Path.DirectorySeparatorChar + cbTRTestCases.Text + ".xml""")
				oCommandArgsSB.Append(" " + sInstanceName)
				oCommandArgsSB.Append(" " + sAppName)
				oCommandArgsSB.Append(" " + sRoutine)
				oCommandArgsSB.Append(" " + iNumThreads.ToString())
				oCommandArgsSB.Append(" " + iNumCalls.ToString())
				' The Java client receives the single-call flag as 1 or 0.
				If bSingleCall = True Then
					oCommandArgsSB.Append(" 1")
				Else
					oCommandArgsSB.Append(" 0")
				End If

				'Config variables (these are needed within the Java client)
				oCommandArgsSB.Append(" """ + sTestResultsSpecificPathAndFile + """")

				'Save Java Config Settings
				sProgress = "Saving java config settings"
				TRSaveJavaConfigSettings()

				'Start JVM process and pass command line arguments to run the designated test
				sProgress = "Invoking java virtual machine to run test"
				' Without the trailing separator, "bin" would be joined onto the last folder name.
				' For example, C:\jdk becomes C:\jdk\bin\java.exe.
				If sJavaHome.EndsWith(Path.DirectorySeparatorChar) = False Then
					sJavaHome += Path.DirectorySeparatorChar
				End If
				' Process.Start does not wait for the JVM. The Java client writes its results to
				' the file passed as the last argument.
				System.Diagnostics.Process.Start(sJavaHome + "bin" + Path.DirectorySeparatorChar + "java.exe", oCommandArgsSB.ToString())

			Catch oException As Exception
				MessageBox.Show("Error attempting to run designated test: " + sProgress + "; " + oException.Message)
			End Try
		Else ' == ".NET" & "Out Of Proc COM"

			Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

			'If stream writer exists and is open, close it and release it since we
			' are going to create a new one
			If moTestResultStreamWriter Is Nothing = False Then
				' Errors on close are ignored so that a new run can still open its own results
				' file.
				Try
					moTestResultStreamWriter.Close()
					moTestResultStreamWriter.Dispose()
				Catch oException As Exception
				End Try
			End If

			Try
				sProgress = "Creating file for test results"
				Dim sSpecificTestResultsPathAndFile As String = msTestResultsPath + Common.DateTime1ToString(Now) + "_" + System.Diagnostics.Process.GetCurrentProcess().Id.ToString() + ".txt"
				' Used only for the display threshold. With 5 threads and 20 calls this is 100; in
				' single-call mode it is 5.
				Dim iTotalCalls As Integer
				If bSingleCall = True Then
					iTotalCalls = iNumThreads
				Else
					iTotalCalls = iNumThreads * iNumCalls
				End If
				moTestResultStreamWriter = New System.IO.StreamWriter(sSpecificTestResultsPathAndFile)
				mbTRWriteOutputToConsole = True

				' Any error text returned here is discarded on the next line.
				Dim iDisplayTestResultsCallThresh As Integer = Common.GetDisplayTestResultsCallThresh(sError)
				sError = String.Empty
				' Above the threshold, results go only to the file. The notice below is still
				' shown on screen.
				If iTotalCalls > iDisplayTestResultsCallThresh Then
					mbTRWriteOutputToConsole = False
					txtTROutput.Text += "Total invocations exceeds " + iDisplayTestResultsCallThresh.ToString() + "; output will not be written to the " +
					 "user interface." + vbCrLf
				End If
				txtTROutput.Text += "Results will be written to " + sSpecificTestResultsPathAndFile + vbCrLf
				moTRUtil = TRUtil.Instance
				Dim i As Integer = 1
				' Hashtable.Add throws on a duplicate key, so the table must be cleared before
				' keys 1 to N are added again for this run.
				moTestThreadStatusHT.Clear()

				While i <= iNumThreads

					sProgress = "Queuing worker thread " + i.ToString()

					'Create new struct instance within this while loop because it is passed by
					' reference to the TRRunTestSession method and we want the struct to
					' represent the state of inputs to each individual thread
					Dim oParams As New TRTestSessionStruct()

					' Every thread receives the same list reference. Workers only copy it to an
					' array and never change it.
					oParams.ThreadNumber = i
					oParams.InputParams = oInputParamsAL
					oParams.InstanceName = sInstanceName
					oParams.AppName = sAppName
					oParams.Routine = sRoutine
					oParams.NumCalls = iNumCalls
					oParams.SingleCall = bSingleCall
					oParams.EntryPoint = sEntryPoint

					'For GUI updates
					moTestThreadStatusHT.Add(i, 0)

					'Queue Thread under current (main) thread
					System.Threading.ThreadPool.QueueUserWorkItem(AddressOf TRRunTestSession, oParams)
					i += 1

				End While

			Catch oException As Exception
				MessageBox.Show("Error attempting to run designated test: " + sProgress + "; " + oException.Message)
			Finally
				' The cursor resets once the threads are queued, not when they finish.
				Me.Cursor = System.Windows.Forms.Cursors.Default
			End Try

		End If

	End Sub

	' This is the method that is handed off to a QueueUserWorkItem (new thread)
	' for each worker thread of a test run
	Private Sub TRRunTestSession(oParams As Object)

		Dim sProgress As String = String.Empty
		' Created before the Try so the Catch can still read ThreadNumber if the cast fails; in
		' that case it reads 0.
		Dim oTRTestSessionStruct As New TRTestSessionStruct()
		Try

			sProgress = "Extracting test case arguments"
			' Unboxing gives this thread its own copy of the struct.
			oTRTestSessionStruct = CType(oParams, TRTestSessionStruct)

			' Both comparisons ignore case. If the entry point or instance name matches none of
			' the branches, no calls run and this thread's status entry stays 0.
			If oTRTestSessionStruct.EntryPoint.ToUpper() = ".NET".ToUpper() Then

				sProgress = "Starting test case execution for .NET entry point"
				TRRunTestSessionDotNet(oTRTestSessionStruct)

			ElseIf oTRTestSessionStruct.EntryPoint.ToUpper() = "Out Of Proc COM".ToUpper() Then

				sProgress = "Starting test case execution for COM entry point"
				If oTRTestSessionStruct.InstanceName.ToUpper() = "Inst1".ToUpper() Then
					TRRunTestSessionOutProcInst1(oTRTestSessionStruct)
				ElseIf oTRTestSessionStruct.InstanceName.ToUpper() = "Inst2".ToUpper() Then
					TRRunTestSessionOutProcInst2(oTRTestSessionStruct)
				End If

			End If

		Catch oException As Exception
			' The exception is only logged. An unhandled exception on a thread-pool thread would
			' end the whole process.
			moTRUtil.AppendMsg(Now.ToLocalTime() + " Error in thread " + oTRTestSessionStruct.ThreadNumber.ToString() + ": " + sProgress + "; " + oException.Message)
		End Try

	End Sub

	''' <summary>
	''' Creates one out-of-process COM instance and makes either a single call or a session-based
	''' run of NumCalls calls, renewing the session on selected error codes.
	''' </summary>
	Private Sub TRRunTestSessionOutProcInst1(oTRTestSessionStruct As TRTestSessionStruct)

		Dim bObtainNewSession As Boolean
		Dim bRetried As Boolean
		Dim oInst1CTSessionComp As CTOutProcCOMInst1Lib.CTSessionComp1
		Dim sProgress As String = String.Empty
		Dim bInvocationSucceeded As Boolean
		Dim bReleaseSession As Boolean
		Dim bSessionObtained As Boolean
		Dim sSessionId As String = String.Empty

		Try

			'======================
			' Declare inputs/outputs
			'======================

			Dim oInputParamsAL As New ArrayList
			Dim oErrorsAL As New ArrayList
			Dim oWarningsAL As New ArrayList
			Dim sError As String = String.Empty
			Dim oSB As New System.Text.StringBuilder
			Dim iRejectCode As Integer
			Dim iCallCount As New Integer
			iCallCount = 1
			Dim sRejectReason As String = String.Empty
			Dim sCTErrorEnum As String = String.Empty

			Dim aInputParamsUB As Object() = CType(oTRTestSessionStruct.InputParams.ToArray(GetType(Object)), Object())
			' The output, error and warning arrays start empty. The Length checks below only see
			' entries that the COM call put there.
			Dim aOutputParamsUB As Object() = CType(oInputParamsAL.ToArray(GetType(Object)), Object())
			Dim aErrorsUB As Object() = CType(oErrorsAL.ToArray(GetType(Object)), Object())
			Dim aWarningsUB As Object() = CType(oWarningsAL.ToArray(GetType(Object)), Object())

			' The location argument is always three empty strings.
			Dim oLocAL As New ArrayList
			oLocAL.Add(String.Empty)
			oLocAL.Add(String.Empty)
			oLocAL.Add(String.Empty)
			Dim aLocUB As Object() = CType(oLocAL.ToArray(GetType(Object)), Object())

			'=====================================
			' Create instance of COM object
			'=====================================

			sProgress = "Getting reference to COM object"
			' Created through its interop type (no COM activation by CLSID here).
			oInst1CTSessionComp = New CTOutProcCOMInst1Lib.CTSessionComp1()
			' The flag tracks the COM object, not the session. It is set as soon as the object
			' exists, so the Catch releases it only when creation succeeded.
			bReleaseSession = True

			'=====================================
			' Invoke COM instance.
			'=====================================

			If oTRTestSessionStruct.SingleCall = True Then
				sProgress = "Making call to BasicRoutineCall1"

				bInvocationSucceeded = oInst1CTSessionComp.BasicRoutineCall1(sSessionId, oTRTestSessionStruct.AppName, oTRTestSessionStruct.Routine, _
				 aInputParamsUB, aLocUB, aOutputParamsUB, aErrorsUB, aWarningsUB)

				moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to BasicRoutineCall1 returns " +
					bInvocationSucceeded.ToString())

				'Log output, error and warning arrays, if any
				If aOutputParamsUB.Length > 0 Then
					' The same builder is reused for every block, so it is cleared before each
					' one.
					oSB.Remove(0, oSB.ToString().Length)
					oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + " output array values:" + vbCrLf)
					' An element that is not a String throws here, and the outer Catch then ends
					' this thread's run.
					For Each sString As String In aOutputParamsUB
						sError = sString
						oSB.Append(vbTab + sError + vbCrLf)
					Next
					moTRUtil.AppendMsg(oSB.ToString())
				End If
				If aErrorsUB.Length > 0 Then
					oSB.Remove(0, oSB.ToString().Length)
					oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + " error array values:" + vbCrLf)
					For Each sString As String In aErrorsUB
						sError = sString
						oSB.Append(vbTab + sError + vbCrLf)
					Next
					moTRUtil.AppendMsg(oSB.ToString())
				End If
				If aWarningsUB.Length > 0 Then
					oSB.Remove(0, oSB.ToString().Length)
					oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + " warning array values:" + vbCrLf)
					For Each sString As String In aWarningsUB
						sError = sString
						oSB.Append(vbTab + sError + vbCrLf)
					Next
					moTRUtil.AppendMsg(oSB.ToString())
				End If
			Else
				sProgress = "Making call to ObtainSession"

				bInvocationSucceeded = oInst1CTSessionComp.ObtainSession(sSessionId, oTRTestSessionStruct.AppName, iRejectCode)

				If bInvocationSucceeded = False Then
					'If not succeeded; log message and exit
					Try
						sRejectReason = CType(iRejectCode, LanviTra.Constants.ObtainSessionRejectReason).ToString()
					Catch oException As Exception
						'Couldn't convert reject reason code into enum string
						' because it is larger than the largest reject reason enum code
					End Try
					moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to ObtainSession returns " +
						bInvocationSucceeded.ToString() + "; reject code = " + iRejectCode.ToString() + " (" + sRejectReason + ")")
				Else
					moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to ObtainSession returns " +
					 bInvocationSucceeded.ToString() + "; session id = " + sSessionId)
					bSessionObtained = True

					'If successfully obtained a new session, loop through
					' the configured number of calls (if bObtainNewSession
					' is True, then we know that we aren't obtaining a new session for
					' the current session; meaning the current session ID is still valid
					Do While iCallCount <= oTRTestSessionStruct.NumCalls

						' Reset on every pass; only a successful session renewal below sets this
						' False.
						bObtainNewSession = True
						sProgress = "Making call to BasicRoutineCall1"
						bInvocationSucceeded = oInst1CTSessionComp.BasicRoutineCall1(sSessionId, oTRTestSessionStruct.AppName, oTRTestSessionStruct.Routine, _
						 aInputParamsUB, aLocUB, aOutputParamsUB, aErrorsUB, aWarningsUB)

						moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", CALL " + iCallCount.ToString() + " to BasicRoutineCall1 returns " +
							bInvocationSucceeded.ToString())

						'Invocation to BasicRoutineCall1 succeeded
						If bInvocationSucceeded = True Then

							'Log output, error and warning arrays, if any
							If aOutputParamsUB.Length > 0 Then
								oSB.Remove(0, oSB.ToString().Length)
								oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", CALL " + iCallCount.ToString() + " output array values:" + vbCrLf)
								For Each sString As String In aOutputParamsUB
									sError = sString
									oSB.Append(vbTab + sError + vbCrLf)
								Next
								moTRUtil.AppendMsg(oSB.ToString())
							End If
							If aErrorsUB.Length > 0 Then
								oSB.Remove(0, oSB.ToString().Length)
								oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", CALL " + iCallCount.ToString() + " error array values:" + vbCrLf)
								For Each sString As String In aErrorsUB
									sError = sString
									oSB.Append(vbTab + sError + vbCrLf)
								Next
								moTRUtil.AppendMsg(oSB.ToString())
							End If
							If aWarningsUB.Length > 0 Then
								oSB.Remove(0, oSB.ToString().Length)
								oSB.Append(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", CALL " + iCallCount.ToString() + " warning array values:" + vbCrLf)
								For Each sString As String In aWarningsUB
									sError = sString
									oSB.Append(vbTab + sError + vbCrLf)
								Next
								moTRUtil.AppendMsg(oSB.ToString())
							End If
						Else
							'Evaluate errors to see if obtaining new session or not
							If aErrorsUB.Length > 0 Then
								Try
									' Only these three codes lead to a new session; any other
									' first error code ends the calls. If the first entry cannot
									' be converted to Integer, the Catch swallows the
									' exception and the loop moves on to the next call number.
									If CType(aErrorsUB(0), Integer) = 12001 Or _
									 CType(aErrorsUB(0), Integer) = 12004 Or _
									 CType(aErrorsUB(0), Integer) = 12005 Then
										'Attempt to obtain new session
										sCTErrorEnum = CType(CType(aErrorsUB(0), Integer), LanviTra.Constants.RoutineExecutionErrors).ToString()
										moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to BasicRoutineCall1 returns error code = " +
										  aErrorsUB(0).ToString() + " (" + sCTErrorEnum + ") so attempting to obtain new session")
										sProgress = "Making call to ObtainSession"
										bInvocationSucceeded = oInst1CTSessionComp.ObtainSession(sSessionId, oTRTestSessionStruct.AppName, iRejectCode)
										If bInvocationSucceeded = False Then
											'If not succeeded, log message and exit
											sRejectReason = CType(iRejectCode, LanviTra.Constants.ObtainSessionRejectReason).ToString()
											moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to ObtainSession returns " +
												 bInvocationSucceeded.ToString() + "; reject code = " + iRejectCode.ToString() + " (" + sRejectReason + ")")
											' Leaving the loop still reaches ReleaseSession below,
											' with whatever session id the failed ObtainSession
											' left behind.
											Exit Do
										Else
											moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", call to ObtainSession returns " +
											 bInvocationSucceeded.ToString() + "; session id = " + sSessionId)
											bObtainNewSession = bRetried
										End If
									Else
										Exit Do
									End If
								Catch oException As Exception
									If sProgress = "Making call to ObtainSession" Then
										moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", error: " + sProgress + "; " + oException.Message)
										Exit Do
									End If
								End Try
							Else
								'Exit if invocation failed but no errors were returned to evaluate
								Exit Do
							End If
						End If

						' The count only advances when no new session was obtained, so after a
						' renewal the same call number is repeated on the new session. For
						' example, if call 3 fails with 12001 and ObtainSession succeeds, call 3
						' runs again. A second renewal for the same call number uses it up.
						If bObtainNewSession = True Then
							iCallCount += 1
							bRetried = False
						Else
							bRetried = True
						End If

					Loop

					'Release session after calls exhausted
					sProgress = "Making call to ReleaseSession"
					' This runs whether the calls ran out or the loop was left early.
					bSessionObtained = False
					oInst1CTSessionComp.ReleaseSession(sSessionId)
					moTRUtil.AppendMsg(Common.DateTime3ToString(Now) + " THREAD " + oTRTestSessionStruct.ThreadNumber.ToString() + ", Session " + sSessionId + " released" + vbCrLf)

				End If 'If bInvocationSucceeded = False Then

			End If

			'***************************
			' Make sure COM object releases by manually
			' releasing it even though the GC should do it anyway
			'***************************

			Do While Runtime.InteropServices.Marshal.IsComObject(oInst1CTSessionComp) AndAlso Runtime.InteropServices.Marshal.ReleaseComObject(oInst1CTSessionComp) > 0
			Loop
			' Cleared after release so the Catch cannot release the object a second time.
			bReleaseSession = False

			' Status 1 marks this thread as finished. It is also set in the Catch, so every
			' created worker reports completion on success or failure.
			moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, oTRTestSessionStruct.ThreadNumber, 1)

		Catch oException As Exception

			moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, oTRTestSessionStruct.ThreadNumber, 1)
			moTRUtil.AppendMsg((Now().ToLocalTime()) + " Error in thread " + oTRTestSessionStruct.ThreadNumber.ToString() + ": " + sProgress + "; " + oException.Message)

			If bReleaseSession = True Then
				If bSessionObtained = True Then
					Try
						oInst1CTSessionComp.ReleaseSession(sSessionId)
					Catch oReleaseException As Exception
					End Try
				End If
				'***************************
				' Make sure COM object releases by manually
				' releasing it even though the GC should do it anyway
				'***************************
				Do While Runtime.InteropServices.Marshal.IsComObject(oInst1CTSessionComp) AndAlso Runtime.InteropServices.Marshal.ReleaseComObject(oInst1CTSessionComp) > 0
				Loop
			End If
		End Try

	End Sub

#End Region

End Class
