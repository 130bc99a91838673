''' <summary>
''' Stand-in for the product's Java test client (com.obvezo.TestRoutineClient), which the console's
''' Test Routines tab starts through JavaHome/bin/java.exe for the "Java" entry point. It takes the
''' arguments the console gives it: [java options] com.obvezo.TestRoutineClient "test case file"
''' instance app routine threads calls single(1|0) "result file". It reads the test case's input
''' parameters, runs the routine through CyleRia.SessionEntry as the ".NET" entry point does (one
''' call per thread for a single call, otherwise a session of that many calls per thread) and writes
''' each call's result, outputs, errors and warnings into the result file.
''' </summary>
Module JavaTestClient
    Private ReadOnly moResultLock As New Object

    Function Run(ByVal sArgs() As String) As Integer
        Dim iFirst As Integer = Array.IndexOf(sArgs, "com.obvezo.TestRoutineClient") + 1
        If iFirst = 0 OrElse sArgs.Length < iFirst + 8 Then Return 2
        Dim oTestCase As New Xml.XmlDocument
        oTestCase.Load(sArgs(iFirst))
        Dim oInputs As New ArrayList
        For Each oParam As Xml.XmlNode In oTestCase.SelectNodes("//Configuration/InputParams/InputParam")
            oInputs.Add(oParam.InnerText)
        Next
        Dim sInstance As String = sArgs(iFirst + 1), sApp As String = sArgs(iFirst + 2), sRoutine As String = sArgs(iFirst + 3)
        Dim bSingleCall As Boolean = (sArgs(iFirst + 6) = "1")
        Dim iCalls As Integer = If(bSingleCall, 1, CInt(sArgs(iFirst + 5)))
        Dim sResultFile As String = sArgs(iFirst + 7)
        File.WriteAllText(sResultFile, String.Empty)
        Dim oThreads = Enumerable.Range(1, CInt(sArgs(iFirst + 4))).Select(Function(iThread) Threading.Tasks.Task.Run( _
            Sub() RunThread(iThread, sInstance, sApp, sRoutine, oInputs, bSingleCall, iCalls, sResultFile))).ToArray
        Threading.Tasks.Task.WaitAll(oThreads)
        Return 0
    End Function

    Private Sub RunThread(ByVal iThread As Integer, ByVal sInstance As String, ByVal sApp As String, ByVal sRoutine As String, ByVal oInputs As ArrayList, _
                          ByVal bSingleCall As Boolean, ByVal iCalls As Integer, ByVal sResultFile As String)
        Dim oEntry As New CyleRia.SessionEntry
        Dim sSessionID As String = String.Empty, iReject As Integer
        Try
            If Not bSingleCall AndAlso Not oEntry.ObtainSession(sSessionID, sInstance, sApp, iReject) Then
                Report(sResultFile, "THREAD " & iThread & ", call to ObtainSession returns False; reject code = " & iReject)
                Return
            End If
            For iCall As Integer = 1 To iCalls
                Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing, oWarnings As ArrayList = Nothing
                Dim bReturn As Boolean = oEntry.BasicRoutineCall1(sSessionID, sInstance, sApp, sRoutine, oInputs, New ArrayList({"", "", ""}), oOutputs, oErrors, oWarnings)
                Dim oText As New Text.StringBuilder("THREAD " & iThread & ", CALL " & iCall & " to BasicRoutineCall1 returns " & bReturn & vbCrLf)
                For Each oList In {("output", oOutputs), ("error", oErrors), ("warning", oWarnings)}
                    If oList.Item2 Is Nothing OrElse oList.Item2.Count = 0 Then Continue For
                    oText.Append("THREAD " & iThread & ", CALL " & iCall & " " & oList.Item1 & " array values:" & vbCrLf)
                    For Each oValue In oList.Item2
                        oText.Append(vbTab & CStr(oValue) & vbCrLf)
                    Next
                Next
                Report(sResultFile, oText.ToString.TrimEnd)
            Next
            If Not bSingleCall Then oEntry.ReleaseSession(sSessionID)
        Catch ex As Exception
            Report(sResultFile, "THREAD " & iThread & " error: " & ex.Message)
        End Try
    End Sub

    Private Sub Report(ByVal sResultFile As String, ByVal sText As String)
        SyncLock moResultLock
            File.AppendAllText(sResultFile, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sText & vbCrLf)
        End SyncLock
    End Sub
End Module
