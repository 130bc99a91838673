<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ARAddSourceFile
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ARAddSourceFile))
        Me.lblSource = New System.Windows.Forms.Label
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.txtBinary = New System.Windows.Forms.TextBox
        Me.lblBinary = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblTemplate = New System.Windows.Forms.Label
        Me.lblSourceExt = New System.Windows.Forms.Label
        Me.lblBinaryExt = New System.Windows.Forms.Label
        Me.cbTemplate = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lblSource
        '
        Me.lblSource.AutoSize = True
        Me.lblSource.Location = New System.Drawing.Point(6, 20)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(112, 16)
        Me.lblSource.TabIndex = 0
        Me.lblSource.Text = "Source File Name"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(120, 17)
        Me.txtSource.MaxLength = 20
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(130, 22)
        Me.txtSource.TabIndex = 1
        '
        'txtBinary
        '
        Me.txtBinary.Location = New System.Drawing.Point(406, 17)
        Me.txtBinary.MaxLength = 20
        Me.txtBinary.Name = "txtBinary"
        Me.txtBinary.Size = New System.Drawing.Size(161, 22)
        Me.txtBinary.TabIndex = 2
        '
        'lblBinary
        '
        Me.lblBinary.AutoSize = True
        Me.lblBinary.Location = New System.Drawing.Point(294, 20)
        Me.lblBinary.Name = "lblBinary"
        Me.lblBinary.Size = New System.Drawing.Size(108, 16)
        Me.lblBinary.TabIndex = 2
        Me.lblBinary.Text = "Binary File Name"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(380, 56)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(476, 56)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblTemplate
        '
        Me.lblTemplate.AutoSize = True
        Me.lblTemplate.Location = New System.Drawing.Point(604, 21)
        Me.lblTemplate.Name = "lblTemplate"
        Me.lblTemplate.Size = New System.Drawing.Size(61, 16)
        Me.lblTemplate.TabIndex = 5
        Me.lblTemplate.Text = "Template"
        '
        'lblSourceExt
        '
        Me.lblSourceExt.AutoSize = True
        Me.lblSourceExt.Location = New System.Drawing.Point(251, 20)
        Me.lblSourceExt.Name = "lblSourceExt"
        Me.lblSourceExt.Size = New System.Drawing.Size(27, 16)
        Me.lblSourceExt.TabIndex = 6
        Me.lblSourceExt.Text = ".txt"
        '
        'lblBinaryExt
        '
        Me.lblBinaryExt.AutoSize = True
        Me.lblBinaryExt.Location = New System.Drawing.Point(570, 21)
        Me.lblBinaryExt.Name = "lblBinaryExt"
        Me.lblBinaryExt.Size = New System.Drawing.Size(25, 16)
        Me.lblBinaryExt.TabIndex = 7
        Me.lblBinaryExt.Text = ".dll"
        '
        'cbTemplate
        '
        Me.cbTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTemplate.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbTemplate.FormattingEnabled = True
        Me.cbTemplate.Location = New System.Drawing.Point(669, 17)
        Me.cbTemplate.Name = "cbTemplate"
        Me.cbTemplate.Size = New System.Drawing.Size(227, 22)
        Me.cbTemplate.TabIndex = 3
        '
        'ARAddSourceFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(903, 98)
        Me.Controls.Add(Me.cbTemplate)
        Me.Controls.Add(Me.lblBinaryExt)
        Me.Controls.Add(Me.lblSourceExt)
        Me.Controls.Add(Me.lblTemplate)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtBinary)
        Me.Controls.Add(Me.lblBinary)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.lblSource)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimizeBox = False
        Me.Name = "ARAddSourceFile"
        Me.Text = "Add Routine Source File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents txtBinary As System.Windows.Forms.TextBox
    Friend WithEvents lblBinary As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Friend WithEvents lblSourceExt As System.Windows.Forms.Label
    Friend WithEvents lblBinaryExt As System.Windows.Forms.Label
    Friend WithEvents cbTemplate As System.Windows.Forms.ComboBox
End Class
