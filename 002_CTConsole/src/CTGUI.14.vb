' Runs one test thread's session against the out-of-process COM component CTSessionComp2 and
' writes each result to the message log through moTRUtil. In single-call mode it makes one
' BasicRoutineCall1 with an empty session id. Otherwise it obtains a session and makes NumCalls
' calls on it, switching to a new session when a call fails with error code 12001, 12004 or 12005,
' and then releases the session. On either path the COM wrapper is released until its reference
' count reaches zero, and the thread is marked Completed in moTestThreadStatusHT, even when an
' exception ends the run.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Threading
Imports LanviTra.Common
Imports LanviTra.Constants
Imports Microsoft
Imports Microsoft.JScript
Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Class Level Declarations"

#End Region
#Region "Test Runner Routines: TRRunTestSessionOutProcInst2"
    ''' <summary>
    ''' The struct supplies the application name, routine, input parameters, call count, single-call
    ''' flag and the thread number that tags each log line. Exceptions are never rethrown: the Catch
    ''' logs the stage reached and cleans up as far as the two cleanup flags allow.
    ''' </summary>
    Private Sub TRRunTestSessionOutProcInst2(ByVal oTRTestSessionStruct As TRTestSessionStruct)
        Dim lblnObtainSessionSucceeded As Boolean
        Dim lblnSessionObtained As Boolean
        Dim loOutProcCOMInst2 As CTOutProcCOMInst2Lib.CTSessionComp2
        Dim lintObtainSessionRejectReason As Integer
        Dim lstrStage As String = String.Empty
        Dim lblnSucceeded As Boolean
        ' True only between creating the COM object and its normal release, so the Catch releases
        ' the object only when it exists and hasn't already been released.
        Dim lblnOkayToDispose As Boolean
        ' Set True at the start of each loop pass; a session switch may clear it so the same call
        ' number runs again.
        Dim lblnIncrementCall As Boolean
        ' True when the current call number has already been repeated once on a new session, which
        ' limits retries to one per call number.
        Dim lblnRetried As Boolean
        ' One-based counter of the call being made; the loop ends after call NumCalls.
        Dim lintCall As Integer
        Dim larOutputParams As ArrayList
        Dim larErrorParams As ArrayList
        Dim larInputParamsItems() As Object
        Dim larErrorParamsItems() As Object
        Dim larParamNamesItems() As Object
        Dim larParamNames As ArrayList
        Dim larOutputParamsItems() As Object
        Dim loSB As StringBuilder
        Dim larWarningParams As ArrayList
        Dim larWarningParamsItems() As Object
        Dim lstrOutputLine As String
        Dim lstrSessionId As String
        Dim lstrRejectReason As String
        Dim lstrRuntimeError As String
        Try

            larOutputParams = New ArrayList
            larErrorParams = New ArrayList
            larWarningParams = New ArrayList
            lstrSessionId = String.Empty
            lstrOutputLine = String.Empty
            loSB = New StringBuilder
            lintCall = 1
            lstrRejectReason = String.Empty
            lstrRuntimeError = String.Empty
            ' The input ArrayList is turned into an Object array for the COM call. The output,
            ' error and warning arrays start empty, so each block below that tests Length logs
            ' something only when the call has put items in that array.
            larInputParamsItems = CType(oTRTestSessionStruct.InputParams.ToArray( _
                                 GetType(System.Object)), System.Object())
            larOutputParamsItems = CType(larOutputParams.ToArray( _
                                 GetType(System.Object)), System.Object())
            larErrorParamsItems = CType(larErrorParams.ToArray( _
                                 GetType(System.Object)), System.Object())
            larWarningParamsItems = CType(larWarningParams.ToArray( _
                                 GetType(System.Object)), System.Object())
            ' Three empty-string entries make up the parameter-name array passed with every call.
            larParamNames = New ArrayList
            larParamNames.Add(String.Empty)
            larParamNames.Add(String.Empty)
            larParamNames.Add(String.Empty)
            larParamNamesItems = CType(larParamNames.ToArray( _
                                        GetType(System.Object)), System.Object())

            ' lstrStage is set before each COM step so the Catch can report which step threw.
            lstrStage = "Getting reference to COM object"
            loOutProcCOMInst2 = New CTOutProcCOMInst2Lib.CTSessionComp2()

            ' Set only after the constructor returns; if construction throws, the Catch skips the
            ' release because there is no object.
            lblnOkayToDispose = True

            ' The single-call path passes the still empty session id and logs the output, error
            ' and warning arrays whether or not the call succeeded.
            If oTRTestSessionStruct.SingleCall Then
                lstrStage = "Making call to BasicRoutineCall1"
                lblnSucceeded = _
                    loOutProcCOMInst2.BasicRoutineCall1(lstrSessionId, _
                    oTRTestSessionStruct.AppName, oTRTestSessionStruct.Routine, _
                    larInputParamsItems, larParamNamesItems, larOutputParamsItems, _
                    larErrorParamsItems, larWarningParamsItems)

                moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                    " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                    ", call to BasicRoutineCall1 returns " & CType(lblnSucceeded, String))

                If larOutputParamsItems.Length > 0 Then
                    ' Clearing the builder first keeps each logged block to one heading plus its
                    ' own items.
                    loSB.Remove(0, loSB.ToString.Length)
                    loSB.Append(DateTime3ToString(Now) & _
                        " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                        " output array values:" & vbCrLf)
                    ' With Option Strict Off each element is converted to String at run time; an
                    ' element that can't be converted throws and ends the run in the outer Catch.
                    For Each lstrOutputLine In larOutputParamsItems
                        loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(loSB.ToString)
                End If

                If larErrorParamsItems.Length > 0 Then
                    loSB.Remove(0, loSB.ToString.Length)
                    loSB.Append(DateTime3ToString(Now) & _
                        " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                        " error array values:" & vbCrLf)
                    For Each lstrOutputLine In larErrorParamsItems
                        loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(loSB.ToString)
                End If

                If larWarningParamsItems.Length > 0 Then
                    loSB.Remove(0, loSB.ToString.Length)
                    loSB.Append(DateTime3ToString(Now) & _
                        " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                        " warning array values:" & vbCrLf)
                    For Each lstrOutputLine In larWarningParamsItems
                        loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(loSB.ToString)
                End If
            Else

                'Call the ObtainSession() method to obtain an
                'InProcCOMInst session
                lstrStage = "Making call to ObtainSession"
                ' After a success the code logs and uses lstrSessionId as the session id; after a
                ' failure it logs lintObtainSessionRejectReason as the reject code.
                lblnObtainSessionSucceeded = _
                    loOutProcCOMInst2.ObtainSession(lstrSessionId, _
                    oTRTestSessionStruct.AppName, lintObtainSessionRejectReason)
                If lblnObtainSessionSucceeded = False Then
                    Try
                        ' Casting to the ObtainSessionRejectReason enum gives the member name, or
                        ' the number itself when no member matches; the text appears in
                        ' parentheses after the numeric code.
                        lstrRejectReason = CType(lintObtainSessionRejectReason, _
                            ObtainSessionRejectReason).ToString
                    Catch lex As Exception
                        'Unable to get text value for error code.
                    End Try
                    moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                        " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                        ", call to ObtainSession returns " & _
                        CStr(lblnObtainSessionSucceeded) & _
                        "; reject code = " & lintObtainSessionRejectReason & _
                        " (" & lstrRejectReason & ")")
                Else
                    moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                        " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                        ", call to ObtainSession returns " & _
                        CStr(lblnObtainSessionSucceeded) & _
                        "; session id = " & lstrSessionId)

                    ' Marks that a session is held, so the Catch releases it if anything throws
                    ' before the normal release below.
                    lblnSessionObtained = True
                    ' Example: NumCalls = 3 makes calls 1, 2 and 3 when none fails; a repeated
                    ' call number adds a pass without raising the count. If NumCalls is zero or
                    ' less, no call is made and the session is released at once.
                    Do While lintCall <= oTRTestSessionStruct.NumCalls
                        lblnIncrementCall = True

                        'Make call to BasicRoutineCall1 method
                        lstrStage = "Making call to BasicRoutineCall1"
                        lblnSucceeded = _
                            loOutProcCOMInst2.BasicRoutineCall1( _
                            lstrSessionId, oTRTestSessionStruct.AppName, _
                            oTRTestSessionStruct.Routine, larInputParamsItems, larParamNamesItems, _
                            larOutputParamsItems, larErrorParamsItems, larWarningParamsItems)

                        moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                            " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                            ", CALL " & lintCall & " to BasicRoutineCall1 returns " & CType(lblnSucceeded, String))

                        ' Result arrays are logged only on success; a failed call goes to the
                        ' recovery branch below.
                        If lblnSucceeded Then
                            If larOutputParamsItems.Length > 0 Then
                                loSB.Remove(0, loSB.ToString.Length)
                                loSB.Append(DateTime3ToString(Now) & _
                                    " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                    ", CALL " & lintCall & " output array values:" & vbCrLf)
                                For Each lstrOutputLine In larOutputParamsItems
                                    loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(loSB.ToString)
                            End If

                            If larErrorParamsItems.Length > 0 Then
                                loSB.Remove(0, loSB.ToString.Length)
                                loSB.Append(DateTime3ToString(Now) & _
                                    " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                    ", CALL " & lintCall & " error array values:" & vbCrLf)
                                For Each lstrOutputLine In larErrorParamsItems
                                    loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(loSB.ToString)
                            End If

                            If larWarningParamsItems.Length > 0 Then
                                loSB.Remove(0, loSB.ToString.Length)
                                loSB.Append(DateTime3ToString(Now) & _
                                    " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                    ", CALL " & lintCall & " warning array values:" & vbCrLf)
                                For Each lstrOutputLine In larWarningParamsItems
                                    loSB.Append(vbTab & lstrOutputLine & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(loSB.ToString)
                            End If

                        Else
                            'Routine failed...see if we need to grab another session
                            If larErrorParamsItems.Length > 0 Then
                                'First element of error param array has
                                'short error code...we're currently not
                                'returning more than one error from the
                                'CSEventLog object at a time.
                                Try
                                    ' Only these three codes lead to a new session; any other
                                    ' numeric code ends the loop. If the first error element can't
                                    ' be converted to Integer, the Catch below swallows the
                                    ' exception, lblnIncrementCall stays True, and the loop moves
                                    ' on to the next call number.
                                    If CType(larErrorParamsItems(0), Integer) = 12001 Or _
                                           CType(larErrorParamsItems(0), Integer) = 12004 Or _
                                           CType(larErrorParamsItems(0), Integer) = 12005 Then
                                        ' The RoutineExecutionErrors enum supplies the name logged
                                        ' next to the code.
                                        lstrRuntimeError = CType(larErrorParamsItems(0), _
                                            RoutineExecutionErrors).ToString
                                        moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                                            " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                            ", call to BasicRoutineCall1 returns error code = " & _
                                            CStr(larErrorParamsItems(0)) & " (" & _
                                            lstrRuntimeError & ") so attempting to obtain new session")

                                        ''Obtain a new session 
                                        lstrStage = "Making call to ObtainSession"
                                        ' The new session id overwrites lstrSessionId, so later
                                        ' calls and the final ReleaseSession use the new session.
                                        lblnObtainSessionSucceeded = _
                                            loOutProcCOMInst2.ObtainSession(lstrSessionId, _
                                            oTRTestSessionStruct.AppName, lintObtainSessionRejectReason)

                                        If lblnObtainSessionSucceeded = False Then
                                            lstrRejectReason = CType(lintObtainSessionRejectReason, _
                                                ObtainSessionRejectReason).ToString
                                            moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                                                " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                                ", call to ObtainSession returns " & _
                                                CStr(lblnObtainSessionSucceeded) & _
                                                "; reject code = " & lintObtainSessionRejectReason & _
                                                " (" & lstrRejectReason & ")")
                                            ' Without a new session no more calls are made, so the
                                            ' loop ends and the session id currently held is still
                                            ' released below.
                                            Exit Do
                                        Else
                                            ' After this log, lblnIncrementCall takes the value of
                                            ' lblnRetried. On the first failure of a call number
                                            ' it is False, so the same number runs again. If that
                                            ' repeat also fails and another session is obtained,
                                            ' it is True and the count moves on.
                                            moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                                                " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                                                ", call to ObtainSession returns " & _
                                                CStr(lblnObtainSessionSucceeded) & _
                                                "; session id = " & lstrSessionId)
                                            ' The same call number is repeated on the new session
                                            ' instead of counting the failed call, once per
                                            ' call number.
                                            lblnIncrementCall = lblnRetried
                                        End If
                                    Else
                                        ''don't attempt to obtain a new session for unrecoverable
                                        ''error
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                    ''Unable to compare short value, don't attempt to
                                    ''obtain a new session
                                End Try
                            Else
                                ''Don't attempt to obtain a new session if no error code returned
                                Exit Do
                            End If
                        End If

                        ''Increases lintCall by one
                        If lblnIncrementCall Then
                            ' Example: call 2 fails with 12004 and a new session is obtained, so
                            ' the pass ends with lintCall still 2 and lblnRetried True. Whether
                            ' the repeat then succeeds or fails the same way, lintCall becomes 3
                            ' and lblnRetried resets.
                            lintCall += 1
                            lblnRetried = False
                        Else
                            lblnRetried = True
                        End If
                    Loop

                    'Release the session
                    lstrStage = "Making call to ReleaseSession"
                    ' Cleared before ReleaseSession so that if that call throws, the Catch doesn't
                    ' try to release the same session again.
                    lblnSessionObtained = False
                    loOutProcCOMInst2.ReleaseSession(lstrSessionId)
                    moTRUtil.AppendMsg(DateTime3ToString(Now) & _
                    " THREAD " & oTRTestSessionStruct.ThreadNumber & _
                    ", Session " & lstrSessionId & _
                    " released" & vbCrLf)
                End If
            End If

            ' ReleaseComObject returns the remaining reference count, so the empty loop repeats
            ' until it reaches zero; AndAlso keeps ReleaseComObject from being called on a non-COM
            ' object.
            Do
            Loop While System.Runtime.InteropServices.Marshal.IsComObject(loOutProcCOMInst2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject( _
               loOutProcCOMInst2) > 0
            ' Cleared after the release so the Catch won't release the object again if
            ' UpdateThreadStatus throws.
            lblnOkayToDispose = False
            moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, _
                oTRTestSessionStruct.ThreadNumber, TRUtil.ThreadStatus.Completed)

        Catch ex As Exception
            ' A failed run is recorded as Completed, the same as a run that finished normally.
            moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, _
                oTRTestSessionStruct.ThreadNumber, TRUtil.ThreadStatus.Completed)
            ' The stage text shows which COM step was running when the exception was raised.
            moTRUtil.AppendMsg(Now.ToLocalTime & " Error in thread " & _
                oTRTestSessionStruct.ThreadNumber & ": " & lstrStage & "; " & ex.Message)
            ' Both flags must be set: the COM object must still be held and a session must be
            ' open.
            If lblnOkayToDispose AndAlso lblnSessionObtained Then
                Try
                    loOutProcCOMInst2.ReleaseSession(lstrSessionId)
                Catch lex As Exception
                    'Unable to release the session.
                End Try
            End If
            ' Uses the same release loop as the normal path, run only while the object is still
            ' held.
            If lblnOkayToDispose Then
                'Release the COM object
                Do
                Loop While System.Runtime.InteropServices.Marshal.IsComObject(loOutProcCOMInst2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject( _
                   loOutProcCOMInst2) > 0
            End If
        End Try
    End Sub
#End Region
End Class
