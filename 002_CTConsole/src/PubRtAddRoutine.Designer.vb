<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PubRtAddRoutine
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PubRtAddRoutine))
        Me.lblAddRtPubRoutine = New System.Windows.Forms.Label()
        Me.cbAddRtPubRoutine = New System.Windows.Forms.ComboBox()
        Me.btnAddRtPubCancel = New System.Windows.Forms.Button()
        Me.btnAddRtPubSave = New System.Windows.Forms.Button()
        Me.lblAddRtPubNoneAvail = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblAddRtPubRoutine
        '
        Me.lblAddRtPubRoutine.AutoSize = True
        Me.lblAddRtPubRoutine.Location = New System.Drawing.Point(22, 18)
        Me.lblAddRtPubRoutine.Name = "lblAddRtPubRoutine"
        Me.lblAddRtPubRoutine.Size = New System.Drawing.Size(140, 16)
        Me.lblAddRtPubRoutine.TabIndex = 720
        Me.lblAddRtPubRoutine.Text = "Un-Published Routines"
        '
        'cbAddRtPubRoutine
        '
        Me.cbAddRtPubRoutine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAddRtPubRoutine.FormattingEnabled = True
        Me.cbAddRtPubRoutine.Location = New System.Drawing.Point(25, 47)
        Me.cbAddRtPubRoutine.Name = "cbAddRtPubRoutine"
        Me.cbAddRtPubRoutine.Size = New System.Drawing.Size(277, 24)
        Me.cbAddRtPubRoutine.TabIndex = 1
        '
        'btnAddRtPubCancel
        '
        Me.btnAddRtPubCancel.Location = New System.Drawing.Point(168, 87)
        Me.btnAddRtPubCancel.Name = "btnAddRtPubCancel"
        Me.btnAddRtPubCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRtPubCancel.TabIndex = 3
        Me.btnAddRtPubCancel.Text = "Cancel"
        Me.btnAddRtPubCancel.UseVisualStyleBackColor = True
        '
        'btnAddRtPubSave
        '
        Me.btnAddRtPubSave.Location = New System.Drawing.Point(72, 87)
        Me.btnAddRtPubSave.Name = "btnAddRtPubSave"
        Me.btnAddRtPubSave.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRtPubSave.TabIndex = 2
        Me.btnAddRtPubSave.Text = "Save"
        Me.btnAddRtPubSave.UseVisualStyleBackColor = True
        '
        'lblAddRtPubNoneAvail
        '
        Me.lblAddRtPubNoneAvail.AutoSize = True
        Me.lblAddRtPubNoneAvail.ForeColor = System.Drawing.Color.Red
        Me.lblAddRtPubNoneAvail.Location = New System.Drawing.Point(34, 120)
        Me.lblAddRtPubNoneAvail.Name = "lblAddRtPubNoneAvail"
        Me.lblAddRtPubNoneAvail.Size = New System.Drawing.Size(0, 16)
        Me.lblAddRtPubNoneAvail.TabIndex = 721
        Me.lblAddRtPubNoneAvail.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PubRtAddRoutine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(327, 177)
        Me.Controls.Add(Me.lblAddRtPubNoneAvail)
        Me.Controls.Add(Me.btnAddRtPubCancel)
        Me.Controls.Add(Me.btnAddRtPubSave)
        Me.Controls.Add(Me.cbAddRtPubRoutine)
        Me.Controls.Add(Me.lblAddRtPubRoutine)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimizeBox = False
        Me.Name = "PubRtAddRoutine"
        Me.Text = "Add Routine Publication"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblAddRtPubRoutine As System.Windows.Forms.Label
    Friend WithEvents cbAddRtPubRoutine As System.Windows.Forms.ComboBox
    Friend WithEvents btnAddRtPubCancel As System.Windows.Forms.Button
    Friend WithEvents btnAddRtPubSave As System.Windows.Forms.Button
    Friend WithEvents lblAddRtPubNoneAvail As System.Windows.Forms.Label
End Class
