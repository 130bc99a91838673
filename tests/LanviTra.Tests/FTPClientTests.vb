Imports LanviTra

Public Class FTPClientTests
    <Fact>
    Public Sub AnUnreachableServerGivesFalseAndAnErrorText()
        Dim oSettings As New Common.MsgPeerSecureSettingsStruct With {.FTPServer = "127.0.0.1", .FTPPort = CommonTests.FreeLoopbackPort(), .FTPUser = "u", .FTPPwd = "p"}
        Dim oLocal As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Dim oRet As BasicRetStruct = New FTPClient(oSettings).DownloadFile("dir", "file.txt", oLocal)
        Assert.False(oRet.ReturnCode)
        Assert.NotEqual(String.Empty, oRet.Errors)
        Assert.False(File.Exists(oLocal))
        ' A file left at the local path by an earlier run is not taken for a download.
        File.WriteAllText(oLocal, "old")
        Assert.False(New FTPClient(oSettings).DownloadFile("dir", "file.txt", oLocal).ReturnCode)
        File.Delete(oLocal)
    End Sub
End Class
