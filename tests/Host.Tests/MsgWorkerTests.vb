''' <summary>
''' Drives CTMsgWorker through the peer folder: request XML files go into the peer's
''' requests/new_&lt;level&gt; folders, and the tests wait for answers in responses, for archives in
''' the data tree and for chat files under inq/chat. DropRequest builds a stateless Inst1/App1
''' request with a single input and a given PIN. The worker has to be started before the requests
''' are dropped. Requests with the right PIN at a private level must be answered, while a wrong PIN
''' or a public level must get no response. The second test starts a worker and checks that SIGTERM
''' ends it with exit code 0.
''' </summary>
<Collection("Host")>
Public Class MsgWorkerTests
    Private ReadOnly moInstall As HostInstall

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
    End Sub

    ''' <summary>
    ''' sName becomes the file name, sLevel picks the new_&lt;level&gt; folder, and the routine name
    ''' and PIN are placed as given.
    ''' </summary>
    Private Sub DropRequest(ByVal sName As String, ByVal sLevel As String, ByVal sRoutine As String, ByVal sPIN As String)
        File.WriteAllText(Path.Combine(moInstall.PeerFolder, "requests", "new_" & sLevel, sName & ".xml"), _
            "<Req><Stateless>true</Stateless><SessionID></SessionID><Inst>Inst1</Inst><App>App1</App><Rtn>" & sRoutine & "</Rtn><ConvID>1</ConvID>" & _
            "<PIN>" & sPIN & "</PIN><CBDir></CBDir><Source>s</Source><Dest>d</Dest><RUser>u</RUser><InArgs><InArg>a</InArg></InArgs></Req>")
    End Sub

    <Fact>
    Public Sub RequestsFromThePeerAreRunAndAnsweredInChunks()
        moInstall.StartMsgWorker()
        DropRequest("wrongpin", "priv", "HELLOWORLD", "0000")
        DropRequest("public", "pub", "HELLOWORLD", HostInstall.PIN)
        DropRequest("good", "priv", "HELLOWORLD", HostInstall.PIN)
        DropRequest("chunked", "priv_chunk", "HELLOWORLD", HostInstall.PIN)
        ' Named like an id (priority 3), it keeps its name, and its routine's name is matched whatever its case;
        ' a "c" in a name marks a chat, filed under inq/chat.
        Dim sOwnID As String = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalMilliseconds) & "_3_3600"
        DropRequest(sOwnID, "priv", "HelloWorld", HostInstall.PIN)
        ' The file name holds the conversation ID and a "c", so the worker must route it as a
        ' chat, not as a request.
        File.WriteAllText(Path.Combine(moInstall.PeerFolder, "requests", "new_pub", "1700000000009_9c_00000001.xml"), "<Chat><ConvID>1700000000009_9c</ConvID><Txt>hi</Txt></Chat>")
        Dim sResponse As String = Path.Combine(moInstall.PeerFolder, "responses", "good.xml")
        ' WaitForFile polls until the response exists; only then is it parsed.
        Assert.True(HostInstall.WaitForFile(sResponse), "no response")
        Dim oResp As New Xml.XmlDocument
        oResp.Load(sResponse)
        Assert.Equal("true", oResp.SelectSingleNode("//Resp/Ret").InnerText)
        Assert.Equal({"Hello", "World"}, oResp.SelectNodes("//OutputArgs/OutArg").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
        ' An answered request's file is moved to delivered under its own name.
        Assert.True(File.Exists(Path.Combine(moInstall.PeerFolder, "delivered", "good.xml")))
        Assert.True(HostInstall.WaitForFile(Path.Combine(moInstall.PeerFolder, "responses", "chunked.xml")), "no response to the chunked request")
        Assert.False(Directory.Exists(Path.Combine(moInstall.Data, "msgpeerlog", "20200101")))
        Assert.True(HostInstall.WaitForFile(Path.Combine(moInstall.PeerFolder, "responses", sOwnID & ".xml")), "no response to " & sOwnID)
        Assert.Contains("<Ret>true</Ret>", File.ReadAllText(Path.Combine(moInstall.PeerFolder, "responses", sOwnID & ".xml")))
        ' The request is archived under inq/reqarch with the same ID it arrived with.
        Assert.True(HostInstall.WaitForFile(Path.Combine(moInstall.Data, "inq", "reqarch", sOwnID & ".xml")), "no request kept its name")
        Dim sChat As String = Path.Combine(moInstall.Data, "inq", "chat", "1700000000009_9c_00000001.xml")
        Assert.True(HostInstall.WaitForFile(sChat), "no chat")
        ' The chat is stored wrapped in a <msg> element that records the public level.
        Assert.StartsWith("<msg><PLvl>pub</PLvl>", File.ReadAllText(sChat))
        ' The absence checks come last, after the other responses exist, so the refused requests
        ' have had time to be seen.
        Assert.False(File.Exists(Path.Combine(moInstall.PeerFolder, "responses", "wrongpin.xml")))
        Assert.False(File.Exists(Path.Combine(moInstall.PeerFolder, "responses", "public.xml")))
    End Sub

    <Fact>
    Public Sub TheWorkerStopsOnSIGTERM()
        Dim oWorker As Process = moInstall.StartMsgWorker()
        Threading.Thread.Sleep(2000)
        ' SIGTERM is sent through the system kill command, 2 seconds after the worker started.
        Process.Start("kill", "-TERM " & oWorker.Id).WaitForExit()
        Assert.True(oWorker.WaitForExit(15000))
        ' Exit code 0 shows that the worker stopped in an orderly way and did not crash.
        Assert.Equal(0, oWorker.ExitCode)
    End Sub
End Class
