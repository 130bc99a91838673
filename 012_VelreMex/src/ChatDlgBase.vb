' Provides the shared behaviour of the chat dialog forms, whose own controls are passed into the
' protected Do_ helpers. The constructor resolves the root and data directories used later for
' sending. Sending reads either typed text or a whole file as Base64, shows the message in the
' transcript panel, records its transmission ID, and then posts it through
' Utils.PostNextOutboundChat; if that post fails, the already shown entry is marked as not sent.
' PostNextChatToTranscript can be called from any thread because it marshals itself onto the
' form's thread, and each call adds one timestamp-and-text panel as the next row of the transcript
' table.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.IO
Imports LanviTra
Public Class ChatDlgBase
    Inherits System.Windows.Forms.Form

    Protected Const MAXINPUTDISPLAYLEN As Integer = 100
    ''' <summary>
    ''' Vertical gap between the timestamp label and the message box inside a turn panel; at zero
    ''' the text box starts directly under the label.
    ''' </summary>
    Protected Const CHATDATETOTEXTSPACING As Integer = 0
    Protected Const CHATMSGTOMSGSPACING As Integer = 5
    ''' <summary>
    ''' Supplies ReqID for returning to the request, and ConversationID for transmission IDs and for
    ''' deregistering the dialog on close.
    ''' </summary>
    Friend moRequestStruct As TickerContext.RequestStruct
    Protected moTicker As TickerBase
    Protected moMsgPeerSettings As Common.MsgPeerSettingsStruct
    Protected moMsgPeerSecureSettings As Common.MsgPeerSecureSettingsStruct
    Protected msRootDirectory As String
    Protected msRootDataDirectory As String
    ''' <summary>
    ''' Gets one ConversationID_PeerMsgID entry per send; the entry is added before the network
    ''' post, so failed sends stay listed too.
    ''' </summary>
    Protected moChatTxmnIDList As List(Of String)
    Friend mbInitialized As Boolean
    ''' <summary>
    ''' Row index for the next turn panel in the transcript table; it also decides whether a new row
    ''' style must be added first.
    ''' </summary>
    Protected miTranscriptPanelCount As Integer
    Protected moProxy As System.Net.WebProxy

    Friend Property ParentRequestStruct() As TickerContext.RequestStruct
        Set(ByVal value As TickerContext.RequestStruct)
            moRequestStruct = value
        End Set
        Get
            Return moRequestStruct
        End Get
    End Property

    Friend Property ParentTickerGUI() As TickerBase
        Get
            Return moTicker
        End Get
        Set(ByVal value As TickerBase)
            moTicker = value
        End Set
    End Property

    Friend Property MsgPeerSettings() As Common.MsgPeerSettingsStruct
        Get
            Return moMsgPeerSettings
        End Get
        Set(ByVal value As Common.MsgPeerSettingsStruct)
            moMsgPeerSettings = value
        End Set
    End Property

    Friend Property MsgPeerSecureSettings() As Common.MsgPeerSecureSettingsStruct
        Get
            Return moMsgPeerSecureSettings
        End Get
        Set(ByVal value As Common.MsgPeerSecureSettingsStruct)
            moMsgPeerSecureSettings = value
        End Set
    End Property

    Friend Property WebRequestProxy() As System.Net.WebProxy
        Get
            Return moProxy
        End Get
        Set(ByVal value As System.Net.WebProxy)
            moProxy = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        moChatTxmnIDList = New List(Of String)

        Dim sProcessStep As String
        sProcessStep = String.Empty

        sProcessStep = "Getting CTSIPC_HOME directory"
        Try
            Dim sHome As String
            sHome = String.Empty
            ' An empty result counts as failure, and the text left in sHome becomes the error
            ' message.
            msRootDirectory = Common.GetCTSIPCHome(sHome)
            If msRootDirectory.Length = 0 Then
                Throw New Exception(sHome)
            End If
            ' Ensures a trailing separator so later paths can be built by concatenation, e.g.
            ' "C:\cts" becomes "C:\cts\".
            If Not msRootDirectory.EndsWith(CStr(Path.DirectorySeparatorChar)) Then
                msRootDirectory = msRootDirectory & Path.DirectorySeparatorChar
            End If

            ' Unlike the root directory, the separator is appended here without checking for one
            ' already present.
            msRootDataDirectory = Common.GetRootDataDirectory(sHome) & Path.DirectorySeparatorChar

        Catch ex As Exception
            ' Failures are reported but not rethrown, so the form still opens with the directory
            ' fields possibly unset.
            MessageBox.Show(sProcessStep & "; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Overridable hook; the base implementation does nothing.
    ''' </summary>
    Protected Friend Overridable Sub InitForm()

    End Sub

    ''' <summary>
    ''' Overridable hook; the base version loads nothing and reports success.
    ''' </summary>
    Protected Friend Overridable Function LoadTranscriptFromFiles(ByRef sErrors As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Switches the input area between the free-text box and the file name box with its Browse
    ''' button, so exactly one input mode is visible.
    ''' </summary>
    Protected Sub Do_rbFreeText_CheckedChanged(ByRef rbFreeText As RadioButton, ByRef lblNextMsgText As Label, ByRef txtNextChatMsg As TextBox, _
                                                         ByRef lblFileName As Label, ByRef txtFileName As TextBox, ByRef btnBrowse As Button)
        If rbFreeText.Checked Then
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

    Protected Sub Do_btnBackToReq_Click()
        ' Hands the request ID back to the ticker window so it can reselect that request.
        moTicker.ReSelectReqFromChatDlg(moRequestStruct.ReqID)
    End Sub

    Protected Sub Do_btnBrowse_Click(ByRef txtFileName As TextBox)
        Try
            Dim ofd As New System.Windows.Forms.OpenFileDialog

            ' Cancelling the dialog leaves the existing file name unchanged; any exception is
            ' swallowed.
            If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtFileName.Text = ofd.FileName
            End If
            ofd.Dispose()
        Catch ex As Exception

        End Try
    End Sub


    Protected Sub Do_btnSend_Click(ByRef pnlTranscript As System.Windows.Forms.TableLayoutPanel, _
                                   ByRef rbFreeText As RadioButton, ByRef txtNextChatMsg As TextBox, _
                                   ByRef txtFileName As TextBox, ByRef rbFile As RadioButton)
        Dim sFullMessage As String = String.Empty
        Dim sTransmitBaseName As String = String.Empty
        Dim sTransciptText As String = String.Empty
        Dim iSeperatorLoc As Integer
        'Read text from Next Chat Text Box
        If rbFreeText.Checked Then
            ' The input box is cleared at once, before the send succeeds or fails.
            sFullMessage = txtNextChatMsg.Text.Trim
            txtNextChatMsg.Text = String.Empty
        Else
            'Read bytes from the file pointer in textbox
            If txtFileName.Text.Trim.Length > 0 Then
                If File.Exists(txtFileName.Text.Trim) Then
                    Dim fileinfo As New System.IO.FileInfo(txtFileName.Text.Trim)
                    ' Files over 12,000,000 bytes are refused; Base64 grows the payload by about
                    ' 4/3, so the largest accepted file becomes about 16,000,000 characters.
                    If fileinfo.Length > 12000000 Then
                        MessageBox.Show("Specified file is too large to transmit")
                    Else
                        sTransmitBaseName = txtFileName.Text.Trim
                        ' Extracts the bare file name, e.g. "C:\docs\a.txt": last separator at 7,
                        ' start at 8, length 13-8=5, giving "a.txt"; with no separator -1+1=0
                        ' keeps the whole string.
                        iSeperatorLoc = sTransmitBaseName.LastIndexOf(Path.DirectorySeparatorChar)
                        iSeperatorLoc = iSeperatorLoc + 1
                        sTransmitBaseName = sTransmitBaseName.Substring(iSeperatorLoc, sTransmitBaseName.Length - iSeperatorLoc)
                        ' The transcript shows this label instead of the Base64 payload.
                        sTransciptText = "FILE:  " & sTransmitBaseName
                        sFullMessage = Convert.ToBase64String(File.ReadAllBytes(txtFileName.Text.Trim))
                        txtFileName.Text = String.Empty
                    End If
                Else
                    MessageBox.Show("Unable to locate specified file")
                End If
            End If
        End If

        ' Nothing is sent when the typed text is blank, or when no file was read because the name
        ' was blank, the file was missing or it was too large.
        If sFullMessage.Length > 0 Then
            Dim sProcessStep As String = String.Empty
            Me.Cursor = Cursors.WaitCursor

            Try
                Dim sErrors As String = String.Empty
                ' This ID becomes the label-name suffix that MarkChatUnSent later searches for,
                ' and part of the transmission ID.
                Dim sPeerMsgID As String = Convert.ToString(Utils.MillDiffEightDigits)

                sProcessStep = "Updating window with submitted chat message"
                sErrors = String.Empty
                If rbFile.Checked Then  'Update the GUI with the newly submitted file
                    ' The message is shown before the network post, so a failed post can only
                    ' annotate an entry that is already visible.
                    PostNextChatToTranscript(pnlTranscript, sTransciptText, Now, sPeerMsgID, True, sErrors)
                Else 'Show Chat while tx (If we are transmitting the sFullMessage string is a base 64 Ecoded String
                    PostNextChatToTranscript(pnlTranscript, sFullMessage, Now, sPeerMsgID, True, sErrors)
                End If

                If sErrors.Length > 0 Then
                    Throw New Exception(sErrors)
                End If

                moChatTxmnIDList.Add(moRequestStruct.ConversationID & "_" & sPeerMsgID)

                sProcessStep = "Posting chat to network"
                ' The original file name travels with the payload; for free text it stays empty.
                If Not Utils.PostNextOutboundChat(sFullMessage, sTransmitBaseName, moRequestStruct, _
                                                  sPeerMsgID, msRootDataDirectory, moMsgPeerSettings, moMsgPeerSecureSettings, moProxy, sErrors) Then
                    ' Appends the not-sent note to this message's timestamp label before the error
                    ' is reported.
                    MarkChatUnSent(pnlTranscript, sPeerMsgID)
                    Throw New Exception(sErrors)
                End If

            Catch ex As Exception
                MessageBox.Show(sProcessStep & "; " & ex.Message)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Errors are returned in sErrors instead of thrown, so callers on either thread must check it.
    ''' </summary>
    Protected Sub PostNextChatToTranscript(ByRef pnlTranscript As System.Windows.Forms.TableLayoutPanel, ByVal sMsgText As String, ByVal dTxmnTime As DateTime, ByVal sTxmnSuffix As String, ByVal bOutbound As Boolean, ByRef sErrors As String)

        Dim sProcessStep As String
        sProcessStep = String.Empty

        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        Try
            ' When called off the UI thread, the method re-invokes itself on the form's thread;
            ' sErrors is read back from the argument array because the by-reference parameter is
            ' updated there.
            If pnlTranscript.InvokeRequired Then
                Dim d As New PostNextChatToTranscriptCallback(AddressOf PostNextChatToTranscript)
                Dim oArgs As Object() = New Object() {pnlTranscript, sMsgText, dTxmnTime, sTxmnSuffix, bOutbound, sErrors}
                Me.Invoke(d, oArgs)
                sErrors = CStr(oArgs(5))
            Else
                sProcessStep = "Declaring varaibales"
                Dim pnlTurnMsg As New Panel
                Dim lblMsgTxmnTime As New Label
                Dim txtMsgText As New TextBox
                Dim rstControl As RowStyle

                'Define conversion relationships for chat msg length to control height
                Dim iTxmnPanelRow As Integer
                ' RowCount is used only to give each message text box a distinct name, after
                ' adding 1.
                iTxmnPanelRow = pnlTranscript.RowCount

                Dim iDateControlHeight As Integer = 14 'Less than 15 seems to clip the timestamp
                Dim iMsgControlHeight As Integer = 45

                Dim iLabelTopMargin As Integer = 1
                Dim iLabelBottomMargin As Integer = 1

                ' Panel height is 1+14+0+45+1 = 61 pixels, and its width is fixed at 565.
                Dim iMsgTurnPanelHeight As Integer = iLabelTopMargin + iDateControlHeight + CHATDATETOTEXTSPACING + iMsgControlHeight + iLabelBottomMargin
                pnlTurnMsg.Size = New System.Drawing.Size(565, iMsgTurnPanelHeight)

                Dim iMsgTextStartX As Integer
                Dim colColorUsed As System.Drawing.Color

                'Set up the Control location and other items based on data direction
                If bOutbound Then
                    ' Outbound messages are indented to floor(565*0.25)=141 and inbound ones to
                    ' floor(56.5)=56; both get 367-pixel-wide controls, so outbound ones end at
                    ' 508, inside the 565-pixel panel.
                    iMsgTextStartX = CInt(Math.Floor(pnlTurnMsg.Width * 0.25))
                    colColorUsed = Color.LightSteelBlue
                Else
                    iMsgTextStartX = CInt(Math.Floor(pnlTurnMsg.Width * 0.1))
                    colColorUsed = Color.AntiqueWhite
                End If

                sProcessStep = "Creating form controls"
                ' The suffix-based name is how MarkChatUnSent finds this label again.
                lblMsgTxmnTime.Name = "Label" & sTxmnSuffix
                lblMsgTxmnTime.Height = iDateControlHeight
                lblMsgTxmnTime.Width = CInt(Math.Floor(pnlTurnMsg.Width * 0.65))
                lblMsgTxmnTime.Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", dTxmnTime)
                lblMsgTxmnTime.Margin = New Padding(0)


                iTxmnPanelRow = iTxmnPanelRow + 1
                txtMsgText.Name = "TextBox" & iTxmnPanelRow
                txtMsgText.Width = CInt(Math.Floor(pnlTurnMsg.Width * 0.65))
                txtMsgText.Multiline = True
                txtMsgText.ScrollBars = ScrollBars.Both
                txtMsgText.ReadOnly = True
                txtMsgText.Height = iMsgControlHeight

                txtMsgText.BackColor = colColorUsed
                txtMsgText.Text = sMsgText
                txtMsgText.Margin = New Padding(0)

                sProcessStep = "Deriving form control locations"
                'Determine the locations of the controls based on position of other controls
                Dim iMsgTextStartY As Integer
                iMsgTextStartY = Convert.ToInt32(Math.Floor(CDec(lblMsgTxmnTime.Height * 1)))

                lblMsgTxmnTime.Location = New Point(iMsgTextStartX, iLabelTopMargin)
                ' The text box starts at y = 1+14+0 = 15, directly below the timestamp.
                txtMsgText.Location = New Point(iMsgTextStartX, iLabelTopMargin + iDateControlHeight + CHATDATETOTEXTSPACING)

                sProcessStep = "Adding controls to form"
                pnlTurnMsg.Controls.Add(lblMsgTxmnTime)
                pnlTurnMsg.Controls.Add(txtMsgText)

                txtMsgText.BringToFront()

                sProcessStep = "Placing turn panel on an open row in table layout control"

                ' The first panel uses the table's existing row style; each later panel adds an
                ' AutoSize row so its row fits its 61-pixel height.
                If miTranscriptPanelCount > 0 Then
                    rstControl = New RowStyle(SizeType.AutoSize)
                    pnlTranscript.RowStyles.Add(rstControl)
                End If
                ' Panels go into column 1, one row per message, in the order they are posted.
                pnlTranscript.Controls.Add(pnlTurnMsg, 1, miTranscriptPanelCount)
                miTranscriptPanelCount = miTranscriptPanelCount + 1

                ' Lets pending window messages run before scrolling, so the new panel has been
                ' laid out when it is brought into view.
                Application.DoEvents()
                pnlTranscript.ScrollControlIntoView(txtMsgText)
                pnlTranscript.PerformLayout()

            End If

        Catch ex As Exception
            sErrors = sProcessStep & "; " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The signature must match PostNextChatToTranscript exactly so the method can Invoke itself.
    ''' </summary>
    Public Delegate Sub PostNextChatToTranscriptCallback(ByRef pnlTranscript As System.Windows.Forms.TableLayoutPanel, ByVal sMsgText As String, ByVal dTxmnTime As DateTime, ByVal sTxmnSuffix As String, ByVal bOutbound As Boolean, ByRef sErrors As String)


    ''' <summary>
    ''' Looks only one level inside each transcript child, which is where the timestamp labels sit,
    ''' and appends a note to the label matching the suffix; errors are ignored.
    ''' </summary>
    Protected Sub MarkChatUnSent(ByRef pnlTranscript As System.Windows.Forms.TableLayoutPanel, ByVal sTxmnSuffix As String)
        Try
            For Each innerControl As Control In pnlTranscript.Controls

                For Each ctrlPnl As Control In innerControl.Controls
                    If ctrlPnl.Name.Equals("Label" & sTxmnSuffix) Then
                        ctrlPnl.Text = ctrlPnl.Text & "  (Message not sent)"
                    End If
                Next
            Next
        Catch ex As Exception

        End Try

    End Sub


    Protected Sub Do_ChatDialog_FormClosed()
        ' Removes this dialog from the ticker's table, keyed by conversation ID.
        moTicker.RemoveChatDialogFromHT(moRequestStruct.ConversationID)
    End Sub

End Class
