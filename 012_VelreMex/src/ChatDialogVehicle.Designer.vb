<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChatDialogVehicle
    Inherits ChatDlgBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChatDialogVehicle))
        Me.gpRequest = New System.Windows.Forms.GroupBox()
        Me.btnBackToReq = New System.Windows.Forms.Button()
        Me.lblSrcDealer = New System.Windows.Forms.LinkLabel()
        Me.lblSrcInternet = New System.Windows.Forms.Label()
        Me.txtInput6 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtInput5 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtInput4 = New System.Windows.Forms.TextBox()
        Me.lblInput4 = New System.Windows.Forms.Label()
        Me.txtInput3 = New System.Windows.Forms.TextBox()
        Me.lblInput3 = New System.Windows.Forms.Label()
        Me.txtInput2 = New System.Windows.Forms.TextBox()
        Me.lblInput2 = New System.Windows.Forms.Label()
        Me.txtInput1 = New System.Windows.Forms.TextBox()
        Me.lblInput1 = New System.Windows.Forms.Label()
        Me.lblSource = New System.Windows.Forms.Label()
        Me.txtReceiptTime = New System.Windows.Forms.TextBox()
        Me.lblReceiptTime = New System.Windows.Forms.Label()
        Me.gpTranscript = New System.Windows.Forms.GroupBox()
        Me.pnlTranscript = New System.Windows.Forms.TableLayoutPanel()
        Me.gpNextMsg = New System.Windows.Forms.GroupBox()
        Me.lblNextMsgText = New System.Windows.Forms.Label()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.lblFileName = New System.Windows.Forms.Label()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.gpContentSource = New System.Windows.Forms.GroupBox()
        Me.rbFile = New System.Windows.Forms.RadioButton()
        Me.rbFreeText = New System.Windows.Forms.RadioButton()
        Me.txtNextChatMsg = New System.Windows.Forms.TextBox()
        Me.gpRequest.SuspendLayout()
        Me.gpTranscript.SuspendLayout()
        Me.gpNextMsg.SuspendLayout()
        Me.gpContentSource.SuspendLayout()
        Me.SuspendLayout()
        '
        'gpRequest
        '
        Me.gpRequest.Controls.Add(Me.btnBackToReq)
        Me.gpRequest.Controls.Add(Me.lblSrcDealer)
        Me.gpRequest.Controls.Add(Me.lblSrcInternet)
        Me.gpRequest.Controls.Add(Me.txtInput6)
        Me.gpRequest.Controls.Add(Me.Label1)
        Me.gpRequest.Controls.Add(Me.txtInput5)
        Me.gpRequest.Controls.Add(Me.Label2)
        Me.gpRequest.Controls.Add(Me.txtInput4)
        Me.gpRequest.Controls.Add(Me.lblInput4)
        Me.gpRequest.Controls.Add(Me.txtInput3)
        Me.gpRequest.Controls.Add(Me.lblInput3)
        Me.gpRequest.Controls.Add(Me.txtInput2)
        Me.gpRequest.Controls.Add(Me.lblInput2)
        Me.gpRequest.Controls.Add(Me.txtInput1)
        Me.gpRequest.Controls.Add(Me.lblInput1)
        Me.gpRequest.Controls.Add(Me.lblSource)
        Me.gpRequest.Controls.Add(Me.txtReceiptTime)
        Me.gpRequest.Controls.Add(Me.lblReceiptTime)
        Me.gpRequest.Location = New System.Drawing.Point(12, 5)
        Me.gpRequest.Name = "gpRequest"
        Me.gpRequest.Size = New System.Drawing.Size(577, 148)
        Me.gpRequest.TabIndex = 0
        Me.gpRequest.TabStop = False
        Me.gpRequest.Text = "Original Request"
        '
        'btnBackToReq
        '
        Me.btnBackToReq.Location = New System.Drawing.Point(440, 20)
        Me.btnBackToReq.Name = "btnBackToReq"
        Me.btnBackToReq.Size = New System.Drawing.Size(121, 23)
        Me.btnBackToReq.TabIndex = 32
        Me.btnBackToReq.Text = "Back To Request"
        Me.btnBackToReq.UseVisualStyleBackColor = True
        '
        'lblSrcDealer
        '
        Me.lblSrcDealer.AutoSize = True
        Me.lblSrcDealer.Location = New System.Drawing.Point(380, 26)
        Me.lblSrcDealer.Name = "lblSrcDealer"
        Me.lblSrcDealer.Size = New System.Drawing.Size(38, 13)
        Me.lblSrcDealer.TabIndex = 3
        Me.lblSrcDealer.TabStop = True
        Me.lblSrcDealer.Text = "Dealer"
        '
        'lblSrcInternet
        '
        Me.lblSrcInternet.AutoSize = True
        Me.lblSrcInternet.Location = New System.Drawing.Point(378, 26)
        Me.lblSrcInternet.Name = "lblSrcInternet"
        Me.lblSrcInternet.Size = New System.Drawing.Size(43, 13)
        Me.lblSrcInternet.TabIndex = 20
        Me.lblSrcInternet.Text = "Internet"
        '
        'txtInput6
        '
        Me.txtInput6.Location = New System.Drawing.Point(381, 99)
        Me.txtInput6.Multiline = True
        Me.txtInput6.Name = "txtInput6"
        Me.txtInput6.ReadOnly = True
        Me.txtInput6.Size = New System.Drawing.Size(180, 43)
        Me.txtInput6.TabIndex = 15
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(305, 102)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "Comments"
        '
        'txtInput5
        '
        Me.txtInput5.Location = New System.Drawing.Point(92, 99)
        Me.txtInput5.Multiline = True
        Me.txtInput5.Name = "txtInput5"
        Me.txtInput5.ReadOnly = True
        Me.txtInput5.Size = New System.Drawing.Size(180, 43)
        Me.txtInput5.TabIndex = 13
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Part"
        '
        'txtInput4
        '
        Me.txtInput4.Location = New System.Drawing.Point(381, 73)
        Me.txtInput4.Name = "txtInput4"
        Me.txtInput4.ReadOnly = True
        Me.txtInput4.Size = New System.Drawing.Size(180, 20)
        Me.txtInput4.TabIndex = 11
        '
        'lblInput4
        '
        Me.lblInput4.AutoSize = True
        Me.lblInput4.Location = New System.Drawing.Point(305, 76)
        Me.lblInput4.Name = "lblInput4"
        Me.lblInput4.Size = New System.Drawing.Size(61, 13)
        Me.lblInput4.TabIndex = 12
        Me.lblInput4.Text = "Component"
        '
        'txtInput3
        '
        Me.txtInput3.Location = New System.Drawing.Point(92, 73)
        Me.txtInput3.Name = "txtInput3"
        Me.txtInput3.ReadOnly = True
        Me.txtInput3.Size = New System.Drawing.Size(180, 20)
        Me.txtInput3.TabIndex = 9
        '
        'lblInput3
        '
        Me.lblInput3.AutoSize = True
        Me.lblInput3.Location = New System.Drawing.Point(16, 76)
        Me.lblInput3.Name = "lblInput3"
        Me.lblInput3.Size = New System.Drawing.Size(29, 13)
        Me.lblInput3.TabIndex = 10
        Me.lblInput3.Text = "Year"
        '
        'txtInput2
        '
        Me.txtInput2.Location = New System.Drawing.Point(381, 48)
        Me.txtInput2.Name = "txtInput2"
        Me.txtInput2.ReadOnly = True
        Me.txtInput2.Size = New System.Drawing.Size(180, 20)
        Me.txtInput2.TabIndex = 7
        '
        'lblInput2
        '
        Me.lblInput2.AutoSize = True
        Me.lblInput2.Location = New System.Drawing.Point(305, 51)
        Me.lblInput2.Name = "lblInput2"
        Me.lblInput2.Size = New System.Drawing.Size(36, 13)
        Me.lblInput2.TabIndex = 8
        Me.lblInput2.Text = "Model"
        '
        'txtInput1
        '
        Me.txtInput1.Location = New System.Drawing.Point(92, 48)
        Me.txtInput1.Name = "txtInput1"
        Me.txtInput1.ReadOnly = True
        Me.txtInput1.Size = New System.Drawing.Size(180, 20)
        Me.txtInput1.TabIndex = 5
        '
        'lblInput1
        '
        Me.lblInput1.AutoSize = True
        Me.lblInput1.Location = New System.Drawing.Point(16, 51)
        Me.lblInput1.Name = "lblInput1"
        Me.lblInput1.Size = New System.Drawing.Size(34, 13)
        Me.lblInput1.TabIndex = 6
        Me.lblInput1.Text = "Make"
        '
        'lblSource
        '
        Me.lblSource.AutoSize = True
        Me.lblSource.Location = New System.Drawing.Point(305, 26)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(41, 13)
        Me.lblSource.TabIndex = 2
        Me.lblSource.Text = "Source"
        '
        'txtReceiptTime
        '
        Me.txtReceiptTime.Location = New System.Drawing.Point(92, 23)
        Me.txtReceiptTime.Name = "txtReceiptTime"
        Me.txtReceiptTime.ReadOnly = True
        Me.txtReceiptTime.Size = New System.Drawing.Size(180, 20)
        Me.txtReceiptTime.TabIndex = 1
        '
        'lblReceiptTime
        '
        Me.lblReceiptTime.AutoSize = True
        Me.lblReceiptTime.Location = New System.Drawing.Point(16, 26)
        Me.lblReceiptTime.Name = "lblReceiptTime"
        Me.lblReceiptTime.Size = New System.Drawing.Size(70, 13)
        Me.lblReceiptTime.TabIndex = 0
        Me.lblReceiptTime.Text = "Receipt Time"
        '
        'gpTranscript
        '
        Me.gpTranscript.Controls.Add(Me.pnlTranscript)
        Me.gpTranscript.Location = New System.Drawing.Point(12, 158)
        Me.gpTranscript.Name = "gpTranscript"
        Me.gpTranscript.Size = New System.Drawing.Size(577, 276)
        Me.gpTranscript.TabIndex = 3
        Me.gpTranscript.TabStop = False
        Me.gpTranscript.Text = "Transcript"
        '
        'pnlTranscript
        '
        Me.pnlTranscript.AutoScroll = True
        Me.pnlTranscript.AutoSize = True
        Me.pnlTranscript.BackColor = System.Drawing.Color.White
        Me.pnlTranscript.ColumnCount = 1
        Me.pnlTranscript.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlTranscript.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTranscript.Location = New System.Drawing.Point(3, 16)
        Me.pnlTranscript.Name = "pnlTranscript"
        Me.pnlTranscript.RowCount = 1
        Me.pnlTranscript.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlTranscript.Size = New System.Drawing.Size(571, 257)
        Me.pnlTranscript.TabIndex = 0
        '
        'gpNextMsg
        '
        Me.gpNextMsg.Controls.Add(Me.lblNextMsgText)
        Me.gpNextMsg.Controls.Add(Me.btnSend)
        Me.gpNextMsg.Controls.Add(Me.btnBrowse)
        Me.gpNextMsg.Controls.Add(Me.lblFileName)
        Me.gpNextMsg.Controls.Add(Me.txtFileName)
        Me.gpNextMsg.Controls.Add(Me.gpContentSource)
        Me.gpNextMsg.Controls.Add(Me.txtNextChatMsg)
        Me.gpNextMsg.Location = New System.Drawing.Point(12, 440)
        Me.gpNextMsg.Name = "gpNextMsg"
        Me.gpNextMsg.Size = New System.Drawing.Size(577, 136)
        Me.gpNextMsg.TabIndex = 4
        Me.gpNextMsg.TabStop = False
        Me.gpNextMsg.Text = "Your Next Message"
        '
        'lblNextMsgText
        '
        Me.lblNextMsgText.AutoSize = True
        Me.lblNextMsgText.Location = New System.Drawing.Point(20, 42)
        Me.lblNextMsgText.Name = "lblNextMsgText"
        Me.lblNextMsgText.Size = New System.Drawing.Size(74, 13)
        Me.lblNextMsgText.TabIndex = 20
        Me.lblNextMsgText.Text = "Message Text"
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(491, 86)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(54, 23)
        Me.btnSend.TabIndex = 31
        Me.btnSend.Text = "Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(19, 83)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(54, 23)
        Me.btnBrowse.TabIndex = 27
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        Me.btnBrowse.Visible = False
        '
        'lblFileName
        '
        Me.lblFileName.AutoSize = True
        Me.lblFileName.Location = New System.Drawing.Point(89, 70)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(54, 13)
        Me.lblFileName.TabIndex = 13
        Me.lblFileName.Text = "File Name"
        Me.lblFileName.Visible = False
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(88, 86)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(386, 20)
        Me.txtFileName.TabIndex = 29
        Me.txtFileName.Visible = False
        '
        'gpContentSource
        '
        Me.gpContentSource.Controls.Add(Me.rbFile)
        Me.gpContentSource.Controls.Add(Me.rbFreeText)
        Me.gpContentSource.Location = New System.Drawing.Point(164, 14)
        Me.gpContentSource.Name = "gpContentSource"
        Me.gpContentSource.Size = New System.Drawing.Size(208, 37)
        Me.gpContentSource.TabIndex = 0
        Me.gpContentSource.TabStop = False
        Me.gpContentSource.Text = "Content Source"
        '
        'rbFile
        '
        Me.rbFile.AutoSize = True
        Me.rbFile.Location = New System.Drawing.Point(128, 14)
        Me.rbFile.Name = "rbFile"
        Me.rbFile.Size = New System.Drawing.Size(41, 17)
        Me.rbFile.TabIndex = 23
        Me.rbFile.TabStop = True
        Me.rbFile.Text = "File"
        Me.rbFile.UseVisualStyleBackColor = True
        '
        'rbFreeText
        '
        Me.rbFreeText.AutoSize = True
        Me.rbFreeText.Location = New System.Drawing.Point(33, 14)
        Me.rbFreeText.Name = "rbFreeText"
        Me.rbFreeText.Size = New System.Drawing.Size(70, 17)
        Me.rbFreeText.TabIndex = 21
        Me.rbFreeText.TabStop = True
        Me.rbFreeText.Text = "Free Text"
        Me.rbFreeText.UseVisualStyleBackColor = True
        '
        'txtNextChatMsg
        '
        Me.txtNextChatMsg.Location = New System.Drawing.Point(19, 60)
        Me.txtNextChatMsg.Multiline = True
        Me.txtNextChatMsg.Name = "txtNextChatMsg"
        Me.txtNextChatMsg.Size = New System.Drawing.Size(455, 71)
        Me.txtNextChatMsg.TabIndex = 25
        '
        'ChatDialogVehicle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(601, 580)
        Me.Controls.Add(Me.gpNextMsg)
        Me.Controls.Add(Me.gpTranscript)
        Me.Controls.Add(Me.gpRequest)
        Me.Name = "ChatDialogVehicle"
        Me.Text = "ChatDialog"
        Me.gpRequest.ResumeLayout(False)
        Me.gpRequest.PerformLayout()
        Me.gpTranscript.ResumeLayout(False)
        Me.gpTranscript.PerformLayout()
        Me.gpNextMsg.ResumeLayout(False)
        Me.gpNextMsg.PerformLayout()
        Me.gpContentSource.ResumeLayout(False)
        Me.gpContentSource.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gpRequest As System.Windows.Forms.GroupBox
    Friend WithEvents btnBackToReq As System.Windows.Forms.Button
    Friend WithEvents txtInput4 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput4 As System.Windows.Forms.Label
    Friend WithEvents txtInput3 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput3 As System.Windows.Forms.Label
    Friend WithEvents txtInput2 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput2 As System.Windows.Forms.Label
    Friend WithEvents txtInput1 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput1 As System.Windows.Forms.Label
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents txtReceiptTime As System.Windows.Forms.TextBox
    Friend WithEvents lblReceiptTime As System.Windows.Forms.Label
    Friend WithEvents gpTranscript As System.Windows.Forms.GroupBox
    Friend WithEvents gpNextMsg As System.Windows.Forms.GroupBox
    Friend WithEvents lblNextMsgText As System.Windows.Forms.Label
    Friend WithEvents txtNextChatMsg As System.Windows.Forms.TextBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents gpContentSource As System.Windows.Forms.GroupBox
    Friend WithEvents rbFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbFreeText As System.Windows.Forms.RadioButton
    Friend WithEvents pnlTranscript As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtInput6 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtInput5 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblSrcDealer As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSrcInternet As System.Windows.Forms.Label
End Class
