Imports System.IO
Imports LanviTra

''' <summary>
''' The console's start: its controls and menus (InitializeComponent, which the compiler-made
''' constructor calls), the start-up work the tabs rely on (CTGUI_Load) and the menu commands.
''' </summary>
Partial Public Class CTGUI

    ''' <summary>
    ''' One test thread's work on the Test Routines tab.
    ''' </summary>
    Friend Structure TRTestSessionStruct
        ''' <summary>
        ''' As a Structure, each copy is independent. Assigning one or passing it ByVal hands a
        ''' thread its own fields, not a shared object.
        ''' </summary>
        Public ThreadNumber As Integer
        Public InputParams As ArrayList
        Public InstanceName As String
        Public AppName As String
        Public Routine As String
        Public EntryPoint As String
        Public NumCalls As Integer
        Public SingleCall As Boolean
    End Structure

    ''' <summary>
    ''' These menu items are declared WithEvents so that the Handles clauses of the menu handlers
    ''' below can attach to their Click events.
    ''' </summary>
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetRunAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddUserToGroupsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddKeyContPermissionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnterUnlockCodeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblSysSetSessionIdleThresh As System.Windows.Forms.Label

    ''' <summary>
    ''' The arrow and refresh pictures of the picture-box buttons, drawn as text.
    ''' </summary>
    Private Shared Function GlyphImage(ByVal sGlyph As String) As Image
        ' The 24×20 size matches the bounds of every picture box that receives a glyph, so
        ' CenterImage shows it without clipping or gaps.
        Dim oImage As New Bitmap(24, 20)
        ' Using disposes the Graphics and Font once the text is drawn. The bitmap is not disposed,
        ' because the caller keeps it as the picture box's Image.
        Using oGraphics As Graphics = Graphics.FromImage(oImage), oFont As New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)
            oGraphics.DrawString(sGlyph, oFont, Brushes.Black, 2, 2)
        End Using
        Return oImage
    End Function

    Private Sub InitializeComponent()
        Me.cbMRFileName = New System.Windows.Forms.ComboBox
        Me.lblMRBinPath = New System.Windows.Forms.Label
        Me.btnMRRefreshFileList = New System.Windows.Forms.Button
        Me.lblMRInterface = New System.Windows.Forms.Label
        Me.cbMRClassName = New System.Windows.Forms.ComboBox
        Me.lblMRClassName = New System.Windows.Forms.Label
        Me.btnMRSaveRoutine = New System.Windows.Forms.Button
        Me.txtMRNewRoutineName = New System.Windows.Forms.TextBox
        Me.lblMRNewRoutineName = New System.Windows.Forms.Label
        Me.cbMRInterface = New System.Windows.Forms.ComboBox
        Me.lblEventsApp = New System.Windows.Forms.Label
        Me.lblEventsInstance = New System.Windows.Forms.Label
        Me.cbEventsApp = New System.Windows.Forms.ComboBox
        Me.cbEventsInstance = New System.Windows.Forms.ComboBox
        Me.lblEventsAfterInvoke = New System.Windows.Forms.Label
        Me.lblEventsBeforeInvoke = New System.Windows.Forms.Label
        Me.lblEventsOnSessionEnd = New System.Windows.Forms.Label
        Me.lblEventsOnSessionStart = New System.Windows.Forms.Label
        Me.lblEventsOnServerEnd = New System.Windows.Forms.Label
        Me.lblEventsOnServerStart = New System.Windows.Forms.Label
        Me.cbEventsAfterInvoke = New System.Windows.Forms.ComboBox
        Me.cbEventsBeforeInvoke = New System.Windows.Forms.ComboBox
        Me.cbEventsOnSessionEnd = New System.Windows.Forms.ComboBox
        Me.cbEventsOnSessionStart = New System.Windows.Forms.ComboBox
        Me.cbEventsOnServerEnd = New System.Windows.Forms.ComboBox
        Me.cbEventsOnServerStart = New System.Windows.Forms.ComboBox
        Me.btnEventsRevert = New System.Windows.Forms.Button
        Me.btnEventsSave = New System.Windows.Forms.Button
        Me.gpARSourceFile = New System.Windows.Forms.GroupBox
        Me.lblARBinaryFile = New System.Windows.Forms.Label
        Me.lblARSourceFile = New System.Windows.Forms.Label
        Me.txtARBinaryFile = New System.Windows.Forms.TextBox
        Me.cbARSourceFile = New System.Windows.Forms.ComboBox
        Me.btnARAddRef = New System.Windows.Forms.Button
        Me.btnARDeleteRef = New System.Windows.Forms.Button
        Me.lblARBrowseFrom = New System.Windows.Forms.Label
        Me.cbARBrowseFrom = New System.Windows.Forms.ComboBox
        Me.btnARDeleteSourceFile = New System.Windows.Forms.Button
        Me.btnARNewSourceFile = New System.Windows.Forms.Button
        Me.lvARReferences = New System.Windows.Forms.ListView
        Me.chPathAndFile = New System.Windows.Forms.ColumnHeader
        Me.txtARSourceText = New System.Windows.Forms.TextBox
        Me.btnARRevert = New System.Windows.Forms.Button
        Me.btnARSave = New System.Windows.Forms.Button
        Me.btnARSaveAndCompile = New System.Windows.Forms.Button
        Me.lblSysSetServerIdleThresh = New System.Windows.Forms.Label
        Me.lblSysSetServerRunTimeThresh = New System.Windows.Forms.Label
        Me.lblSysSetServerCallCountUnits = New System.Windows.Forms.Label
        Me.nmSysSetServerCallCountThresh = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetServerCallCountThresh = New System.Windows.Forms.Label
        Me.lblSysSetServerIdleUnits = New System.Windows.Forms.Label
        Me.nmSysSetServerIdleThresh = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetServerRunTimeUnits = New System.Windows.Forms.Label
        Me.nmSysSetServerRunTimeThresh = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetMaxConcurrSessionsUnits = New System.Windows.Forms.Label
        Me.nmSysSetServerMaxConcurrSessions = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetMaxConcurSessions = New System.Windows.Forms.Label
        Me.lblSysSetSessionIdleUnits = New System.Windows.Forms.Label
        Me.lblSysSetSessionIdleThresh = New System.Windows.Forms.Label
        Me.nmSysSetSessionIdleThresh = New System.Windows.Forms.NumericUpDown
        Me.lblARLineNumber = New System.Windows.Forms.Label
        Me.lvServerStatProcesses = New System.Windows.Forms.ListView
        Me.chServerStatProcessName = New System.Windows.Forms.ColumnHeader
        Me.chServerStatProcessID = New System.Windows.Forms.ColumnHeader
        Me.chServerStatStatus = New System.Windows.Forms.ColumnHeader
        Me.chServerStatStartTime = New System.Windows.Forms.ColumnHeader
        Me.chServerStatSessionCount = New System.Windows.Forms.ColumnHeader
        Me.gpServerStatApp = New System.Windows.Forms.GroupBox
        Me.lblServerStatInstance = New System.Windows.Forms.Label
        Me.cbServerStatApp = New System.Windows.Forms.ComboBox
        Me.lblServerStatApp = New System.Windows.Forms.Label
        Me.lblReqHWPhone = New System.Windows.Forms.Label
        Me.txtReqHWComments = New System.Windows.Forms.TextBox
        Me.lblReqHWComments = New System.Windows.Forms.Label
        Me.btnReqHWSubmit = New System.Windows.Forms.Button
        Me.lblReqHWOverview = New System.Windows.Forms.LinkLabel
        Me.txtReqHWEmail2 = New System.Windows.Forms.TextBox
        Me.lblReqHWEmail2 = New System.Windows.Forms.Label
        Me.txtReqHWPostal = New System.Windows.Forms.TextBox
        Me.lblReqHWPostal = New System.Windows.Forms.Label
        Me.txtMngHWMachineCode = New System.Windows.Forms.TextBox
        Me.lblMngHWMachineCode = New System.Windows.Forms.Label
        Me.txtMngHWOrgCode = New System.Windows.Forms.TextBox
        Me.lblMngHWOrgCode = New System.Windows.Forms.Label
        Me.btnMngHWRevert = New System.Windows.Forms.Button
        Me.btnMngHWSave = New System.Windows.Forms.Button
        Me.txtMngHWPIN2 = New System.Windows.Forms.TextBox
        Me.lblMngHWPIN2 = New System.Windows.Forms.Label
        Me.txtMngHWPIN = New System.Windows.Forms.TextBox
        Me.lblMngHWPIN = New System.Windows.Forms.Label
        Me.txtMngHWPwd = New System.Windows.Forms.TextBox
        Me.lblMngHWPwd = New System.Windows.Forms.Label
        Me.txtMngHWUName = New System.Windows.Forms.TextBox
        Me.lblMngHWUName = New System.Windows.Forms.Label
        Me.btnMngHWVerify = New System.Windows.Forms.Button
        Me.lvPubRtPublishedRoutines = New System.Windows.Forms.ListView
        Me.chPubRtName = New System.Windows.Forms.ColumnHeader
        Me.chPubRtDescr = New System.Windows.Forms.ColumnHeader
        Me.chPubRtStatus = New System.Windows.Forms.ColumnHeader
        Me.chPubRtPrivacy = New System.Windows.Forms.ColumnHeader
        Me.btnPubRtPublishNew = New System.Windows.Forms.Button
        Me.lblPubRtRoutineList = New System.Windows.Forms.Label
        Me.btnPubRtDelete = New System.Windows.Forms.Button
        Me.lblPubRtRoutinePrivacy = New System.Windows.Forms.Label
        Me.lblPubRtRoutineStatus = New System.Windows.Forms.Label
        Me.cbPubRtRoutinePrivacy = New System.Windows.Forms.ComboBox
        Me.cbPubRtRoutineStatus = New System.Windows.Forms.ComboBox
        Me.txtPubRtRoutineName = New System.Windows.Forms.TextBox
        Me.lblPubRtRoutineName = New System.Windows.Forms.Label
        Me.btnPubRtSync = New System.Windows.Forms.Button
        Me.btnPubRtSave = New System.Windows.Forms.Button
        Me.gpPubRtArgs = New System.Windows.Forms.GroupBox
        Me.pbPubRtMoveDown = New System.Windows.Forms.PictureBox
        Me.pbPubRtMoveUp = New System.Windows.Forms.PictureBox
        Me.pbPubRtPageDown = New System.Windows.Forms.PictureBox
        Me.pbPubRtPageUp = New System.Windows.Forms.PictureBox
        Me.btnPubRtDeleteArg = New System.Windows.Forms.Button
        Me.btnPubRtNewArg = New System.Windows.Forms.Button
        Me.tcPubRtArgs = New System.Windows.Forms.TabControl
        Me.tpPubRtInputs = New System.Windows.Forms.TabPage
        Me.tpPubRtOutputs = New System.Windows.Forms.TabPage
        Me.txtPubRtRoutineDescr = New System.Windows.Forms.TextBox
        Me.lblPubRtRoutineDescr = New System.Windows.Forms.Label
        Me.btnPubRtCancel = New System.Windows.Forms.Button
        Me.lblPubRtArgDescr = New System.Windows.Forms.Label
        Me.txtPubRtArgDescr = New System.Windows.Forms.TextBox
        Me.txtPubRtArgName = New System.Windows.Forms.TextBox
        Me.lblPubRtArgName = New System.Windows.Forms.Label
        Me.lvPubRtInArgs = New System.Windows.Forms.ListView
        Me.chPubRtInArgName = New System.Windows.Forms.ColumnHeader
        Me.chPubRtInArgDescr = New System.Windows.Forms.ColumnHeader
        Me.lvPubRtOutArgs = New System.Windows.Forms.ListView
        Me.chPubRtOutArgName = New System.Windows.Forms.ColumnHeader
        Me.chPubRtOutArgDescr = New System.Windows.Forms.ColumnHeader
        Me.chkSysSetServerDesktop = New System.Windows.Forms.CheckBox
        Me.lblSysSetServerDesktop = New System.Windows.Forms.Label
        Me.gpPubRtFile = New System.Windows.Forms.GroupBox
        Me.rbPubRtEmailsFile = New System.Windows.Forms.RadioButton
        Me.rbPubRtRendersFile = New System.Windows.Forms.RadioButton
        Me.rbPubRtNoFile = New System.Windows.Forms.RadioButton
        Me.gpMngHWProxy = New System.Windows.Forms.GroupBox
        Me.txtMngHWProxyServer = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyServer = New System.Windows.Forms.Label
        Me.chkMngHWProxySSL = New System.Windows.Forms.CheckBox
        Me.txtMngHWProxyPort = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyPort = New System.Windows.Forms.Label
        Me.chkMngHWUseProxy = New System.Windows.Forms.CheckBox
        Me.gpMngHWFTP = New System.Windows.Forms.GroupBox
        Me.txtMngHWFTPDownloadsDir = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPDownloadsDir = New System.Windows.Forms.Label
        Me.txtMngHWFTPUploadsDir = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPUploadsDir = New System.Windows.Forms.Label
        Me.chkMngHWFTPUseProxy = New System.Windows.Forms.CheckBox
        Me.txtMngHWFTPPwd = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPPwd = New System.Windows.Forms.Label
        Me.txtMngHWFTPUser = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPUser = New System.Windows.Forms.Label
        Me.chkMngHWFTPSSL = New System.Windows.Forms.CheckBox
        Me.txtMngHWFTPPort = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPPort = New System.Windows.Forms.Label
        Me.txtMngHWFTPServer = New System.Windows.Forms.TextBox
        Me.lblMngHWFTPServer = New System.Windows.Forms.Label
        Me.txtMngHWProxyBypass2 = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyBypass2 = New System.Windows.Forms.Label
        Me.txtMngHWProxyBypass1 = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyBypass1 = New System.Windows.Forms.Label
        Me.chkMngHWProxyBypassLocal = New System.Windows.Forms.CheckBox
        Me.txtMngHWProxyPwd = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyPwd = New System.Windows.Forms.Label
        Me.txtMngHWProxyUser = New System.Windows.Forms.TextBox
        Me.lblMngHWProxyUser = New System.Windows.Forms.Label
        Me.chkMngHWProxyDefaultCreds = New System.Windows.Forms.CheckBox
        Me.cbReqHWSecQuest = New System.Windows.Forms.ComboBox
        Me.lblReqHWSecQuest = New System.Windows.Forms.Label
        Me.lblReqHWPwdInstruct = New System.Windows.Forms.Label
        Me.txtReqHWPassword = New System.Windows.Forms.TextBox
        Me.lblReqHWPassword = New System.Windows.Forms.Label
        Me.txtReqHWSecAnswer = New System.Windows.Forms.TextBox
        Me.lblReqHWSecAnswer = New System.Windows.Forms.Label
        Me.txtReqHWPassword2 = New System.Windows.Forms.TextBox
        Me.lblReqHWPassword2 = New System.Windows.Forms.Label
        Me.lblMngHWURL = New System.Windows.Forms.LinkLabel
        Me.tcMainTabs = New System.Windows.Forms.TabControl
        Me.tpSystemSettings = New System.Windows.Forms.TabPage
        Me.tpManageRoutines = New System.Windows.Forms.TabPage
        Me.tpManageEvents = New System.Windows.Forms.TabPage
        Me.tpAuthorRoutines = New System.Windows.Forms.TabPage
        Me.tpTestRoutines = New System.Windows.Forms.TabPage
        Me.tpServerStatus = New System.Windows.Forms.TabPage
        Me.tpServerSettings = New System.Windows.Forms.TabPage
        Me.tpLogicSettings = New System.Windows.Forms.TabPage
        Me.gpSysSetApp = New System.Windows.Forms.GroupBox
        Me.btnSysSetDeleteApp = New System.Windows.Forms.Button
        Me.btnSysSetAddApp = New System.Windows.Forms.Button
        Me.lblSysSetGetSessTimeout = New System.Windows.Forms.Label
        Me.nmSysSetSessTimeout = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetSessTimeoutUnits = New System.Windows.Forms.Label
        Me.nmSysSetRemoteProcCount = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetTrgtSrvCount = New System.Windows.Forms.Label
        Me.cbSysSetCliLogLev = New System.Windows.Forms.ComboBox
        Me.lblSysSetCliLogLev = New System.Windows.Forms.Label
        Me.btnSysSetRevert = New System.Windows.Forms.Button
        Me.btnSysSetSave = New System.Windows.Forms.Button
        Me.cbSysSetServLogLev = New System.Windows.Forms.ComboBox
        Me.lblSysSetServLogLev = New System.Windows.Forms.Label
        Me.lblSysSetApp = New System.Windows.Forms.Label
        Me.cbSysSetInstance = New System.Windows.Forms.ComboBox
        Me.lblSysSetInstance = New System.Windows.Forms.Label
        Me.cbSysSetApp = New System.Windows.Forms.ComboBox
        Me.btnLogicSetDeleteSetting = New System.Windows.Forms.Button
        Me.btnLogicSetAddSetting = New System.Windows.Forms.Button
        Me.lblLogicSetSetting = New System.Windows.Forms.Label
        Me.txtLogicSetValue = New System.Windows.Forms.TextBox
        Me.lblLogicSetValue = New System.Windows.Forms.Label
        Me.lblLogicSetApp = New System.Windows.Forms.Label
        Me.lblLogicSetInstance = New System.Windows.Forms.Label
        Me.cbLogicSetApp = New System.Windows.Forms.ComboBox
        Me.cbLogicSetInstance = New System.Windows.Forms.ComboBox
        Me.btnLogicSetRevert = New System.Windows.Forms.Button
        Me.btnLogicSetSave = New System.Windows.Forms.Button
        Me.cbLogicSetSetting = New System.Windows.Forms.ComboBox
        Me.cbServerSetSetting = New System.Windows.Forms.ComboBox
        Me.lblServerSetValue = New System.Windows.Forms.Label
        Me.lblServerSetSetting = New System.Windows.Forms.Label
        Me.lblServerSetApp = New System.Windows.Forms.Label
        Me.lblServerSetInstance = New System.Windows.Forms.Label
        Me.cbServerSetApp = New System.Windows.Forms.ComboBox
        Me.cbServerSetInstance = New System.Windows.Forms.ComboBox
        Me.btnServerSetRevert = New System.Windows.Forms.Button
        Me.btnServerSetSave = New System.Windows.Forms.Button
        Me.txtServerSetValue = New System.Windows.Forms.TextBox
        Me.btnServerSetDeleteSetting = New System.Windows.Forms.Button
        Me.btnServerSetAddSetting = New System.Windows.Forms.Button
        Me.gpMRExistingRoutines = New System.Windows.Forms.GroupBox
        Me.lvMRExistingRoutines = New System.Windows.Forms.ListView
        Me.chMRName = New System.Windows.Forms.ColumnHeader
        Me.chMRFile = New System.Windows.Forms.ColumnHeader
        Me.chMRClass = New System.Windows.Forms.ColumnHeader
        Me.chMRInterface = New System.Windows.Forms.ColumnHeader
        Me.chMREvents = New System.Windows.Forms.ColumnHeader
        Me.btnMRRefreshList = New System.Windows.Forms.Button
        Me.btnMRDeleteRoutine = New System.Windows.Forms.Button
        Me.gpMRNewRoutines = New System.Windows.Forms.GroupBox
        Me.lblMRFileName = New System.Windows.Forms.Label
        Me.cbServerStatInstance = New System.Windows.Forms.ComboBox
        Me.chServerStatCallCount = New System.Windows.Forms.ColumnHeader
        Me.chServerStatLastInvocation = New System.Windows.Forms.ColumnHeader
        Me.btnServerStatTerminate = New System.Windows.Forms.Button
        Me.btnServerStatInitShutdown = New System.Windows.Forms.Button
        Me.btnServerStatStartServer = New System.Windows.Forms.Button
        Me.lblSysSetServerLogRetentionUnits = New System.Windows.Forms.Label
        Me.nmSysSetServerLogRetention = New System.Windows.Forms.NumericUpDown
        Me.lblSysSetServerLogRetention = New System.Windows.Forms.Label
        Me.gpTRTestCaseName = New System.Windows.Forms.GroupBox
        Me.btnTRDeleteTestCase = New System.Windows.Forms.Button
        Me.btnTRNewTestCase = New System.Windows.Forms.Button
        Me.cbTRTestCases = New System.Windows.Forms.ComboBox
        Me.lblTRTestCase = New System.Windows.Forms.Label
        Me.gpTRParams = New System.Windows.Forms.GroupBox
        Me.pbTRPageUp = New System.Windows.Forms.PictureBox
        Me.pbTRMoveDown = New System.Windows.Forms.PictureBox
        Me.pbTRMoveUp = New System.Windows.Forms.PictureBox
        Me.pbTRPageDown = New System.Windows.Forms.PictureBox
        Me.lvTRParams = New System.Windows.Forms.ListView
        Me.chTRParam = New System.Windows.Forms.ColumnHeader
        Me.btnTRDeleteParam = New System.Windows.Forms.Button
        Me.btnTRRevertParam = New System.Windows.Forms.Button
        Me.btnTRSaveParam = New System.Windows.Forms.Button
        Me.txtTRParamText = New System.Windows.Forms.TextBox
        Me.btnTRNewParam = New System.Windows.Forms.Button
        Me.gpTRRoutine = New System.Windows.Forms.GroupBox
        Me.cbTRRoutine = New System.Windows.Forms.ComboBox
        Me.lblTRRoutine = New System.Windows.Forms.Label
        Me.cbTRApp = New System.Windows.Forms.ComboBox
        Me.lblTRApp = New System.Windows.Forms.Label
        Me.cbTRInstance = New System.Windows.Forms.ComboBox
        Me.lblTRInstance = New System.Windows.Forms.Label
        Me.cbTREntryPoint = New System.Windows.Forms.ComboBox
        Me.lblTREntryPoint = New System.Windows.Forms.Label
        Me.lblTRNumThreads = New System.Windows.Forms.Label
        Me.nmTRNumThreads = New System.Windows.Forms.NumericUpDown
        Me.lblTRNumCallsPerSession = New System.Windows.Forms.Label
        Me.nmTRNumCallsPerSession = New System.Windows.Forms.NumericUpDown
        Me.chkTRSingleCall = New System.Windows.Forms.CheckBox
        Me.txtTRJavaCmdLineArgs = New System.Windows.Forms.TextBox
        Me.lblTRJavaCmdLineArgs = New System.Windows.Forms.Label
        Me.txtTRJavaHomeDir = New System.Windows.Forms.TextBox
        Me.lblTRJavaHomeDir = New System.Windows.Forms.Label
        Me.lblTRSessionOutput = New System.Windows.Forms.Label
        Me.txtTROutput = New System.Windows.Forms.TextBox
        Me.pbTRRefreshRoutines = New System.Windows.Forms.PictureBox
        Me.btnTRStartTest = New System.Windows.Forms.Button
        Me.gpServerStatCOM = New System.Windows.Forms.GroupBox
        Me.lvServerStatCOMProcs = New System.Windows.Forms.ListView
        Me.chServerStatCOMProcName = New System.Windows.Forms.ColumnHeader
        Me.chServerStatCOMProcID = New System.Windows.Forms.ColumnHeader
        Me.btnServerStatEndCOMProc = New System.Windows.Forms.Button
        Me.btnServerStatRefreshCOM = New System.Windows.Forms.Button
        Me.tpManageHW = New System.Windows.Forms.TabPage
        Me.tpPublishRoutines = New System.Windows.Forms.TabPage
        Me.tpReqHomeWeb = New System.Windows.Forms.TabPage
        Me.pnlReqHWInstruct = New System.Windows.Forms.Panel
        Me.lblReqHWInstruct = New System.Windows.Forms.Label
        Me.lblReqHWAlreadySet = New System.Windows.Forms.Label
        Me.txtReqHWFName = New System.Windows.Forms.TextBox
        Me.lblReqHWFName = New System.Windows.Forms.Label
        Me.txtReqHWState = New System.Windows.Forms.TextBox
        Me.lblReqHWState = New System.Windows.Forms.Label
        Me.txtReqHWCity = New System.Windows.Forms.TextBox
        Me.lblReqHWCity = New System.Windows.Forms.Label
        Me.txtReqHWAddr2 = New System.Windows.Forms.TextBox
        Me.lblReqHWAddr2 = New System.Windows.Forms.Label
        Me.txtReqHWAddr1 = New System.Windows.Forms.TextBox
        Me.lblReqHWAddr1 = New System.Windows.Forms.Label
        Me.txtReqHWLName = New System.Windows.Forms.TextBox
        Me.lblReqHWLName = New System.Windows.Forms.Label
        Me.txtReqHWEmail = New System.Windows.Forms.TextBox
        Me.lblReqHWEmail = New System.Windows.Forms.Label
        Me.txtReqHWPhone = New System.Windows.Forms.TextBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenServicesAppletToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewScheduledTasksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.LogFileCleanupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SetRunAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AddUserToGroupsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AddKeyContPermissionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EnterUnlockCodeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UserGuideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SubmitSupportRequestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SuspendLayout()
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Text = "&File"
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Text = "E&xit"
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        Me.OpenServicesAppletToolStripMenuItem.Name = "OpenServicesAppletToolStripMenuItem"
        Me.OpenServicesAppletToolStripMenuItem.Text = "Open Services Applet"
        Me.ViewScheduledTasksToolStripMenuItem.Name = "ViewScheduledTasksToolStripMenuItem"
        Me.ViewScheduledTasksToolStripMenuItem.Text = "View Scheduled Tasks"
        Me.LogFileCleanupToolStripMenuItem.Name = "LogFileCleanupToolStripMenuItem"
        Me.LogFileCleanupToolStripMenuItem.Text = "Log File Cleanup"
        Me.SetRunAsToolStripMenuItem.Name = "SetRunAsToolStripMenuItem"
        Me.SetRunAsToolStripMenuItem.Text = "Set COM Run-As User..."
        Me.AddUserToGroupsToolStripMenuItem.Name = "AddUserToGroupsToolStripMenuItem"
        Me.AddUserToGroupsToolStripMenuItem.Text = "Add User To Groups..."
        Me.AddKeyContPermissionsToolStripMenuItem.Name = "AddKeyContPermissionsToolStripMenuItem"
        Me.AddKeyContPermissionsToolStripMenuItem.Text = "Key Container Permissions..."
        Me.EnterUnlockCodeToolStripMenuItem.Name = "EnterUnlockCodeToolStripMenuItem"
        Me.EnterUnlockCodeToolStripMenuItem.Text = "Enter Unlock Code..."
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenServicesAppletToolStripMenuItem, Me.ViewScheduledTasksToolStripMenuItem, Me.LogFileCleanupToolStripMenuItem, Me.SetRunAsToolStripMenuItem, Me.AddUserToGroupsToolStripMenuItem, Me.AddKeyContPermissionsToolStripMenuItem, Me.EnterUnlockCodeToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Text = "&Help"
        Me.UserGuideToolStripMenuItem.Name = "UserGuideToolStripMenuItem"
        Me.UserGuideToolStripMenuItem.Text = "User Guide"
        Me.SubmitSupportRequestToolStripMenuItem.Name = "SubmitSupportRequestToolStripMenuItem"
        Me.SubmitSupportRequestToolStripMenuItem.Text = "Submit Support Request"
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Text = "&About"
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UserGuideToolStripMenuItem, Me.SubmitSupportRequestToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.tcMainTabs.Name = "tcMainTabs"
        Me.tcMainTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tpSystemSettings.Name = "tpSystemSettings"
        Me.tpSystemSettings.Text = "System Settings"
        Me.tpSystemSettings.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpSystemSettings)
        Me.tpServerSettings.Name = "tpServerSettings"
        Me.tpServerSettings.Text = "Server Settings"
        Me.tpServerSettings.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpServerSettings)
        Me.tpLogicSettings.Name = "tpLogicSettings"
        Me.tpLogicSettings.Text = "Logic Settings"
        Me.tpLogicSettings.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpLogicSettings)
        Me.tpManageRoutines.Name = "tpManageRoutines"
        Me.tpManageRoutines.Text = "Manage Routines"
        Me.tpManageRoutines.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpManageRoutines)
        Me.tpManageEvents.Name = "tpManageEvents"
        Me.tpManageEvents.Text = "Manage Events"
        Me.tpManageEvents.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpManageEvents)
        Me.tpAuthorRoutines.Name = "tpAuthorRoutines"
        Me.tpAuthorRoutines.Text = "Author Routines"
        Me.tpAuthorRoutines.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpAuthorRoutines)
        Me.tpTestRoutines.Name = "tpTestRoutines"
        Me.tpTestRoutines.Text = "Test Routines"
        Me.tpTestRoutines.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpTestRoutines)
        Me.tpServerStatus.Name = "tpServerStatus"
        Me.tpServerStatus.Text = "Server Status"
        Me.tpServerStatus.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpServerStatus)
        Me.tpPublishRoutines.Name = "tpPublishRoutines"
        Me.tpPublishRoutines.Text = "Publish Routines"
        Me.tpPublishRoutines.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpPublishRoutines)
        Me.tpManageHW.Name = "tpManageHW"
        Me.tpManageHW.Text = "Manage HomeWeb"
        Me.tpManageHW.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpManageHW)
        Me.tpReqHomeWeb.Name = "tpReqHomeWeb"
        Me.tpReqHomeWeb.Text = "Request HomeWeb"
        Me.tpReqHomeWeb.AutoScroll = True
        Me.tcMainTabs.TabPages.Add(Me.tpReqHomeWeb)
        Me.lblMRFileName.Name = "lblMRFileName"
        Me.lblMRFileName.SetBounds(10, 50, 140, 24)
        Me.lblMRFileName.Text = "File Name"
        Me.gpMRNewRoutines.Controls.Add(Me.lblMRFileName)
        Me.cbMRFileName.Name = "cbMRFileName"
        Me.cbMRFileName.SetBounds(158, 50, 300, 24)
        Me.gpMRNewRoutines.Controls.Add(Me.cbMRFileName)
        Me.btnMRRefreshFileList.Name = "btnMRRefreshFileList"
        Me.btnMRRefreshFileList.SetBounds(466, 50, 140, 24)
        Me.btnMRRefreshFileList.Text = "Refresh File List"
        Me.gpMRNewRoutines.Controls.Add(Me.btnMRRefreshFileList)
        Me.lblMRClassName.Name = "lblMRClassName"
        Me.lblMRClassName.SetBounds(10, 80, 140, 24)
        Me.lblMRClassName.Text = "Class Name"
        Me.gpMRNewRoutines.Controls.Add(Me.lblMRClassName)
        Me.cbMRClassName.Name = "cbMRClassName"
        Me.cbMRClassName.SetBounds(158, 80, 300, 24)
        Me.gpMRNewRoutines.Controls.Add(Me.cbMRClassName)
        Me.btnMRSaveRoutine.Name = "btnMRSaveRoutine"
        Me.btnMRSaveRoutine.SetBounds(10, 170, 120, 24)
        Me.btnMRSaveRoutine.Text = "Save Routine"
        Me.gpMRNewRoutines.Controls.Add(Me.btnMRSaveRoutine)
        Me.lblMRNewRoutineName.Name = "lblMRNewRoutineName"
        Me.lblMRNewRoutineName.SetBounds(10, 140, 140, 24)
        Me.lblMRNewRoutineName.Text = "New Routine Name"
        Me.gpMRNewRoutines.Controls.Add(Me.lblMRNewRoutineName)
        Me.txtMRNewRoutineName.Name = "txtMRNewRoutineName"
        Me.txtMRNewRoutineName.SetBounds(158, 140, 300, 24)
        Me.gpMRNewRoutines.Controls.Add(Me.txtMRNewRoutineName)
        Me.lblMRInterface.Name = "lblMRInterface"
        Me.lblMRInterface.SetBounds(10, 110, 140, 24)
        Me.lblMRInterface.Text = "Interface"
        Me.gpMRNewRoutines.Controls.Add(Me.lblMRInterface)
        Me.cbMRInterface.Name = "cbMRInterface"
        Me.cbMRInterface.SetBounds(158, 110, 300, 24)
        Me.gpMRNewRoutines.Controls.Add(Me.cbMRInterface)
        Me.lblEventsApp.Name = "lblEventsApp"
        Me.lblEventsApp.SetBounds(334, 8, 110, 24)
        Me.lblEventsApp.Text = "App"
        Me.tpManageEvents.Controls.Add(Me.lblEventsApp)
        Me.cbEventsApp.Name = "cbEventsApp"
        Me.cbEventsApp.SetBounds(452, 8, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsApp)
        Me.lblEventsInstance.Name = "lblEventsInstance"
        Me.lblEventsInstance.SetBounds(8, 8, 110, 24)
        Me.lblEventsInstance.Text = "Instance"
        Me.tpManageEvents.Controls.Add(Me.lblEventsInstance)
        Me.cbEventsInstance.Name = "cbEventsInstance"
        Me.cbEventsInstance.SetBounds(126, 8, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsInstance)
        Me.lblEventsAfterInvoke.Name = "lblEventsAfterInvoke"
        Me.lblEventsAfterInvoke.SetBounds(334, 98, 110, 24)
        Me.lblEventsAfterInvoke.Text = "After Invoke"
        Me.tpManageEvents.Controls.Add(Me.lblEventsAfterInvoke)
        Me.cbEventsAfterInvoke.Name = "cbEventsAfterInvoke"
        Me.cbEventsAfterInvoke.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsAfterInvoke.SetBounds(452, 98, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsAfterInvoke)
        Me.lblEventsBeforeInvoke.Name = "lblEventsBeforeInvoke"
        Me.lblEventsBeforeInvoke.SetBounds(8, 98, 110, 24)
        Me.lblEventsBeforeInvoke.Text = "Before Invoke"
        Me.tpManageEvents.Controls.Add(Me.lblEventsBeforeInvoke)
        Me.cbEventsBeforeInvoke.Name = "cbEventsBeforeInvoke"
        Me.cbEventsBeforeInvoke.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsBeforeInvoke.SetBounds(126, 98, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsBeforeInvoke)
        Me.lblEventsOnSessionEnd.Name = "lblEventsOnSessionEnd"
        Me.lblEventsOnSessionEnd.SetBounds(334, 68, 110, 24)
        Me.lblEventsOnSessionEnd.Text = "On Session End"
        Me.tpManageEvents.Controls.Add(Me.lblEventsOnSessionEnd)
        Me.cbEventsOnSessionEnd.Name = "cbEventsOnSessionEnd"
        Me.cbEventsOnSessionEnd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsOnSessionEnd.SetBounds(452, 68, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsOnSessionEnd)
        Me.lblEventsOnSessionStart.Name = "lblEventsOnSessionStart"
        Me.lblEventsOnSessionStart.SetBounds(8, 68, 110, 24)
        Me.lblEventsOnSessionStart.Text = "On Session Start"
        Me.tpManageEvents.Controls.Add(Me.lblEventsOnSessionStart)
        Me.cbEventsOnSessionStart.Name = "cbEventsOnSessionStart"
        Me.cbEventsOnSessionStart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsOnSessionStart.SetBounds(126, 68, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsOnSessionStart)
        Me.lblEventsOnServerEnd.Name = "lblEventsOnServerEnd"
        Me.lblEventsOnServerEnd.SetBounds(334, 38, 110, 24)
        Me.lblEventsOnServerEnd.Text = "On Server End"
        Me.tpManageEvents.Controls.Add(Me.lblEventsOnServerEnd)
        Me.cbEventsOnServerEnd.Name = "cbEventsOnServerEnd"
        Me.cbEventsOnServerEnd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsOnServerEnd.SetBounds(452, 38, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsOnServerEnd)
        Me.lblEventsOnServerStart.Name = "lblEventsOnServerStart"
        Me.lblEventsOnServerStart.SetBounds(8, 38, 110, 24)
        Me.lblEventsOnServerStart.Text = "On Server Start"
        Me.tpManageEvents.Controls.Add(Me.lblEventsOnServerStart)
        Me.cbEventsOnServerStart.Name = "cbEventsOnServerStart"
        Me.cbEventsOnServerStart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEventsOnServerStart.SetBounds(126, 38, 200, 24)
        Me.tpManageEvents.Controls.Add(Me.cbEventsOnServerStart)
        Me.btnEventsRevert.Name = "btnEventsRevert"
        Me.btnEventsRevert.SetBounds(136, 128, 120, 24)
        Me.btnEventsRevert.Text = "Revert"
        Me.tpManageEvents.Controls.Add(Me.btnEventsRevert)
        Me.btnEventsSave.Name = "btnEventsSave"
        Me.btnEventsSave.SetBounds(8, 128, 120, 24)
        Me.btnEventsSave.Text = "Save"
        Me.tpManageEvents.Controls.Add(Me.btnEventsSave)
        Me.gpARSourceFile.Name = "gpARSourceFile"
        Me.gpARSourceFile.SetBounds(8, 8, 748, 228)
        Me.gpARSourceFile.Text = "Source File"
        Me.tpAuthorRoutines.Controls.Add(Me.gpARSourceFile)
        Me.lblARBinaryFile.Name = "lblARBinaryFile"
        Me.lblARBinaryFile.SetBounds(10, 50, 100, 24)
        Me.lblARBinaryFile.Text = "Binary File"
        Me.gpARSourceFile.Controls.Add(Me.lblARBinaryFile)
        Me.txtARBinaryFile.Name = "txtARBinaryFile"
        Me.txtARBinaryFile.SetBounds(118, 50, 300, 24)
        Me.txtARBinaryFile.ReadOnly = True
        Me.gpARSourceFile.Controls.Add(Me.txtARBinaryFile)
        Me.lblARSourceFile.Name = "lblARSourceFile"
        Me.lblARSourceFile.SetBounds(10, 20, 100, 24)
        Me.lblARSourceFile.Text = "Source File"
        Me.gpARSourceFile.Controls.Add(Me.lblARSourceFile)
        Me.cbARSourceFile.Name = "cbARSourceFile"
        Me.cbARSourceFile.SetBounds(118, 20, 300, 24)
        Me.gpARSourceFile.Controls.Add(Me.cbARSourceFile)
        Me.btnARAddRef.Name = "btnARAddRef"
        Me.btnARAddRef.SetBounds(618, 80, 120, 24)
        Me.btnARAddRef.Text = "Add Ref"
        Me.gpARSourceFile.Controls.Add(Me.btnARAddRef)
        Me.btnARDeleteRef.Name = "btnARDeleteRef"
        Me.btnARDeleteRef.SetBounds(618, 112, 120, 24)
        Me.btnARDeleteRef.Text = "Delete Ref"
        Me.gpARSourceFile.Controls.Add(Me.btnARDeleteRef)
        Me.lblARBrowseFrom.Name = "lblARBrowseFrom"
        Me.lblARBrowseFrom.SetBounds(10, 196, 100, 24)
        Me.lblARBrowseFrom.Text = "Browse From"
        Me.gpARSourceFile.Controls.Add(Me.lblARBrowseFrom)
        Me.cbARBrowseFrom.Name = "cbARBrowseFrom"
        Me.cbARBrowseFrom.SetBounds(118, 196, 500, 24)
        Me.gpARSourceFile.Controls.Add(Me.cbARBrowseFrom)
        Me.btnARDeleteSourceFile.Name = "btnARDeleteSourceFile"
        Me.btnARDeleteSourceFile.SetBounds(574, 20, 140, 24)
        Me.btnARDeleteSourceFile.Text = "Delete Source File"
        Me.gpARSourceFile.Controls.Add(Me.btnARDeleteSourceFile)
        Me.btnARNewSourceFile.Name = "btnARNewSourceFile"
        Me.btnARNewSourceFile.SetBounds(426, 20, 140, 24)
        Me.btnARNewSourceFile.Text = "New Source File"
        Me.gpARSourceFile.Controls.Add(Me.btnARNewSourceFile)
        Me.lvARReferences.Name = "lvARReferences"
        Me.lvARReferences.SetBounds(10, 80, 600, 110)
        Me.lvARReferences.View = System.Windows.Forms.View.Details
        Me.lvARReferences.MultiSelect = False
        Me.lvARReferences.HideSelection = False
        Me.lvARReferences.FullRowSelect = True
        Me.chPathAndFile.Text = "Path and File"
        Me.chPathAndFile.Width = 900
        Me.lvARReferences.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chPathAndFile})
        Me.gpARSourceFile.Controls.Add(Me.lvARReferences)
        Me.txtARSourceText.Name = "txtARSourceText"
        Me.txtARSourceText.SetBounds(8, 242, 940, 280)
        Me.txtARSourceText.Multiline = True
        Me.txtARSourceText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtARSourceText.WordWrap = False
        Me.tpAuthorRoutines.Controls.Add(Me.txtARSourceText)
        Me.btnARRevert.Name = "btnARRevert"
        Me.btnARRevert.SetBounds(284, 528, 120, 24)
        Me.btnARRevert.Text = "Revert"
        Me.tpAuthorRoutines.Controls.Add(Me.btnARRevert)
        Me.btnARSave.Name = "btnARSave"
        Me.btnARSave.SetBounds(8, 528, 120, 24)
        Me.btnARSave.Text = "Save"
        Me.tpAuthorRoutines.Controls.Add(Me.btnARSave)
        Me.btnARSaveAndCompile.Name = "btnARSaveAndCompile"
        Me.btnARSaveAndCompile.SetBounds(136, 528, 140, 24)
        Me.btnARSaveAndCompile.Text = "Save And Compile"
        Me.tpAuthorRoutines.Controls.Add(Me.btnARSaveAndCompile)
        Me.lblSysSetServerCallCountThresh.Name = "lblSysSetServerCallCountThresh"
        Me.lblSysSetServerCallCountThresh.SetBounds(10, 170, 200, 24)
        Me.lblSysSetServerCallCountThresh.Text = "Server Call Count Thresh"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerCallCountThresh)
        Me.nmSysSetServerCallCountThresh.Name = "nmSysSetServerCallCountThresh"
        Me.nmSysSetServerCallCountThresh.SetBounds(218, 170, 100, 24)
        Me.nmSysSetServerCallCountThresh.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetServerCallCountThresh)
        Me.lblSysSetServerIdleThresh.Name = "lblSysSetServerIdleThresh"
        Me.lblSysSetServerIdleThresh.SetBounds(10, 140, 200, 24)
        Me.lblSysSetServerIdleThresh.Text = "Server Idle Thresh"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerIdleThresh)
        Me.nmSysSetServerIdleThresh.Name = "nmSysSetServerIdleThresh"
        Me.nmSysSetServerIdleThresh.SetBounds(218, 140, 100, 24)
        Me.nmSysSetServerIdleThresh.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetServerIdleThresh)
        Me.lblSysSetServerRunTimeThresh.Name = "lblSysSetServerRunTimeThresh"
        Me.lblSysSetServerRunTimeThresh.SetBounds(10, 200, 200, 24)
        Me.lblSysSetServerRunTimeThresh.Text = "Server Run Time Thresh"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerRunTimeThresh)
        Me.nmSysSetServerRunTimeThresh.Name = "nmSysSetServerRunTimeThresh"
        Me.nmSysSetServerRunTimeThresh.SetBounds(218, 200, 100, 24)
        Me.nmSysSetServerRunTimeThresh.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetServerRunTimeThresh)
        Me.nmSysSetServerMaxConcurrSessions.Name = "nmSysSetServerMaxConcurrSessions"
        Me.nmSysSetServerMaxConcurrSessions.SetBounds(218, 230, 100, 24)
        Me.nmSysSetServerMaxConcurrSessions.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetServerMaxConcurrSessions)
        Me.lblSysSetSessionIdleThresh.Name = "lblSysSetSessionIdleThresh"
        Me.lblSysSetSessionIdleThresh.SetBounds(10, 260, 200, 24)
        Me.lblSysSetSessionIdleThresh.Text = "Session Idle Thresh"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetSessionIdleThresh)
        Me.nmSysSetSessionIdleThresh.Name = "nmSysSetSessionIdleThresh"
        Me.nmSysSetSessionIdleThresh.SetBounds(218, 260, 100, 24)
        Me.nmSysSetSessionIdleThresh.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetSessionIdleThresh)
        Me.lvServerStatProcesses.Name = "lvServerStatProcesses"
        Me.lvServerStatProcesses.SetBounds(10, 50, 920, 200)
        Me.lvServerStatProcesses.View = System.Windows.Forms.View.Details
        Me.lvServerStatProcesses.MultiSelect = False
        Me.lvServerStatProcesses.HideSelection = False
        Me.lvServerStatProcesses.FullRowSelect = True
        Me.chServerStatProcessName.Text = "Name"
        Me.chServerStatProcessName.Width = 128
        Me.chServerStatProcessID.Text = "PID"
        Me.chServerStatProcessID.Width = 128
        Me.chServerStatStatus.Text = "Status"
        Me.chServerStatStatus.Width = 128
        Me.chServerStatStartTime.Text = "Start"
        Me.chServerStatStartTime.Width = 128
        Me.chServerStatSessionCount.Text = "Sessions"
        Me.chServerStatSessionCount.Width = 128
        Me.chServerStatCallCount.Text = "Calls"
        Me.chServerStatCallCount.Width = 128
        Me.chServerStatLastInvocation.Text = "Last Invocation"
        Me.chServerStatLastInvocation.Width = 128
        Me.lvServerStatProcesses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chServerStatProcessName, Me.chServerStatProcessID, Me.chServerStatStatus, Me.chServerStatStartTime, Me.chServerStatSessionCount, Me.chServerStatCallCount, Me.chServerStatLastInvocation})
        Me.gpServerStatApp.Controls.Add(Me.lvServerStatProcesses)
        Me.gpServerStatApp.Name = "gpServerStatApp"
        Me.gpServerStatApp.SetBounds(8, 8, 940, 288)
        Me.gpServerStatApp.Text = "App"
        Me.tpServerStatus.Controls.Add(Me.gpServerStatApp)
        Me.lblServerStatApp.Name = "lblServerStatApp"
        Me.lblServerStatApp.SetBounds(296, 20, 40, 24)
        Me.lblServerStatApp.Text = "App"
        Me.gpServerStatApp.Controls.Add(Me.lblServerStatApp)
        Me.cbServerStatApp.Name = "cbServerStatApp"
        Me.cbServerStatApp.SetBounds(344, 20, 200, 24)
        Me.gpServerStatApp.Controls.Add(Me.cbServerStatApp)
        Me.lblReqHWComments.Name = "lblReqHWComments"
        Me.lblReqHWComments.SetBounds(8, 334, 110, 24)
        Me.lblReqHWComments.Text = "Comments"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWComments)
        Me.txtReqHWComments.Name = "txtReqHWComments"
        Me.txtReqHWComments.SetBounds(8, 364, 940, 80)
        Me.txtReqHWComments.Multiline = True
        Me.txtReqHWComments.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtReqHWComments.WordWrap = False
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWComments)
        Me.btnReqHWSubmit.Name = "btnReqHWSubmit"
        Me.btnReqHWSubmit.SetBounds(8, 450, 120, 24)
        Me.btnReqHWSubmit.Text = "Submit"
        Me.tpReqHomeWeb.Controls.Add(Me.btnReqHWSubmit)
        Me.lblReqHWOverview.Name = "lblReqHWOverview"
        Me.lblReqHWOverview.SetBounds(136, 450, 200, 24)
        Me.lblReqHWOverview.Text = "Overview"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWOverview)
        Me.lblReqHWEmail2.Name = "lblReqHWEmail2"
        Me.lblReqHWEmail2.SetBounds(334, 214, 110, 24)
        Me.lblReqHWEmail2.Text = "Email2"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWEmail2)
        Me.txtReqHWEmail2.Name = "txtReqHWEmail2"
        Me.txtReqHWEmail2.SetBounds(452, 214, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWEmail2)
        Me.lblReqHWPostal.Name = "lblReqHWPostal"
        Me.lblReqHWPostal.SetBounds(8, 184, 110, 24)
        Me.lblReqHWPostal.Text = "Postal"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWPostal)
        Me.txtReqHWPostal.Name = "txtReqHWPostal"
        Me.txtReqHWPostal.SetBounds(126, 184, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWPostal)
        Me.lblMngHWMachineCode.Name = "lblMngHWMachineCode"
        Me.lblMngHWMachineCode.SetBounds(334, 8, 110, 24)
        Me.lblMngHWMachineCode.Text = "Machine Code"
        Me.tpManageHW.Controls.Add(Me.lblMngHWMachineCode)
        Me.txtMngHWMachineCode.Name = "txtMngHWMachineCode"
        Me.txtMngHWMachineCode.SetBounds(452, 8, 200, 24)
        Me.tpManageHW.Controls.Add(Me.txtMngHWMachineCode)
        Me.lblMngHWOrgCode.Name = "lblMngHWOrgCode"
        Me.lblMngHWOrgCode.SetBounds(8, 8, 110, 24)
        Me.lblMngHWOrgCode.Text = "Org Code"
        Me.tpManageHW.Controls.Add(Me.lblMngHWOrgCode)
        Me.txtMngHWOrgCode.Name = "txtMngHWOrgCode"
        Me.txtMngHWOrgCode.SetBounds(126, 8, 200, 24)
        Me.tpManageHW.Controls.Add(Me.txtMngHWOrgCode)
        Me.btnMngHWRevert.Name = "btnMngHWRevert"
        Me.btnMngHWRevert.SetBounds(136, 456, 120, 24)
        Me.btnMngHWRevert.Text = "Revert"
        Me.btnMngHWRevert.Enabled = False
        Me.tpManageHW.Controls.Add(Me.btnMngHWRevert)
        Me.btnMngHWSave.Name = "btnMngHWSave"
        Me.btnMngHWSave.SetBounds(8, 456, 120, 24)
        Me.btnMngHWSave.Text = "Save"
        Me.btnMngHWSave.Enabled = False
        Me.tpManageHW.Controls.Add(Me.btnMngHWSave)
        Me.lblMngHWPIN2.Name = "lblMngHWPIN2"
        Me.lblMngHWPIN2.SetBounds(334, 68, 110, 24)
        Me.lblMngHWPIN2.Text = "PIN2"
        Me.lblMngHWPIN2.Visible = False
        Me.tpManageHW.Controls.Add(Me.lblMngHWPIN2)
        Me.txtMngHWPIN2.Name = "txtMngHWPIN2"
        Me.txtMngHWPIN2.SetBounds(452, 68, 200, 24)
        Me.txtMngHWPIN2.UseSystemPasswordChar = True
        Me.txtMngHWPIN2.Visible = False
        Me.tpManageHW.Controls.Add(Me.txtMngHWPIN2)
        Me.lblMngHWPIN.Name = "lblMngHWPIN"
        Me.lblMngHWPIN.SetBounds(8, 68, 110, 24)
        Me.lblMngHWPIN.Text = "PIN"
        Me.tpManageHW.Controls.Add(Me.lblMngHWPIN)
        Me.txtMngHWPIN.Name = "txtMngHWPIN"
        Me.txtMngHWPIN.SetBounds(126, 68, 200, 24)
        Me.txtMngHWPIN.UseSystemPasswordChar = True
        Me.tpManageHW.Controls.Add(Me.txtMngHWPIN)
        Me.lblMngHWPwd.Name = "lblMngHWPwd"
        Me.lblMngHWPwd.SetBounds(334, 38, 110, 24)
        Me.lblMngHWPwd.Text = "Pwd"
        Me.tpManageHW.Controls.Add(Me.lblMngHWPwd)
        Me.txtMngHWPwd.Name = "txtMngHWPwd"
        Me.txtMngHWPwd.SetBounds(452, 38, 200, 24)
        Me.txtMngHWPwd.UseSystemPasswordChar = True
        Me.tpManageHW.Controls.Add(Me.txtMngHWPwd)
        Me.lblMngHWUName.Name = "lblMngHWUName"
        Me.lblMngHWUName.SetBounds(8, 38, 110, 24)
        Me.lblMngHWUName.Text = "U Name"
        Me.tpManageHW.Controls.Add(Me.lblMngHWUName)
        Me.txtMngHWUName.Name = "txtMngHWUName"
        Me.txtMngHWUName.SetBounds(126, 38, 200, 24)
        Me.tpManageHW.Controls.Add(Me.txtMngHWUName)
        Me.btnMngHWVerify.Name = "btnMngHWVerify"
        Me.btnMngHWVerify.SetBounds(8, 98, 120, 24)
        Me.btnMngHWVerify.Text = "Verify"
        Me.tpManageHW.Controls.Add(Me.btnMngHWVerify)
        Me.lvPubRtPublishedRoutines.Name = "lvPubRtPublishedRoutines"
        Me.lvPubRtPublishedRoutines.SetBounds(8, 38, 940, 140)
        Me.lvPubRtPublishedRoutines.View = System.Windows.Forms.View.Details
        Me.lvPubRtPublishedRoutines.MultiSelect = False
        Me.lvPubRtPublishedRoutines.HideSelection = False
        Me.lvPubRtPublishedRoutines.FullRowSelect = True
        Me.chPubRtName.Text = "Name"
        Me.chPubRtName.Width = 225
        Me.chPubRtDescr.Text = "Description"
        Me.chPubRtDescr.Width = 225
        Me.chPubRtStatus.Text = "Status"
        Me.chPubRtStatus.Width = 225
        Me.chPubRtPrivacy.Text = "Privacy"
        Me.chPubRtPrivacy.Width = 225
        Me.lvPubRtPublishedRoutines.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chPubRtName, Me.chPubRtDescr, Me.chPubRtStatus, Me.chPubRtPrivacy})
        Me.tpPublishRoutines.Controls.Add(Me.lvPubRtPublishedRoutines)
        Me.btnPubRtPublishNew.Name = "btnPubRtPublishNew"
        Me.btnPubRtPublishNew.SetBounds(8, 184, 120, 24)
        Me.btnPubRtPublishNew.Text = "Publish New"
        Me.tpPublishRoutines.Controls.Add(Me.btnPubRtPublishNew)
        Me.btnPubRtDelete.Name = "btnPubRtDelete"
        Me.btnPubRtDelete.SetBounds(136, 184, 120, 24)
        Me.btnPubRtDelete.Text = "Delete"
        Me.tpPublishRoutines.Controls.Add(Me.btnPubRtDelete)
        Me.lblPubRtRoutinePrivacy.Name = "lblPubRtRoutinePrivacy"
        Me.lblPubRtRoutinePrivacy.SetBounds(630, 214, 110, 24)
        Me.lblPubRtRoutinePrivacy.Text = "Routine Privacy"
        Me.tpPublishRoutines.Controls.Add(Me.lblPubRtRoutinePrivacy)
        Me.cbPubRtRoutinePrivacy.Name = "cbPubRtRoutinePrivacy"
        Me.cbPubRtRoutinePrivacy.SetBounds(748, 214, 120, 24)
        Me.tpPublishRoutines.Controls.Add(Me.cbPubRtRoutinePrivacy)
        Me.lblPubRtRoutineStatus.Name = "lblPubRtRoutineStatus"
        Me.lblPubRtRoutineStatus.SetBounds(384, 214, 110, 24)
        Me.lblPubRtRoutineStatus.Text = "Routine Status"
        Me.tpPublishRoutines.Controls.Add(Me.lblPubRtRoutineStatus)
        Me.cbPubRtRoutineStatus.Name = "cbPubRtRoutineStatus"
        Me.cbPubRtRoutineStatus.SetBounds(502, 214, 120, 24)
        Me.tpPublishRoutines.Controls.Add(Me.cbPubRtRoutineStatus)
        Me.lblPubRtRoutineName.Name = "lblPubRtRoutineName"
        Me.lblPubRtRoutineName.SetBounds(8, 214, 110, 24)
        Me.lblPubRtRoutineName.Text = "Routine Name"
        Me.tpPublishRoutines.Controls.Add(Me.lblPubRtRoutineName)
        Me.txtPubRtRoutineName.Name = "txtPubRtRoutineName"
        Me.txtPubRtRoutineName.SetBounds(126, 214, 250, 24)
        Me.txtPubRtRoutineName.ReadOnly = True
        Me.tpPublishRoutines.Controls.Add(Me.txtPubRtRoutineName)
        Me.btnPubRtSync.Name = "btnPubRtSync"
        Me.btnPubRtSync.SetBounds(264, 184, 120, 24)
        Me.btnPubRtSync.Text = "Sync"
        Me.tpPublishRoutines.Controls.Add(Me.btnPubRtSync)
        Me.btnPubRtSave.Name = "btnPubRtSave"
        Me.btnPubRtSave.SetBounds(8, 508, 120, 24)
        Me.btnPubRtSave.Text = "Save"
        Me.btnPubRtSave.Enabled = False
        Me.tpPublishRoutines.Controls.Add(Me.btnPubRtSave)
        Me.gpPubRtArgs.Name = "gpPubRtArgs"
        Me.gpPubRtArgs.SetBounds(216, 294, 614, 208)
        Me.gpPubRtArgs.Text = "Args"
        Me.tpPublishRoutines.Controls.Add(Me.gpPubRtArgs)
        Me.pbPubRtMoveDown.Name = "pbPubRtMoveDown"
        Me.pbPubRtMoveDown.SetBounds(578, 76, 24, 20)
        Me.pbPubRtMoveDown.Image = GlyphImage("v")
        Me.pbPubRtMoveDown.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpPubRtArgs.Controls.Add(Me.pbPubRtMoveDown)
        Me.pbPubRtMoveUp.Name = "pbPubRtMoveUp"
        Me.pbPubRtMoveUp.SetBounds(578, 48, 24, 20)
        Me.pbPubRtMoveUp.Image = GlyphImage("^")
        Me.pbPubRtMoveUp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpPubRtArgs.Controls.Add(Me.pbPubRtMoveUp)
        Me.pbPubRtPageDown.Name = "pbPubRtPageDown"
        Me.pbPubRtPageDown.SetBounds(578, 104, 24, 20)
        Me.pbPubRtPageDown.Image = GlyphImage("vv")
        Me.pbPubRtPageDown.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpPubRtArgs.Controls.Add(Me.pbPubRtPageDown)
        Me.pbPubRtPageUp.Name = "pbPubRtPageUp"
        Me.pbPubRtPageUp.SetBounds(578, 20, 24, 20)
        Me.pbPubRtPageUp.Image = GlyphImage("^^")
        Me.pbPubRtPageUp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpPubRtArgs.Controls.Add(Me.pbPubRtPageUp)
        Me.btnPubRtDeleteArg.Name = "btnPubRtDeleteArg"
        Me.btnPubRtDeleteArg.SetBounds(484, 146, 120, 24)
        Me.btnPubRtDeleteArg.Text = "Delete Arg"
        Me.gpPubRtArgs.Controls.Add(Me.btnPubRtDeleteArg)
        Me.btnPubRtNewArg.Name = "btnPubRtNewArg"
        Me.btnPubRtNewArg.SetBounds(356, 146, 120, 24)
        Me.btnPubRtNewArg.Text = "New Arg"
        Me.gpPubRtArgs.Controls.Add(Me.btnPubRtNewArg)
        Me.tcPubRtArgs.Name = "tcPubRtArgs"
        Me.tcPubRtArgs.SetBounds(10, 20, 560, 120)
        Me.gpPubRtArgs.Controls.Add(Me.tcPubRtArgs)
        Me.tpPubRtInputs.Name = "tpPubRtInputs"
        Me.tpPubRtInputs.SetBounds(8, 8, 230, 24)
        Me.tpPubRtInputs.Text = "Inputs"
        Me.tcPubRtArgs.TabPages.Add(Me.tpPubRtInputs)
        Me.tpPubRtOutputs.Name = "tpPubRtOutputs"
        Me.tpPubRtOutputs.SetBounds(248, 8, 230, 24)
        Me.tpPubRtOutputs.Text = "Outputs"
        Me.tcPubRtArgs.TabPages.Add(Me.tpPubRtOutputs)
        Me.lblPubRtRoutineDescr.Name = "lblPubRtRoutineDescr"
        Me.lblPubRtRoutineDescr.SetBounds(8, 244, 110, 24)
        Me.lblPubRtRoutineDescr.Text = "Routine Descr"
        Me.tpPublishRoutines.Controls.Add(Me.lblPubRtRoutineDescr)
        Me.txtPubRtRoutineDescr.Name = "txtPubRtRoutineDescr"
        Me.txtPubRtRoutineDescr.SetBounds(126, 244, 600, 44)
        Me.txtPubRtRoutineDescr.Multiline = True
        Me.txtPubRtRoutineDescr.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtPubRtRoutineDescr.WordWrap = False
        Me.tpPublishRoutines.Controls.Add(Me.txtPubRtRoutineDescr)
        Me.btnPubRtCancel.Name = "btnPubRtCancel"
        Me.btnPubRtCancel.SetBounds(136, 508, 120, 24)
        Me.btnPubRtCancel.Text = "Cancel"
        Me.btnPubRtCancel.Enabled = False
        Me.tpPublishRoutines.Controls.Add(Me.btnPubRtCancel)
        Me.lblPubRtArgDescr.Name = "lblPubRtArgDescr"
        Me.lblPubRtArgDescr.SetBounds(10, 176, 80, 24)
        Me.lblPubRtArgDescr.Text = "Arg Descr"
        Me.gpPubRtArgs.Controls.Add(Me.lblPubRtArgDescr)
        Me.txtPubRtArgDescr.Name = "txtPubRtArgDescr"
        Me.txtPubRtArgDescr.SetBounds(98, 176, 504, 24)
        Me.gpPubRtArgs.Controls.Add(Me.txtPubRtArgDescr)
        Me.lblPubRtArgName.Name = "lblPubRtArgName"
        Me.lblPubRtArgName.SetBounds(10, 146, 80, 24)
        Me.lblPubRtArgName.Text = "Arg Name"
        Me.gpPubRtArgs.Controls.Add(Me.lblPubRtArgName)
        Me.txtPubRtArgName.Name = "txtPubRtArgName"
        Me.txtPubRtArgName.SetBounds(98, 146, 250, 24)
        Me.txtPubRtArgName.ReadOnly = True
        Me.gpPubRtArgs.Controls.Add(Me.txtPubRtArgName)
        Me.lvPubRtInArgs.Name = "lvPubRtInArgs"
        Me.lvPubRtInArgs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvPubRtInArgs.View = System.Windows.Forms.View.Details
        Me.lvPubRtInArgs.MultiSelect = False
        Me.lvPubRtInArgs.HideSelection = False
        Me.lvPubRtInArgs.FullRowSelect = True
        Me.chPubRtInArgName.Text = "Name"
        Me.chPubRtInArgName.Width = 450
        Me.chPubRtInArgDescr.Text = "Description"
        Me.chPubRtInArgDescr.Width = 450
        Me.lvPubRtInArgs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chPubRtInArgName, Me.chPubRtInArgDescr})
        Me.tpPubRtInputs.Controls.Add(Me.lvPubRtInArgs)
        Me.lvPubRtOutArgs.Name = "lvPubRtOutArgs"
        Me.lvPubRtOutArgs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvPubRtOutArgs.View = System.Windows.Forms.View.Details
        Me.lvPubRtOutArgs.MultiSelect = False
        Me.lvPubRtOutArgs.HideSelection = False
        Me.lvPubRtOutArgs.FullRowSelect = True
        Me.chPubRtOutArgName.Text = "Name"
        Me.chPubRtOutArgName.Width = 450
        Me.chPubRtOutArgDescr.Text = "Description"
        Me.chPubRtOutArgDescr.Width = 450
        Me.lvPubRtOutArgs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chPubRtOutArgName, Me.chPubRtOutArgDescr})
        Me.tpPubRtOutputs.Controls.Add(Me.lvPubRtOutArgs)
        Me.chkSysSetServerDesktop.Name = "chkSysSetServerDesktop"
        Me.chkSysSetServerDesktop.SetBounds(218, 320, 180, 24)
        Me.chkSysSetServerDesktop.Text = "Server Desktop"
        Me.gpSysSetApp.Controls.Add(Me.chkSysSetServerDesktop)
        Me.gpPubRtFile.Name = "gpPubRtFile"
        Me.gpPubRtFile.SetBounds(8, 294, 200, 112)
        Me.gpPubRtFile.Text = "File"
        Me.tpPublishRoutines.Controls.Add(Me.gpPubRtFile)
        Me.rbPubRtEmailsFile.Name = "rbPubRtEmailsFile"
        Me.rbPubRtEmailsFile.SetBounds(10, 80, 180, 24)
        Me.rbPubRtEmailsFile.Text = "Emails File"
        Me.gpPubRtFile.Controls.Add(Me.rbPubRtEmailsFile)
        Me.rbPubRtRendersFile.Name = "rbPubRtRendersFile"
        Me.rbPubRtRendersFile.SetBounds(10, 50, 180, 24)
        Me.rbPubRtRendersFile.Text = "Renders File"
        Me.gpPubRtFile.Controls.Add(Me.rbPubRtRendersFile)
        Me.rbPubRtNoFile.Name = "rbPubRtNoFile"
        Me.rbPubRtNoFile.SetBounds(10, 20, 180, 24)
        Me.rbPubRtNoFile.Text = "No File"
        Me.gpPubRtFile.Controls.Add(Me.rbPubRtNoFile)
        Me.gpMngHWProxy.Name = "gpMngHWProxy"
        Me.gpMngHWProxy.SetBounds(8, 128, 348, 322)
        Me.gpMngHWProxy.Text = "Proxy"
        Me.tpManageHW.Controls.Add(Me.gpMngHWProxy)
        Me.lblMngHWProxyServer.Name = "lblMngHWProxyServer"
        Me.lblMngHWProxyServer.SetBounds(10, 50, 120, 24)
        Me.lblMngHWProxyServer.Text = "Proxy Server"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyServer)
        Me.txtMngHWProxyServer.Name = "txtMngHWProxyServer"
        Me.txtMngHWProxyServer.SetBounds(138, 50, 200, 24)
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyServer)
        Me.chkMngHWProxySSL.Name = "chkMngHWProxySSL"
        Me.chkMngHWProxySSL.SetBounds(10, 110, 180, 24)
        Me.chkMngHWProxySSL.Text = "Proxy SSL"
        Me.gpMngHWProxy.Controls.Add(Me.chkMngHWProxySSL)
        Me.lblMngHWProxyPort.Name = "lblMngHWProxyPort"
        Me.lblMngHWProxyPort.SetBounds(10, 80, 120, 24)
        Me.lblMngHWProxyPort.Text = "Proxy Port"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyPort)
        Me.txtMngHWProxyPort.Name = "txtMngHWProxyPort"
        Me.txtMngHWProxyPort.SetBounds(138, 80, 100, 24)
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyPort)
        Me.chkMngHWUseProxy.Name = "chkMngHWUseProxy"
        Me.chkMngHWUseProxy.SetBounds(10, 20, 180, 24)
        Me.chkMngHWUseProxy.Text = "Use Proxy"
        Me.gpMngHWProxy.Controls.Add(Me.chkMngHWUseProxy)
        Me.gpMngHWFTP.Name = "gpMngHWFTP"
        Me.gpMngHWFTP.SetBounds(364, 128, 358, 262)
        Me.gpMngHWFTP.Text = "FTP"
        Me.tpManageHW.Controls.Add(Me.gpMngHWFTP)
        Me.lblMngHWFTPDownloadsDir.Name = "lblMngHWFTPDownloadsDir"
        Me.lblMngHWFTPDownloadsDir.SetBounds(10, 170, 130, 24)
        Me.lblMngHWFTPDownloadsDir.Text = "FTP Downloads Dir"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPDownloadsDir)
        Me.txtMngHWFTPDownloadsDir.Name = "txtMngHWFTPDownloadsDir"
        Me.txtMngHWFTPDownloadsDir.SetBounds(148, 170, 200, 24)
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPDownloadsDir)
        Me.lblMngHWFTPUploadsDir.Name = "lblMngHWFTPUploadsDir"
        Me.lblMngHWFTPUploadsDir.SetBounds(10, 140, 130, 24)
        Me.lblMngHWFTPUploadsDir.Text = "FTP Uploads Dir"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPUploadsDir)
        Me.txtMngHWFTPUploadsDir.Name = "txtMngHWFTPUploadsDir"
        Me.txtMngHWFTPUploadsDir.SetBounds(148, 140, 200, 24)
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPUploadsDir)
        Me.chkMngHWFTPUseProxy.Name = "chkMngHWFTPUseProxy"
        Me.chkMngHWFTPUseProxy.SetBounds(10, 230, 180, 24)
        Me.chkMngHWFTPUseProxy.Text = "FTP Use Proxy"
        Me.gpMngHWFTP.Controls.Add(Me.chkMngHWFTPUseProxy)
        Me.lblMngHWFTPPwd.Name = "lblMngHWFTPPwd"
        Me.lblMngHWFTPPwd.SetBounds(10, 110, 130, 24)
        Me.lblMngHWFTPPwd.Text = "FTP Pwd"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPPwd)
        Me.txtMngHWFTPPwd.Name = "txtMngHWFTPPwd"
        Me.txtMngHWFTPPwd.SetBounds(148, 110, 200, 24)
        Me.txtMngHWFTPPwd.UseSystemPasswordChar = True
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPPwd)
        Me.lblMngHWFTPUser.Name = "lblMngHWFTPUser"
        Me.lblMngHWFTPUser.SetBounds(10, 80, 130, 24)
        Me.lblMngHWFTPUser.Text = "FTP User"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPUser)
        Me.txtMngHWFTPUser.Name = "txtMngHWFTPUser"
        Me.txtMngHWFTPUser.SetBounds(148, 80, 200, 24)
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPUser)
        Me.chkMngHWFTPSSL.Name = "chkMngHWFTPSSL"
        Me.chkMngHWFTPSSL.SetBounds(10, 200, 180, 24)
        Me.chkMngHWFTPSSL.Text = "FTPSSL"
        Me.gpMngHWFTP.Controls.Add(Me.chkMngHWFTPSSL)
        Me.lblMngHWFTPPort.Name = "lblMngHWFTPPort"
        Me.lblMngHWFTPPort.SetBounds(10, 50, 130, 24)
        Me.lblMngHWFTPPort.Text = "FTP Port"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPPort)
        Me.txtMngHWFTPPort.Name = "txtMngHWFTPPort"
        Me.txtMngHWFTPPort.SetBounds(148, 50, 100, 24)
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPPort)
        Me.lblMngHWFTPServer.Name = "lblMngHWFTPServer"
        Me.lblMngHWFTPServer.SetBounds(10, 20, 130, 24)
        Me.lblMngHWFTPServer.Text = "FTP Server"
        Me.gpMngHWFTP.Controls.Add(Me.lblMngHWFTPServer)
        Me.txtMngHWFTPServer.Name = "txtMngHWFTPServer"
        Me.txtMngHWFTPServer.SetBounds(148, 20, 200, 24)
        Me.gpMngHWFTP.Controls.Add(Me.txtMngHWFTPServer)
        Me.lblMngHWProxyBypass2.Name = "lblMngHWProxyBypass2"
        Me.lblMngHWProxyBypass2.SetBounds(10, 290, 120, 24)
        Me.lblMngHWProxyBypass2.Text = "Proxy Bypass2"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyBypass2)
        Me.txtMngHWProxyBypass2.Name = "txtMngHWProxyBypass2"
        Me.txtMngHWProxyBypass2.SetBounds(138, 290, 200, 24)
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyBypass2)
        Me.lblMngHWProxyBypass1.Name = "lblMngHWProxyBypass1"
        Me.lblMngHWProxyBypass1.SetBounds(10, 260, 120, 24)
        Me.lblMngHWProxyBypass1.Text = "Proxy Bypass1"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyBypass1)
        Me.txtMngHWProxyBypass1.Name = "txtMngHWProxyBypass1"
        Me.txtMngHWProxyBypass1.SetBounds(138, 260, 200, 24)
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyBypass1)
        Me.chkMngHWProxyBypassLocal.Name = "chkMngHWProxyBypassLocal"
        Me.chkMngHWProxyBypassLocal.SetBounds(10, 230, 180, 24)
        Me.chkMngHWProxyBypassLocal.Text = "Proxy Bypass Local"
        Me.gpMngHWProxy.Controls.Add(Me.chkMngHWProxyBypassLocal)
        Me.lblMngHWProxyPwd.Name = "lblMngHWProxyPwd"
        Me.lblMngHWProxyPwd.SetBounds(10, 200, 120, 24)
        Me.lblMngHWProxyPwd.Text = "Proxy Pwd"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyPwd)
        Me.txtMngHWProxyPwd.Name = "txtMngHWProxyPwd"
        Me.txtMngHWProxyPwd.SetBounds(138, 200, 200, 24)
        Me.txtMngHWProxyPwd.UseSystemPasswordChar = True
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyPwd)
        Me.lblMngHWProxyUser.Name = "lblMngHWProxyUser"
        Me.lblMngHWProxyUser.SetBounds(10, 170, 120, 24)
        Me.lblMngHWProxyUser.Text = "Proxy User"
        Me.gpMngHWProxy.Controls.Add(Me.lblMngHWProxyUser)
        Me.txtMngHWProxyUser.Name = "txtMngHWProxyUser"
        Me.txtMngHWProxyUser.SetBounds(138, 170, 200, 24)
        Me.gpMngHWProxy.Controls.Add(Me.txtMngHWProxyUser)
        Me.chkMngHWProxyDefaultCreds.Name = "chkMngHWProxyDefaultCreds"
        Me.chkMngHWProxyDefaultCreds.SetBounds(10, 140, 180, 24)
        Me.chkMngHWProxyDefaultCreds.Text = "Proxy Default Creds"
        Me.gpMngHWProxy.Controls.Add(Me.chkMngHWProxyDefaultCreds)
        Me.lblReqHWSecQuest.Name = "lblReqHWSecQuest"
        Me.lblReqHWSecQuest.SetBounds(8, 304, 110, 24)
        Me.lblReqHWSecQuest.Text = "Sec Quest"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWSecQuest)
        Me.cbReqHWSecQuest.Name = "cbReqHWSecQuest"
        Me.cbReqHWSecQuest.SetBounds(126, 304, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.cbReqHWSecQuest)
        Me.lblReqHWPassword.Name = "lblReqHWPassword"
        Me.lblReqHWPassword.SetBounds(8, 244, 110, 24)
        Me.lblReqHWPassword.Text = "Password"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWPassword)
        Me.txtReqHWPassword.Name = "txtReqHWPassword"
        Me.txtReqHWPassword.SetBounds(126, 244, 200, 24)
        Me.txtReqHWPassword.UseSystemPasswordChar = True
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWPassword)
        Me.lblReqHWSecAnswer.Name = "lblReqHWSecAnswer"
        Me.lblReqHWSecAnswer.SetBounds(334, 304, 110, 24)
        Me.lblReqHWSecAnswer.Text = "Sec Answer"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWSecAnswer)
        Me.txtReqHWSecAnswer.Name = "txtReqHWSecAnswer"
        Me.txtReqHWSecAnswer.SetBounds(452, 304, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWSecAnswer)
        Me.lblReqHWPassword2.Name = "lblReqHWPassword2"
        Me.lblReqHWPassword2.SetBounds(334, 244, 110, 24)
        Me.lblReqHWPassword2.Text = "Password2"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWPassword2)
        Me.txtReqHWPassword2.Name = "txtReqHWPassword2"
        Me.txtReqHWPassword2.SetBounds(452, 244, 200, 24)
        Me.txtReqHWPassword2.UseSystemPasswordChar = True
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWPassword2)
        Me.lblMngHWURL.Name = "lblMngHWURL"
        Me.lblMngHWURL.SetBounds(136, 98, 300, 24)
        Me.lblMngHWURL.Text = "Open this machine's HomeWeb page"
        Me.tpManageHW.Controls.Add(Me.lblMngHWURL)
        Me.gpSysSetApp.Name = "gpSysSetApp"
        Me.gpSysSetApp.SetBounds(8, 38, 536, 382)
        Me.gpSysSetApp.Text = "App"
        Me.tpSystemSettings.Controls.Add(Me.gpSysSetApp)
        Me.btnSysSetDeleteApp.Name = "btnSysSetDeleteApp"
        Me.btnSysSetDeleteApp.SetBounds(678, 8, 120, 24)
        Me.btnSysSetDeleteApp.Text = "Delete App"
        Me.tpSystemSettings.Controls.Add(Me.btnSysSetDeleteApp)
        Me.btnSysSetAddApp.Name = "btnSysSetAddApp"
        Me.btnSysSetAddApp.SetBounds(550, 8, 120, 24)
        Me.btnSysSetAddApp.Text = "Add App"
        Me.tpSystemSettings.Controls.Add(Me.btnSysSetAddApp)
        Me.nmSysSetSessTimeout.Name = "nmSysSetSessTimeout"
        Me.nmSysSetSessTimeout.SetBounds(218, 20, 100, 24)
        Me.nmSysSetSessTimeout.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetSessTimeout)
        Me.nmSysSetRemoteProcCount.Name = "nmSysSetRemoteProcCount"
        Me.nmSysSetRemoteProcCount.SetBounds(218, 50, 100, 24)
        Me.nmSysSetRemoteProcCount.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetRemoteProcCount)
        Me.lblSysSetCliLogLev.Name = "lblSysSetCliLogLev"
        Me.lblSysSetCliLogLev.SetBounds(10, 80, 200, 24)
        Me.lblSysSetCliLogLev.Text = "Cli Log Lev"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetCliLogLev)
        Me.cbSysSetCliLogLev.Name = "cbSysSetCliLogLev"
        Me.cbSysSetCliLogLev.SetBounds(218, 80, 200, 24)
        Me.gpSysSetApp.Controls.Add(Me.cbSysSetCliLogLev)
        Me.btnSysSetRevert.Name = "btnSysSetRevert"
        Me.btnSysSetRevert.SetBounds(138, 350, 120, 24)
        Me.btnSysSetRevert.Text = "Revert"
        Me.gpSysSetApp.Controls.Add(Me.btnSysSetRevert)
        Me.btnSysSetSave.Name = "btnSysSetSave"
        Me.btnSysSetSave.SetBounds(10, 350, 120, 24)
        Me.btnSysSetSave.Text = "Save"
        Me.gpSysSetApp.Controls.Add(Me.btnSysSetSave)
        Me.lblSysSetServLogLev.Name = "lblSysSetServLogLev"
        Me.lblSysSetServLogLev.SetBounds(10, 110, 200, 24)
        Me.lblSysSetServLogLev.Text = "Serv Log Lev"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServLogLev)
        Me.cbSysSetServLogLev.Name = "cbSysSetServLogLev"
        Me.cbSysSetServLogLev.SetBounds(218, 110, 200, 24)
        Me.gpSysSetApp.Controls.Add(Me.cbSysSetServLogLev)
        Me.lblSysSetInstance.Name = "lblSysSetInstance"
        Me.lblSysSetInstance.SetBounds(8, 8, 70, 24)
        Me.lblSysSetInstance.Text = "Instance"
        Me.tpSystemSettings.Controls.Add(Me.lblSysSetInstance)
        Me.cbSysSetInstance.Name = "cbSysSetInstance"
        Me.cbSysSetInstance.SetBounds(86, 8, 200, 24)
        Me.tpSystemSettings.Controls.Add(Me.cbSysSetInstance)
        Me.lblSysSetApp.Name = "lblSysSetApp"
        Me.lblSysSetApp.SetBounds(294, 8, 40, 24)
        Me.lblSysSetApp.Text = "App"
        Me.tpSystemSettings.Controls.Add(Me.lblSysSetApp)
        Me.cbSysSetApp.Name = "cbSysSetApp"
        Me.cbSysSetApp.SetBounds(342, 8, 200, 24)
        Me.tpSystemSettings.Controls.Add(Me.cbSysSetApp)
        Me.btnLogicSetDeleteSetting.Name = "btnLogicSetDeleteSetting"
        Me.btnLogicSetDeleteSetting.SetBounds(422, 38, 120, 24)
        Me.btnLogicSetDeleteSetting.Text = "Delete Setting"
        Me.tpLogicSettings.Controls.Add(Me.btnLogicSetDeleteSetting)
        Me.btnLogicSetAddSetting.Name = "btnLogicSetAddSetting"
        Me.btnLogicSetAddSetting.SetBounds(294, 38, 120, 24)
        Me.btnLogicSetAddSetting.Text = "Add Setting"
        Me.tpLogicSettings.Controls.Add(Me.btnLogicSetAddSetting)
        Me.lblLogicSetValue.Name = "lblLogicSetValue"
        Me.lblLogicSetValue.SetBounds(8, 68, 70, 24)
        Me.lblLogicSetValue.Text = "Value"
        Me.tpLogicSettings.Controls.Add(Me.lblLogicSetValue)
        Me.txtLogicSetValue.Name = "txtLogicSetValue"
        Me.txtLogicSetValue.SetBounds(86, 68, 456, 24)
        Me.tpLogicSettings.Controls.Add(Me.txtLogicSetValue)
        Me.lblLogicSetApp.Name = "lblLogicSetApp"
        Me.lblLogicSetApp.SetBounds(294, 8, 40, 24)
        Me.lblLogicSetApp.Text = "App"
        Me.tpLogicSettings.Controls.Add(Me.lblLogicSetApp)
        Me.cbLogicSetApp.Name = "cbLogicSetApp"
        Me.cbLogicSetApp.SetBounds(342, 8, 200, 24)
        Me.tpLogicSettings.Controls.Add(Me.cbLogicSetApp)
        Me.lblLogicSetInstance.Name = "lblLogicSetInstance"
        Me.lblLogicSetInstance.SetBounds(8, 8, 70, 24)
        Me.lblLogicSetInstance.Text = "Instance"
        Me.tpLogicSettings.Controls.Add(Me.lblLogicSetInstance)
        Me.cbLogicSetInstance.Name = "cbLogicSetInstance"
        Me.cbLogicSetInstance.SetBounds(86, 8, 200, 24)
        Me.tpLogicSettings.Controls.Add(Me.cbLogicSetInstance)
        Me.btnLogicSetRevert.Name = "btnLogicSetRevert"
        Me.btnLogicSetRevert.SetBounds(136, 98, 120, 24)
        Me.btnLogicSetRevert.Text = "Revert"
        Me.tpLogicSettings.Controls.Add(Me.btnLogicSetRevert)
        Me.btnLogicSetSave.Name = "btnLogicSetSave"
        Me.btnLogicSetSave.SetBounds(8, 98, 120, 24)
        Me.btnLogicSetSave.Text = "Save"
        Me.tpLogicSettings.Controls.Add(Me.btnLogicSetSave)
        Me.lblLogicSetSetting.Name = "lblLogicSetSetting"
        Me.lblLogicSetSetting.SetBounds(8, 38, 70, 24)
        Me.lblLogicSetSetting.Text = "Setting"
        Me.tpLogicSettings.Controls.Add(Me.lblLogicSetSetting)
        Me.cbLogicSetSetting.Name = "cbLogicSetSetting"
        Me.cbLogicSetSetting.SetBounds(86, 38, 200, 24)
        Me.tpLogicSettings.Controls.Add(Me.cbLogicSetSetting)
        Me.lblServerSetSetting.Name = "lblServerSetSetting"
        Me.lblServerSetSetting.SetBounds(8, 38, 70, 24)
        Me.lblServerSetSetting.Text = "Setting"
        Me.tpServerSettings.Controls.Add(Me.lblServerSetSetting)
        Me.cbServerSetSetting.Name = "cbServerSetSetting"
        Me.cbServerSetSetting.SetBounds(86, 38, 200, 24)
        Me.tpServerSettings.Controls.Add(Me.cbServerSetSetting)
        Me.lblServerSetApp.Name = "lblServerSetApp"
        Me.lblServerSetApp.SetBounds(294, 8, 40, 24)
        Me.lblServerSetApp.Text = "App"
        Me.tpServerSettings.Controls.Add(Me.lblServerSetApp)
        Me.cbServerSetApp.Name = "cbServerSetApp"
        Me.cbServerSetApp.SetBounds(342, 8, 200, 24)
        Me.tpServerSettings.Controls.Add(Me.cbServerSetApp)
        Me.lblServerSetInstance.Name = "lblServerSetInstance"
        Me.lblServerSetInstance.SetBounds(8, 8, 70, 24)
        Me.lblServerSetInstance.Text = "Instance"
        Me.tpServerSettings.Controls.Add(Me.lblServerSetInstance)
        Me.cbServerSetInstance.Name = "cbServerSetInstance"
        Me.cbServerSetInstance.SetBounds(86, 8, 200, 24)
        Me.tpServerSettings.Controls.Add(Me.cbServerSetInstance)
        Me.btnServerSetRevert.Name = "btnServerSetRevert"
        Me.btnServerSetRevert.SetBounds(136, 98, 120, 24)
        Me.btnServerSetRevert.Text = "Revert"
        Me.tpServerSettings.Controls.Add(Me.btnServerSetRevert)
        Me.btnServerSetSave.Name = "btnServerSetSave"
        Me.btnServerSetSave.SetBounds(8, 98, 120, 24)
        Me.btnServerSetSave.Text = "Save"
        Me.tpServerSettings.Controls.Add(Me.btnServerSetSave)
        Me.lblServerSetValue.Name = "lblServerSetValue"
        Me.lblServerSetValue.SetBounds(8, 68, 70, 24)
        Me.lblServerSetValue.Text = "Value"
        Me.tpServerSettings.Controls.Add(Me.lblServerSetValue)
        Me.txtServerSetValue.Name = "txtServerSetValue"
        Me.txtServerSetValue.SetBounds(86, 68, 456, 24)
        Me.tpServerSettings.Controls.Add(Me.txtServerSetValue)
        Me.btnServerSetDeleteSetting.Name = "btnServerSetDeleteSetting"
        Me.btnServerSetDeleteSetting.SetBounds(422, 38, 120, 24)
        Me.btnServerSetDeleteSetting.Text = "Delete Setting"
        Me.tpServerSettings.Controls.Add(Me.btnServerSetDeleteSetting)
        Me.btnServerSetAddSetting.Name = "btnServerSetAddSetting"
        Me.btnServerSetAddSetting.SetBounds(294, 38, 120, 24)
        Me.btnServerSetAddSetting.Text = "Add Setting"
        Me.tpServerSettings.Controls.Add(Me.btnServerSetAddSetting)
        Me.gpMRExistingRoutines.Name = "gpMRExistingRoutines"
        Me.gpMRExistingRoutines.SetBounds(8, 8, 940, 258)
        Me.gpMRExistingRoutines.Text = "Existing Routines"
        Me.tpManageRoutines.Controls.Add(Me.gpMRExistingRoutines)
        Me.lvMRExistingRoutines.Name = "lvMRExistingRoutines"
        Me.lvMRExistingRoutines.SetBounds(10, 20, 920, 200)
        Me.lvMRExistingRoutines.View = System.Windows.Forms.View.Details
        Me.lvMRExistingRoutines.MultiSelect = False
        Me.lvMRExistingRoutines.HideSelection = False
        Me.lvMRExistingRoutines.FullRowSelect = True
        Me.chMRName.Text = "Name"
        Me.chMRName.Width = 180
        Me.chMRFile.Text = "File"
        Me.chMRFile.Width = 180
        Me.chMRClass.Text = "Class"
        Me.chMRClass.Width = 180
        Me.chMRInterface.Text = "Interface"
        Me.chMRInterface.Width = 180
        Me.chMREvents.Text = "Events"
        Me.chMREvents.Width = 180
        Me.lvMRExistingRoutines.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chMRName, Me.chMRFile, Me.chMRClass, Me.chMRInterface, Me.chMREvents})
        Me.gpMRExistingRoutines.Controls.Add(Me.lvMRExistingRoutines)
        Me.btnMRRefreshList.Name = "btnMRRefreshList"
        Me.btnMRRefreshList.SetBounds(10, 226, 120, 24)
        Me.btnMRRefreshList.Text = "Refresh List"
        Me.gpMRExistingRoutines.Controls.Add(Me.btnMRRefreshList)
        Me.btnMRDeleteRoutine.Name = "btnMRDeleteRoutine"
        Me.btnMRDeleteRoutine.SetBounds(138, 226, 120, 24)
        Me.btnMRDeleteRoutine.Text = "Delete Routine"
        Me.gpMRExistingRoutines.Controls.Add(Me.btnMRDeleteRoutine)
        Me.gpMRNewRoutines.Name = "gpMRNewRoutines"
        Me.gpMRNewRoutines.SetBounds(8, 272, 620, 202)
        Me.gpMRNewRoutines.Text = "New Routines"
        Me.tpManageRoutines.Controls.Add(Me.gpMRNewRoutines)
        Me.lblServerStatInstance.Name = "lblServerStatInstance"
        Me.lblServerStatInstance.SetBounds(10, 20, 70, 24)
        Me.lblServerStatInstance.Text = "Instance"
        Me.gpServerStatApp.Controls.Add(Me.lblServerStatInstance)
        Me.cbServerStatInstance.Name = "cbServerStatInstance"
        Me.cbServerStatInstance.SetBounds(88, 20, 200, 24)
        Me.gpServerStatApp.Controls.Add(Me.cbServerStatInstance)
        Me.btnServerStatTerminate.Name = "btnServerStatTerminate"
        Me.btnServerStatTerminate.SetBounds(266, 256, 120, 24)
        Me.btnServerStatTerminate.Text = "Terminate"
        Me.gpServerStatApp.Controls.Add(Me.btnServerStatTerminate)
        Me.btnServerStatInitShutdown.Name = "btnServerStatInitShutdown"
        Me.btnServerStatInitShutdown.SetBounds(138, 256, 120, 24)
        Me.btnServerStatInitShutdown.Text = "Init Shutdown"
        Me.gpServerStatApp.Controls.Add(Me.btnServerStatInitShutdown)
        Me.btnServerStatStartServer.Name = "btnServerStatStartServer"
        Me.btnServerStatStartServer.SetBounds(10, 256, 120, 24)
        Me.btnServerStatStartServer.Text = "Start Server"
        Me.gpServerStatApp.Controls.Add(Me.btnServerStatStartServer)
        Me.lblSysSetServerLogRetention.Name = "lblSysSetServerLogRetention"
        Me.lblSysSetServerLogRetention.SetBounds(10, 290, 200, 24)
        Me.lblSysSetServerLogRetention.Text = "Server Log Retention"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerLogRetention)
        Me.nmSysSetServerLogRetention.Name = "nmSysSetServerLogRetention"
        Me.nmSysSetServerLogRetention.SetBounds(218, 290, 100, 24)
        Me.nmSysSetServerLogRetention.Maximum = 100000
        Me.gpSysSetApp.Controls.Add(Me.nmSysSetServerLogRetention)
        Me.gpTRTestCaseName.Name = "gpTRTestCaseName"
        Me.gpTRTestCaseName.SetBounds(8, 8, 664, 52)
        Me.gpTRTestCaseName.Text = "Test Case Name"
        Me.tpTestRoutines.Controls.Add(Me.gpTRTestCaseName)
        Me.btnTRDeleteTestCase.Name = "btnTRDeleteTestCase"
        Me.btnTRDeleteTestCase.SetBounds(534, 20, 120, 24)
        Me.btnTRDeleteTestCase.Text = "Delete Test Case"
        Me.gpTRTestCaseName.Controls.Add(Me.btnTRDeleteTestCase)
        Me.btnTRNewTestCase.Name = "btnTRNewTestCase"
        Me.btnTRNewTestCase.SetBounds(406, 20, 120, 24)
        Me.btnTRNewTestCase.Text = "New Test Case"
        Me.gpTRTestCaseName.Controls.Add(Me.btnTRNewTestCase)
        Me.cbTRTestCases.Name = "cbTRTestCases"
        Me.cbTRTestCases.SetBounds(98, 20, 300, 24)
        Me.gpTRTestCaseName.Controls.Add(Me.cbTRTestCases)
        Me.gpTRParams.Name = "gpTRParams"
        Me.gpTRParams.SetBounds(8, 66, 452, 238)
        Me.gpTRParams.Text = "Params"
        Me.tpTestRoutines.Controls.Add(Me.gpTRParams)
        Me.pbTRPageUp.Name = "pbTRPageUp"
        Me.pbTRPageUp.SetBounds(418, 20, 24, 20)
        Me.pbTRPageUp.Image = GlyphImage("^^")
        Me.pbTRPageUp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpTRParams.Controls.Add(Me.pbTRPageUp)
        Me.pbTRMoveDown.Name = "pbTRMoveDown"
        Me.pbTRMoveDown.SetBounds(418, 76, 24, 20)
        Me.pbTRMoveDown.Image = GlyphImage("v")
        Me.pbTRMoveDown.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpTRParams.Controls.Add(Me.pbTRMoveDown)
        Me.pbTRMoveUp.Name = "pbTRMoveUp"
        Me.pbTRMoveUp.SetBounds(418, 48, 24, 20)
        Me.pbTRMoveUp.Image = GlyphImage("^")
        Me.pbTRMoveUp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpTRParams.Controls.Add(Me.pbTRMoveUp)
        Me.pbTRPageDown.Name = "pbTRPageDown"
        Me.pbTRPageDown.SetBounds(418, 104, 24, 20)
        Me.pbTRPageDown.Image = GlyphImage("vv")
        Me.pbTRPageDown.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpTRParams.Controls.Add(Me.pbTRPageDown)
        Me.lvTRParams.Name = "lvTRParams"
        Me.lvTRParams.SetBounds(10, 20, 400, 150)
        Me.lvTRParams.View = System.Windows.Forms.View.Details
        Me.lvTRParams.MultiSelect = False
        Me.lvTRParams.HideSelection = False
        Me.lvTRParams.FullRowSelect = True
        Me.chTRParam.Text = "Parameter"
        Me.chTRParam.Width = 900
        Me.lvTRParams.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chTRParam})
        Me.gpTRParams.Controls.Add(Me.lvTRParams)
        Me.btnTRDeleteParam.Name = "btnTRDeleteParam"
        Me.btnTRDeleteParam.SetBounds(120, 206, 102, 24)
        Me.btnTRDeleteParam.Text = "Delete Param"
        Me.gpTRParams.Controls.Add(Me.btnTRDeleteParam)
        Me.btnTRRevertParam.Name = "btnTRRevertParam"
        Me.btnTRRevertParam.SetBounds(340, 206, 102, 24)
        Me.btnTRRevertParam.Text = "Revert Param"
        Me.gpTRParams.Controls.Add(Me.btnTRRevertParam)
        Me.btnTRSaveParam.Name = "btnTRSaveParam"
        Me.btnTRSaveParam.SetBounds(230, 206, 102, 24)
        Me.btnTRSaveParam.Text = "Save Param"
        Me.gpTRParams.Controls.Add(Me.btnTRSaveParam)
        Me.txtTRParamText.Name = "txtTRParamText"
        Me.txtTRParamText.SetBounds(10, 176, 432, 24)
        Me.gpTRParams.Controls.Add(Me.txtTRParamText)
        Me.btnTRNewParam.Name = "btnTRNewParam"
        Me.btnTRNewParam.SetBounds(10, 206, 102, 24)
        Me.btnTRNewParam.Text = "New Param"
        Me.gpTRParams.Controls.Add(Me.btnTRNewParam)
        Me.gpTRRoutine.Name = "gpTRRoutine"
        Me.gpTRRoutine.SetBounds(468, 66, 438, 292)
        Me.gpTRRoutine.Text = "Routine"
        Me.tpTestRoutines.Controls.Add(Me.gpTRRoutine)
        Me.lblTRRoutine.Name = "lblTRRoutine"
        Me.lblTRRoutine.SetBounds(10, 80, 150, 24)
        Me.lblTRRoutine.Text = "Routine"
        Me.gpTRRoutine.Controls.Add(Me.lblTRRoutine)
        Me.cbTRRoutine.Name = "cbTRRoutine"
        Me.cbTRRoutine.SetBounds(168, 80, 200, 24)
        Me.gpTRRoutine.Controls.Add(Me.cbTRRoutine)
        Me.lblTRApp.Name = "lblTRApp"
        Me.lblTRApp.SetBounds(10, 50, 150, 24)
        Me.lblTRApp.Text = "App"
        Me.gpTRRoutine.Controls.Add(Me.lblTRApp)
        Me.cbTRApp.Name = "cbTRApp"
        Me.cbTRApp.SetBounds(168, 50, 200, 24)
        Me.gpTRRoutine.Controls.Add(Me.cbTRApp)
        Me.lblTRInstance.Name = "lblTRInstance"
        Me.lblTRInstance.SetBounds(10, 20, 150, 24)
        Me.lblTRInstance.Text = "Instance"
        Me.gpTRRoutine.Controls.Add(Me.lblTRInstance)
        Me.cbTRInstance.Name = "cbTRInstance"
        Me.cbTRInstance.SetBounds(168, 20, 200, 24)
        Me.gpTRRoutine.Controls.Add(Me.cbTRInstance)
        Me.lblTREntryPoint.Name = "lblTREntryPoint"
        Me.lblTREntryPoint.SetBounds(10, 110, 150, 24)
        Me.lblTREntryPoint.Text = "Entry Point"
        Me.gpTRRoutine.Controls.Add(Me.lblTREntryPoint)
        Me.cbTREntryPoint.Name = "cbTREntryPoint"
        Me.cbTREntryPoint.SetBounds(168, 110, 200, 24)
        Me.gpTRRoutine.Controls.Add(Me.cbTREntryPoint)
        Me.lblTRNumThreads.Name = "lblTRNumThreads"
        Me.lblTRNumThreads.SetBounds(10, 140, 150, 24)
        Me.lblTRNumThreads.Text = "Num Threads"
        Me.gpTRRoutine.Controls.Add(Me.lblTRNumThreads)
        Me.nmTRNumThreads.Name = "nmTRNumThreads"
        Me.nmTRNumThreads.SetBounds(168, 140, 100, 24)
        Me.nmTRNumThreads.Maximum = 100000
        Me.gpTRRoutine.Controls.Add(Me.nmTRNumThreads)
        Me.lblTRNumCallsPerSession.Name = "lblTRNumCallsPerSession"
        Me.lblTRNumCallsPerSession.SetBounds(10, 170, 150, 24)
        Me.lblTRNumCallsPerSession.Text = "Num Calls Per Session"
        Me.gpTRRoutine.Controls.Add(Me.lblTRNumCallsPerSession)
        Me.nmTRNumCallsPerSession.Name = "nmTRNumCallsPerSession"
        Me.nmTRNumCallsPerSession.SetBounds(168, 170, 100, 24)
        Me.nmTRNumCallsPerSession.Maximum = 100000
        Me.gpTRRoutine.Controls.Add(Me.nmTRNumCallsPerSession)
        Me.chkTRSingleCall.Name = "chkTRSingleCall"
        Me.chkTRSingleCall.SetBounds(276, 170, 120, 24)
        Me.chkTRSingleCall.Text = "Single Call"
        Me.gpTRRoutine.Controls.Add(Me.chkTRSingleCall)
        Me.lblTRJavaCmdLineArgs.Name = "lblTRJavaCmdLineArgs"
        Me.lblTRJavaCmdLineArgs.SetBounds(10, 230, 150, 24)
        Me.lblTRJavaCmdLineArgs.Text = "Java Cmd Line Args"
        Me.gpTRRoutine.Controls.Add(Me.lblTRJavaCmdLineArgs)
        Me.txtTRJavaCmdLineArgs.Name = "txtTRJavaCmdLineArgs"
        Me.txtTRJavaCmdLineArgs.SetBounds(168, 230, 260, 24)
        Me.gpTRRoutine.Controls.Add(Me.txtTRJavaCmdLineArgs)
        Me.lblTRJavaHomeDir.Name = "lblTRJavaHomeDir"
        Me.lblTRJavaHomeDir.SetBounds(10, 200, 150, 24)
        Me.lblTRJavaHomeDir.Text = "Java Home Dir"
        Me.gpTRRoutine.Controls.Add(Me.lblTRJavaHomeDir)
        Me.txtTRJavaHomeDir.Name = "txtTRJavaHomeDir"
        Me.txtTRJavaHomeDir.SetBounds(168, 200, 260, 24)
        Me.gpTRRoutine.Controls.Add(Me.txtTRJavaHomeDir)
        Me.txtTROutput.Name = "txtTROutput"
        Me.txtTROutput.SetBounds(8, 394, 940, 120)
        Me.txtTROutput.Multiline = True
        Me.txtTROutput.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtTROutput.WordWrap = False
        Me.txtTROutput.ReadOnly = True
        Me.tpTestRoutines.Controls.Add(Me.txtTROutput)
        Me.pbTRRefreshRoutines.Name = "pbTRRefreshRoutines"
        Me.pbTRRefreshRoutines.SetBounds(376, 80, 24, 20)
        Me.pbTRRefreshRoutines.Image = GlyphImage("R")
        Me.pbTRRefreshRoutines.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.gpTRRoutine.Controls.Add(Me.pbTRRefreshRoutines)
        Me.btnTRStartTest.Name = "btnTRStartTest"
        Me.btnTRStartTest.SetBounds(10, 260, 120, 24)
        Me.btnTRStartTest.Text = "Start Test"
        Me.gpTRRoutine.Controls.Add(Me.btnTRStartTest)
        Me.gpServerStatCOM.Name = "gpServerStatCOM"
        Me.gpServerStatCOM.SetBounds(8, 302, 940, 178)
        Me.gpServerStatCOM.Text = "COM"
        Me.tpServerStatus.Controls.Add(Me.gpServerStatCOM)
        Me.lvServerStatCOMProcs.Name = "lvServerStatCOMProcs"
        Me.lvServerStatCOMProcs.SetBounds(10, 20, 920, 120)
        Me.lvServerStatCOMProcs.View = System.Windows.Forms.View.Details
        Me.lvServerStatCOMProcs.MultiSelect = False
        Me.lvServerStatCOMProcs.HideSelection = False
        Me.lvServerStatCOMProcs.FullRowSelect = True
        Me.chServerStatCOMProcName.Text = "Name"
        Me.chServerStatCOMProcName.Width = 450
        Me.chServerStatCOMProcID.Text = "PID"
        Me.chServerStatCOMProcID.Width = 450
        Me.lvServerStatCOMProcs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chServerStatCOMProcName, Me.chServerStatCOMProcID})
        Me.gpServerStatCOM.Controls.Add(Me.lvServerStatCOMProcs)
        Me.btnServerStatEndCOMProc.Name = "btnServerStatEndCOMProc"
        Me.btnServerStatEndCOMProc.SetBounds(138, 146, 120, 24)
        Me.btnServerStatEndCOMProc.Text = "End COM Proc"
        Me.gpServerStatCOM.Controls.Add(Me.btnServerStatEndCOMProc)
        Me.btnServerStatRefreshCOM.Name = "btnServerStatRefreshCOM"
        Me.btnServerStatRefreshCOM.SetBounds(10, 146, 120, 24)
        Me.btnServerStatRefreshCOM.Text = "Refresh COM"
        Me.gpServerStatCOM.Controls.Add(Me.btnServerStatRefreshCOM)
        Me.pnlReqHWInstruct.Name = "pnlReqHWInstruct"
        Me.pnlReqHWInstruct.SetBounds(8, 8, 940, 50)
        Me.tpReqHomeWeb.Controls.Add(Me.pnlReqHWInstruct)
        Me.lblReqHWFName.Name = "lblReqHWFName"
        Me.lblReqHWFName.SetBounds(8, 94, 110, 24)
        Me.lblReqHWFName.Text = "F Name"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWFName)
        Me.txtReqHWFName.Name = "txtReqHWFName"
        Me.txtReqHWFName.SetBounds(126, 94, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWFName)
        Me.lblReqHWState.Name = "lblReqHWState"
        Me.lblReqHWState.SetBounds(334, 154, 110, 24)
        Me.lblReqHWState.Text = "State"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWState)
        Me.txtReqHWState.Name = "txtReqHWState"
        Me.txtReqHWState.SetBounds(452, 154, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWState)
        Me.lblReqHWCity.Name = "lblReqHWCity"
        Me.lblReqHWCity.SetBounds(8, 154, 110, 24)
        Me.lblReqHWCity.Text = "City"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWCity)
        Me.txtReqHWCity.Name = "txtReqHWCity"
        Me.txtReqHWCity.SetBounds(126, 154, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWCity)
        Me.lblReqHWAddr2.Name = "lblReqHWAddr2"
        Me.lblReqHWAddr2.SetBounds(334, 124, 110, 24)
        Me.lblReqHWAddr2.Text = "Addr2"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWAddr2)
        Me.txtReqHWAddr2.Name = "txtReqHWAddr2"
        Me.txtReqHWAddr2.SetBounds(452, 124, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWAddr2)
        Me.lblReqHWAddr1.Name = "lblReqHWAddr1"
        Me.lblReqHWAddr1.SetBounds(8, 124, 110, 24)
        Me.lblReqHWAddr1.Text = "Addr1"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWAddr1)
        Me.txtReqHWAddr1.Name = "txtReqHWAddr1"
        Me.txtReqHWAddr1.SetBounds(126, 124, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWAddr1)
        Me.lblReqHWLName.Name = "lblReqHWLName"
        Me.lblReqHWLName.SetBounds(334, 94, 110, 24)
        Me.lblReqHWLName.Text = "L Name"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWLName)
        Me.txtReqHWLName.Name = "txtReqHWLName"
        Me.txtReqHWLName.SetBounds(452, 94, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWLName)
        Me.lblReqHWEmail.Name = "lblReqHWEmail"
        Me.lblReqHWEmail.SetBounds(8, 214, 110, 24)
        Me.lblReqHWEmail.Text = "Email"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWEmail)
        Me.txtReqHWEmail.Name = "txtReqHWEmail"
        Me.txtReqHWEmail.SetBounds(126, 214, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWEmail)
        Me.lblReqHWPhone.Name = "lblReqHWPhone"
        Me.lblReqHWPhone.SetBounds(334, 184, 110, 24)
        Me.lblReqHWPhone.Text = "Phone"
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWPhone)
        Me.txtReqHWPhone.Name = "txtReqHWPhone"
        Me.txtReqHWPhone.SetBounds(452, 184, 200, 24)
        Me.tpReqHomeWeb.Controls.Add(Me.txtReqHWPhone)
        Me.lblMRBinPath.Name = "lblMRBinPath"
        Me.lblMRBinPath.SetBounds(10, 20, 600, 24)
        Me.lblMRBinPath.Text = "Routine files are listed from the Bin folder under Development in the data directory."
        Me.gpMRNewRoutines.Controls.Add(Me.lblMRBinPath)
        Me.lblSysSetServerCallCountUnits.Name = "lblSysSetServerCallCountUnits"
        Me.lblSysSetServerCallCountUnits.SetBounds(326, 170, 200, 24)
        Me.lblSysSetServerCallCountUnits.Text = "calls"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerCallCountUnits)
        Me.lblSysSetServerIdleUnits.Name = "lblSysSetServerIdleUnits"
        Me.lblSysSetServerIdleUnits.SetBounds(326, 140, 200, 24)
        Me.lblSysSetServerIdleUnits.Text = "seconds"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerIdleUnits)
        Me.lblSysSetServerRunTimeUnits.Name = "lblSysSetServerRunTimeUnits"
        Me.lblSysSetServerRunTimeUnits.SetBounds(326, 200, 200, 24)
        Me.lblSysSetServerRunTimeUnits.Text = "seconds"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerRunTimeUnits)
        Me.lblSysSetMaxConcurrSessionsUnits.Name = "lblSysSetMaxConcurrSessionsUnits"
        Me.lblSysSetMaxConcurrSessionsUnits.SetBounds(326, 230, 200, 24)
        Me.lblSysSetMaxConcurrSessionsUnits.Text = "sessions"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetMaxConcurrSessionsUnits)
        Me.lblSysSetMaxConcurSessions.Name = "lblSysSetMaxConcurSessions"
        Me.lblSysSetMaxConcurSessions.SetBounds(10, 230, 200, 24)
        Me.lblSysSetMaxConcurSessions.Text = "Max Concur Sessions"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetMaxConcurSessions)
        Me.lblSysSetSessionIdleUnits.Name = "lblSysSetSessionIdleUnits"
        Me.lblSysSetSessionIdleUnits.SetBounds(326, 260, 200, 24)
        Me.lblSysSetSessionIdleUnits.Text = "seconds"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetSessionIdleUnits)
        Me.lblARLineNumber.Name = "lblARLineNumber"
        Me.lblARLineNumber.SetBounds(412, 528, 140, 24)
        Me.lblARLineNumber.Text = "Line Number"
        Me.tpAuthorRoutines.Controls.Add(Me.lblARLineNumber)
        Me.lblPubRtRoutineList.Name = "lblPubRtRoutineList"
        Me.lblPubRtRoutineList.SetBounds(8, 8, 140, 24)
        Me.lblPubRtRoutineList.Text = "Routine List"
        Me.tpPublishRoutines.Controls.Add(Me.lblPubRtRoutineList)
        Me.lblSysSetServerDesktop.Name = "lblSysSetServerDesktop"
        Me.lblSysSetServerDesktop.SetBounds(10, 320, 200, 24)
        Me.lblSysSetServerDesktop.Text = "Server Desktop"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerDesktop)
        Me.lblReqHWPwdInstruct.Name = "lblReqHWPwdInstruct"
        Me.lblReqHWPwdInstruct.SetBounds(8, 274, 600, 24)
        Me.lblReqHWPwdInstruct.Text = "Enter the e-mail address and the password twice each; both entries must match."
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWPwdInstruct)
        Me.lblSysSetGetSessTimeout.Name = "lblSysSetGetSessTimeout"
        Me.lblSysSetGetSessTimeout.SetBounds(10, 20, 200, 24)
        Me.lblSysSetGetSessTimeout.Text = "Get Sess Timeout"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetGetSessTimeout)
        Me.lblSysSetSessTimeoutUnits.Name = "lblSysSetSessTimeoutUnits"
        Me.lblSysSetSessTimeoutUnits.SetBounds(326, 20, 200, 24)
        Me.lblSysSetSessTimeoutUnits.Text = "seconds"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetSessTimeoutUnits)
        Me.lblSysSetTrgtSrvCount.Name = "lblSysSetTrgtSrvCount"
        Me.lblSysSetTrgtSrvCount.SetBounds(10, 50, 200, 24)
        Me.lblSysSetTrgtSrvCount.Text = "Trgt Srv Count"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetTrgtSrvCount)
        Me.lblSysSetServerLogRetentionUnits.Name = "lblSysSetServerLogRetentionUnits"
        Me.lblSysSetServerLogRetentionUnits.SetBounds(326, 290, 200, 24)
        Me.lblSysSetServerLogRetentionUnits.Text = "days"
        Me.gpSysSetApp.Controls.Add(Me.lblSysSetServerLogRetentionUnits)
        Me.lblTRTestCase.Name = "lblTRTestCase"
        Me.lblTRTestCase.SetBounds(10, 20, 80, 24)
        Me.lblTRTestCase.Text = "Test Case"
        Me.gpTRTestCaseName.Controls.Add(Me.lblTRTestCase)
        Me.lblTRSessionOutput.Name = "lblTRSessionOutput"
        Me.lblTRSessionOutput.SetBounds(8, 364, 140, 24)
        Me.lblTRSessionOutput.Text = "Session Output"
        Me.tpTestRoutines.Controls.Add(Me.lblTRSessionOutput)
        Me.lblReqHWInstruct.Name = "lblReqHWInstruct"
        Me.lblReqHWInstruct.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblReqHWInstruct.Text = "To request HomeWeb for this machine, fill in every field below (Address 2 and Comments may be left empty) and press Submit."
        Me.pnlReqHWInstruct.Controls.Add(Me.lblReqHWInstruct)
        Me.lblReqHWAlreadySet.Name = "lblReqHWAlreadySet"
        Me.lblReqHWAlreadySet.SetBounds(8, 64, 600, 24)
        Me.lblReqHWAlreadySet.Text = "If HomeWeb is already set up for this machine, use the Manage HomeWeb tab instead."
        Me.tpReqHomeWeb.Controls.Add(Me.lblReqHWAlreadySet)
        Me.cbTREntryPoint.Items.AddRange(New Object() {".NET", "Out Of Proc COM", "Java"})
        Me.Name = "CTGUI"
        Me.Text = "CT Console"
        Me.ClientSize = New System.Drawing.Size(980, 618)
        Me.Controls.Add(Me.tcMainTabs)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Adds a trailing separator only when one is missing. For example, "C:\Data" becomes
    ''' "C:\Data\", while "C:\Data\" is returned unchanged. This lets later code append subfolder
    ''' names directly.
    ''' </summary>
    Private Shared Function WithSeparator(ByVal sPath As String) As String
        Return If(sPath.EndsWith(Path.DirectorySeparatorChar), sPath, sPath & Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The paths, tables and lists every tab reads, then each tab's first load.
    ''' </summary>
    Private Sub CTGUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The same sErr is handed to every call below. Only the rights check's text is ever shown,
        ' appended to the title bar.
        Dim sErr As String = String.Empty
        ' A failed rights check does not stop loading. The console still opens, and the title
        ' explains the reason.
        If Not CheckCurrentUserRights(sErr) Then Me.Text &= " - the current user is not an administrator " & sErr
        ' All three roots get a trailing separator, because later paths are built by plain string
        ' concatenation.
        msRootDirectory = WithSeparator(Common.GetCTSIPCHome(sErr))
        msRootDataDirectory = WithSeparator(Common.GetRootDataDirectory(sErr))
        msConfigPath = WithSeparator(Common.GetConfigFilePath(sErr))
        ' Every development folder hangs off the data root. For example, it becomes
        ' <data>\<development>\<source>\, each with its own trailing separator.
        Dim sDevelopment As String = msRootDataDirectory & Constants.DEVELOPMENTSUBDIR & Path.DirectorySeparatorChar
        msDevSourcePath = sDevelopment & Constants.SOURCESUBDIR & Path.DirectorySeparatorChar
        msDevBinPath = sDevelopment & Constants.BINSUBDIR & Path.DirectorySeparatorChar
        msDevTemplatePath = sDevelopment & Constants.TEMPLATESSUBDIR & Path.DirectorySeparatorChar
        msTestResultsPath = sDevelopment & Constants.TESTRESULTSSUBDIR & Path.DirectorySeparatorChar
        ' Unlike the roots above, this path is not passed through WithSeparator, so it keeps
        ' whatever ending GetDotNetHome returns.
        msDotNetHomePath = Common.GetDotNetHome(sErr)
        moTestThreadStatusHT = New Hashtable
        ' No selection yet: a change to the first item must count as a change.
        mbSysSetInstanceIndex = -1 : mbSysSetAppIndex = -1
        mbServerSetInstanceIndex = -1 : mbServerSetAppIndex = -1 : mbServerSetSettingIndex = -1
        mbLogicSetInstanceIndex = -1 : mbLogicSetAppIndex = -1 : mbLogicSetSettingIndex = -1
        mbMRRoutineFileIndex = -1 : mbMRRoutineClassIndex = -1 : mbMRRoutineInterfaceIndex = -1
        mbEventsInstanceIndex = -1 : mbEventsAppIndex = -1
        mbARSourceFileIndex = -1 : mbARSourceIndex = -1
        mbTRTestCaseIndex = -1 : mbTRInputParamIndex = -1
        mbPubRtRoutineFileIndex = -1 : mbPubRtRoutineClassIndex = -1 : mbPubRtRoutineInterfaceIndex = -1
        miPubRtRoutineIndex = -1 : miPubRtArgIndex = -1
        ' Server Status talks to the servers over IPC; a client channel registered before is used as it is.
        If Not Runtime.Remoting.Channels.ChannelServices.RegisteredChannels.Any(Function(c) TypeOf c Is Runtime.Remoting.Channels.Ipc.IpcClientChannel) Then
            ' Registering a second IPC client channel under the same name would throw, hence the
            ' check above. False turns off channel security.
            Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New Runtime.Remoting.Channels.Ipc.IpcClientChannel, False)
        End If
        ' Both log-level combos list the enum's names in declaration order. The items are strings,
        ' so a selected level has to be parsed back by name.
        For Each cbLogLevel In {cbSysSetCliLogLev, cbSysSetServLogLev}
            cbLogLevel.Items.AddRange([Enum].GetNames(GetType(Constants.LogLevel)))
        Next
        ' The same two instances go into all six combos, which are then selected together below.
        Dim oInstanceCombos = {cbSysSetInstance, cbServerSetInstance, cbLogicSetInstance, cbEventsInstance, cbTRInstance, cbServerStatInstance}
        For Each cbInstance In oInstanceCombos
            cbInstance.Items.AddRange({Constants.INSTANCE1, Constants.INSTANCE2})
        Next
        ' This runs after the combos are filled but before any selection is made. Whatever it sets
        ' is therefore in place when the first selection events fire.
        SysSetInitDsktpInteractFlag()
        For Each cbInstance In oInstanceCombos
            ' Moving SelectedIndex from -1 to 0 raises SelectedIndexChanged on each combo. That is
            ' why the remembered indexes were set to -1 beforehand, so this first pick counts as a
            ' change.
            cbInstance.SelectedIndex = 0
        Next
        ' Calls the button's handler directly, which fills the file list exactly as a click would.
        btnMRRefreshFileList_Click(Me, EventArgs.Empty)
        MRPopulateGrid(True, 0, True)
        ARFillSourceFileDropDown()
        ARFillBrowseFromDropDown()
        TRInitFormFields()
        MngHWLoadSecureSettingsFromXML()
        ' Loading the secure settings fills the tab's fields. Clearing the change flag and
        ' disabling Save and Revert afterwards keeps that load from counting as a user edit.
        mbMngHWTabChanged = False
        btnMngHWSave.Enabled = False
        btnMngHWRevert.Enabled = False
        ' PIN2 starts hidden whatever the load did to it.
        txtMngHWPIN2.Visible = False
        lblMngHWPIN2.Visible = False
        ' Drop-downs are filled before the published list is loaded, and the edit form is cleared
        ' last.
        PubRtInitDropDowns()
        PubRtLoadPublishedRoutines(True, 0, True, String.Empty)
        PubRtClearForm()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' A new dialog is created on each click. Because the field is WithEvents, its FormClosed
        ' event reaches the handler below.
        moAbout = New About
        moAbout.ShowDialog()
    End Sub

    Private Sub SetRunAsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetRunAsToolStripMenuItem.Click
        moMainSetRunAs = New MainSetRunAs
        moMainSetRunAs.ShowDialog()
    End Sub

    Private Sub AddUserToGroupsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddUserToGroupsToolStripMenuItem.Click
        moMainAddUserToGroups = New MainAddUserToGroups
        moMainAddUserToGroups.ShowDialog()
    End Sub

    Private Sub AddKeyContPermissionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddKeyContPermissionsToolStripMenuItem.Click
        moMainAddKeyContPermissions = New MainAddKeyContPermissions
        moMainAddKeyContPermissions.ShowDialog()
    End Sub

    Private Sub EnterUnlockCodeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EnterUnlockCodeToolStripMenuItem.Click
        moMainEnterUnlockCode = New MainEnterUnlockCode
        moMainEnterUnlockCode.ShowDialog()
    End Sub

    Private Sub MainDialogs_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles moAbout.FormClosed, moMainSetRunAs.FormClosed, moMainAddUserToGroups.FormClosed, moMainAddKeyContPermissions.FormClosed, moMainEnterUnlockCode.FormClosed
        ' A form shown with ShowDialog is only hidden when closed, not disposed, so each dialog is
        ' disposed here. The field still refers to the disposed form until the next click replaces
        ' it.
        CType(sender, Form).Dispose()
    End Sub

    ''' <summary>
    ''' Removes, for every instance and app of SystemSettings.config, the dated log folders
    ''' (&lt;data&gt;\&lt;instance&gt;\ServerState\&lt;app&gt;\Log\&lt;yyyymmdd&gt;) older than the app's
    ''' ServerLogRetention, by the servers' own rule, and says what was removed and what failed.
    ''' </summary>
    Private Sub LogFileCleanupToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogFileCleanupToolStripMenuItem.Click
        Dim oSettings As List(Of Common.SysSettingsStruct) = Nothing, sErrors As String = String.Empty
        Dim oRemoved As New List(Of String), oFailed As New List(Of String)
        ' If the settings cannot be read, no folder is touched and only the error is shown.
        If Not Common.GetSysSettingList(oSettings, sErrors) Then
            MessageBox.Show("Error retrieving system settings: " & sErrors)
            Exit Sub
        End If
        For Each oApp In oSettings
            ' For example, data root "D:\Data\", instance "I1" and app "A" give
            ' "D:\Data\I1\ServerState\A\Log".
            Dim sLogDir As String = msRootDataDirectory & Path.Combine(oApp.Instance, "ServerState", oApp.App, "Log")
            ' oRemoved is shared by every app, so the final list gathers removals from all of
            ' them. A failure records instance/app plus the text then in sErrors, which is the
            ' same variable for every app.
            If Not CTSHost.HostContext.RemoveOldLogDirectories(sLogDir, oApp.ServerLogRetention, oRemoved, sErrors) Then oFailed.Add(oApp.Instance & "/" & oApp.App & ": " & sErrors)
        Next
        ' With nothing removed and one failure, the message reads "No log folder…", a blank line,
        ' "Failed:", then "I1/A: <error>".
        MessageBox.Show(If(oRemoved.Count = 0, "No log folder was older than its app's retention.", "Removed:" & vbCrLf & String.Join(vbCrLf, oRemoved)) & _
                        If(oFailed.Count = 0, String.Empty, vbCrLf & vbCrLf & "Failed:" & vbCrLf & String.Join(vbCrLf, oFailed)), "Log File Cleanup")
    End Sub

    ''' <summary>The user guide and the support request open in the browser at their addresses in CTGlobal.config.</summary>
    Private Sub HelpPageToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserGuideToolStripMenuItem.Click, SubmitSupportRequestToolStripMenuItem.Click
        Dim sErrors As String = String.Empty
        ' One handler serves both menu items. The sender picks which CTGlobal.config key holds the
        ' page address.
        If Not Common.OpenGlobalConfigPage(If(sender Is UserGuideToolStripMenuItem, Constants.XMLUSERGUIDEURLTAG, Constants.XMLSUPPORTREQUESTURLTAG), sErrors) Then MessageBox.Show(sErrors)
    End Sub

    Private Sub OpenServicesAppletToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenServicesAppletToolStripMenuItem.Click
        Try
            ' A missing or unopenable target throws, and the error is shown instead of ending the
            ' program.
            Process.Start(Constants.SERVICESAPPLETNAME)
        Catch ex As Exception
            MessageBox.Show("Unable to open the services applet: " & ex.Message)
        End Try
    End Sub

    Private Sub ViewScheduledTasksToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewScheduledTasksToolStripMenuItem.Click
        Try
            Process.Start(Constants.SYSTEMCONTROLEXE, Constants.SCHEDTASKSAPPLET)
        Catch ex As Exception
            MessageBox.Show("Unable to open the scheduled tasks: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the HomeWeb signup form: every field but Address 2 and Comments is required and the
    ''' e-mail address and password are typed twice alike. The fields go as &lt;Signup&gt; XML, through
    ''' the proxy of the Manage HomeWeb tab when it is ticked, to the page HomeWebSignup in
    ''' CTGlobal.config; the answer is shown.
    ''' </summary>
    Private Sub btnReqHWSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReqHWSubmit.Click
        ' This order decides which empty field is reported first. It also fixes the order of the
        ' elements in the XML sent.
        Dim oRequired As Control() = {txtReqHWFName, txtReqHWLName, txtReqHWAddr1, txtReqHWCity, txtReqHWState, txtReqHWPostal, txtReqHWPhone, txtReqHWEmail, txtReqHWPassword, cbReqHWSecQuest, txtReqHWSecAnswer}
        For Each oField In oRequired
            ' Trim makes a field holding only spaces count as empty.
            If oField.Text.Trim.Length = 0 Then
                ' The part of the control name after "ReqHW" names the field. For example,
                ' txtReqHWFName gives "FName" and cbReqHWSecQuest gives "SecQuest".
                MessageBox.Show("Please fill in " & oField.Name.Substring(oField.Name.IndexOf("ReqHW") + 5))
                Return
            End If
        Next
        ' E-mail addresses are compared after trimming and are case-sensitive.
        If txtReqHWEmail.Text.Trim <> txtReqHWEmail2.Text.Trim Then
            MessageBox.Show("The e-mail addresses do not match")
            Return
        End If
        ' Passwords are compared untrimmed, but the XML below sends them trimmed.
        If txtReqHWPassword.Text <> txtReqHWPassword2.Text Then
            MessageBox.Show("The passwords do not match")
            Return
        End If
        Dim sErr As String = String.Empty, sResponse As String = String.Empty, bNetworkFailure As Boolean
        Dim oXmlDoc As New Xml.XmlDocument
        oXmlDoc.AppendChild(oXmlDoc.CreateElement("Signup"))
        ' Address 2 and Comments are appended after the required fields and may be empty. The
        ' second e-mail and second password are never sent.
        For Each oField In oRequired.Concat({txtReqHWAddr2, txtReqHWComments})
            ' Element names use the same suffix rule, giving for example
            ' <Signup><FName>…</FName>…</Signup>. InnerText escapes any XML special characters in
            ' the typed text.
            oXmlDoc.DocumentElement.AppendChild(oXmlDoc.CreateElement(oField.Name.Substring(oField.Name.IndexOf("ReqHW") + 5))).InnerText = oField.Text.Trim
        Next
        Dim sURL As String = Common.GetGlobalConfigSetting(Constants.XMLHWSIGNUPURLTAG, sErr)
        Dim wpProxy As Net.WebProxy = Nothing
        If sURL.Length > 0 AndAlso chkMngHWUseProxy.Checked Then
            ' Val reads the leading number of the port text: "8080" gives 8080, "80x" gives 80 and
            ' "abc" gives 0.
            Common.GetNetworkProxy(txtMngHWProxyServer.Text.Trim, CInt(Val(txtMngHWProxyPort.Text)), chkMngHWProxySSL.Checked, chkMngHWProxyDefaultCreds.Checked, _
                txtMngHWProxyUser.Text.Trim, txtMngHWProxyPwd.Text.Trim, chkMngHWProxyBypassLocal.Checked, txtMngHWProxyBypass1.Text.Trim, txtMngHWProxyBypass2.Text.Trim, wpProxy, sErr)
        End If
        ' AndAlso skips DoPost when no signup address was found. The message then shows whatever
        ' sErr holds.
        If sURL.Length > 0 AndAlso Common.DoPost(sURL, String.Empty, String.Empty, 30000, oXmlDoc.OuterXml, chkMngHWUseProxy.Checked, wpProxy, sResponse, bNetworkFailure, sErr) Then
            MessageBox.Show("Signup sent: " & sResponse)
        Else
            MessageBox.Show("Unable to send the signup: " & sErr)
        End If
    End Sub

End Class
