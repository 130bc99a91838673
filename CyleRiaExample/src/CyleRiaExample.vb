''' <summary>
''' Example client of CyleRia: calls a routine on the servers of an instance and app and prints its
''' outputs, errors and warnings.
'''   CyleRiaExample &lt;instance&gt; &lt;app&gt; &lt;routine&gt; [input ...]            one single call
'''   CyleRiaExample -calls N &lt;instance&gt; &lt;app&gt; &lt;routine&gt; [input ...]   a session of N calls
''' </summary>
Module CyleRiaExample
    Function Main(ByVal sArgs() As String) As Integer
        Dim iCalls As Integer = 0
        If sArgs.Length > 1 AndAlso sArgs(0) = "-calls" Then
            iCalls = CInt(sArgs(1))
            sArgs = sArgs.Skip(2).ToArray
        End If
        If sArgs.Length < 3 Then
            Console.WriteLine("usage: CyleRiaExample [-calls N] <instance> <app> <routine> [input ...]")
            Return 2
        End If
        Dim oEntry As New CyleRia.SessionEntry
        Dim sSessionID As String = String.Empty
        Dim iRejectCode As Integer
        If iCalls > 0 AndAlso Not oEntry.ObtainSession(sSessionID, sArgs(0), sArgs(1), iRejectCode) Then
            Console.WriteLine("no session: reject code " & iRejectCode)
            Return 1
        End If
        Dim bAllCalled As Boolean = True
        For iCall As Integer = 1 To Math.Max(iCalls, 1)
            Dim oOutputs, oErrors, oWarnings As ArrayList
            oOutputs = Nothing : oErrors = Nothing : oWarnings = Nothing
            Dim bCalled As Boolean = oEntry.BasicRoutineCall1(sSessionID, sArgs(0), sArgs(1), sArgs(2), New ArrayList(sArgs.Skip(3).ToArray), _
                                                              New ArrayList, oOutputs, oErrors, oWarnings)
            bAllCalled = bAllCalled And bCalled
            Console.WriteLine("call " & iCall & ": " & If(bCalled, "called", "not called"))
            For Each oItem In oOutputs : Console.WriteLine("output: " & CStr(oItem)) : Next
            For Each oItem In oErrors : Console.WriteLine("error: " & CStr(oItem)) : Next
            For Each oItem In oWarnings : Console.WriteLine("warning: " & CStr(oItem)) : Next
        Next
        If iCalls > 0 Then oEntry.ReleaseSession(sSessionID)
        Return If(bAllCalled, 0, 1)
    End Function
End Module
