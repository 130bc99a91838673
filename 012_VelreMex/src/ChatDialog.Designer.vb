<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChatDialog
    Inherits System.Windows.Forms.Form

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

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gpRequest = New System.Windows.Forms.GroupBox()
        Me.btnBackToReq = New System.Windows.Forms.Button()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtInput4 = New System.Windows.Forms.TextBox()
        Me.lblInput4 = New System.Windows.Forms.Label()
        Me.txtInput3 = New System.Windows.Forms.TextBox()
        Me.lblInput3 = New System.Windows.Forms.Label()
        Me.txtInput2 = New System.Windows.Forms.TextBox()
        Me.lblInput2 = New System.Windows.Forms.Label()
        Me.txtInput1 = New System.Windows.Forms.TextBox()
        Me.lblInput1 = New System.Windows.Forms.Label()
        Me.txtRoutine = New System.Windows.Forms.TextBox()
        Me.lblRoutine = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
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
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.gpRequest.SuspendLayout()
        Me.gpTranscript.SuspendLayout()
        Me.gpNextMsg.SuspendLayout()
        Me.gpContentSource.SuspendLayout()
        Me.SuspendLayout()
        '
        'gpRequest
        '
        Me.gpRequest.Controls.Add(Me.btnBackToReq)
        Me.gpRequest.Controls.Add(Me.txtUser)
        Me.gpRequest.Controls.Add(Me.lblUser)
        Me.gpRequest.Controls.Add(Me.txtInput4)
        Me.gpRequest.Controls.Add(Me.lblInput4)
        Me.gpRequest.Controls.Add(Me.txtInput3)
        Me.gpRequest.Controls.Add(Me.lblInput3)
        Me.gpRequest.Controls.Add(Me.txtInput2)
        Me.gpRequest.Controls.Add(Me.lblInput2)
        Me.gpRequest.Controls.Add(Me.txtInput1)
        Me.gpRequest.Controls.Add(Me.lblInput1)
        Me.gpRequest.Controls.Add(Me.txtRoutine)
        Me.gpRequest.Controls.Add(Me.lblRoutine)
        Me.gpRequest.Controls.Add(Me.txtSource)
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
        Me.btnBackToReq.Location = New System.Drawing.Point(220, 122)
        Me.btnBackToReq.Name = "btnBackToReq"
        Me.btnBackToReq.Size = New System.Drawing.Size(135, 23)
        Me.btnBackToReq.TabIndex = 16
        Me.btnBackToReq.Text = "Back To Request"
        Me.btnBackToReq.UseVisualStyleBackColor = True
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(305, 26)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(29, 13)
        Me.lblUser.TabIndex = 14
        Me.lblUser.Text = "User"
        '
        'txtInput4
        '
        Me.txtInput4.Location = New System.Drawing.Point(381, 99)
        Me.txtInput4.Name = "txtInput4"
        Me.txtInput4.ReadOnly = True
        Me.txtInput4.Size = New System.Drawing.Size(180, 20)
        Me.txtInput4.TabIndex = 13
        '
        'lblInput4
        '
        Me.lblInput4.AutoSize = True
        Me.lblInput4.Location = New System.Drawing.Point(305, 102)
        Me.lblInput4.Name = "lblInput4"
        Me.lblInput4.Size = New System.Drawing.Size(40, 13)
        Me.lblInput4.TabIndex = 12
        Me.lblInput4.Text = "Input 4"
        '
        'txtInput3
        '
        Me.txtInput3.Location = New System.Drawing.Point(92, 99)
        Me.txtInput3.Name = "txtInput3"
        Me.txtInput3.ReadOnly = True
        Me.txtInput3.Size = New System.Drawing.Size(180, 20)
        Me.txtInput3.TabIndex = 11
        '
        'lblInput3
        '
        Me.lblInput3.AutoSize = True
        Me.lblInput3.Location = New System.Drawing.Point(16, 102)
        Me.lblInput3.Name = "lblInput3"
        Me.lblInput3.Size = New System.Drawing.Size(40, 13)
        Me.lblInput3.TabIndex = 10
        Me.lblInput3.Text = "Input 3"
        '
        'txtInput2
        '
        Me.txtInput2.Location = New System.Drawing.Point(381, 74)
        Me.txtInput2.Name = "txtInput2"
        Me.txtInput2.ReadOnly = True
        Me.txtInput2.Size = New System.Drawing.Size(180, 20)
        Me.txtInput2.TabIndex = 9
        '
        'lblInput2
        '
        Me.lblInput2.AutoSize = True
        Me.lblInput2.Location = New System.Drawing.Point(305, 77)
        Me.lblInput2.Name = "lblInput2"
        Me.lblInput2.Size = New System.Drawing.Size(40, 13)
        Me.lblInput2.TabIndex = 8
        Me.lblInput2.Text = "Input 2"
        '
        'txtInput1
        '
        Me.txtInput1.Location = New System.Drawing.Point(92, 74)
        Me.txtInput1.Name = "txtInput1"
        Me.txtInput1.ReadOnly = True
        Me.txtInput1.Size = New System.Drawing.Size(180, 20)
        Me.txtInput1.TabIndex = 7
        '
        'lblInput1
        '
        Me.lblInput1.AutoSize = True
        Me.lblInput1.Location = New System.Drawing.Point(16, 77)
        Me.lblInput1.Name = "lblInput1"
        Me.lblInput1.Size = New System.Drawing.Size(40, 13)
        Me.lblInput1.TabIndex = 6
        Me.lblInput1.Text = "Input 1"
        '
        'txtRoutine
        '
        Me.txtRoutine.Location = New System.Drawing.Point(381, 49)
        Me.txtRoutine.Name = "txtRoutine"
        Me.txtRoutine.ReadOnly = True
        Me.txtRoutine.Size = New System.Drawing.Size(180, 20)
        Me.txtRoutine.TabIndex = 5
        '
        'lblRoutine
        '
        Me.lblRoutine.AutoSize = True
        Me.lblRoutine.Location = New System.Drawing.Point(305, 52)
        Me.lblRoutine.Name = "lblRoutine"
        Me.lblRoutine.Size = New System.Drawing.Size(44, 13)
        Me.lblRoutine.TabIndex = 4
        Me.lblRoutine.Text = "Routine"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(92, 49)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ReadOnly = True
        Me.txtSource.Size = New System.Drawing.Size(180, 20)
        Me.txtSource.TabIndex = 3
        '
        'lblSource
        '
        Me.lblSource.AutoSize = True
        Me.lblSource.Location = New System.Drawing.Point(16, 52)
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
        Me.btnSend.TabIndex = 18
        Me.btnSend.Text = "Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(19, 83)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(54, 23)
        Me.btnBrowse.TabIndex = 17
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
        Me.txtFileName.TabIndex = 1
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
        Me.rbFile.TabIndex = 1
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
        Me.rbFreeText.TabIndex = 0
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
        Me.txtNextChatMsg.TabIndex = 19
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(381, 23)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = True
        Me.txtUser.Size = New System.Drawing.Size(180, 20)
        Me.txtUser.TabIndex = 15
        '
        'ChatDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(601, 580)
        Me.Controls.Add(Me.gpNextMsg)
        Me.Controls.Add(Me.gpTranscript)
        Me.Controls.Add(Me.gpRequest)
        Me.Name = "ChatDialog"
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
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtInput4 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput4 As System.Windows.Forms.Label
    Friend WithEvents txtInput3 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput3 As System.Windows.Forms.Label
    Friend WithEvents txtInput2 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput2 As System.Windows.Forms.Label
    Friend WithEvents txtInput1 As System.Windows.Forms.TextBox
    Friend WithEvents lblInput1 As System.Windows.Forms.Label
    Friend WithEvents txtRoutine As System.Windows.Forms.TextBox
    Friend WithEvents lblRoutine As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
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
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
End Class
