<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainAddKeyContPermissions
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainAddKeyContPermissions))
		Me.txtDomain = New System.Windows.Forms.TextBox
		Me.lblInstructions1 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.lblDomain = New System.Windows.Forms.Label
		Me.lblUser = New System.Windows.Forms.Label
		Me.txtUser = New System.Windows.Forms.TextBox
		Me.btnAddPermissions = New System.Windows.Forms.Button
		Me.txtOutput = New System.Windows.Forms.TextBox
		Me.btnRecreate = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'txtDomain
		'
		Me.txtDomain.Location = New System.Drawing.Point(139, 68)
		Me.txtDomain.Name = "txtDomain"
		Me.txtDomain.Size = New System.Drawing.Size(184, 20)
		Me.txtDomain.TabIndex = 0
		'
		'lblInstructions1
		'
		Me.lblInstructions1.AutoSize = True
		Me.lblInstructions1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblInstructions1.Location = New System.Drawing.Point(61, 9)
		Me.lblInstructions1.Name = "lblInstructions1"
		Me.lblInstructions1.Size = New System.Drawing.Size(248, 17)
		Me.lblInstructions1.TabIndex = 1
		Me.lblInstructions1.Text = "Add permissions to the encryption key"
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(61, 32)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(228, 17)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "container for the following account:"
		'
		'lblDomain
		'
		Me.lblDomain.AutoSize = True
		Me.lblDomain.Location = New System.Drawing.Point(61, 71)
		Me.lblDomain.Name = "lblDomain"
		Me.lblDomain.Size = New System.Drawing.Size(46, 13)
		Me.lblDomain.TabIndex = 3
		Me.lblDomain.Text = "Domain:"
		'
		'lblUser
		'
		Me.lblUser.AutoSize = True
		Me.lblUser.Location = New System.Drawing.Point(61, 107)
		Me.lblUser.Name = "lblUser"
		Me.lblUser.Size = New System.Drawing.Size(76, 13)
		Me.lblUser.TabIndex = 5
		Me.lblUser.Text = "User or Group:"
		'
		'txtUser
		'
		Me.txtUser.Location = New System.Drawing.Point(139, 104)
		Me.txtUser.Name = "txtUser"
		Me.txtUser.Size = New System.Drawing.Size(184, 20)
		Me.txtUser.TabIndex = 4
		'
		'btnAddPermissions
		'
		Me.btnAddPermissions.Location = New System.Drawing.Point(139, 141)
		Me.btnAddPermissions.Name = "btnAddPermissions"
		Me.btnAddPermissions.Size = New System.Drawing.Size(110, 23)
		Me.btnAddPermissions.TabIndex = 6
		Me.btnAddPermissions.Text = "Add Permissions"
		Me.btnAddPermissions.UseVisualStyleBackColor = True
		'
		'txtOutput
		'
		Me.txtOutput.Location = New System.Drawing.Point(12, 173)
		Me.txtOutput.Multiline = True
		Me.txtOutput.Name = "txtOutput"
		Me.txtOutput.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.txtOutput.Size = New System.Drawing.Size(376, 143)
		Me.txtOutput.TabIndex = 7
		Me.txtOutput.WordWrap = False
		'
		'btnRecreate
		'
		Me.btnRecreate.Location = New System.Drawing.Point(125, 332)
		Me.btnRecreate.Name = "btnRecreate"
		Me.btnRecreate.Size = New System.Drawing.Size(150, 23)
		Me.btnRecreate.TabIndex = 8
		Me.btnRecreate.Text = "Re-Create Key Container"
		Me.btnRecreate.UseVisualStyleBackColor = True
		'
		'MainAddKeyContPermissions
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(400, 367)
		Me.Controls.Add(Me.btnRecreate)
		Me.Controls.Add(Me.txtOutput)
		Me.Controls.Add(Me.btnAddPermissions)
		Me.Controls.Add(Me.lblUser)
		Me.Controls.Add(Me.txtUser)
		Me.Controls.Add(Me.lblDomain)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.lblInstructions1)
		Me.Controls.Add(Me.txtDomain)
		Me.MinimizeBox = False
		Me.Name = "MainAddKeyContPermissions"
		Me.Text = "Add Key Container Permissions"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents txtDomain As System.Windows.Forms.TextBox
	Friend WithEvents lblInstructions1 As System.Windows.Forms.Label
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents lblDomain As System.Windows.Forms.Label
	Friend WithEvents lblUser As System.Windows.Forms.Label
	Friend WithEvents txtUser As System.Windows.Forms.TextBox
	Friend WithEvents btnAddPermissions As System.Windows.Forms.Button
	Friend WithEvents txtOutput As System.Windows.Forms.TextBox
	Friend WithEvents btnRecreate As System.Windows.Forms.Button
End Class
