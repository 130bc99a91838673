Imports CTSHost

''' <summary>OnServerStart: one pooled object per allowed client, in pool POOL1.</summary>
Public Class PoolSetup
    Implements IBasicServerOp1
    ''' <summary>
    ''' Pool entries are named "pooled1" to "pooledN", with N taken from the concurrent client
    ''' limit, so a limit of 0 stores an empty list.
    ''' </summary>
    Public Function RunRoutine(ByVal oServer As ServerContextAccessor) As Boolean Implements IBasicServerOp1.RunRoutine
        Dim oObjects As New ArrayList
        For i As Integer = 1 To oServer.ServerConcurrentClientLimit
            oObjects.Add("pooled" & i)
        Next
        ' Succeeds only when the host reports Success for the whole pool.
        Return oServer.SetPooledObjects("POOL1", oObjects) = LanviTra.Constants.SetPooledObjectsReturn.Success
    End Function
End Class

''' <summary>OnSessionStart: marks the session.</summary>
Public Class SessionMarker
    Implements IBasicSessionOp1
    Public Function RunRoutine(ByVal oServer As ServerContextAccessor, ByVal oSession As SessionContextAccessor) As Boolean Implements IBasicSessionOp1.RunRoutine
        ' Probe reads this item back and reports it as "started=yes".
        Return oSession.SetSessionContextItem("Started", "yes")
    End Function
End Class

''' <summary>Reports what the server gives a routine: pooled object, session item, settings, a cleared pool; sends a notification.</summary>
Public Class Probe
    Implements IBasicRoutineRun1
    Public Function RunRoutine(ByVal oServer As ServerContextAccessor, ByVal oSession As SessionContextAccessor, ByVal oCall As CallParamsAccessor) As Boolean Implements IBasicRoutineRun1.RunRoutine
        ' The pooled object is looked up by the calling session's ID.
        oCall.OutputArgs.Add("pool=" & CStr(oServer.GetPooledObject("POOL1", oSession.SessionID)))
        oCall.OutputArgs.Add("started=" & CStr(oSession.GetSessionContextItems()("Started")))
        oCall.OutputArgs.Add("greeting=" & oServer.GetLogicSetting("Greeting"))
        ' Boolean results and their read-backs are joined into one string, giving for example
        ' "set=TruecalmTruelow" when both sets succeed.
        oCall.OutputArgs.Add("set=" & CStr(oServer.SetLogicSetting("Mood", "calm")) & oServer.GetLogicSetting("Mood") & CStr(oServer.SetServerSetting("Tone", "low")) & oServer.GetServerSetting("Tone"))
        ' AndAlso skips the clear when filling the pool fails; the pool gets one "x" per allowed
        ' client.
        oCall.OutputArgs.Add("cleared=" & CStr(oServer.SetPooledObjects("SCRATCH", New ArrayList(Enumerable.Repeat("x", oServer.ServerConcurrentClientLimit).ToList)) = LanviTra.Constants.SetPooledObjectsReturn.Success AndAlso oServer.ClearNamedObjectPool("Scratch")))
        oCall.OutputArgs.Add("mailed=" & CStr(oServer.EmailNotifySelf("probe", "sent by " & oSession.SessionID)))
        ' Returns True whatever happens, so failures show only in the output strings.
        Return True
    End Function
End Class

''' <summary>The ticker's new-request script (Bin/TickerOnNewReq.dll): notifies with the routine and its inputs.</summary>
Public Class NewRequestNotifier
    Implements LanviTra.ITickerNewRequest
    Public Function OnNewRequest(ByVal oRequest As LanviTra.TickerNewReqStruct) As Boolean Implements LanviTra.ITickerNewRequest.OnNewRequest
        Dim sInputs As String = String.Empty
        ' Each input is a string array with the name at 0 and the value at 1, so two inputs give
        ' "k1=v1;k2=v2;", and no inputs give an empty body.
        For Each sPair As String() In oRequest.InputAL
            sInputs &= sPair(0) & "=" & sPair(1) & ";"
        Next
        ' The result of the notification becomes the handler's result.
        Return oRequest.EmailNotifySelf("new " & oRequest.RoutineName, sInputs)
    End Function
End Class
