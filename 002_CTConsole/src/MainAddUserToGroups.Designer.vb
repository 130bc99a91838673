Imports LanviTra.Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainAddUserToGroups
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainAddUserToGroups))
        Me.txtOutput = New System.Windows.Forms.TextBox
        Me.btnAddUser = New System.Windows.Forms.Button
        Me.lblUser = New System.Windows.Forms.Label
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.lblDomain = New System.Windows.Forms.Label
        Me.txtDomain = New System.Windows.Forms.TextBox
        Me.gbGroups = New System.Windows.Forms.GroupBox
        Me.chkAdmins = New System.Windows.Forms.CheckBox
        Me.chkActors = New System.Windows.Forms.CheckBox
        Me.chkClientUsers = New System.Windows.Forms.CheckBox
        Me.gbGroups.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtOutput
        '
        Me.txtOutput.Location = New System.Drawing.Point(12, 223)
        Me.txtOutput.Multiline = True
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOutput.Size = New System.Drawing.Size(376, 143)
        Me.txtOutput.TabIndex = 8
        Me.txtOutput.WordWrap = False
        '
        'btnAddUser
        '
        Me.btnAddUser.Location = New System.Drawing.Point(131, 192)
        Me.btnAddUser.Name = "btnAddUser"
        Me.btnAddUser.Size = New System.Drawing.Size(134, 23)
        Me.btnAddUser.TabIndex = 7
        Me.btnAddUser.Text = "Add User To Groups"
        Me.btnAddUser.UseVisualStyleBackColor = True
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(38, 49)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(32, 13)
        Me.lblUser.TabIndex = 11
        Me.lblUser.Text = "User:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(139, 46)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(184, 20)
        Me.txtUser.TabIndex = 2
        '
        'lblDomain
        '
        Me.lblDomain.AutoSize = True
        Me.lblDomain.Location = New System.Drawing.Point(38, 13)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(46, 13)
        Me.lblDomain.TabIndex = 9
        Me.lblDomain.Text = "Domain:"
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(139, 10)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(184, 20)
        Me.txtDomain.TabIndex = 1
        '
        'gbGroups
        '
        Me.gbGroups.Controls.Add(Me.chkAdmins)
        Me.gbGroups.Controls.Add(Me.chkActors)
        Me.gbGroups.Controls.Add(Me.chkClientUsers)
        Me.gbGroups.Location = New System.Drawing.Point(41, 81)
        Me.gbGroups.Name = "gbGroups"
        Me.gbGroups.Size = New System.Drawing.Size(282, 100)
        Me.gbGroups.TabIndex = 3
        Me.gbGroups.TabStop = False
        Me.gbGroups.Text = "Groups"
        '
        'chkAdmins
        '
        Me.chkAdmins.AutoSize = True
        Me.chkAdmins.Location = New System.Drawing.Point(55, 76)
        Me.chkAdmins.Name = "chkAdmins"
        Me.chkAdmins.Size = New System.Drawing.Size(15, 14)
        Me.chkAdmins.TabIndex = 6
        Me.chkAdmins.UseVisualStyleBackColor = True
        '
        'chkActors
        '
        Me.chkActors.AutoSize = True
        Me.chkActors.Location = New System.Drawing.Point(55, 48)
        Me.chkActors.Name = "chkActors"
        Me.chkActors.Size = New System.Drawing.Size(15, 14)
        Me.chkActors.TabIndex = 5
        Me.chkActors.UseVisualStyleBackColor = True
        '
        'chkClientUsers
        '
        Me.chkClientUsers.AutoSize = True
        Me.chkClientUsers.Location = New System.Drawing.Point(55, 20)
        Me.chkClientUsers.Name = "chkClientUsers"
        Me.chkClientUsers.Size = New System.Drawing.Size(15, 14)
        Me.chkClientUsers.TabIndex = 4
        Me.chkClientUsers.UseVisualStyleBackColor = True
        '
        'MainAddUserToGroups
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 393)
        Me.Controls.Add(Me.gbGroups)
        Me.Controls.Add(Me.txtOutput)
        Me.Controls.Add(Me.btnAddUser)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblDomain)
        Me.Controls.Add(Me.txtDomain)
        Me.Name = "MainAddUserToGroups"
        Me.Text = "Add User To Groups"
        Me.gbGroups.ResumeLayout(False)
        Me.gbGroups.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOutput As System.Windows.Forms.TextBox
    Friend WithEvents btnAddUser As System.Windows.Forms.Button
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblDomain As System.Windows.Forms.Label
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents gbGroups As System.Windows.Forms.GroupBox
    Friend WithEvents chkAdmins As System.Windows.Forms.CheckBox
    Friend WithEvents chkActors As System.Windows.Forms.CheckBox
    Friend WithEvents chkClientUsers As System.Windows.Forms.CheckBox
End Class
