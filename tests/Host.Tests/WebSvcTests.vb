Imports LanviTra

''' <summary>
''' Tests in the Host collection share the HostInstall passed to this constructor, so the services
''' it starts outlive each single test.
''' </summary>
<Collection("Host")>
Public Class WebSvcTests
    ''' <summary>
    ''' These URLs are Shared because xUnit makes a new instance for every test; only the first
    ''' instance starts the services.
    ''' </summary>
    Private Shared msViaSessionEntry, msViaCOM As String
    Private ReadOnly moInstall As HostInstall

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
        If msViaSessionEntry Is Nothing Then
            ' The second argument picks which of the two service variants starts, and the returned
            ' string becomes the proxy's Url.
            msViaSessionEntry = oInstall.StartWebService(FreePort(), False)
            msViaCOM = oInstall.StartWebService(FreePort(), True)
        End If
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the OS choose a free port, which is read back and released so the
    ''' service can bind it.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    Private Shared Function Proxy(ByVal sURL As String) As CyleRia.CTWebSvc
        Return New CyleRia.CTWebSvc With {.Url = sURL}
    End Function

    ''' <summary>
    ''' The session-entry variant runs with Inst1 only, and the COM variant runs with both
    ''' instances.
    ''' </summary>
    <Theory>
    <InlineData(False, "Inst1")>
    <InlineData(True, "Inst1")>
    <InlineData(True, "Inst2")>
    Public Sub ObtainCallAndReleaseThroughTheService(ByVal bViaCOM As Boolean, ByVal sInstance As String)
        Dim oService As CyleRia.CTWebSvc = Proxy(If(bViaCOM, msViaCOM, msViaSessionEntry))
        Dim oSession = oService.WSJSObtainSession(sInstance, "App1")
        Assert.True(oSession.ReturnValue, "reject " & oSession.RejectCode)
        ' Session IDs are plus-separated, and the instance sits at index 2, so
        ' "host+1+Inst1+App1+AAA1" gives "Inst1".
        Assert.Equal(sInstance, oSession.SessionID.Split("+"c)(2))
        ' The routine is called twice to show that the session stays usable after its first call.
        For i As Integer = 1 To 2
            Dim oCall = oService.WSJSBasicRoutineCall1(oSession.SessionID, sInstance, "App1", "HELLOWORLD", {"a"}, False)
            Assert.True(oCall.ReturnValue, String.Join(";", oCall.Errors))
            ' Distinct removes repeats in the outputs, so this passes if Hello and World appear in
            ' that first-seen order.
            Assert.Equal({"Hello", "World"}, oCall.OutputArgs.Distinct)
        Next
        oService.WSReleaseSession(oSession.SessionID)
        ' After release, the same ID no longer works when no retry is asked.
        Assert.False(oService.WSJSBasicRoutineCall1(oSession.SessionID, sInstance, "App1", "HELLOWORLD", {}, False).ReturnValue)
        ' An empty session ID still runs the routine.
        Dim oSingle = oService.WSJSBasicRoutineCall1("", sInstance, "App1", "HELLOWORLD", {}, False)
        Assert.True(oSingle.ReturnValue, String.Join(";", oSingle.Errors))
    End Sub

    <Fact>
    Public Sub ALostSessionIsReplacedOnlyWhenRetryIsAsked()
        Dim oService As CyleRia.CTWebSvc = Proxy(msViaSessionEntry)
        ' This ID has the expected shape, but the host never issued it.
        Dim sLost As String = "host+1+Inst1+App1+AAA1"
        Dim oNoRetry = oService.WSJSBasicRoutineCall1(sLost, "Inst1", "App1", "HELLOWORLD", {}, False)
        Assert.False(oNoRetry.ReturnValue)
        ' CStr of an enum gives its numeric value as text, so Errors must hold the code in that
        ' form.
        Assert.Contains(CStr(Constants.RoutineExecutionErrors.ErrResumingSession), oNoRetry.Errors)
        ' With retry set, the host opens a new session and reports it in ReplacedSessionID; that
        ' session is released below.
        Dim oRetry = oService.WSJSBasicRoutineCall1(sLost, "Inst1", "App1", "HELLOWORLD", {}, True)
        Assert.True(oRetry.ReturnValue, String.Join(";", oRetry.Errors))
        Assert.Equal("Inst1", oRetry.ReplacedSessionID.Split("+"c)(2))
        Assert.Equal({"Hello", "World"}, oRetry.OutputArgs)
        oService.WSReleaseSession(oRetry.ReplacedSessionID)
        ' An unknown routine name, even with no session, reports the unspecified execution error.
        Dim oUnknown = oService.WSJSBasicRoutineCall1("", "Inst1", "App1", "NOSUCHROUTINE", {}, False)
        Assert.Contains(CStr(Constants.RoutineExecutionErrors.UnspecifiedRoutineExecutionErr), oUnknown.Errors)
    End Sub
End Class
