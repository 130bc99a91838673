<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TickerGUIVehicle
    Inherits VelreMex.TickerBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TickerGUIVehicle))
        Me.tcTickerTabs = New System.Windows.Forms.TabControl()
        Me.tpRequests = New System.Windows.Forms.TabPage()
        Me.gpManualResp = New System.Windows.Forms.GroupBox()
        Me.btnSendManualResp = New System.Windows.Forms.Button()
        Me.txtManualResp = New System.Windows.Forms.TextBox()
        Me.lblManualResp = New System.Windows.Forms.Label()
        Me.gpRespOutputs = New System.Windows.Forms.GroupBox()
        Me.txtRespMatch = New System.Windows.Forms.TextBox()
        Me.lblRespExtraInfo = New System.Windows.Forms.Label()
        Me.txtRespExtraInfo = New System.Windows.Forms.TextBox()
        Me.lblRespMatch = New System.Windows.Forms.Label()
        Me.gpReqDetails = New System.Windows.Forms.GroupBox()
        Me.lblDealerContact = New System.Windows.Forms.LinkLabel()
        Me.lblReqInputComments = New System.Windows.Forms.Label()
        Me.txtReqInputComments = New System.Windows.Forms.TextBox()
        Me.lblReqInputPart = New System.Windows.Forms.Label()
        Me.txtReqInputZip = New System.Windows.Forms.TextBox()
        Me.lblReqInputZip = New System.Windows.Forms.Label()
        Me.txtReqInputComp = New System.Windows.Forms.TextBox()
        Me.lblReqInputComp = New System.Windows.Forms.Label()
        Me.txtReqInputYear = New System.Windows.Forms.TextBox()
        Me.lblReqInputYear = New System.Windows.Forms.Label()
        Me.txtReqInputModel = New System.Windows.Forms.TextBox()
        Me.lblReqInputModel = New System.Windows.Forms.Label()
        Me.txtReqInputMake = New System.Windows.Forms.TextBox()
        Me.lblReqInputMake = New System.Windows.Forms.Label()
        Me.txtReqInputPart = New System.Windows.Forms.TextBox()
        Me.gpRequests = New System.Windows.Forms.GroupBox()
        Me.lvRequests = New System.Windows.Forms.ListView()
        Me.chImage = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chReqID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chConvID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chFileName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chPrivacy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chUser = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chRoutine = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tpMyReq = New System.Windows.Forms.TabPage()
        Me.btnNewRequest = New System.Windows.Forms.Button()
        Me.gpMyRequestResponses = New System.Windows.Forms.GroupBox()
        Me.lvMyRequestResponses = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.gpMyRequests = New System.Windows.Forms.GroupBox()
        Me.lvMyRequests = New System.Windows.Forms.ListView()
        Me.chReqIDMy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chConvIDMy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chTimeMy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg1My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg2My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg3My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg4My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg5My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInArg6My = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tpChats = New System.Windows.Forms.TabPage()
        Me.lblConversations = New System.Windows.Forms.Label()
        Me.lvConversations = New System.Windows.Forms.ListView()
        Me.chChatReqID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatConvID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatReqTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chLastTxmnTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatPrivacy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatUser = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatRoutine = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatInput1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatInput2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatInput3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatInput4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chChatInput5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserGuideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SubmitSupportRequestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblDealerRespContact = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMyRequestsRespTxt = New System.Windows.Forms.TextBox()
        Me.tcTickerTabs.SuspendLayout()
        Me.tpRequests.SuspendLayout()
        Me.gpManualResp.SuspendLayout()
        Me.gpRespOutputs.SuspendLayout()
        Me.gpReqDetails.SuspendLayout()
        Me.gpRequests.SuspendLayout()
        Me.tpMyReq.SuspendLayout()
        Me.gpMyRequestResponses.SuspendLayout()
        Me.gpMyRequests.SuspendLayout()
        Me.tpChats.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'moTabImageList
        '
        Me.moTabImageList.Images.SetKeyName(0, "")
        Me.moTabImageList.Images.SetKeyName(1, "")
        '
        'moRequestImageList
        '
        Me.moRequestImageList.Images.SetKeyName(0, "")
        Me.moRequestImageList.Images.SetKeyName(1, "")
        '
        'tcTickerTabs
        '
        Me.tcTickerTabs.Controls.Add(Me.tpRequests)
        Me.tcTickerTabs.Controls.Add(Me.tpMyReq)
        Me.tcTickerTabs.Controls.Add(Me.tpChats)
        Me.tcTickerTabs.Location = New System.Drawing.Point(3, 24)
        Me.tcTickerTabs.Name = "tcTickerTabs"
        Me.tcTickerTabs.SelectedIndex = 0
        Me.tcTickerTabs.Size = New System.Drawing.Size(844, 700)
        Me.tcTickerTabs.TabIndex = 0
        '
        'tpRequests
        '
        Me.tpRequests.Controls.Add(Me.gpManualResp)
        Me.tpRequests.Controls.Add(Me.gpRespOutputs)
        Me.tpRequests.Controls.Add(Me.gpReqDetails)
        Me.tpRequests.Controls.Add(Me.gpRequests)
        Me.tpRequests.Location = New System.Drawing.Point(4, 22)
        Me.tpRequests.Name = "tpRequests"
        Me.tpRequests.Padding = New System.Windows.Forms.Padding(3)
        Me.tpRequests.Size = New System.Drawing.Size(836, 674)
        Me.tpRequests.TabIndex = 0
        Me.tpRequests.Text = "Internet Requests       "
        Me.tpRequests.UseVisualStyleBackColor = True
        '
        'gpManualResp
        '
        Me.gpManualResp.Controls.Add(Me.btnSendManualResp)
        Me.gpManualResp.Controls.Add(Me.txtManualResp)
        Me.gpManualResp.Controls.Add(Me.lblManualResp)
        Me.gpManualResp.Location = New System.Drawing.Point(22, 544)
        Me.gpManualResp.Name = "gpManualResp"
        Me.gpManualResp.Size = New System.Drawing.Size(792, 124)
        Me.gpManualResp.TabIndex = 4
        Me.gpManualResp.TabStop = False
        Me.gpManualResp.Text = "Your Response"
        '
        'btnSendManualResp
        '
        Me.btnSendManualResp.Location = New System.Drawing.Point(355, 95)
        Me.btnSendManualResp.Name = "btnSendManualResp"
        Me.btnSendManualResp.Size = New System.Drawing.Size(75, 23)
        Me.btnSendManualResp.TabIndex = 631
        Me.btnSendManualResp.Text = "Send"
        Me.btnSendManualResp.UseVisualStyleBackColor = True
        '
        'txtManualResp
        '
        Me.txtManualResp.Location = New System.Drawing.Point(100, 15)
        Me.txtManualResp.MaxLength = 800
        Me.txtManualResp.Multiline = True
        Me.txtManualResp.Name = "txtManualResp"
        Me.txtManualResp.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtManualResp.Size = New System.Drawing.Size(675, 69)
        Me.txtManualResp.TabIndex = 629
        '
        'lblManualResp
        '
        Me.lblManualResp.AutoSize = True
        Me.lblManualResp.Location = New System.Drawing.Point(27, 22)
        Me.lblManualResp.Name = "lblManualResp"
        Me.lblManualResp.Size = New System.Drawing.Size(55, 13)
        Me.lblManualResp.TabIndex = 606
        Me.lblManualResp.Text = "Response"
        '
        'gpRespOutputs
        '
        Me.gpRespOutputs.Controls.Add(Me.txtRespMatch)
        Me.gpRespOutputs.Controls.Add(Me.lblRespExtraInfo)
        Me.gpRespOutputs.Controls.Add(Me.txtRespExtraInfo)
        Me.gpRespOutputs.Controls.Add(Me.lblRespMatch)
        Me.gpRespOutputs.Location = New System.Drawing.Point(22, 446)
        Me.gpRespOutputs.Name = "gpRespOutputs"
        Me.gpRespOutputs.Size = New System.Drawing.Size(792, 90)
        Me.gpRespOutputs.TabIndex = 2
        Me.gpRespOutputs.TabStop = False
        Me.gpRespOutputs.Text = "Local Result"
        '
        'txtRespMatch
        '
        Me.txtRespMatch.Location = New System.Drawing.Point(18, 31)
        Me.txtRespMatch.Multiline = True
        Me.txtRespMatch.Name = "txtRespMatch"
        Me.txtRespMatch.ReadOnly = True
        Me.txtRespMatch.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtRespMatch.Size = New System.Drawing.Size(360, 42)
        Me.txtRespMatch.TabIndex = 625
        '
        'lblRespExtraInfo
        '
        Me.lblRespExtraInfo.AutoSize = True
        Me.lblRespExtraInfo.Location = New System.Drawing.Point(562, 15)
        Me.lblRespExtraInfo.Name = "lblRespExtraInfo"
        Me.lblRespExtraInfo.Size = New System.Drawing.Size(86, 13)
        Me.lblRespExtraInfo.TabIndex = 608
        Me.lblRespExtraInfo.Text = "Extra Information"
        '
        'txtRespExtraInfo
        '
        Me.txtRespExtraInfo.Location = New System.Drawing.Point(415, 31)
        Me.txtRespExtraInfo.Multiline = True
        Me.txtRespExtraInfo.Name = "txtRespExtraInfo"
        Me.txtRespExtraInfo.ReadOnly = True
        Me.txtRespExtraInfo.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtRespExtraInfo.Size = New System.Drawing.Size(360, 42)
        Me.txtRespExtraInfo.TabIndex = 627
        '
        'lblRespMatch
        '
        Me.lblRespMatch.AutoSize = True
        Me.lblRespMatch.Location = New System.Drawing.Point(153, 15)
        Me.lblRespMatch.Name = "lblRespMatch"
        Me.lblRespMatch.Size = New System.Drawing.Size(37, 13)
        Me.lblRespMatch.TabIndex = 606
        Me.lblRespMatch.Text = "Match"
        '
        'gpReqDetails
        '
        Me.gpReqDetails.Controls.Add(Me.lblDealerContact)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputComments)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputComments)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputPart)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputZip)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputZip)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputComp)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputComp)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputYear)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputYear)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputModel)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputModel)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputMake)
        Me.gpReqDetails.Controls.Add(Me.lblReqInputMake)
        Me.gpReqDetails.Controls.Add(Me.txtReqInputPart)
        Me.gpReqDetails.Location = New System.Drawing.Point(22, 236)
        Me.gpReqDetails.Name = "gpReqDetails"
        Me.gpReqDetails.Size = New System.Drawing.Size(792, 194)
        Me.gpReqDetails.TabIndex = 1
        Me.gpReqDetails.TabStop = False
        Me.gpReqDetails.Text = "Request Details"
        '
        'lblDealerContact
        '
        Me.lblDealerContact.AutoSize = True
        Me.lblDealerContact.Location = New System.Drawing.Point(539, 172)
        Me.lblDealerContact.Name = "lblDealerContact"
        Me.lblDealerContact.Size = New System.Drawing.Size(133, 13)
        Me.lblDealerContact.TabIndex = 623
        Me.lblDealerContact.TabStop = True
        Me.lblDealerContact.Text = "Dealer Contact Information"
        Me.lblDealerContact.Visible = False
        '
        'lblReqInputComments
        '
        Me.lblReqInputComments.AutoSize = True
        Me.lblReqInputComments.Location = New System.Drawing.Point(362, 104)
        Me.lblReqInputComments.Name = "lblReqInputComments"
        Me.lblReqInputComments.Size = New System.Drawing.Size(56, 13)
        Me.lblReqInputComments.TabIndex = 620
        Me.lblReqInputComments.Text = "Comments"
        '
        'txtReqInputComments
        '
        Me.txtReqInputComments.Location = New System.Drawing.Point(439, 104)
        Me.txtReqInputComments.Multiline = True
        Me.txtReqInputComments.Name = "txtReqInputComments"
        Me.txtReqInputComments.ReadOnly = True
        Me.txtReqInputComments.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtReqInputComments.Size = New System.Drawing.Size(336, 65)
        Me.txtReqInputComments.TabIndex = 621
        '
        'lblReqInputPart
        '
        Me.lblReqInputPart.AutoSize = True
        Me.lblReqInputPart.Location = New System.Drawing.Point(362, 25)
        Me.lblReqInputPart.Name = "lblReqInputPart"
        Me.lblReqInputPart.Size = New System.Drawing.Size(26, 13)
        Me.lblReqInputPart.TabIndex = 618
        Me.lblReqInputPart.Text = "Part"
        '
        'txtReqInputZip
        '
        Me.txtReqInputZip.Location = New System.Drawing.Point(100, 160)
        Me.txtReqInputZip.Name = "txtReqInputZip"
        Me.txtReqInputZip.ReadOnly = True
        Me.txtReqInputZip.Size = New System.Drawing.Size(187, 20)
        Me.txtReqInputZip.TabIndex = 617
        '
        'lblReqInputZip
        '
        Me.lblReqInputZip.AutoSize = True
        Me.lblReqInputZip.Location = New System.Drawing.Point(15, 163)
        Me.lblReqInputZip.Name = "lblReqInputZip"
        Me.lblReqInputZip.Size = New System.Drawing.Size(64, 13)
        Me.lblReqInputZip.TabIndex = 616
        Me.lblReqInputZip.Text = "Postal Code"
        '
        'txtReqInputComp
        '
        Me.txtReqInputComp.Location = New System.Drawing.Point(100, 125)
        Me.txtReqInputComp.Name = "txtReqInputComp"
        Me.txtReqInputComp.ReadOnly = True
        Me.txtReqInputComp.Size = New System.Drawing.Size(187, 20)
        Me.txtReqInputComp.TabIndex = 615
        '
        'lblReqInputComp
        '
        Me.lblReqInputComp.AutoSize = True
        Me.lblReqInputComp.Location = New System.Drawing.Point(15, 128)
        Me.lblReqInputComp.Name = "lblReqInputComp"
        Me.lblReqInputComp.Size = New System.Drawing.Size(61, 13)
        Me.lblReqInputComp.TabIndex = 614
        Me.lblReqInputComp.Text = "Component"
        '
        'txtReqInputYear
        '
        Me.txtReqInputYear.Location = New System.Drawing.Point(100, 93)
        Me.txtReqInputYear.Name = "txtReqInputYear"
        Me.txtReqInputYear.ReadOnly = True
        Me.txtReqInputYear.Size = New System.Drawing.Size(187, 20)
        Me.txtReqInputYear.TabIndex = 613
        '
        'lblReqInputYear
        '
        Me.lblReqInputYear.AutoSize = True
        Me.lblReqInputYear.Location = New System.Drawing.Point(15, 96)
        Me.lblReqInputYear.Name = "lblReqInputYear"
        Me.lblReqInputYear.Size = New System.Drawing.Size(29, 13)
        Me.lblReqInputYear.TabIndex = 612
        Me.lblReqInputYear.Text = "Year"
        '
        'txtReqInputModel
        '
        Me.txtReqInputModel.Location = New System.Drawing.Point(100, 58)
        Me.txtReqInputModel.Name = "txtReqInputModel"
        Me.txtReqInputModel.ReadOnly = True
        Me.txtReqInputModel.Size = New System.Drawing.Size(187, 20)
        Me.txtReqInputModel.TabIndex = 611
        '
        'lblReqInputModel
        '
        Me.lblReqInputModel.AutoSize = True
        Me.lblReqInputModel.Location = New System.Drawing.Point(15, 61)
        Me.lblReqInputModel.Name = "lblReqInputModel"
        Me.lblReqInputModel.Size = New System.Drawing.Size(36, 13)
        Me.lblReqInputModel.TabIndex = 610
        Me.lblReqInputModel.Text = "Model"
        '
        'txtReqInputMake
        '
        Me.txtReqInputMake.Location = New System.Drawing.Point(100, 22)
        Me.txtReqInputMake.Name = "txtReqInputMake"
        Me.txtReqInputMake.ReadOnly = True
        Me.txtReqInputMake.Size = New System.Drawing.Size(187, 20)
        Me.txtReqInputMake.TabIndex = 609
        '
        'lblReqInputMake
        '
        Me.lblReqInputMake.AutoSize = True
        Me.lblReqInputMake.Location = New System.Drawing.Point(15, 25)
        Me.lblReqInputMake.Name = "lblReqInputMake"
        Me.lblReqInputMake.Size = New System.Drawing.Size(34, 13)
        Me.lblReqInputMake.TabIndex = 608
        Me.lblReqInputMake.Text = "Make"
        '
        'txtReqInputPart
        '
        Me.txtReqInputPart.Location = New System.Drawing.Point(439, 25)
        Me.txtReqInputPart.Multiline = True
        Me.txtReqInputPart.Name = "txtReqInputPart"
        Me.txtReqInputPart.ReadOnly = True
        Me.txtReqInputPart.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtReqInputPart.Size = New System.Drawing.Size(336, 65)
        Me.txtReqInputPart.TabIndex = 619
        '
        'gpRequests
        '
        Me.gpRequests.Controls.Add(Me.lvRequests)
        Me.gpRequests.Location = New System.Drawing.Point(6, 2)
        Me.gpRequests.Name = "gpRequests"
        Me.gpRequests.Size = New System.Drawing.Size(824, 226)
        Me.gpRequests.TabIndex = 0
        Me.gpRequests.TabStop = False
        Me.gpRequests.Text = "Requests"
        '
        'lvRequests
        '
        Me.lvRequests.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chImage, Me.chReqID, Me.chConvID, Me.chFileName, Me.chTime, Me.chPrivacy, Me.chUser, Me.chSource, Me.chRoutine, Me.chInArg1, Me.chInArg2, Me.chInArg3, Me.chInArg4, Me.chInArg5, Me.chInArg6, Me.chInArg7})
        Me.lvRequests.Font = New System.Drawing.Font(LISTVIEWFONTNAME, LISTVIEWFONTSIZE, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvRequests.FullRowSelect = True
        Me.lvRequests.GridLines = True
        Me.lvRequests.HideSelection = False
        Me.lvRequests.Location = New System.Drawing.Point(16, 19)
        Me.lvRequests.MultiSelect = False
        Me.lvRequests.Name = "lvRequests"
        Me.lvRequests.Size = New System.Drawing.Size(792, 197)
        Me.lvRequests.TabIndex = 605
        Me.lvRequests.UseCompatibleStateImageBehavior = False
        '
        'chImage
        '
        Me.chImage.Text = "D"
        Me.chImage.Width = 25
        '
        'chReqID
        '
        Me.chReqID.Text = "Request ID"
        Me.chReqID.Width = 0
        '
        'chConvID
        '
        Me.chConvID.Text = "Conversation ID"
        Me.chConvID.Width = 0
        '
        'chFileName
        '
        Me.chFileName.Text = "File Name"
        Me.chFileName.Width = 0
        '
        'chTime
        '
        Me.chTime.Text = "Time"
        Me.chTime.Width = 125
        '
        'chPrivacy
        '
        Me.chPrivacy.Text = "Privacy"
        Me.chPrivacy.Width = 0
        '
        'chUser
        '
        Me.chUser.Text = "User"
        Me.chUser.Width = 0
        '
        'chSource
        '
        Me.chSource.Text = "Source"
        Me.chSource.Width = 0
        '
        'chRoutine
        '
        Me.chRoutine.Text = "Routine"
        Me.chRoutine.Width = 0
        '
        'chInArg1
        '
        Me.chInArg1.Text = "Make"
        Me.chInArg1.Width = 80
        '
        'chInArg2
        '
        Me.chInArg2.Text = "Model"
        Me.chInArg2.Width = 80
        '
        'chInArg3
        '
        Me.chInArg3.Text = "Year"
        Me.chInArg3.Width = 40
        '
        'chInArg4
        '
        Me.chInArg4.Text = "Component"
        Me.chInArg4.Width = 80
        '
        'chInArg5
        '
        Me.chInArg5.Text = "Part"
        Me.chInArg5.Width = 135
        '
        'chInArg6
        '
        Me.chInArg6.Text = "Comments"
        Me.chInArg6.Width = 100
        '
        'chInArg7
        '
        Me.chInArg7.Text = "Postal Code"
        '
        'tpMyReq
        '
        Me.tpMyReq.Controls.Add(Me.Label1)
        Me.tpMyReq.Controls.Add(Me.txtMyRequestsRespTxt)
        Me.tpMyReq.Controls.Add(Me.lblDealerRespContact)
        Me.tpMyReq.Controls.Add(Me.btnNewRequest)
        Me.tpMyReq.Controls.Add(Me.gpMyRequestResponses)
        Me.tpMyReq.Controls.Add(Me.gpMyRequests)
        Me.tpMyReq.Location = New System.Drawing.Point(4, 22)
        Me.tpMyReq.Name = "tpMyReq"
        Me.tpMyReq.Size = New System.Drawing.Size(836, 674)
        Me.tpMyReq.TabIndex = 3
        Me.tpMyReq.Text = "My Requests       "
        Me.tpMyReq.UseVisualStyleBackColor = True
        '
        'btnNewRequest
        '
        Me.btnNewRequest.Location = New System.Drawing.Point(349, 235)
        Me.btnNewRequest.Name = "btnNewRequest"
        Me.btnNewRequest.Size = New System.Drawing.Size(100, 23)
        Me.btnNewRequest.TabIndex = 707
        Me.btnNewRequest.Text = "New Request"
        Me.btnNewRequest.UseVisualStyleBackColor = True
        '
        'gpMyRequestResponses
        '
        Me.gpMyRequestResponses.Controls.Add(Me.lvMyRequestResponses)
        Me.gpMyRequestResponses.Location = New System.Drawing.Point(5, 304)
        Me.gpMyRequestResponses.Name = "gpMyRequestResponses"
        Me.gpMyRequestResponses.Size = New System.Drawing.Size(824, 226)
        Me.gpMyRequestResponses.TabIndex = 2
        Me.gpMyRequestResponses.TabStop = False
        Me.gpMyRequestResponses.Text = "Responses"
        '
        'lvMyRequestResponses
        '
        Me.lvMyRequestResponses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10})
        Me.lvMyRequestResponses.Font = New System.Drawing.Font(LISTVIEWFONTNAME, LISTVIEWFONTSIZE, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvMyRequestResponses.FullRowSelect = True
        Me.lvMyRequestResponses.GridLines = True
        Me.lvMyRequestResponses.HideSelection = False
        Me.lvMyRequestResponses.Location = New System.Drawing.Point(16, 19)
        Me.lvMyRequestResponses.MultiSelect = False
        Me.lvMyRequestResponses.Name = "lvMyRequestResponses"
        Me.lvMyRequestResponses.Size = New System.Drawing.Size(792, 197)
        Me.lvMyRequestResponses.TabIndex = 709
        Me.lvMyRequestResponses.UseCompatibleStateImageBehavior = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Request ID"
        Me.ColumnHeader1.Width = 0
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Conversation ID"
        Me.ColumnHeader2.Width = 0
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "File Name"
        Me.ColumnHeader3.Width = 0
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Time"
        Me.ColumnHeader4.Width = 130
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Privacy"
        Me.ColumnHeader5.Width = 0
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "User"
        Me.ColumnHeader6.Width = 0
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Source"
        Me.ColumnHeader7.Width = 0
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Routine"
        Me.ColumnHeader8.Width = 0
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "Orig Req"
        Me.ColumnHeader9.Width = 0
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "Response"
        Me.ColumnHeader10.Width = 350
        '
        'gpMyRequests
        '
        Me.gpMyRequests.Controls.Add(Me.lvMyRequests)
        Me.gpMyRequests.Location = New System.Drawing.Point(5, 3)
        Me.gpMyRequests.Name = "gpMyRequests"
        Me.gpMyRequests.Size = New System.Drawing.Size(824, 226)
        Me.gpMyRequests.TabIndex = 1
        Me.gpMyRequests.TabStop = False
        Me.gpMyRequests.Text = "My Requests"
        '
        'lvMyRequests
        '
        Me.lvMyRequests.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chReqIDMy, Me.chConvIDMy, Me.chTimeMy, Me.chInArg1My, Me.chInArg2My, Me.chInArg3My, Me.chInArg4My, Me.chInArg5My, Me.chInArg6My})
        Me.lvMyRequests.Font = New System.Drawing.Font(LISTVIEWFONTNAME, LISTVIEWFONTSIZE, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvMyRequests.FullRowSelect = True
        Me.lvMyRequests.GridLines = True
        Me.lvMyRequests.HideSelection = False
        Me.lvMyRequests.Location = New System.Drawing.Point(16, 19)
        Me.lvMyRequests.MultiSelect = False
        Me.lvMyRequests.Name = "lvMyRequests"
        Me.lvMyRequests.Size = New System.Drawing.Size(792, 197)
        Me.lvMyRequests.TabIndex = 705
        Me.lvMyRequests.UseCompatibleStateImageBehavior = False
        '
        'chReqIDMy
        '
        Me.chReqIDMy.Text = "Request ID"
        Me.chReqIDMy.Width = 0
        '
        'chConvIDMy
        '
        Me.chConvIDMy.Text = "Conversation ID"
        Me.chConvIDMy.Width = 0
        '
        'chTimeMy
        '
        Me.chTimeMy.Text = "Time"
        Me.chTimeMy.Width = 125
        '
        'chInArg1My
        '
        Me.chInArg1My.Text = "Make"
        Me.chInArg1My.Width = 85
        '
        'chInArg2My
        '
        Me.chInArg2My.Text = "Model"
        Me.chInArg2My.Width = 85
        '
        'chInArg3My
        '
        Me.chInArg3My.Text = "Year"
        Me.chInArg3My.Width = 55
        '
        'chInArg4My
        '
        Me.chInArg4My.Text = "Component"
        Me.chInArg4My.Width = 85
        '
        'chInArg5My
        '
        Me.chInArg5My.Text = "Part"
        Me.chInArg5My.Width = 90
        '
        'chInArg6My
        '
        Me.chInArg6My.Text = "Comments"
        Me.chInArg6My.Width = 210
        '
        'tpChats
        '
        Me.tpChats.Controls.Add(Me.lblConversations)
        Me.tpChats.Controls.Add(Me.lvConversations)
        Me.tpChats.Location = New System.Drawing.Point(4, 22)
        Me.tpChats.Name = "tpChats"
        Me.tpChats.Padding = New System.Windows.Forms.Padding(3)
        Me.tpChats.Size = New System.Drawing.Size(836, 674)
        Me.tpChats.TabIndex = 1
        Me.tpChats.Text = "Chats       "
        Me.tpChats.UseVisualStyleBackColor = True
        '
        'lblConversations
        '
        Me.lblConversations.AutoSize = True
        Me.lblConversations.Location = New System.Drawing.Point(16, 12)
        Me.lblConversations.Name = "lblConversations"
        Me.lblConversations.Size = New System.Drawing.Size(99, 13)
        Me.lblConversations.TabIndex = 607
        Me.lblConversations.Text = "Chat Conversations"
        '
        'lvConversations
        '
        Me.lvConversations.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chChatReqID, Me.chChatConvID, Me.chChatReqTime, Me.chLastTxmnTime, Me.chChatPrivacy, Me.chChatUser, Me.chChatSource, Me.chChatRoutine, Me.chChatInput1, Me.chChatInput2, Me.chChatInput3, Me.chChatInput4, Me.chChatInput5})
        Me.lvConversations.Font = New System.Drawing.Font(LISTVIEWFONTNAME, LISTVIEWFONTSIZE, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvConversations.FullRowSelect = True
        Me.lvConversations.GridLines = True
        Me.lvConversations.HideSelection = False
        Me.lvConversations.Location = New System.Drawing.Point(19, 34)
        Me.lvConversations.MultiSelect = False
        Me.lvConversations.Name = "lvConversations"
        Me.lvConversations.Size = New System.Drawing.Size(792, 617)
        Me.lvConversations.TabIndex = 606
        Me.lvConversations.UseCompatibleStateImageBehavior = False
        '
        'chChatReqID
        '
        Me.chChatReqID.Text = "Request ID"
        Me.chChatReqID.Width = 0
        '
        'chChatConvID
        '
        Me.chChatConvID.Text = "Conversation ID"
        Me.chChatConvID.Width = 0
        '
        'chChatReqTime
        '
        Me.chChatReqTime.Text = "Request Time"
        Me.chChatReqTime.Width = 130
        '
        'chLastTxmnTime
        '
        Me.chLastTxmnTime.Text = "Last Update"
        Me.chLastTxmnTime.Width = 130
        '
        'chChatPrivacy
        '
        Me.chChatPrivacy.Text = "Privacy"
        Me.chChatPrivacy.Width = 100
        '
        'chChatUser
        '
        Me.chChatUser.Text = "User"
        Me.chChatUser.Width = 75
        '
        'chChatSource
        '
        Me.chChatSource.Text = "Source"
        Me.chChatSource.Width = 75
        '
        'chChatRoutine
        '
        Me.chChatRoutine.Text = "Routine"
        Me.chChatRoutine.Width = 120
        '
        'chChatInput1
        '
        Me.chChatInput1.Text = "Input1"
        Me.chChatInput1.Width = 75
        '
        'chChatInput2
        '
        Me.chChatInput2.Text = "Input2"
        Me.chChatInput2.Width = 75
        '
        'chChatInput3
        '
        Me.chChatInput3.Text = "Input3"
        Me.chChatInput3.Width = 75
        '
        'chChatInput4
        '
        Me.chChatInput4.Text = "Input4"
        Me.chChatInput4.Width = 75
        '
        'chChatInput5
        '
        Me.chChatInput5.Text = "Input5"
        Me.chChatInput5.Width = 75
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(853, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UserGuideToolStripMenuItem, Me.SubmitSupportRequestToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'UserGuideToolStripMenuItem
        '
        Me.UserGuideToolStripMenuItem.Name = "UserGuideToolStripMenuItem"
        Me.UserGuideToolStripMenuItem.Size = New System.Drawing.Size(202, 22)
        Me.UserGuideToolStripMenuItem.Text = "User Guide"
        '
        'SubmitSupportRequestToolStripMenuItem
        '
        Me.SubmitSupportRequestToolStripMenuItem.Name = "SubmitSupportRequestToolStripMenuItem"
        Me.SubmitSupportRequestToolStripMenuItem.Size = New System.Drawing.Size(202, 22)
        Me.SubmitSupportRequestToolStripMenuItem.Text = "Submit Support Request"
        '
        'lblDealerRespContact
        '
        Me.lblDealerRespContact.AutoSize = True
        Me.lblDealerRespContact.Location = New System.Drawing.Point(55, 546)
        Me.lblDealerRespContact.Name = "lblDealerRespContact"
        Me.lblDealerRespContact.Size = New System.Drawing.Size(133, 13)
        Me.lblDealerRespContact.TabIndex = 711
        Me.lblDealerRespContact.TabStop = True
        Me.lblDealerRespContact.Text = "Dealer Contact Information"
        Me.lblDealerRespContact.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(260, 546)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 709
        Me.Label1.Text = "Dealer Response"
        '
        'txtMyRequestsRespTxt
        '
        Me.txtMyRequestsRespTxt.Location = New System.Drawing.Point(372, 546)
        Me.txtMyRequestsRespTxt.Multiline = True
        Me.txtMyRequestsRespTxt.Name = "txtMyRequestsRespTxt"
        Me.txtMyRequestsRespTxt.ReadOnly = True
        Me.txtMyRequestsRespTxt.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMyRequestsRespTxt.Size = New System.Drawing.Size(406, 65)
        Me.txtMyRequestsRespTxt.TabIndex = 713
        '
        'TickerGUIVehicle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(853, 728)
        Me.Controls.Add(Me.tcTickerTabs)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "TickerGUIVehicle"
        Me.Text = "Part Chatter"
        Me.tcTickerTabs.ResumeLayout(False)
        Me.tpRequests.ResumeLayout(False)
        Me.gpManualResp.ResumeLayout(False)
        Me.gpManualResp.PerformLayout()
        Me.gpRespOutputs.ResumeLayout(False)
        Me.gpRespOutputs.PerformLayout()
        Me.gpReqDetails.ResumeLayout(False)
        Me.gpReqDetails.PerformLayout()
        Me.gpRequests.ResumeLayout(False)
        Me.tpMyReq.ResumeLayout(False)
        Me.tpMyReq.PerformLayout()
        Me.gpMyRequestResponses.ResumeLayout(False)
        Me.gpMyRequests.ResumeLayout(False)
        Me.tpChats.ResumeLayout(False)
        Me.tpChats.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tcTickerTabs As System.Windows.Forms.TabControl
    Friend WithEvents tpRequests As System.Windows.Forms.TabPage
    Friend WithEvents tpChats As System.Windows.Forms.TabPage
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents gpRequests As System.Windows.Forms.GroupBox
    Friend WithEvents lvRequests As System.Windows.Forms.ListView
    Friend WithEvents chTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chSource As System.Windows.Forms.ColumnHeader
    Friend WithEvents chRoutine As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chReqID As System.Windows.Forms.ColumnHeader
    Friend WithEvents chConvID As System.Windows.Forms.ColumnHeader
    Friend WithEvents gpReqDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblReqInputMake As System.Windows.Forms.Label
    Friend WithEvents txtReqInputPart As System.Windows.Forms.TextBox
    Friend WithEvents chFileName As System.Windows.Forms.ColumnHeader
    Friend WithEvents gpRespOutputs As System.Windows.Forms.GroupBox
    Friend WithEvents lblRespExtraInfo As System.Windows.Forms.Label
    Friend WithEvents txtRespExtraInfo As System.Windows.Forms.TextBox
    Friend WithEvents lblRespMatch As System.Windows.Forms.Label
    Friend WithEvents lblConversations As System.Windows.Forms.Label
    Friend WithEvents lvConversations As System.Windows.Forms.ListView
    Friend WithEvents chChatReqID As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatConvID As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatReqTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chLastTxmnTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatSource As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatRoutine As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatInput1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatInput2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatInput3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatInput4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatInput5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPrivacy As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatPrivacy As System.Windows.Forms.ColumnHeader
    Friend WithEvents chUser As System.Windows.Forms.ColumnHeader
    Friend WithEvents chChatUser As System.Windows.Forms.ColumnHeader
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UserGuideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubmitSupportRequestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tpMyReq As System.Windows.Forms.TabPage
    Friend WithEvents chInArg6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents gpMyRequests As System.Windows.Forms.GroupBox
    Friend WithEvents lvMyRequests As System.Windows.Forms.ListView
    Friend WithEvents chReqIDMy As System.Windows.Forms.ColumnHeader
    Friend WithEvents chConvIDMy As System.Windows.Forms.ColumnHeader
    Friend WithEvents chTimeMy As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg1My As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg2My As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg3My As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg4My As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg5My As System.Windows.Forms.ColumnHeader
    Friend WithEvents chInArg6My As System.Windows.Forms.ColumnHeader
    Friend WithEvents gpMyRequestResponses As System.Windows.Forms.GroupBox
    Friend WithEvents lvMyRequestResponses As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtRespMatch As System.Windows.Forms.TextBox
    Friend WithEvents btnNewRequest As System.Windows.Forms.Button
    Friend WithEvents txtReqInputMake As System.Windows.Forms.TextBox
    Friend WithEvents lblReqInputPart As System.Windows.Forms.Label
    Friend WithEvents txtReqInputZip As System.Windows.Forms.TextBox
    Friend WithEvents lblReqInputZip As System.Windows.Forms.Label
    Friend WithEvents txtReqInputComp As System.Windows.Forms.TextBox
    Friend WithEvents lblReqInputComp As System.Windows.Forms.Label
    Friend WithEvents txtReqInputYear As System.Windows.Forms.TextBox
    Friend WithEvents lblReqInputYear As System.Windows.Forms.Label
    Friend WithEvents txtReqInputModel As System.Windows.Forms.TextBox
    Friend WithEvents lblReqInputModel As System.Windows.Forms.Label
    Friend WithEvents gpManualResp As System.Windows.Forms.GroupBox
    Friend WithEvents btnSendManualResp As System.Windows.Forms.Button
    Friend WithEvents txtManualResp As System.Windows.Forms.TextBox
    Friend WithEvents lblManualResp As System.Windows.Forms.Label
    Friend WithEvents lblReqInputComments As System.Windows.Forms.Label
    Friend WithEvents txtReqInputComments As System.Windows.Forms.TextBox
    Friend WithEvents chImage As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblDealerContact As System.Windows.Forms.LinkLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMyRequestsRespTxt As System.Windows.Forms.TextBox
    Friend WithEvents lblDealerRespContact As System.Windows.Forms.LinkLabel

End Class
