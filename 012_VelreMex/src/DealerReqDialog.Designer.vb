<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DealerReqDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DealerReqDialog))
        Me.lblMake = New System.Windows.Forms.Label()
        Me.cbMake = New System.Windows.Forms.ComboBox()
        Me.cbModel = New System.Windows.Forms.ComboBox()
        Me.lblModel = New System.Windows.Forms.Label()
        Me.cbYear = New System.Windows.Forms.ComboBox()
        Me.lblYear = New System.Windows.Forms.Label()
        Me.cbComp = New System.Windows.Forms.ComboBox()
        Me.lblComp = New System.Windows.Forms.Label()
        Me.lblPartDescr = New System.Windows.Forms.Label()
        Me.txtPartDescr = New System.Windows.Forms.TextBox()
        Me.txtComments = New System.Windows.Forms.TextBox()
        Me.lblComments = New System.Windows.Forms.Label()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.cbPart = New System.Windows.Forms.ComboBox()
        Me.lblPart = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMake
        '
        Me.lblMake.AutoSize = True
        Me.lblMake.Location = New System.Drawing.Point(21, 18)
        Me.lblMake.Name = "lblMake"
        Me.lblMake.Size = New System.Drawing.Size(72, 13)
        Me.lblMake.TabIndex = 0
        Me.lblMake.Text = "Vehicle Make"
        '
        'cbMake
        '
        Me.cbMake.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbMake.FormattingEnabled = True
        Me.cbMake.Location = New System.Drawing.Point(24, 34)
        Me.cbMake.Name = "cbMake"
        Me.cbMake.Size = New System.Drawing.Size(266, 21)
        Me.cbMake.TabIndex = 1
        '
        'cbModel
        '
        Me.cbModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbModel.FormattingEnabled = True
        Me.cbModel.Location = New System.Drawing.Point(24, 82)
        Me.cbModel.Name = "cbModel"
        Me.cbModel.Size = New System.Drawing.Size(266, 21)
        Me.cbModel.TabIndex = 3
        '
        'lblModel
        '
        Me.lblModel.AutoSize = True
        Me.lblModel.Location = New System.Drawing.Point(21, 66)
        Me.lblModel.Name = "lblModel"
        Me.lblModel.Size = New System.Drawing.Size(74, 13)
        Me.lblModel.TabIndex = 2
        Me.lblModel.Text = "Vehicle Model"
        '
        'cbYear
        '
        Me.cbYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbYear.FormattingEnabled = True
        Me.cbYear.Location = New System.Drawing.Point(24, 130)
        Me.cbYear.Name = "cbYear"
        Me.cbYear.Size = New System.Drawing.Size(266, 21)
        Me.cbYear.TabIndex = 5
        '
        'lblYear
        '
        Me.lblYear.AutoSize = True
        Me.lblYear.Location = New System.Drawing.Point(21, 114)
        Me.lblYear.Name = "lblYear"
        Me.lblYear.Size = New System.Drawing.Size(67, 13)
        Me.lblYear.TabIndex = 4
        Me.lblYear.Text = "Vehicle Year"
        '
        'cbComp
        '
        Me.cbComp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbComp.FormattingEnabled = True
        Me.cbComp.Location = New System.Drawing.Point(24, 178)
        Me.cbComp.Name = "cbComp"
        Me.cbComp.Size = New System.Drawing.Size(266, 21)
        Me.cbComp.TabIndex = 7
        '
        'lblComp
        '
        Me.lblComp.AutoSize = True
        Me.lblComp.Location = New System.Drawing.Point(21, 162)
        Me.lblComp.Name = "lblComp"
        Me.lblComp.Size = New System.Drawing.Size(99, 13)
        Me.lblComp.TabIndex = 6
        Me.lblComp.Text = "Vehicle Component"
        '
        'lblPartDescr
        '
        Me.lblPartDescr.AutoSize = True
        Me.lblPartDescr.Location = New System.Drawing.Point(354, 66)
        Me.lblPartDescr.Name = "lblPartDescr"
        Me.lblPartDescr.Size = New System.Drawing.Size(82, 13)
        Me.lblPartDescr.TabIndex = 8
        Me.lblPartDescr.Text = "Part Description"
        '
        'txtPartDescr
        '
        Me.txtPartDescr.Location = New System.Drawing.Point(357, 83)
        Me.txtPartDescr.MaxLength = 120
        Me.txtPartDescr.Multiline = True
        Me.txtPartDescr.Name = "txtPartDescr"
        Me.txtPartDescr.ReadOnly = True
        Me.txtPartDescr.Size = New System.Drawing.Size(266, 43)
        Me.txtPartDescr.TabIndex = 9
        '
        'txtComments
        '
        Me.txtComments.Location = New System.Drawing.Point(357, 156)
        Me.txtComments.MaxLength = 120
        Me.txtComments.Multiline = True
        Me.txtComments.Name = "txtComments"
        Me.txtComments.Size = New System.Drawing.Size(266, 43)
        Me.txtComments.TabIndex = 11
        '
        'lblComments
        '
        Me.lblComments.AutoSize = True
        Me.lblComments.Location = New System.Drawing.Point(354, 139)
        Me.lblComments.Name = "lblComments"
        Me.lblComments.Size = New System.Drawing.Size(56, 13)
        Me.lblComments.TabIndex = 10
        Me.lblComments.Text = "Comments"
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(284, 224)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 12
        Me.btnSend.Text = "Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'cbPart
        '
        Me.cbPart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPart.FormattingEnabled = True
        Me.cbPart.Location = New System.Drawing.Point(357, 34)
        Me.cbPart.Name = "cbPart"
        Me.cbPart.Size = New System.Drawing.Size(266, 21)
        Me.cbPart.TabIndex = 14
        '
        'lblPart
        '
        Me.lblPart.AutoSize = True
        Me.lblPart.Location = New System.Drawing.Point(354, 18)
        Me.lblPart.Name = "lblPart"
        Me.lblPart.Size = New System.Drawing.Size(64, 13)
        Me.lblPart.TabIndex = 13
        Me.lblPart.Text = "Vehicle Part"
        '
        'DealerReqDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(644, 262)
        Me.Controls.Add(Me.cbPart)
        Me.Controls.Add(Me.lblPart)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.txtComments)
        Me.Controls.Add(Me.lblComments)
        Me.Controls.Add(Me.txtPartDescr)
        Me.Controls.Add(Me.lblPartDescr)
        Me.Controls.Add(Me.cbComp)
        Me.Controls.Add(Me.lblComp)
        Me.Controls.Add(Me.cbYear)
        Me.Controls.Add(Me.lblYear)
        Me.Controls.Add(Me.cbModel)
        Me.Controls.Add(Me.lblModel)
        Me.Controls.Add(Me.cbMake)
        Me.Controls.Add(Me.lblMake)
        Me.Name = "DealerReqDialog"
        Me.Text = "Create Request"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMake As System.Windows.Forms.Label
    Friend WithEvents cbMake As System.Windows.Forms.ComboBox
    Friend WithEvents cbModel As System.Windows.Forms.ComboBox
    Friend WithEvents lblModel As System.Windows.Forms.Label
    Friend WithEvents cbYear As System.Windows.Forms.ComboBox
    Friend WithEvents lblYear As System.Windows.Forms.Label
    Friend WithEvents cbComp As System.Windows.Forms.ComboBox
    Friend WithEvents lblComp As System.Windows.Forms.Label
    Friend WithEvents lblPartDescr As System.Windows.Forms.Label
    Friend WithEvents txtPartDescr As System.Windows.Forms.TextBox
    Friend WithEvents txtComments As System.Windows.Forms.TextBox
    Friend WithEvents lblComments As System.Windows.Forms.Label
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents cbPart As System.Windows.Forms.ComboBox
    Friend WithEvents lblPart As System.Windows.Forms.Label

End Class
