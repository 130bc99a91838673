Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Windows.Forms
Imports VelreMex

''' <summary>
''' The ticker's window over the install: requests and chats are dropped where CTMsgWorker leaves
''' them (inq/reqarch with outq/resparch, inq/chat), encrypted for the machine's key; the peer
''' stand-in takes what it posts. Its new-request script is HostRoutines' NewRequestNotifier.
''' </summary>
<Collection("Host")>
Public Class TickerTests
    Implements IDisposable
    Private ReadOnly moInstall As HostInstall
    ''' <summary>
    ''' Each test gets a new ticker window; Dispose exits it unless the test has already done so.
    ''' </summary>
    Private ReadOnly moForm As TickerGUIVehicle
    ''' <summary>
    ''' Shared across instances and raised with Interlocked, so every dropped request gets a
    ''' distinct, rising ID.
    ''' </summary>
    Private Shared miNext As Integer

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
        ' HostRoutines.dll is copied as Bin/TickerOnNewReq.dll, overwriting any earlier copy, so
        ' that the ticker's new-request script is that assembly.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostRoutines.dll"), Path.Combine(oInstall.Home, "Bin", "TickerOnNewReq.dll"), True)
        moForm = New TickerGUIVehicle
        moForm.Show()
        ' DoEvents lets the shown window handle its first queued messages before a test touches
        ' its controls.
        Application.DoEvents()
    End Sub

    Private Function Find(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        ' Searches nested controls too and takes the first match; a name that is not found throws
        ' on the empty result.
        Return CType(oForm.Controls.Find(sName, True)(0), T)
    End Function

    ''' <summary>Pumps the window until the condition holds (up to 30 seconds).</summary>
    Private Shared Function WaitFor(ByVal oCondition As Func(Of Boolean)) As Boolean
        Dim dUntil As Date = Date.Now.AddSeconds(30)
        ' DoEvents keeps the window's timers and handlers running on this thread while waiting,
        ' with a 50 ms pause between checks.
        Do Until oCondition() OrElse Date.Now > dUntil
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        ' The condition is evaluated once more, so the result reflects the state at the deadline,
        ' not the loop's exit reason.
        Return oCondition()
    End Function

    ''' <summary>
    ''' A request as CTMsgWorker archives it, &lt;epoch&gt;_&lt;priority&gt;_3600, with its answer when
    ''' outputs are given; gives back its id, key and IV.
    ''' </summary>
    Private Function DropRequest(ByVal sRoutine As String, ByVal iPriority As Integer, ByVal sConvID As String, ByVal sDest As String, _
                                 ByVal sSource As String, ByVal sInputs As String(), Optional ByVal sOutputs As String() = Nothing) As Tuple(Of String, Byte(), Byte())
        ' A fixed base plus the counter; for example, the third drop at priority 2 gets the ID
        ' 1700000000003_2_3600.
        Dim sID As String = (1700000000000L + Threading.Interlocked.Increment(miNext)) & "_" & iPriority & "_3600"
        ' Key and IV are both 32 random bytes, fresh for each request.
        Dim oKey(31) As Byte, oIV(31) As Byte
        Using oRandom As New RNGCryptoServiceProvider
            oRandom.GetBytes(oKey)
            oRandom.GetBytes(oIV)
        End Using
        Dim sReq As String = "<Req><Rtn>" & sRoutine & "</Rtn><ConvID>" & sConvID & "</ConvID><CBDir>cb</CBDir><Source>" & sSource & "</Source><Dest>" & sDest & _
                             "</Dest><RUser>shopper</RUser><InArgs>" & String.Concat(sInputs.Select(Function(s) "<InArg>" & s & "</InArg>")) & "</InArgs></Req>"
        ' The key and IV are RSA-encrypted with the machine-store container CTSIPCKeyContainer1
        ' using PKCS#1 v1.5 padding (fOAEP False), so the ticker can unwrap them with the same
        ' machine key. The request body itself goes into encryptstr under AES with that key and
        ' IV.
        Using oRSA As New RSACryptoServiceProvider(2048, New CspParameters With {.KeyContainerName = "CTSIPCKeyContainer1", .Flags = CspProviderFlags.UseMachineKeyStore})
            File.WriteAllText(Path.Combine(moInstall.Data, "inq", "reqarch", sID & ".xml"), "<msg><PLvl>pub</PLvl><aeskey>" & Convert.ToBase64String(oRSA.Encrypt(oKey, False)) & _
                              "</aeskey><aesiv>" & Convert.ToBase64String(oRSA.Encrypt(oIV, False)) & "</aesiv><encryptstr>" & Encrypt(sReq, oKey, oIV) & "</encryptstr></msg>")
        End Using
        ' With outputs, an answer is archived in outq/resparch under the same ID and encrypted
        ' with the request's own key and IV.
        If sOutputs IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(moInstall.Data, "outq", "resparch"))
            File.WriteAllText(Path.Combine(moInstall.Data, "outq", "resparch", sID & ".xml"), "<Resp><Contents>" & Encrypt("<Resp><Ret>true</Ret><OutputArgs>" & _
                              String.Concat(sOutputs.Select(Function(s) "<OutArg>" & s & "</OutArg>")) & "</OutputArgs><Errs /><Warns /></Resp>", oKey, oIV) & "</Contents></Resp>")
        End If
        ' Item2 and Item3 let a test encrypt further messages of the same conversation, as the
        ' chat test does.
        Return Tuple.Create(sID, oKey, oIV)
    End Function

    Private Shared Function Encrypt(ByVal sText As String, ByVal oKey As Byte(), ByVal oIV As Byte()) As String
        Dim sEncrypted As String = Nothing, sErrors As String = Nothing
        ' A failed encryption fails the test with the library's error text.
        Assert.True(LanviTra.FileCryptUtil.AESEncryptString(sText, oKey, oIV, sEncrypted, sErrors), sErrors)
        Return sEncrypted
    End Function

    ''' <summary>
    ''' Finds the row whose given column (column 1 by default) holds the text, or Nothing; My
    ''' Requests keeps its ID in column 0.
    ''' </summary>
    Private Function Row(ByVal sGrid As String, ByVal sID As String, Optional ByVal iCell As Integer = 1) As ListViewItem
        Return Find(Of ListView)(moForm, sGrid).Items.Cast(Of ListViewItem).FirstOrDefault(Function(r) r.SubItems(iCell).Text = sID)
    End Function

    Private Shared Function TabOf(ByVal oRow As ListViewItem) As TabPage
        ' Climbs the parent chain from the row's list view to its tab page; a list view outside
        ' any tab page would throw once Parent runs out.
        Dim oTab As Control = oRow.ListView
        Do Until TypeOf oTab Is TabPage
            oTab = oTab.Parent
        Loop
        Return CType(oTab, TabPage)
    End Function

    Private Sub SelectRow(ByVal oRow As ListViewItem)
        Dim oTab As TabPage = TabOf(oRow)
        ' Switches to the row's tab, makes this row the only selection and pumps messages so the
        ' window's selection handlers run.
        CType(oTab.Parent, TabControl).SelectedTab = oTab
        oRow.ListView.SelectedItems.Clear()
        oRow.Selected = True
        Application.DoEvents()
    End Sub

    Private Shared Sub DoubleClick(ByVal oControl As Control)
        ' OnDoubleClick is protected, so it is invoked through reflection to raise DoubleClick
        ' without a real mouse.
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {EventArgs.Empty})
    End Sub

    ''' <summary>Back To Request from a chat, with another tab shown: the request's row is selected on its tab.</summary>
    Private Sub BackToRequest(ByVal oChat As ChatDialogVehicle, ByVal oRow As ListViewItem)
        ' Another tab is shown and the row is deselected first, so the asserts below see only the
        ' button's effect.
        Find(Of TabControl)(moForm, "tcTickerTabs").SelectedIndex = 2
        oRow.ListView.SelectedItems.Clear()
        Find(Of Button)(oChat, "btnBackToReq").PerformClick()
        Assert.True(oRow.Selected)
        Assert.Same(TabOf(oRow), Find(Of TabControl)(moForm, "tcTickerTabs").SelectedTab)
    End Sub

    Private Function PeerFile(ByVal ParamArray sParts As String()) As String
        ' Joins the peer folder with the given parts into one path.
        Return Path.Combine({moInstall.PeerFolder}.Concat(sParts).ToArray)
    End Function

    <Fact>
    Public Sub NewRequestsAreListedByPriorityAndDealerBoldUntilViewedAndShowTheirDetails()
        ' A priority 1 web request with an archived answer, a priority 3 request from a dealer
        ' source, and a priority 2 request for another routine.
        Dim oWeb = DropRequest("RecordPartSearch", 1, "1700000000001_11c", "web", "shopper", {"Ford", "Focus", "2011", "Brakes", "Pads", "need fast", "12345"}, {"Pads in stock", "aisle 4", "$40"})
        Dim oDealer = DropRequest("RecordPartSearch", 3, "1700000000002_22c", "dlrnet", "org2|dealer2", {"Honda", "Civic"})
        Dim oOther = DropRequest("SomethingElse", 2, "1700000000003_33c", "web", "shopper", {"x"})
        Assert.True(WaitFor(Function() Row("lvRequests", oWeb.Item1) IsNot Nothing AndAlso Row("lvRequests", oDealer.Item1) IsNot Nothing))
        Dim oWebRow As ListViewItem = Row("lvRequests", oWeb.Item1), oDealerRow As ListViewItem = Row("lvRequests", oDealer.Item1)
        ' Web rows are red and dealer rows green, with image indexes 0 and 1 respectively.
        Assert.Equal({Color.Red, Color.Green}, {oWebRow.ForeColor, oDealerRow.ForeColor})
        Assert.Equal({0, 1}, {oWebRow.ImageIndex, oDealerRow.ImageIndex})
        Assert.True(oWebRow.Font.Bold)
        ' The Requests tab shows image 1 while a row is still unviewed; it must drop to 0 once
        ' every row has been selected.
        Assert.Equal(1, Find(Of TabControl)(moForm, "tcTickerTabs").TabPages(0).ImageIndex)
        ' Another routine is kept apart, not listed.
        Assert.Null(Row("lvRequests", oOther.Item1))

        SelectRow(oWebRow)
        ' Fields come from inputs 1, 2, 7 and 6 (make, model, zip, comments); output 1 is the
        ' match and the remaining outputs follow each with a line feed. Carriage returns are
        ' removed so line-ending style does not matter.
        Assert.Equal({"Ford", "Focus", "12345", "need fast", "Pads in stock", "aisle 4" & vbLf & "$40" & vbLf}, _
                     {"txtReqInputMake", "txtReqInputModel", "txtReqInputZip", "txtReqInputComments", "txtRespMatch", "txtRespExtraInfo"}.Select(Function(s) Find(Of TextBox)(moForm, s).Text.Replace(vbCr, "")))
        Assert.False(oWebRow.Font.Bold)
        ' The manual response button shows for a web request; the dealer contact link shows only
        ' for a dealer one.
        Assert.True(Find(Of Button)(moForm, "btnSendManualResp").Visible)
        Assert.False(Find(Of LinkLabel)(moForm, "lblDealerContact").Visible)
        SelectRow(oDealerRow)
        Assert.True(Find(Of LinkLabel)(moForm, "lblDealerContact").Visible)
        ' Selecting every row marks them all viewed, which clears the tab's image.
        For Each oRow As ListViewItem In Find(Of ListView)(moForm, "lvRequests").Items
            SelectRow(oRow)
        Next
        Assert.True(WaitFor(Function() Find(Of TabControl)(moForm, "tcTickerTabs").TabPages(0).ImageIndex = 0))

        ' The viewed state outlives the window.
        ExitTicker(moForm)
        ' A new window must read the viewed state back, so the web row is no longer bold.
        Dim oAgain As New TickerGUIVehicle
        oAgain.Show()
        Dim oWebAgain As ListViewItem = Nothing
        Assert.True(WaitFor(Function()
                                oWebAgain = Find(Of ListView)(oAgain, "lvRequests").Items.Cast(Of ListViewItem).FirstOrDefault(Function(r) r.SubItems(1).Text = oWeb.Item1)
                                Return oWebAgain IsNot Nothing
                            End Function))
        Assert.False(oWebAgain.Font.Bold)
        ExitTicker(oAgain)
    End Sub

    <Fact>
    Public Sub AManualResponseIsPostedAndKeptReadOnly()
        Dim oReq = DropRequest("RecordPartSearch", 2, "1700000000004_44c", "web", "shopper", {"Ford", "Focus"})
        ' A second request gives a row to move to, so the kept response can be checked on return.
        Dim oOther = DropRequest("RecordPartSearch", 2, "1700000000007_77c", "web", "shopper", {"Opel"})
        Assert.True(WaitFor(Function() Row("lvRequests", oReq.Item1) IsNot Nothing AndAlso Row("lvRequests", oOther.Item1) IsNot Nothing))
        SelectRow(Row("lvRequests", oReq.Item1))
        Using New DialogScript(moForm)
            Find(Of TextBox)(moForm, "txtManualResp").Text = "We have them"
            Find(Of Button)(moForm, "btnSendManualResp").PerformClick()
        End Using
        Dim oSent As New Xml.XmlDocument
        ' The posted response is a peer file under manresp named after the request ID.
        oSent.Load(PeerFile("manresp", oReq.Item1 & ".xml"))
        ' Under <resp>, encryptstr must hold the typed text as written, convid the request's
        ' conversation ID, and rtn StartNetworkChat.
        Assert.Equal({"We have them", "1700000000004_44c", "StartNetworkChat"}, {"encryptstr", "convid", "rtn"}.Select(Function(s) oSent.SelectSingleNode("//resp/" & s).InnerText))
        ' Once sent, the response box is read-only and the send button is hidden.
        Assert.True(Find(Of TextBox)(moForm, "txtManualResp").ReadOnly)
        Assert.False(Find(Of Button)(moForm, "btnSendManualResp").Visible)
        ' Selected again, the kept response is shown.
        SelectRow(Row("lvRequests", oOther.Item1))
        ' Another request's box stays editable, and going back shows the text that was sent.
        Assert.False(Find(Of TextBox)(moForm, "txtManualResp").ReadOnly)
        SelectRow(Row("lvRequests", oReq.Item1))
        Assert.Equal("We have them", Find(Of TextBox)(moForm, "txtManualResp").Text)
    End Sub

    <Fact>
    Public Sub DealerRequestsAreCheckedSubmittedAnsweredAndChattedOver()
        ' Each list gets a single entry from this file, so index 0 picks it; the year list is
        ' filled separately, and next year is its first entry.
        File.WriteAllText(PeerFile("vehicles.xml"), "<vd><cmp>Brakes</cmp><n>Land Rover</n><makemodels><LandRover><m>Defender</m></LandRover></makemodels><cmpparts><Brakes><p>Pads</p></Brakes></cmpparts></vd>")
        ' Picks the first item in all five combos and presses Send; the dialog is then reopened
        ' with the description filled in.
        Dim oChoose As Action(Of Form) = Sub(oDialog)
                                             For Each sCombo In {"cbMake", "cbModel", "cbYear", "cbComp", "cbPart"}
                                                 Find(Of ComboBox)(oDialog, sCombo).SelectedIndex = 0
                                             Next
                                             DialogScript.Click(oDialog, "Send")
                                         End Sub
        Dim oSeen As List(Of String)
        ' After a message is confirmed with OK, the dealer request dialog is filled with a
        ' description and comments and sent again, which leads to the "Request Submitted" message.
        Using oScript As New DialogScript(moForm, oChoose, Sub(oMessage)
                                                                                          DialogScript.Click(oMessage, "OK")
                                                                                          DialogScript.Later.Enqueue(Sub() DialogScript.Fill("Send", "txtPartDescr", "front pads", "txtComments", "asap")(DialogScript.OpenDialog(Of DealerReqDialog)()))
                                                                                      End Sub)
            Find(Of TabControl)(moForm, "tcTickerTabs").SelectedIndex = 1
            Find(Of Button)(moForm, "btnNewRequest").PerformClick()
            oSeen = oScript.Seen
        End Using
        ' The first Send, without a description, must have been refused with this message.
        Assert.Contains(oSeen, Function(s) s.Contains("Please enter a description of the required part."))
        Assert.Contains(oSeen, Function(s) s.Contains("Request Submitted"))
        ' Exactly one file appears in dealerrequests, and its name is the new request ID.
        Dim sReqID As String = Path.GetFileNameWithoutExtension(Directory.GetFiles(PeerFile("dealerrequests")).Single)
        ' Inputs in order: make, model, year, component, description, comments.
        Assert.Contains("<InArg>Land Rover</InArg><InArg>Defender</InArg><InArg>" & (Date.Now.Year + 1) & "</InArg><InArg>Brakes</InArg><InArg>front pads</InArg><InArg>asap</InArg>", File.ReadAllText(PeerFile("dealerrequests", sReqID & ".xml")))
        ' In My Requests the request ID is in column 0 and the conversation ID in column 1.
        Dim oMine As ListViewItem = Row("lvMyRequests", sReqID, 0)
        ' A copy of the request is kept in outq/man_req under the same ID.
        Assert.True(File.Exists(Path.Combine(moInstall.Data, "outq", "man_req", sReqID & ".xml")))

        ' A dealer answers it; the answer comes under the selected request and opens a chat.
        SelectRow(oMine)
        ' The dealer's StartNetworkChat reply carries the request's conversation ID and names the
        ' request ID as its first input.
        Dim oAnswer = DropRequest("StartNetworkChat", 2, oMine.SubItems(1).Text, "dlrnet", "org2|dealer2", {sReqID, "35 each"})
        Assert.True(WaitFor(Function() Find(Of ListView)(moForm, "lvMyRequestResponses").Items.Count = 1))
        ' The request row turns bold while its answer is unread; it is cleared once the chat has
        ' been opened.
        Assert.True(WaitFor(Function() oMine.Font.Bold))
        Dim oResponse As ListViewItem = Find(Of ListView)(moForm, "lvMyRequestResponses").Items(0)
        SelectRow(oResponse)
        Assert.Equal("35 each", Find(Of TextBox)(moForm, "txtMyRequestsRespTxt").Text)
        ' Opened first from the Chats tab, then from the response, the chat shows the user's own request, and
        ' Back To Request selects it in My Requests.
        Assert.True(WaitFor(Function() Row("lvConversations", oMine.SubItems(1).Text) IsNot Nothing))
        SelectRow(Row("lvConversations", oMine.SubItems(1).Text))
        DoubleClick(Find(Of ListView)(moForm, "lvConversations"))
        Dim oChat As ChatDialogVehicle = Application.OpenForms.OfType(Of ChatDialogVehicle).Single
        ' The first pass only pumps messages after the chat was opened from the Chats tab, and the
        ' second double-clicks the response; both must reuse the one open chat window.
        For Each oOpen As Action In {Sub() Application.DoEvents(), Sub() DoubleClick(oResponse.ListView)}
            oOpen()
            Assert.Same(oChat, Application.OpenForms.OfType(Of ChatDialogVehicle).Single)
            Assert.Equal({"Land Rover", "Defender", (Date.Now.Year + 1).ToString}, {"txtInput1", "txtInput2", "txtInput3"}.Select(Function(n) Find(Of TextBox)(oChat, n).Text))
            BackToRequest(oChat, oMine)
            SelectRow(oResponse)
        Next
        ' Transcript entries sit two panel levels deep, so both levels are flattened and CRLF is
        ' normalised before the texts are compared.
        Assert.Contains("Responding to your request:" & vbLf & "35 each", Find(Of Control)(oChat, "pnlTranscript").Controls.Cast(Of Control).SelectMany(Function(p) p.Controls.Cast(Of Control)).Select(Function(c) c.Text.Replace(vbCrLf, vbLf)))
        Assert.True(Find(Of LinkLabel)(oChat, "lblSrcDealer").Visible)
        Assert.True(WaitFor(Function() Not oMine.Font.Bold))
        Find(Of TextBox)(oChat, "txtNextChatMsg").Text = "Hold 2 sets?"
        Find(Of Button)(oChat, "btnSend").PerformClick()
        ' A sent chat message becomes one peer response named with the conversation ID and a
        ' suffix.
        Dim sSent As String = Directory.GetFiles(PeerFile("responses"), oMine.SubItems(1).Text & "_*").Single
        Assert.Contains("<Txt>Hold 2 sets?</Txt>", File.ReadAllText(sSent))
        ' A copy is stored in inq/chat under the same name with "o" added before .xml.
        Assert.True(File.Exists(Path.Combine(moInstall.Data, "inq", "chat", Path.GetFileNameWithoutExtension(sSent) & "o.xml")))

        ' Its contact page opens from the chat.
        Using oScript As New DialogScript(oChat, Sub(oContact) oContact.Close())
            ' OnLinkClicked is protected, so it is invoked through reflection with no link.
            Find(Of LinkLabel)(oChat, "lblSrcDealer").GetType.GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(Find(Of LinkLabel)(oChat, "lblSrcDealer"), {New LinkLabelLinkClickedEventArgs(Nothing)})
            Assert.StartsWith("Dealer Contact:", oScript.Seen.Single)
        End Using
        oChat.Close()
        Assert.Empty(Application.OpenForms.OfType(Of ChatDialogVehicle))

        ' My Requests lists the newest first, also where the date separator and AM/PM are not the
        ' invariant ones. Each of the two requests is written last in turn.
        ExitTicker(moForm)
        Dim sManReq As String = Path.Combine(moInstall.Data, "outq", "man_req")
        ' The request file is rewritten under two names, and each round makes a different one the
        ' last written.
        Dim oRequest As Byte() = File.ReadAllBytes(Path.Combine(sManReq, sReqID & ".xml"))
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A German culture gives a date separator and time format that differ from the invariant
        ' ones for the listing's ordering.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            For Each sNewest As String In {sReqID & "b", sReqID}
                ' The pause makes each write at least a second later than the one before, so the
                ' newest file is unambiguous.
                Threading.Thread.Sleep(1100)
                File.WriteAllBytes(Path.Combine(sManReq, sNewest & ".xml"), oRequest)
                Using oAgain As New TickerGUIVehicle
                    ' Checked before Show, so the list must already be filled and sorted newest
                    ' first when the window is constructed.
                    Assert.Equal(sNewest, Find(Of ListView)(oAgain, "lvMyRequests").Items(0).Text)
                    oAgain.Show()
                    ExitTicker(oAgain)
                End Using
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            ' The culture is restored and the extra copy removed even when an assert fails.
            File.Delete(Path.Combine(sManReq, sReqID & "b.xml"))
        End Try
    End Sub

    <Fact>
    Public Sub ChatsAreListedUnreadUntilOpenedAndTakeFiles()
        Dim sConv As String = "1700000000005_55c"
        Dim oReq = DropRequest("RecordPartSearch", 2, sConv, "web", "shopper", {"Ford", "Focus"})
        Assert.True(WaitFor(Function() Row("lvRequests", oReq.Item1) IsNot Nothing))
        ' A chat file named <conversation>_00000042, encrypted with the request's key and IV so
        ' the ticker can read it.
        File.WriteAllText(Path.Combine(moInstall.Data, "inq", "chat", sConv & "_00000042.xml"), "<msg><PLvl>pub</PLvl><encryptstr>" & _
                          Encrypt("<Chat><ConvID>" & sConv & "</ConvID><Txt>Are they new?</Txt><FileName /><Responder>shopper</Responder></Chat>", oReq.Item2, oReq.Item3) & "</encryptstr></msg>")
        ' A file name without three parts belongs to no conversation.
        File.WriteAllText(Path.Combine(moInstall.Data, "inq", "chat", "stray.xml"), "<msg />")
        ' The conversation must appear, and in bold while unread.
        Assert.True(WaitFor(Function() Row("lvConversations", sConv) IsNot Nothing AndAlso Row("lvConversations", sConv).Font.Bold))
        ' The stray file must produce no row with an empty conversation ID.
        Assert.Null(Row("lvConversations", ""))
        Assert.True(WaitFor(Function() Find(Of TabControl)(moForm, "tcTickerTabs").TabPages(2).ImageIndex = 1))

        SelectRow(Row("lvConversations", sConv))
        DoubleClick(Find(Of ListView)(moForm, "lvConversations"))
        Dim oChat As ChatDialogVehicle = Application.OpenForms.OfType(Of ChatDialogVehicle).Single
        Assert.True(Find(Of Label)(oChat, "lblSrcInternet").Visible)
        Assert.False(Row("lvConversations", sConv).Font.Bold)
        Assert.Equal(0, Find(Of TabControl)(moForm, "tcTickerTabs").TabPages(2).ImageIndex)
        ' Opening records a marker in tickerviewed named txmn_ plus the chat file name without its
        ' extension.
        Assert.True(File.Exists(Path.Combine(moInstall.Data, "tickerviewed", "txmn_" & sConv & "_00000042")))
        ' On the request already shown, Back To Request keeps its details; from another tab, it selects the request.
        SelectRow(Row("lvRequests", oReq.Item1))
        ' The request is already shown, so Back To Request must leave its details as they are.
        Find(Of Button)(oChat, "btnBackToReq").PerformClick()
        Assert.Equal("Ford", Find(Of TextBox)(moForm, "txtReqInputMake").Text)
        BackToRequest(oChat, Row("lvRequests", oReq.Item1))

        Dim sFile As String = Path.Combine(moInstall.Home, "photo.bin")
        ' Bytes 1, 2, 3 encode to Base64 "AQID", which the message must carry with only the file
        ' name, not its folder.
        File.WriteAllBytes(sFile, {1, 2, 3})
        Find(Of RadioButton)(oChat, "rbFile").Checked = True
        Find(Of TextBox)(oChat, "txtFileName").Text = sFile
        Find(Of Button)(oChat, "btnSend").PerformClick()
        Assert.Contains("<Txt>AQID</Txt><FileName>photo.bin</FileName>", File.ReadAllText(Directory.GetFiles(PeerFile("responses"), sConv & "_*").Single))
        oChat.Close()
    End Sub

    <Fact>
    Public Sub NewRequestsRunTheScriptAndExitEndsTheWindow()
        Dim oDoc As New Xml.XmlDocument, sPublished As String = Path.Combine(moInstall.Data, "Config", "PublishRoutines.config")
        oDoc.Load(sPublished)
        ' Published as the console stores it, upper-cased; the request names it in its own case.
        If oDoc.SelectSingleNode("//Routines/RECORDPARTSEARCH") Is Nothing Then
            ' The routine is added only when missing, so a rerun against the same install does not
            ' add it twice.
            oDoc.DocumentElement("Routines").AppendChild(oDoc.ImportNode(New Xml.XmlDocument With {.InnerXml = "<RECORDPARTSEARCH><InArgs><InArg><Name>Make</Name></InArg></InArgs></RECORDPARTSEARCH>"}.DocumentElement, True))
            ' A ticker's poll may be reading it for an earlier request in the meantime.
            Assert.True(WaitFor(Function()
                                    ' A save that fails with IOException, while a ticker poll
                                    ' holds the file, is retried by WaitFor until it succeeds or
                                    ' time runs out.
                                    Try
                                        oDoc.Save(sPublished)
                                        Return True
                                    Catch ex As IOException
                                        Return False
                                    End Try
                                End Function))
        End If
        DropRequest("RecordPartSearch", 2, "1700000000006_66c", "web", "shopper", {"Saab"})
        ' The script has to receive the input by its published name, so a notify file holds
        ' "Make=Saab;".
        Assert.True(WaitFor(Function() Directory.GetFiles(PeerFile("notify")).Any(Function(f) File.ReadAllText(f).Contains("Make=Saab;"))))

        ExitTicker(moForm)
        ' Exit must dispose the window, not just hide it.
        Assert.True(moForm.IsDisposed)
    End Sub

    ''' <summary>File, Exit: stops the polling and closes the window.</summary>
    Private Shared Sub ExitTicker(ByVal oForm As Form)
        ' Relies on menu order: the first item of the first top-level menu.
        CType(oForm.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(0).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Windows the tests open themselves, such as oAgain, are exited by those tests, so only
        ' moForm is handled here.
        If Not moForm.IsDisposed Then ExitTicker(moForm)
    End Sub
End Class
