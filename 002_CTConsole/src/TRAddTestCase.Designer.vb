<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TRAddTestCase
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TRAddTestCase))
        Me.txtTestCase = New System.Windows.Forms.TextBox()
        Me.lblTestCase = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtTestCase
        '
        Me.txtTestCase.Location = New System.Drawing.Point(196, 17)
        Me.txtTestCase.MaxLength = 25
        Me.txtTestCase.Name = "txtTestCase"
        Me.txtTestCase.Size = New System.Drawing.Size(220, 22)
        Me.txtTestCase.TabIndex = 2
        '
        'lblTestCase
        '
        Me.lblTestCase.AutoSize = True
        Me.lblTestCase.Location = New System.Drawing.Point(109, 20)
        Me.lblTestCase.Name = "lblTestCase"
        Me.lblTestCase.Size = New System.Drawing.Size(67, 16)
        Me.lblTestCase.TabIndex = 2
        Me.lblTestCase.Text = "Test Case"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(180, 54)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(276, 54)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'TRAddTestCase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 98)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtTestCase)
        Me.Controls.Add(Me.lblTestCase)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimizeBox = False
        Me.Name = "TRAddTestCase"
        Me.Text = "Add Test Case"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtTestCase As System.Windows.Forms.TextBox
    Friend WithEvents lblTestCase As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
