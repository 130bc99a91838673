<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainSetRunAs
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim btnReset As System.Windows.Forms.Button
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainSetRunAs))
        Me.rbExistingUser = New System.Windows.Forms.RadioButton()
        Me.rbNewLocalUser = New System.Windows.Forms.RadioButton()
        Me.txtOutput = New System.Windows.Forms.TextBox()
        Me.btnSetUser = New System.Windows.Forms.Button()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblDomain = New System.Windows.Forms.Label()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.lblPassword2 = New System.Windows.Forms.Label()
        Me.txtPassword2 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblCurrentRunAs = New System.Windows.Forms.Label()
        Me.lblCurrentRunAsValue = New System.Windows.Forms.Label()
        btnReset = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnReset
        '
        btnReset.Location = New System.Drawing.Point(127, 378)
        btnReset.Name = "btnReset"
        btnReset.Size = New System.Drawing.Size(147, 23)
        btnReset.TabIndex = 20
        btnReset.Text = "Reset To Launching User"
        btnReset.UseVisualStyleBackColor = True
        AddHandler btnReset.Click, AddressOf Me.btnReset_Click
        '
        'rbExistingUser
        '
        Me.rbExistingUser.AutoSize = True
        Me.rbExistingUser.Location = New System.Drawing.Point(82, 12)
        Me.rbExistingUser.Name = "rbExistingUser"
        Me.rbExistingUser.Size = New System.Drawing.Size(86, 17)
        Me.rbExistingUser.TabIndex = 1
        Me.rbExistingUser.TabStop = True
        Me.rbExistingUser.Text = "Existing User"
        Me.rbExistingUser.UseVisualStyleBackColor = True
        '
        'rbNewLocalUser
        '
        Me.rbNewLocalUser.AutoSize = True
        Me.rbNewLocalUser.Location = New System.Drawing.Point(197, 12)
        Me.rbNewLocalUser.Name = "rbNewLocalUser"
        Me.rbNewLocalUser.Size = New System.Drawing.Size(101, 17)
        Me.rbNewLocalUser.TabIndex = 2
        Me.rbNewLocalUser.TabStop = True
        Me.rbNewLocalUser.Text = "New Local User"
        Me.rbNewLocalUser.UseVisualStyleBackColor = True
        '
        'txtOutput
        '
        Me.txtOutput.Location = New System.Drawing.Point(12, 219)
        Me.txtOutput.Multiline = True
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOutput.Size = New System.Drawing.Size(376, 143)
        Me.txtOutput.TabIndex = 13
        Me.txtOutput.WordWrap = False
        '
        'btnSetUser
        '
        Me.btnSetUser.Location = New System.Drawing.Point(139, 187)
        Me.btnSetUser.Name = "btnSetUser"
        Me.btnSetUser.Size = New System.Drawing.Size(110, 23)
        Me.btnSetUser.TabIndex = 7
        Me.btnSetUser.Text = "Set User"
        Me.btnSetUser.UseVisualStyleBackColor = True
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(38, 87)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(32, 13)
        Me.lblUser.TabIndex = 11
        Me.lblUser.Text = "User:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(139, 84)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(184, 20)
        Me.txtUser.TabIndex = 4
        '
        'lblDomain
        '
        Me.lblDomain.AutoSize = True
        Me.lblDomain.Location = New System.Drawing.Point(38, 51)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(46, 13)
        Me.lblDomain.TabIndex = 9
        Me.lblDomain.Text = "Domain:"
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(139, 48)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(184, 20)
        Me.txtDomain.TabIndex = 3
        '
        'lblPassword2
        '
        Me.lblPassword2.AutoSize = True
        Me.lblPassword2.Location = New System.Drawing.Point(38, 159)
        Me.lblPassword2.Name = "lblPassword2"
        Me.lblPassword2.Size = New System.Drawing.Size(100, 13)
        Me.lblPassword2.TabIndex = 17
        Me.lblPassword2.Text = "Re-enter Password:"
        '
        'txtPassword2
        '
        Me.txtPassword2.Location = New System.Drawing.Point(139, 156)
        Me.txtPassword2.Name = "txtPassword2"
        Me.txtPassword2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword2.Size = New System.Drawing.Size(184, 20)
        Me.txtPassword2.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(38, 123)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(139, 120)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(184, 20)
        Me.txtPassword.TabIndex = 5
        '
        'lblCurrentRunAs
        '
        Me.lblCurrentRunAs.AutoSize = True
        Me.lblCurrentRunAs.Location = New System.Drawing.Point(12, 424)
        Me.lblCurrentRunAs.Name = "lblCurrentRunAs"
        Me.lblCurrentRunAs.Size = New System.Drawing.Size(104, 13)
        Me.lblCurrentRunAs.TabIndex = 18
        Me.lblCurrentRunAs.Text = "Current RunAs User:"
        '
        'lblCurrentRunAsValue
        '
        Me.lblCurrentRunAsValue.AutoSize = True
        Me.lblCurrentRunAsValue.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentRunAsValue.Location = New System.Drawing.Point(136, 424)
        Me.lblCurrentRunAsValue.Name = "lblCurrentRunAsValue"
        Me.lblCurrentRunAsValue.Size = New System.Drawing.Size(0, 14)
        Me.lblCurrentRunAsValue.TabIndex = 19
        '
        'MainSetRunAs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 452)
        Me.Controls.Add(btnReset)
        Me.Controls.Add(Me.lblCurrentRunAsValue)
        Me.Controls.Add(Me.lblCurrentRunAs)
        Me.Controls.Add(Me.lblPassword2)
        Me.Controls.Add(Me.txtPassword2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtOutput)
        Me.Controls.Add(Me.btnSetUser)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblDomain)
        Me.Controls.Add(Me.txtDomain)
        Me.Controls.Add(Me.rbNewLocalUser)
        Me.Controls.Add(Me.rbExistingUser)
        Me.Name = "MainSetRunAs"
        Me.Text = "Set COM Run As User"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rbExistingUser As System.Windows.Forms.RadioButton
    Friend WithEvents rbNewLocalUser As System.Windows.Forms.RadioButton
    Friend WithEvents txtOutput As System.Windows.Forms.TextBox
    Friend WithEvents btnSetUser As System.Windows.Forms.Button
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblDomain As System.Windows.Forms.Label
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblCurrentRunAs As System.Windows.Forms.Label
    Friend WithEvents lblCurrentRunAsValue As System.Windows.Forms.Label
End Class
