Imports LanviTra

Public Class LogUtilTests

    Public Sub New()
        TestHome.Ensure()
    End Sub

    <Fact>
    Public Sub LogOutputWritesTheDatedFileAndDropsMessagesAboveTheLevel()
        ' LogUtil is a singleton, so this level stays in force for later callers.
        Dim oLog As LogUtil = LogUtil.Instance
        oLog.LogLevel = 2
        ' The first argument is the message level: level 2 passes a limit of 2, and level 3 is
        ' dropped.
        oLog.LogOutput(2, 3, "kept warning")
        oLog.LogOutput(3, 3, "dropped info")
        ' The path is built from the Inst1 and TestApp values set by TestHome, a UTC date folder
        ' and the current process ID.
        Dim sFile As String = Path.Combine(TestHome.Data, "Inst1", "ServerState", "TestApp", "Log", _
            Date.UtcNow.ToString("yyyyMMdd"), "Server_" & Process.GetCurrentProcess.Id & ".log")
        Dim sText As String = File.ReadAllText(sFile)
        Assert.Contains("|Warn|ServerOperation|", sText)
        Assert.Contains("|Inst1|TestApp|kept warning", sText)
        Assert.DoesNotContain("dropped info", sText)
    End Sub
End Class
