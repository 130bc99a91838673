<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PubRtAddArg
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PubRtAddArg))
        Me.btnAddRtArgCancel = New System.Windows.Forms.Button()
        Me.btnAddRtArgSave = New System.Windows.Forms.Button()
        Me.lblAddRtArgName = New System.Windows.Forms.Label()
        Me.txtAddRtArgName = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btnAddRtArgCancel
        '
        Me.btnAddRtArgCancel.Location = New System.Drawing.Point(148, 92)
        Me.btnAddRtArgCancel.Name = "btnAddRtArgCancel"
        Me.btnAddRtArgCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRtArgCancel.TabIndex = 3
        Me.btnAddRtArgCancel.Text = "Cancel"
        Me.btnAddRtArgCancel.UseVisualStyleBackColor = True
        '
        'btnAddRtArgSave
        '
        Me.btnAddRtArgSave.Location = New System.Drawing.Point(52, 92)
        Me.btnAddRtArgSave.Name = "btnAddRtArgSave"
        Me.btnAddRtArgSave.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRtArgSave.TabIndex = 2
        Me.btnAddRtArgSave.Text = "Save"
        Me.btnAddRtArgSave.UseVisualStyleBackColor = True
        '
        'lblAddRtArgName
        '
        Me.lblAddRtArgName.AutoSize = True
        Me.lblAddRtArgName.Location = New System.Drawing.Point(2, 23)
        Me.lblAddRtArgName.Name = "lblAddRtArgName"
        Me.lblAddRtArgName.Size = New System.Drawing.Size(108, 13)
        Me.lblAddRtArgName.TabIndex = 724
        Me.lblAddRtArgName.Text = "New Argument Name"
        '
        'txtAddRtArgName
        '
        Me.txtAddRtArgName.Location = New System.Drawing.Point(5, 49)
        Me.txtAddRtArgName.MaxLength = 50
        Me.txtAddRtArgName.Name = "txtAddRtArgName"
        Me.txtAddRtArgName.Size = New System.Drawing.Size(272, 20)
        Me.txtAddRtArgName.TabIndex = 1
        '
        'PubRtAddArg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 138)
        Me.Controls.Add(Me.txtAddRtArgName)
        Me.Controls.Add(Me.btnAddRtArgCancel)
        Me.Controls.Add(Me.btnAddRtArgSave)
        Me.Controls.Add(Me.lblAddRtArgName)
        Me.MinimizeBox = False
        Me.Name = "PubRtAddArg"
        Me.Text = "Add Routine Argument"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnAddRtArgCancel As System.Windows.Forms.Button
    Friend WithEvents btnAddRtArgSave As System.Windows.Forms.Button
    Friend WithEvents lblAddRtArgName As System.Windows.Forms.Label
    Friend WithEvents txtAddRtArgName As System.Windows.Forms.TextBox
End Class
