<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DealerContactDialog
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
        Me.wbContact = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'wbContact
        '
        Me.wbContact.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wbContact.Location = New System.Drawing.Point(0, 0)
        Me.wbContact.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbContact.Name = "wbContact"
        Me.wbContact.Size = New System.Drawing.Size(479, 262)
        Me.wbContact.TabIndex = 0
        '
        'DealerContactDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(479, 262)
        Me.Controls.Add(Me.wbContact)
        Me.Name = "DealerContact"
        Me.Text = "Dealer Contact"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents wbContact As System.Windows.Forms.WebBrowser

End Class
