Imports System.Net
Imports System.Net.Sockets
Imports LanviTra

Public Class CommonTests

    Public Sub New()
        TestHome.Ensure()
    End Sub

    Friend Shared Function FreeLoopbackPort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    <Fact>
    Public Sub SettingsReadersFollowCTGlobalConfig()
        Dim sErr As String = String.Empty
        Assert.Equal(TestHome.Home, Common.GetCTSIPCHome(sErr))
        Assert.Equal(TestHome.Data, Common.GetRootDataDirectory(sErr))
        Assert.Equal(Path.Combine(TestHome.Data, "Config"), Common.GetConfigFilePath(sErr))
        Assert.Equal("tok", Common.GetGlobalConfigSetting("ServerShutDownToken", sErr))
        Assert.Equal(String.Empty, sErr)
    End Sub

    <Fact>
    Public Sub LocationsReportAMissingInstall()
        Dim sErr As String = String.Empty
        Try
            Environment.SetEnvironmentVariable("CTSIPC_HOME", Nothing)
            Assert.Equal(String.Empty, Common.GetConfigFilePath(sErr))
            Assert.Contains("CTSIPC_HOME", sErr)
            sErr = String.Empty
            Environment.SetEnvironmentVariable("CTSIPC_HOME", Path.GetTempPath())
            Assert.Equal(String.Empty, Common.GetRootDataDirectory(sErr))
            Assert.Contains("CTGlobal.config", sErr)
        Finally
            Environment.SetEnvironmentVariable("CTSIPC_HOME", TestHome.Home)
        End Try
    End Sub

    <Fact>
    Public Sub StringRules()
        Assert.True(Common.StringIsNumeric("0123"))
        Assert.False(Common.StringIsNumeric("12a"))
        Assert.False(Common.StringIsNumeric(""))
        Assert.True(Common.StringIsBooleanTrue("TRUE"))
        Assert.True(Common.StringIsBooleanTrue("1"))
        Assert.False(Common.StringIsBooleanTrue("false"))
        Assert.False(Common.StringIsBooleanTrue(Nothing))
    End Sub

    <Fact>
    Public Sub EmailNotifySelfPostsToThePeersNotifyPage()
        Dim iPort As Integer = FreeLoopbackPort()
        Using oListener As New HttpListener
            oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
            oListener.Start()
            Dim sBody As String = Nothing, sPath As String = Nothing
            Dim oServer = Threading.Tasks.Task.Run(Sub()
                                                       Dim oCtx = oListener.GetContext()
                                                       sPath = oCtx.Request.Url.AbsolutePath
                                                       sBody = New StreamReader(oCtx.Request.InputStream).ReadToEnd()
                                                       Dim oOut = Text.Encoding.UTF8.GetBytes("true")
                                                       oCtx.Response.OutputStream.Write(oOut, 0, oOut.Length)
                                                       oCtx.Response.Close()
                                                   End Sub)
            Dim oSettings As New Common.MsgPeerSettingsStruct With {.BaseURL = "http://127.0.0.1:" & iPort, .RespPushTimeout = "5000"}
            Dim oSecure As New Common.MsgPeerSecureSettingsStruct With {.OrgCode = "org", .MachineCode = "mach", .UserName = "u", .Password = "p"}
            Dim sErr As String = String.Empty
            Assert.True(Common.EmailNotifySelf(oSettings, oSecure, "Subject", "Body text", sErr), sErr)
            oServer.Wait(5000)
            Assert.Equal("/org/mach/CTEmailNotifySelf.php", sPath)
            Assert.Equal("<Notify><Subj>Subject</Subj><Body>Body text</Body></Notify>", sBody)
        End Using
    End Sub

    <Fact>
    Public Sub DoPostFlagsANetworkFailure()
        Dim sResp As String = Nothing, bNetworkFailure As Boolean, sErr As String = String.Empty
        Assert.False(Common.DoPost("http://127.0.0.1:" & FreeLoopbackPort() & "/x.php", "", "", 5000, "<a/>", False, Nothing, sResp, bNetworkFailure, sErr))
        Assert.True(bNetworkFailure)
        Assert.NotEqual(String.Empty, sErr)
    End Sub
End Class
