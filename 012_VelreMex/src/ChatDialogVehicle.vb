''' <summary>
''' Shows one chat conversation: request details, the stored transcript, and a box for sending new
''' messages. InitForm fills the input boxes and the window title from moRequestStruct, then calls
''' LoadTranscriptFromFiles, which posts each stored transmission to pnlTranscript, records its ID
''' and may take a peer dealer's name and path from a responder or the request source.
''' msSelfIdentifier must be set before that load, because it stops this machine's own entries from
''' being taken for the dealer. Once msPeerDealerShortName is non-empty it decides which source
''' label shows, whether file sending is enabled, which send routine btnSend_Click calls, and
''' whether the contact link opens a dialog.
''' </summary>
Public Class ChatDialogVehicle
#Region " class variables "

    ''' <summary>
    ''' Held WithEvents so the FormClosed handler at the end can dispose the dialog after its modal
    ''' session ends.
    ''' </summary>
    Private WithEvents moDealerContactDialog As DealerContactDialog

    ''' <summary>
    ''' Holds OrgCode and MachineCode joined by "|"; it is compared without regard to case against
    ''' responders and the request source.
    ''' </summary>
    Public msSelfIdentifier As String
    ''' <summary>
    ''' Empty until a peer dealer is found. A non-empty value puts the form in dealer mode for
    ''' labels, file sending, Send and the contact link.
    ''' </summary>
    Public msPeerDealerShortName As String
    ''' <summary>
    ''' Joins the two parts of a "x|y" identifier with "/"; for example "A|B" gives "A/B". It is
    ''' passed to the inter-dealer post.
    ''' </summary>
    Public msPeerDealerPath As String

#End Region
#Region " constructor "

    '------------------------------------------------------------
    '	Constructor
    '	Input:	Nothing
    '------------------------------------------------------------
    Public Sub New()
        InitializeComponent()
        ' These start empty so the Length checks in the handlers work even before InitForm runs.
        msSelfIdentifier = String.Empty
        msPeerDealerShortName = String.Empty
        msPeerDealerPath = String.Empty
        ' Free text is the starting content source; rbFreeText_CheckedChanged applies the matching
        ' layout when the check state changes.
        rbFreeText.Checked = True
    End Sub
#End Region

    '------------------------------------------------------------
    '	Method: InitForm()
    '	Purpose: Performs post-construction initialization
    '	Input: Nothing
    '	Returns: Nothing
    '------------------------------------------------------------
    Protected Friend Overrides Sub InitForm()

        ' Names the current step so the single catch can tell the user where initialization
        ' failed.
        Dim osPrepStage As String = String.Empty
        Dim osErrors As String
        Dim osTitle As String
        Try
            osErrors = String.Empty
            osTitle = String.Empty
            ' Must be set before LoadTranscriptFromFiles, which compares responders and the source
            ' against it.
            msSelfIdentifier = moMsgPeerSecureSettings.OrgCode &
                "|" & moMsgPeerSecureSettings.MachineCode
            osPrepStage = "Populating base attributes"
            ' If ReqTime's year is 2001 or earlier, for example DateTime.MinValue, the receipt box
            ' stays empty.
            If moRequestStruct.ReqTime.Year > 2001 Then txtReceiptTime.Text =
                String.Format("{0:M/d/yyyy h:mm:ss tt}", moRequestStruct.ReqTime)
            ' Each of up to six input arguments fills one box, cut to its first 100 characters; a
            ' 150-character argument shows characters 0 to 99. Arguments past the sixth are
            ' ignored, and a missing argument leaves its box unchanged.
            If moRequestStruct.InputArgList.Count > 0 Then
                If moRequestStruct.InputArgList.Item(0).Length > 100 Then
                    txtInput1.Text = moRequestStruct.InputArgList.Item(0).Substring(0, 100)
                Else
                    txtInput1.Text = moRequestStruct.InputArgList.Item(0)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 1 Then
                If moRequestStruct.InputArgList.Item(1).Length > 100 Then
                    txtInput2.Text = moRequestStruct.InputArgList.Item(1).Substring(0, 100)
                Else
                    txtInput2.Text = moRequestStruct.InputArgList.Item(1)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 2 Then
                If moRequestStruct.InputArgList.Item(2).Length > 100 Then
                    txtInput3.Text = moRequestStruct.InputArgList.Item(2).Substring(0, 100)
                Else
                    txtInput3.Text = moRequestStruct.InputArgList.Item(2)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 3 Then
                If moRequestStruct.InputArgList.Item(3).Length > 100 Then
                    txtInput4.Text = moRequestStruct.InputArgList.Item(3).Substring(0, 100)
                Else
                    txtInput4.Text = moRequestStruct.InputArgList.Item(3)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 4 Then
                If moRequestStruct.InputArgList.Item(4).Length > 100 Then
                    txtInput5.Text = moRequestStruct.InputArgList.Item(4).Substring(0, 100)
                Else
                    txtInput5.Text = moRequestStruct.InputArgList.Item(4)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 5 Then
                If moRequestStruct.InputArgList.Item(5).Length > 100 Then
                    txtInput6.Text = moRequestStruct.InputArgList.Item(5).Substring(0, 100)
                Else
                    txtInput6.Text = moRequestStruct.InputArgList.Item(5)
                End If
            End If

            ' Builds the title from the request time and inputs 3, 2 and 5, trimmed and three
            ' spaces apart. It uses the already cut box text and then caps the whole title at 255
            ' characters. Unlike the receipt box, the time appears here even for early years.
            osTitle = String.Format("{0:M/d/yyyy h:mm:ss tt}", moRequestStruct.ReqTime) &
                "   " &
                txtInput3.Text.Trim &
                "   " &
                txtInput2.Text.Trim &
                "   " &
                txtInput5.Text.Trim
            If osTitle.Length > 255 Then osTitle = osTitle.Substring(0, 255)
            Text = osTitle


            osPrepStage = "Loading previous chat transmissions"
            ' A failed load becomes an exception, so the catch reports it with the loading stage.
            If Not LoadTranscriptFromFiles(osErrors) Then
                Throw New Exception(osErrors)
            End If

            osPrepStage = "Marking conversation read"
            ' Runs after the load has filled moChatTxmnIDList with the IDs of the posted
            ' transmissions.
            moTicker.MarkConversationViewed(moRequestStruct.ConversationID, moChatTxmnIDList)

            ' The dealer identity is known only after the transcript load. In dealer mode the file
            ' option is disabled, so only free text reaches Do_btnSendDealer_Click.
            If msPeerDealerShortName.Length > 0 Then
                lblSrcInternet.Visible = False
                lblSrcDealer.Visible = True
                rbFile.Enabled = False
            Else

                lblSrcInternet.Visible = True
                lblSrcDealer.Visible = False
            End If
        Catch ex As Exception
            ' On any failure the user sees one message and the remaining steps are skipped.
            MessageBox.Show(osPrepStage & "; " & ex.Message)
        End Try

        ' Set even when initialization reported an error.
        mbInitialized = True
    End Sub

    '============================================================
    '	Protected Method: LoadTranscriptFromFiles() 
    '	Purpose: Loads the chat transcript from local file(s)
    '	Input
    '	Returns: True on success; error text in sErrors
    '============================================================
    Protected Friend Overrides Function LoadTranscriptFromFiles(ByRef sErrors As String) As Boolean
        Dim osPrepStage As String = String.Empty
        Dim oChatTxmn As TickerContext.ChatTxmnStruct
        Dim oFullConversation As TickerContext.ConversationStruct
        Dim osStringArr() As String
        Dim osTemp As String
        Dim osChatMsg As String
        Try

            osTemp = String.Empty
            oFullConversation = New TickerContext.ConversationStruct
            osChatMsg = String.Empty
            osPrepStage = "Loading chat transmissions from files"
            ' Fills oFullConversation with the stored transmissions; on failure osTemp carries the
            ' error text.
            If Not Utils.LoadConversationStructFromFiles(msRootDataDirectory,
                moRequestStruct, moChatTxmnIDList, oFullConversation, osTemp) Then
                Throw New Exception(osTemp)
            End If
            For Each oChatTxmn In oFullConversation.ChatTxmnList
                ' Only IDs with exactly three underscore-separated parts are posted, and the third
                ' part is passed as the transmission ID; "C_X_123" posts with "123". Other IDs are
                ' not shown but can still identify the dealer below.
                osStringArr = oChatTxmn.TxmnID.Split("_"c)
                If osStringArr.Length = 3 Then
                    ' A transmission that carries a file name shows "FILE:  " plus the name
                    ' instead of its message text.
                    If oChatTxmn.FileName.Length > 0 Then
                        osChatMsg = "FILE:  " & oChatTxmn.FileName
                    Else
                        osChatMsg = oChatTxmn.MessageText
                    End If
                    osPrepStage = "Posting transmission to form " & osStringArr(2)
                    osTemp = String.Empty
                    PostNextChatToTranscript(pnlTranscript, osChatMsg, oChatTxmn.TxmnTime,
                        osStringArr(2), oChatTxmn.Outbound, osTemp)
                    If osTemp.Length > 0 Then Throw New Exception(osTemp)

                    ' Added only after a successful post, so the list matches what the panel
                    ' shows.
                    moChatTxmnIDList.Add(oChatTxmn.TxmnID)
                End If

                'Check source and destination in order to id dealer
                If moRequestStruct.Destination.ToLower = "dlrnet".ToLower And
                    oChatTxmn.Responder.IndexOf("|") > -1 And
                    Not oChatTxmn.Responder.ToLower = msSelfIdentifier.ToLower And
                    msPeerDealerShortName.Length = 0 Then
                    ' Applies only for a "dlrnet" destination. The first responder that contains
                    ' "|" and is not this machine sets the dealer; responder "P|D" gives short
                    ' name "D" and path "P/D".
                    osStringArr = oChatTxmn.Responder.Split("|"c)
                    If osStringArr.Length > 1 Then
                        msPeerDealerShortName = osStringArr(1)
                        msPeerDealerPath = osStringArr(0) & "/" & osStringArr(1)
                    End If
                End If

            Next

            'Check source and destination in order to id dealer
            If moRequestStruct.Destination.ToLower = "dlrnet".ToLower And
                moRequestStruct.Source.IndexOf("|") > -1 And
                Not moRequestStruct.Source.ToLower = msSelfIdentifier.ToLower And
                msPeerDealerShortName.Length = 0 Then
                ' After the loop, the request source is used the same way, but only if no
                ' responder has already supplied a dealer.
                osStringArr = moRequestStruct.Source.Split("|"c)
                If osStringArr.Length > 1 Then
                    msPeerDealerShortName = osStringArr(1)
                    msPeerDealerPath = osStringArr(0) & "/" & osStringArr(1)
                End If
            End If

            ' On an exception, control falls past the catch and the function returns the default
            ' False, with sErrors set.
            Return True

        Catch ex As Exception
            sErrors = osPrepStage & "; " & ex.Message
        End Try
    End Function


    '------------------------------------------------------------
    '   Private Event: rbFreeText_CheckedChanged()
    '   Purpose: Flips content source panel between dropdown 
    '       to file browse and add free text to chat field for delivery
    '   Input: Nothing
    '------------------------------------------------------------
    Private Sub rbFreeText_CheckedChanged(ByVal sender As System.Object,
         ByVal e As System.EventArgs) Handles rbFreeText.CheckedChanged
        ' Passes this form's controls to the shared helper, which switches between the message and
        ' file-name layouts.
        Do_rbFreeText_CheckedChanged(rbFreeText, lblNextMsgText, txtNextChatMsg,
          lblFileName, txtFileName, btnBrowse)
    End Sub


    '------------------------------------------------------------
    '   Private Event: btnBrowse_Click()
    '   Purpose: Prompts user with open file dialog to select
    '       a file containing text to be sent to the chat acct 
    '   Input: Nothing
    '------------------------------------------------------------
    Private Sub btnBrowse_Click(ByVal sender As System.Object,
     ByVal e As System.EventArgs) Handles btnBrowse.Click
        Do_btnBrowse_Click(txtFileName)
    End Sub

    Private Sub btnBackToReq_Click(ByVal sender As System.Object,
     ByVal e As System.EventArgs) Handles btnBackToReq.Click
        Do_btnBackToReq_Click()
    End Sub
    '------------------------------------------------------------
    '   Private Event: btnSend_Click()
    '   Purpose: Sends user selectedchat file or free 
    '	text to chat recipient 
    '       
    '   Input: Nothing
    '------------------------------------------------------------

    Private Sub btnSend_Click(ByVal sender As System.Object,
     ByVal e As System.EventArgs) Handles btnSend.Click
        If msPeerDealerShortName.Length > 0 Then
            ' Dealer conversations go to the inter-dealer sender; all others use Do_btnSend_Click.
            Do_btnSendDealer_Click(pnlTranscript, rbFreeText, txtNextChatMsg, txtFileName, rbFile)
        Else
            Do_btnSend_Click(pnlTranscript, rbFreeText, txtNextChatMsg, txtFileName, rbFile)
        End If
    End Sub

    Private Sub ChatDialog_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Do_ChatDialog_FormClosed()
    End Sub
    '============================================================
    '	Protected Method: Do_btnSendDealer_Click()
    '	Purpose: Selects and sends text message or file associated 
    '	with a dealer chat 
    '	Input	rbFreeText as radiobutton
    '	Input	txtNextChatMsg as textbox
    '	Returns Nothing
    '============================================================
    Protected Sub Do_btnSendDealer_Click(
        ByRef pnlTranscript As TableLayoutPanel,
        ByRef rbFreeText As RadioButton,
        ByRef txtNextChatMsg As TextBox,
        ByRef txtFileName As TextBox,
        ByRef rbFile As RadioButton)

        Dim osChatMsg As String = String.Empty
        ' The input box is cleared at once. An empty or whitespace-only message sends nothing.
        osChatMsg = txtNextChatMsg.Text.Trim
        txtNextChatMsg.Text = String.Empty

        If osChatMsg.Length > 0 Then
            Dim osPrepStage As String = String.Empty
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim osErrors As String = String.Empty
                ' The new ID comes from Utils.MillDiffEightDigits. The message is shown locally
                ' first, then recorded as ConversationID & "_" & ID.
                Dim osTrnmsnID As String = Convert.ToString(Utils.MillDiffEightDigits())
                osPrepStage = "Updating window with submitted chat message"
                osErrors = String.Empty
                PostNextChatToTranscript(pnlTranscript, osChatMsg,
                        Now, osTrnmsnID, True, osErrors)
                If osErrors.Length > 0 Then Throw New Exception(osErrors)
                moChatTxmnIDList.Add(moRequestStruct.ConversationID & "_" & osTrnmsnID)
                osPrepStage = "Posting chat to network"
                If Not Utils.PostInterDealerChat(osChatMsg, moRequestStruct, osTrnmsnID, msPeerDealerPath,
                    msRootDataDirectory, moMsgPeerSettings, moMsgPeerSecureSettings, moProxy, osErrors) Then
                    ' If the network post fails, the entry already shown is marked unsent before
                    ' the error is reported; its ID stays in moChatTxmnIDList.
                    MarkChatUnSent(pnlTranscript, osTrnmsnID)
                    Throw New Exception(osErrors)
                End If
            Catch ex As Exception
                MessageBox.Show(osPrepStage & "; " & ex.Message)
            Finally
                ' Restores the cursor whether the send succeeded or failed.
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub lblSrcDealer_LinkClicked(ByVal sender As System.Object,
         ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblSrcDealer.LinkClicked
        ' The contact dialog opens only once a peer dealer is known, using the ticker's base
        ' contact URL and the dealer's short name.
        If msPeerDealerShortName.Length > 0 Then
            moDealerContactDialog = New DealerContactDialog(moTicker.msBaseContactInfoURL, msPeerDealerShortName)
            moDealerContactDialog.ShowDialog()
        Else
            MessageBox.Show("Dealer contact information is unavailable")
        End If
    End Sub

    Private Sub moDealerContactDialog_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles moDealerContactDialog.FormClosed
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        moDealerContactDialog.Dispose()
    End Sub

End Class
