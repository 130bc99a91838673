<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServerSetAddSetting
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ServerSetAddSetting))
        Me.lblInstance = New System.Windows.Forms.Label
        Me.txtInstance = New System.Windows.Forms.TextBox
        Me.txtApp = New System.Windows.Forms.TextBox
        Me.lblApp = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblSetting = New System.Windows.Forms.Label
        Me.txtSetting = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblInstance
        '
        Me.lblInstance.AutoSize = True
        Me.lblInstance.Location = New System.Drawing.Point(12, 20)
        Me.lblInstance.Name = "lblInstance"
        Me.lblInstance.Size = New System.Drawing.Size(57, 16)
        Me.lblInstance.TabIndex = 0
        Me.lblInstance.Text = "Instance"
        '
        'txtInstance
        '
        Me.txtInstance.Enabled = False
        Me.txtInstance.Location = New System.Drawing.Point(75, 17)
        Me.txtInstance.Name = "txtInstance"
        Me.txtInstance.ReadOnly = True
        Me.txtInstance.Size = New System.Drawing.Size(161, 22)
        Me.txtInstance.TabIndex = 1
        '
        'txtApp
        '
        Me.txtApp.Enabled = False
        Me.txtApp.Location = New System.Drawing.Point(334, 17)
        Me.txtApp.MaxLength = 15
        Me.txtApp.Name = "txtApp"
        Me.txtApp.ReadOnly = True
        Me.txtApp.Size = New System.Drawing.Size(161, 22)
        Me.txtApp.TabIndex = 2
        '
        'lblApp
        '
        Me.lblApp.AutoSize = True
        Me.lblApp.Location = New System.Drawing.Point(255, 20)
        Me.lblApp.Name = "lblApp"
        Me.lblApp.Size = New System.Drawing.Size(72, 16)
        Me.lblApp.TabIndex = 2
        Me.lblApp.Text = "Application"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(370, 54)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(466, 54)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblSetting
        '
        Me.lblSetting.AutoSize = True
        Me.lblSetting.Location = New System.Drawing.Point(511, 20)
        Me.lblSetting.Name = "lblSetting"
        Me.lblSetting.Size = New System.Drawing.Size(87, 16)
        Me.lblSetting.TabIndex = 5
        Me.lblSetting.Text = "Setting Name"
        '
        'txtSetting
        '
        Me.txtSetting.Location = New System.Drawing.Point(604, 17)
        Me.txtSetting.MaxLength = 50
        Me.txtSetting.Name = "txtSetting"
        Me.txtSetting.Size = New System.Drawing.Size(268, 22)
        Me.txtSetting.TabIndex = 1
        '
        'ServerSetAddSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(886, 98)
        Me.Controls.Add(Me.txtSetting)
        Me.Controls.Add(Me.lblSetting)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtApp)
        Me.Controls.Add(Me.lblApp)
        Me.Controls.Add(Me.txtInstance)
        Me.Controls.Add(Me.lblInstance)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimizeBox = False
        Me.Name = "ServerSetAddSetting"
        Me.Text = "Add Server Setting"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInstance As System.Windows.Forms.Label
    Friend WithEvents txtInstance As System.Windows.Forms.TextBox
    Friend WithEvents txtApp As System.Windows.Forms.TextBox
    Friend WithEvents lblApp As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblSetting As System.Windows.Forms.Label
    Friend WithEvents txtSetting As System.Windows.Forms.TextBox
End Class
