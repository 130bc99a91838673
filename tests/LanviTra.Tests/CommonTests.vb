Imports System.Net
Imports System.Net.Sockets
Imports LanviTra

Public Class CommonTests

    ''' <summary>
    ''' Calling Ensure runs TestHome's shared constructor, which sets the environment before any
    ''' Common method reads it.
    ''' </summary>
    Public Sub New()
        TestHome.Ensure()
    End Sub

    ''' <summary>
    ''' The port was free a moment ago, and nothing listens on it, so connections to it are expected
    ''' to fail.
    ''' </summary>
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
        ' Each expected value comes from TestHome's CTGlobal.config: CogDataHome gives Data, and
        ' Config lies under it.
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
            ' With the variable unset, the reader returns empty and names the variable in the
            ' error.
            Environment.SetEnvironmentVariable("CTSIPC_HOME", Nothing)
            Assert.Equal(String.Empty, Common.GetConfigFilePath(sErr))
            Assert.Contains("CTSIPC_HOME", sErr)
            sErr = String.Empty
            ' The temp folder has no Bin\CTGlobal.config, so the data root cannot be read.
            Environment.SetEnvironmentVariable("CTSIPC_HOME", Path.GetTempPath())
            Assert.Equal(String.Empty, Common.GetRootDataDirectory(sErr))
            Assert.Contains("CTGlobal.config", sErr)
        Finally
            ' The variable is process-wide and other tests rely on it, so it is restored even when
            ' an assert fails.
            Environment.SetEnvironmentVariable("CTSIPC_HOME", TestHome.Home)
        End Try
    End Sub

    <Fact>
    Public Sub DoPostFlagsANetworkFailure()
        Dim sResp As String = Nothing, bNetworkFailure As Boolean, sErr As String = String.Empty
        ' Posting to an unused port must fail and set the network-failure flag.
        Assert.False(Common.DoPost("http://127.0.0.1:" & FreeLoopbackPort() & "/x.php", "", "", 5000, "<a/>", False, Nothing, sResp, bNetworkFailure, sErr))
        Assert.True(bNetworkFailure)
        Assert.NotEqual(String.Empty, sErr)
    End Sub
End Class
