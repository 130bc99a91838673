' Shows the chat conversation attached to one ticker request and sends new outbound messages or
' files for it. After the constructor resolves the root and data directories, the owner sets the
' request, ticker, peer settings and proxy properties and then calls InitForm. InitForm fills the
' header fields from the request and replays stored transmissions through LoadTranscriptFromFiles.
' Every transmission, whether loaded or newly sent, is drawn by PostNextChatToTranscript as one
' panel in a new row of pnlTranscript. The transmission suffix ties each send to its date label
' "Label" & suffix, which lets MarkChatUnSent flag a failed send.
Imports LanviTra
Imports LanviTra.Common
Imports LanviTra.CTSOAP
Imports System.IO
Imports System.Windows.Forms

Public Class ChatDialog

    ''' <summary>
    ''' Input arguments longer than this are cut for display only. A 250-character argument shows
    ''' its characters 0 to 99, and the request struct keeps the full value.
    ''' </summary>
    Const MAXINPUTDISPLAYLEN As Integer = 100
    ''' <summary>
    ''' Added both to the message panel height and to the text box top. At zero, the text box starts
    ''' right under the date label.
    ''' </summary>
    Const CHATDATETOTEXTSPACING As Integer = 0
    Const CHATMSGTOMSGSPACING As Integer = 5

    ' Members
    Private moRequestStruct As TickerContext.RequestStruct
    ''' <summary>
    ''' Owning ticker window. It must be set before the Back button is used or the form closes,
    ''' because both handlers call into it.
    ''' </summary>
    Private moTicker As TickerGUI
    Private moMsgPeerSettings As LanviTra.Common.MsgPeerSettingsStruct
    Private moMsgPeerSecureSettings As LanviTra.Common.MsgPeerSecureSettingsStruct

    Private msRootDirectory As String
    ''' <summary>
    ''' Built with a separator always appended. Loaded and sent transmissions are stored and read
    ''' relative to this directory.
    ''' </summary>
    Private msRootDataDirectory As String
    ''' <summary>
    ''' Holds the IDs of transmissions already shown. Loaded ones are stored by their full TxmnID,
    ''' and sent ones as ConversationID &amp; "_" &amp; suffix. The list is also handed to
    ''' Utils.LoadConversationStructFromFiles.
    ''' </summary>
    Private moChatTxmnIDList As List(Of String)
    ''' <summary>
    ''' Set at the end of InitForm even when loading the transcript failed.
    ''' </summary>
    Friend mbInitialized As Boolean
    ''' <summary>
    ''' Number of message panels added so far. It also serves as the row index for the next panel in
    ''' pnlTranscript.
    ''' </summary>
    Private miTranscriptPanelCount As Integer

    Private moProxy As Net.WebProxy


#Region " Properties "

    ' Namespace Properties
    Friend Property ParentRequestStruct() As TickerContext.RequestStruct
        Get
            Return moRequestStruct
        End Get
        Set(ByVal value As TickerContext.RequestStruct)
            moRequestStruct = value
        End Set
    End Property
    Friend Property ParentTickerGUI() As TickerGUI
        Get
            Return moTicker
        End Get
        Set(ByVal value As TickerGUI)
            moTicker = value
        End Set
    End Property
    Friend Property MsgPeerSettings() As MsgPeerSettingsStruct
        Get
            Return moMsgPeerSettings
        End Get
        Set(ByVal value As MsgPeerSettingsStruct)
            moMsgPeerSettings = value
        End Set
    End Property
    Friend Property MsgPeerSecureSettings() As MsgPeerSecureSettingsStruct
        Get
            Return moMsgPeerSecureSettings
        End Get
        Set(ByVal value As MsgPeerSecureSettingsStruct)
            moMsgPeerSecureSettings = value
        End Set
    End Property
    Friend Property WebRequestProxy() As Net.WebProxy
        Get
            Return moProxy
        End Get
        Set(ByVal value As Net.WebProxy)
            moProxy = value
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Set up other members
        moChatTxmnIDList = New List(Of String)

        ' Locals
        Dim sProcName As String = String.Empty

        ' This is to avoid back-propagation of a general checked event on form load
        rbFreeText.Checked = True

        ' Get root directory
        sProcName = "Getting CTSIPC_HOME directory"
        Try
            Dim sErrorDescription As String = String.Empty
            msRootDirectory = GetCTSIPCHome(sErrorDescription)
            If msRootDirectory.Length = 0 Then Throw New Exception(sErrorDescription)
            ' Normalizes the path to end with a separator, e.g. "C:\home" becomes "C:\home\".
            If Not msRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then
                msRootDirectory &= Path.DirectorySeparatorChar
            End If

            ' The separator is appended unconditionally, and any error text returned here is not
            ' checked.
            msRootDataDirectory = Common.GetRootDataDirectory(sErrorDescription) & Path.DirectorySeparatorChar
        Catch ex As Exception
            MessageBox.Show(sProcName & "; " & ex.Message)
        End Try


    End Sub

#End Region

#Region " Initialization "

    ''' <summary>
    ''' Must run after ParentRequestStruct and the settings properties are set, since every step
    ''' reads moRequestStruct.
    ''' </summary>
    Friend Sub InitForm()

        ' Locals
        Dim sProcName As String = String.Empty

        ' Init base attributes from original request
        Try

            Dim sErrors As String = String.Empty

            sProcName = "Populating base attributes"
            ' Caption is the request time, privacy, source and routine, separated by three spaces.
            Me.Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", moRequestStruct.ReqTime) & "   " & _
                moRequestStruct.Privacy & "   " & _
                moRequestStruct.Source & "   " & _
                moRequestStruct.Routine
            ' Skips unset request times, such as the default DateTime in year 1, so the receipt
            ' field stays blank.
            If moRequestStruct.ReqTime.Year > 2001 Then
                txtReceiptTime.Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", moRequestStruct.ReqTime)
            End If
            txtUser.Text = moRequestStruct.User
            txtSource.Text = moRequestStruct.Source
            txtRoutine.Text = moRequestStruct.Routine
            ' Argument indexes 0 to 3 map to txtInput1 to txtInput4. Any arguments beyond the
            ' fourth are not displayed.
            If moRequestStruct.InputArgList.Count > 0 Then
                If moRequestStruct.InputArgList(0).Length > MAXINPUTDISPLAYLEN Then
                    txtInput1.Text = moRequestStruct.InputArgList(0).Substring(0, MAXINPUTDISPLAYLEN)
                Else
                    txtInput1.Text = moRequestStruct.InputArgList(0)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 1 Then
                If moRequestStruct.InputArgList(1).Length > MAXINPUTDISPLAYLEN Then
                    txtInput2.Text = moRequestStruct.InputArgList(1).Substring(0, MAXINPUTDISPLAYLEN)
                Else
                    txtInput2.Text = moRequestStruct.InputArgList(1)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 2 Then
                If moRequestStruct.InputArgList(2).Length > MAXINPUTDISPLAYLEN Then
                    txtInput3.Text = moRequestStruct.InputArgList(2).Substring(0, MAXINPUTDISPLAYLEN)
                Else
                    txtInput3.Text = moRequestStruct.InputArgList(2)
                End If
            End If
            If moRequestStruct.InputArgList.Count > 3 Then
                If moRequestStruct.InputArgList(3).Length > MAXINPUTDISPLAYLEN Then
                    txtInput4.Text = moRequestStruct.InputArgList(3).Substring(0, MAXINPUTDISPLAYLEN)
                Else
                    txtInput4.Text = moRequestStruct.InputArgList(3)
                End If
            End If

            ' ChatTxmns
            sProcName = "Loading previous chat transmissions"
            ' A loading failure is reported, but the form stays usable with whatever panels were
            ' already posted.
            If Not LoadTranscriptFromFiles(sErrors) Then Throw New Exception(sErrors)

        Catch ex As Exception
            MessageBox.Show(sProcName & "; " & ex.Message)
        End Try

        mbInitialized = True

    End Sub
    ''' <summary>
    ''' Returns True only if every qualifying transmission was posted. Otherwise it returns the
    ''' default False and sets sErrors to the failing step and message.
    ''' </summary>
    Friend Function LoadTranscriptFromFiles(ByRef sErrors As String) As Boolean

        ' Locals
        Dim sProcName As String = String.Empty
        Dim oChatTxmn As TickerContext.ChatTxmnStruct

        Try

            Dim sTxmnControlIDs() As String
            Dim sTxmnErrors As String = String.Empty
            Dim oConversation As TickerContext.ConversationStruct = Nothing
            Dim sChatMsgText As String = String.Empty

            sProcName = "Loading chat transmissions from files"
            If Not Utils.LoadConversationStructFromFiles(msRootDataDirectory, moRequestStruct, _
                                                         moChatTxmnIDList, oConversation, sTxmnErrors) Then
                Throw New Exception(sTxmnErrors)
            End If
            For Each oChatTxmn In oConversation.ChatTxmnList
                ' Only IDs that split into exactly three underscore-separated parts are displayed
                ' and recorded. The third part becomes the suffix, so "A_B_123" posts with suffix
                ' "123". Other IDs are silently skipped.
                sTxmnControlIDs = oChatTxmn.TxmnID.Split("_"c)
                If sTxmnControlIDs.Length = 3 Then
                    ' File transmissions show "FILE:  " plus the file name instead of their
                    ' content.
                    If oChatTxmn.FileName.Length > 0 Then
                        sChatMsgText = "FILE:  " & oChatTxmn.FileName
                    Else
                        sChatMsgText = oChatTxmn.MessageText
                    End If
                    sProcName = "Posting transmission to form " & sTxmnControlIDs(2)
                    sTxmnErrors = String.Empty
                    PostNextChatToTranscript(sChatMsgText, _
                                             oChatTxmn.TxmnTime, _
                                             sTxmnControlIDs(2), _
                                             oChatTxmn.Outbound, sTxmnErrors)
                    ' The first posting error stops the loop. Panels already posted remain on the
                    ' form.
                    If sTxmnErrors.Length > 0 Then Throw New Exception(sTxmnErrors)
                    moChatTxmnIDList.Add(oChatTxmn.TxmnID)
                End If
            Next

            ' Success
            LoadTranscriptFromFiles = True

        Catch ex As Exception
            sErrors = sProcName & "; " & ex.Message
        End Try


    End Function

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Switches the input area between the free-text box and the file name box with its Browse
    ''' button.
    ''' </summary>
    Private Sub rbFreeText_CheckedChanged(sender As Object, e As EventArgs) Handles rbFreeText.CheckedChanged

        If rbFreeText.Checked = True Then
            lblNextMsgText.Visible = True
            txtNextChatMsg.Visible = True
            lblFileName.Visible = False
            txtFileName.Visible = False
            btnBrowse.Visible = False
        Else
            lblNextMsgText.Visible = False
            txtNextChatMsg.Visible = False
            lblFileName.Visible = True
            txtFileName.Visible = True
            btnBrowse.Visible = True
        End If

    End Sub

    Private Sub btnBackToReq_Click(sender As Object, e As EventArgs) Handles btnBackToReq.Click

        moTicker.ReSelectReqFromChatDlg(moRequestStruct.ReqID)

    End Sub

    ''' <summary>
    ''' The chosen path is only copied into txtFileName. Validation happens at send time, and any
    ''' exception here is ignored.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Try
            Dim dlgOF As New OpenFileDialog
            If dlgOF.ShowDialog = DialogResult.OK Then
                txtFileName.Text = dlgOF.FileName
            End If
            dlgOF.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds sChatMsg either from trimmed text or from the Base64 content of the chosen file. If
    ''' it ends up empty (blank text, no file, missing file or oversized file), nothing is posted or
    ''' sent.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click

        ' Locals
        Dim sChatMsg As String = String.Empty
        Dim sFileName As String = String.Empty
        Dim sChatMsgText As String = String.Empty
        Dim iDirSepPos As Integer


        sFileName = String.Empty
        sChatMsgText = String.Empty


        If rbFreeText.Checked Then
            sChatMsg = txtNextChatMsg.Text.Trim
            ' The input is cleared before sending, so the typed text is not kept if the send
            ' fails.
            txtNextChatMsg.Text = String.Empty

        Else
            ' Verify a file was specified
            If txtFileName.Text.Trim.Length > 0 Then

                ' Verify the specified file exists
                If File.Exists(txtFileName.Text.Trim) Then

                    ' Verify file size is less than maximum
                    Dim oFileInfo As New FileInfo(txtFileName.Text.Trim)
                    ' Checks the raw file size in bytes. The Base64 text actually sent is about
                    ' four thirds of that size.
                    If oFileInfo.Length > 12000000 Then
                        MessageBox.Show("Specified file is too large to transmit")

                    Else
                        ' All ducks are in a row.  Load the file data into sChatMsg
                        sFileName = txtFileName.Text.Trim
                        ' Strips the directory part. For "C:\d\a.txt", LastIndexOf gives 4, then
                        ' 5, leaving "a.txt". With no separator, -1 becomes 0 and the whole name
                        ' is kept.
                        iDirSepPos = sFileName.LastIndexOf(Path.DirectorySeparatorChar)
                        iDirSepPos += 1
                        sFileName = sFileName.Substring(iDirSepPos, sFileName.Length - iDirSepPos)
                        sChatMsgText = "FILE:  " & sFileName
                        ' Reads the entire file into memory before encoding it.
                        sChatMsg = Convert.ToBase64String(File.ReadAllBytes(txtFileName.Text.Trim))
                        txtFileName.Text = String.Empty
                    End If

                Else
                    MessageBox.Show("Unable to locate specified file")
                End If

            End If

        End If

        ' Post chat msg in recent transmission window and process file transfer
        If sChatMsg.Length > 0 Then

            ' Locals
            Dim sProcName As String = String.Empty

            Me.Cursor = Windows.Forms.Cursors.WaitCursor

            Try
                Dim sErrors As String = String.Empty
                ' The suffix identifies this transmission in three places: the date label name,
                ' the ID list entry and the network post.
                Dim sTxmnSuffix As String = Convert.ToString(Utils.MillDiffEightDigits())

                sProcName = "Updating window with submitted chat message"
                sErrors = String.Empty
                ' File sends show "FILE:  name" in the transcript rather than the Base64 payload.
                If rbFile.Checked Then
                    PostNextChatToTranscript(sChatMsgText, Now(), sTxmnSuffix, True, sErrors)
                Else
                    PostNextChatToTranscript(sChatMsg, Now(), sTxmnSuffix, True, sErrors)
                End If
                If sErrors.Length > 0 Then Throw New Exception(sErrors)
                ' Recorded before the network post, so a failed send still stays in the list and
                ' on screen.
                moChatTxmnIDList.Add(moRequestStruct.ConversationID & "_" & sTxmnSuffix)

                sProcName = "Posting chat to network"
                If Not Utils.PostNextOutboundChat(sChatMsg, sFileName, moRequestStruct, _
                                            sTxmnSuffix, msRootDataDirectory, moMsgPeerSettings, _
                                            moMsgPeerSecureSettings, moProxy, sErrors) Then
                    ' Leaves the transcript panel in place and appends a not-sent note to its date
                    ' label.
                    MarkChatUnSent(sTxmnSuffix)
                    Throw New Exception(sErrors)
                End If

            Catch ex As Exception
                MessageBox.Show(sProcName & "; " & ex.Message)

            Finally
                ' Restores the cursor whether the send succeeded or failed.
                Me.Cursor = Windows.Forms.Cursors.Default
            End Try


        End If

    End Sub
    ''' <summary>
    ''' Matches PostNextChatToTranscript's signature so the call can be marshalled to the UI thread.
    ''' </summary>
    Delegate Sub PostNextChatToTranscriptCallback(ByVal sMsgText As String, _
                                                  ByVal dTxmnTime As DateTime, _
                                                  ByVal sTxmnSuffix As String, _
                                                  ByVal bOutbound As Boolean, _
                                                  ByRef sErrors As String)
    ''' <summary>
    ''' Creates a 565-pixel-wide panel holding a date label and a read-only multiline text box, then
    ''' adds it as a new row of pnlTranscript and scrolls to it. Errors are returned through sErrors
    ''' instead of being thrown.
    ''' </summary>
    Private Sub PostNextChatToTranscript(ByVal sMsgText As String, ByVal dTxmnTime As DateTime, ByVal sTxmnSuffix As String, ByVal bOutbound As Boolean, ByRef sErrors As String)

        ' Locals
        Dim sProcName As String = String.Empty

        Try
            ' When called off the UI thread, it re-invokes itself on the form's thread with the
            ' same arguments.
            If Me.pnlTranscript.InvokeRequired Then
                Dim d As New PostNextChatToTranscriptCallback(AddressOf PostNextChatToTranscript)
                Me.Invoke(d, New Object() {sMsgText, dTxmnTime, sTxmnSuffix, bOutbound, sErrors})
            Else

                ' Locals
                Dim iEntireMsgHt As Integer
                Dim iChatDatePos As Integer
                Dim iChatDateHt As Integer
                Dim iSpacingHt As Integer
                Dim iChatTextHt As Integer
                Dim iBottomSpacingHt As Integer
                Dim iChatMsgPos As Integer
                Dim iChatMsgWidth As Integer
                Dim oBGColor As System.Drawing.Color
                Dim ChatDateLbl As Label
                Dim ChatPCP As Panel
                Dim ChatMsgTxtBox As TextBox
                Dim iPanelRowCount As Integer
                Dim oRowStyle As RowStyle

                ' Init logic
                sProcName = "Declaring varaibales"
                ChatPCP = New Panel
                ChatDateLbl = New Label
                ChatMsgTxtBox = New TextBox
                iPanelRowCount = Me.pnlTranscript.RowCount

                ' Deriving control heights
                iChatDateHt = 14
                iChatTextHt = 45
                iSpacingHt = 1
                iBottomSpacingHt = 1
                ' 1 + 14 + 0 + 45 + 1 = 61, so each message panel is 565 by 61 pixels.
                iEntireMsgHt = iSpacingHt + iChatDateHt + CHATDATETOTEXTSPACING + iChatTextHt + iBottomSpacingHt
                ChatPCP.Size = New Size(565, iEntireMsgHt)

                ' Deriving control positions and other settings
                If bOutbound Then
                    ' Outbound messages start at floor(565 × 0.25) = 141 and inbound ones at
                    ' floor(565 × 0.1) = 56. With a width of 367, outbound ends at 508 and inbound
                    ' at 423, both inside the panel.
                    iChatMsgPos = Math.Floor(ChatPCP.Width * 0.25)
                    oBGColor = Color.LightSteelBlue
                Else
                    iChatMsgPos = Math.Floor(ChatPCP.Width * 0.1)
                    oBGColor = Color.AntiqueWhite
                End If

                ' Assigning control properties
                sProcName = "Creating form controls"
                ' MarkChatUnSent finds this label by its suffix-based name. The text box is named
                ' from the row count instead.
                ChatDateLbl.Name = "Label" & sTxmnSuffix
                ChatDateLbl.Height = iChatDateHt
                ' floor(565 × 0.65) = 367 pixels, the same width as the message box below.
                ChatDateLbl.Width = Math.Floor(ChatPCP.Width * 0.65)
                ChatDateLbl.Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", dTxmnTime)
                ChatDateLbl.Margin = New Padding(0)
                iPanelRowCount += 1
                ChatMsgTxtBox.Name = "TextBox" & iPanelRowCount
                ChatMsgTxtBox.Width = Math.Floor(ChatPCP.Width * 0.65)
                ChatMsgTxtBox.Multiline = True
                ChatMsgTxtBox.ScrollBars = ScrollBars.Both
                ChatMsgTxtBox.ReadOnly = True
                ChatMsgTxtBox.Height = iChatTextHt
                ChatMsgTxtBox.BackColor = oBGColor
                ChatMsgTxtBox.Text = sMsgText
                ChatMsgTxtBox.Margin = New Padding(0)

                ' Deriving actual form control locations
                sProcName = "Deriving form control locations"
                ' The label spans y = 1 to 15, so the text box is placed at 1 + 14 + 0 = 15,
                ' directly beneath it.
                iChatDatePos = Convert.ToInt32(Math.Floor(ChatDateLbl.Height * 1))
                ChatDateLbl.Location = New Point(iChatMsgPos, iSpacingHt)
                ChatMsgTxtBox.Location = New Point(iChatMsgPos, (1 + iChatDatePos + CHATDATETOTEXTSPACING))

                ' Adding form controls
                sProcName = "Adding controls to form"
                ChatPCP.Controls.Add(ChatDateLbl)
                ChatPCP.Controls.Add(ChatMsgTxtBox)
                ChatMsgTxtBox.BringToFront()
                ' The first panel uses the table's existing row style. Each later panel adds an
                ' AutoSize row before being placed.
                If miTranscriptPanelCount > 0 Then
                    oRowStyle = New RowStyle(SizeType.AutoSize)
                    Me.pnlTranscript.RowStyles.Add(oRowStyle)
                End If
                ' Placed in column 1 at row miTranscriptPanelCount. The count is then advanced for
                ' the next message.
                Me.pnlTranscript.Controls.Add(ChatPCP, 1, miTranscriptPanelCount)
                miTranscriptPanelCount += 1

                ' Lets pending window messages run before scrolling the new text box into view.
                Application.DoEvents()
                Me.pnlTranscript.ScrollControlIntoView(ChatMsgTxtBox)
                Me.pnlTranscript.PerformLayout()
            End If
        Catch ex As Exception
            sErrors = sProcName & "; " & ex.Message
        End Try


    End Sub

    ''' <summary>
    ''' Searches each transcript panel's child controls for the date label named "Label" &amp;
    ''' suffix and appends a not-sent note to its text. Errors are ignored.
    ''' </summary>
    Private Sub MarkChatUnSent(ByVal sTxmnSuffix As String)

        Try
            For Each tlpChat As Control In Me.pnlTranscript.Controls
                For Each Control As Control In tlpChat.Controls
                    If Control.Name.Equals("Label" & sTxmnSuffix) Then
                        Control.Text = Control.Text & "  (Message not sent)"
                    End If
                Next
            Next

        Catch ex As Exception

        End Try

    End Sub

#End Region

   
    ''' <summary>
    ''' Lets the ticker open a fresh chat dialog for this conversation later.
    ''' </summary>
    Private Sub ChatDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Remove from hashtable so that a new chat dialog form can be created
        moTicker.RemoveChatDialogFromHT(moRequestStruct.ConversationID)

    End Sub
End Class
