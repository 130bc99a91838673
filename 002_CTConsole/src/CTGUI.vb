Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography.RSACryptoServiceProvider
Imports System.Drawing
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Microsoft.JScript
Imports LanviTra.Utils
Imports LanviTra.Constants
Imports CTCSUtils
Imports CTSHost.HostProxy
Imports CyleRia.ClientProxy
Imports System.Web

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    'Windows Form Designer generated code
#Region "Windows Form Designer generated code "


#Region "Components, Control Declarations"

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declares the controls of one Windows Forms window and the private state behind it, grouped
    ''' by name prefix into areas such as MR, Events, AR, SysSet, ServerStat, ReqHW, MngHW and
    ''' PubRt, with TR fields for test runs. Each control field is Friend WithEvents, so code in the
    ''' same assembly can reach it. Any handler declared with Handles on such a field attaches when
    ''' the field is assigned and detaches when the field is replaced or set to Nothing. Each area
    ''' keeps its own set of changed flags and selected-index integers, and several areas add a sort
    ''' column with a direction flag. A pair of Win32 edit-control message numbers and a SendMessage
    ''' import let the class query a multiline text box for line positions directly.
    ''' </summary>
    Friend WithEvents cbMRFileName As System.Windows.Forms.ComboBox
    Friend WithEvents lblMRBinPath As System.Windows.Forms.Label
    Friend WithEvents btnMRRefreshFileList As System.Windows.Forms.Button
    Friend WithEvents lblMRInterface As System.Windows.Forms.Label
    ''' <summary>
    ''' A ComboBox raises SelectedIndexChanged when SelectedIndex is set from code as well as when
    ''' the user picks an item, so a handler attached through WithEvents also runs during
    ''' programmatic refills and reselects. Setting SelectedIndex to -1 clears the selection, and
    ''' any value below -1 or at or past Items.Count throws ArgumentOutOfRangeException; with 3
    ''' items, 0 to 2 and -1 are the only accepted values.
    ''' </summary>
    Friend WithEvents cbMRClassName As System.Windows.Forms.ComboBox
    Friend WithEvents lblMRClassName As System.Windows.Forms.Label
    Friend WithEvents btnMRSaveRoutine As System.Windows.Forms.Button
    Friend WithEvents txtMRNewRoutineName As System.Windows.Forms.TextBox
    Friend WithEvents lblMRNewRoutineName As System.Windows.Forms.Label
    Friend WithEvents cbMRInterface As System.Windows.Forms.ComboBox
    Friend WithEvents lblEventsApp As System.Windows.Forms.Label
    Friend WithEvents lblEventsInstance As System.Windows.Forms.Label
    Friend WithEvents cbEventsApp As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsInstance As System.Windows.Forms.ComboBox
    Friend WithEvents lblEventsAfterInvoke As System.Windows.Forms.Label
    Friend WithEvents lblEventsBeforeInvoke As System.Windows.Forms.Label
    Friend WithEvents lblEventsOnSessionEnd As System.Windows.Forms.Label
    Friend WithEvents lblEventsOnSessionStart As System.Windows.Forms.Label
    Friend WithEvents lblEventsOnServerEnd As System.Windows.Forms.Label
    Friend WithEvents lblEventsOnServerStart As System.Windows.Forms.Label
    ''' <summary>
    ''' These six combo boxes are separate fields, so each keeps its own Items, selection and
    ''' events, and filling one leaves the others unchanged.
    ''' </summary>
    Friend WithEvents cbEventsAfterInvoke As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsBeforeInvoke As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsOnSessionEnd As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsOnSessionStart As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsOnServerEnd As System.Windows.Forms.ComboBox
    Friend WithEvents cbEventsOnServerStart As System.Windows.Forms.ComboBox
    Friend WithEvents btnEventsRevert As System.Windows.Forms.Button
    Friend WithEvents btnEventsSave As System.Windows.Forms.Button
    ''' <summary>
    ''' A GroupBox is a container, so the controls placed in it move, hide and disable with it, and
    ''' setting its Enabled to False greys out every child.
    ''' </summary>
    Friend WithEvents gpARSourceFile As System.Windows.Forms.GroupBox
    Friend WithEvents lblARBinaryFile As System.Windows.Forms.Label
    Friend WithEvents lblARSourceFile As System.Windows.Forms.Label
    Friend WithEvents txtARBinaryFile As System.Windows.Forms.TextBox
    Friend WithEvents cbARSourceFile As System.Windows.Forms.ComboBox
    Friend WithEvents btnARAddRef As System.Windows.Forms.Button
    Friend WithEvents btnARDeleteRef As System.Windows.Forms.Button
    Friend WithEvents lblARBrowseFrom As System.Windows.Forms.Label
    Friend WithEvents cbARBrowseFrom As System.Windows.Forms.ComboBox
    Friend WithEvents btnARDeleteSourceFile As System.Windows.Forms.Button
    Friend WithEvents btnARNewSourceFile As System.Windows.Forms.Button
    ''' <summary>
    ''' A ListView shows its column headers only when View is Details, and
    ''' ColumnClickEventArgs.Column then reports the zero-based position of the clicked header
    ''' within the Columns collection.
    ''' </summary>
    Friend WithEvents lvARReferences As System.Windows.Forms.ListView
    Friend WithEvents chPathAndFile As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' For a TextBox, Lines splits Text at line breaks, while the EM_ messages declared below work
    ''' on the lines the control displays, which can be more when WordWrap folds a long line. For
    ''' example, one 300-character line in a narrow box can show as several lines while Lines.Length
    ''' is 1.
    ''' </summary>
    Friend WithEvents txtARSourceText As System.Windows.Forms.TextBox
    Friend WithEvents btnARRevert As System.Windows.Forms.Button
    Friend WithEvents btnARSave As System.Windows.Forms.Button
    Friend WithEvents btnARSaveAndCompile As System.Windows.Forms.Button
    Friend WithEvents lblSysSetServerIdleThresh As System.Windows.Forms.Label
    Friend WithEvents lblSysSetServerRunTimeThresh As System.Windows.Forms.Label
    Friend WithEvents lblSysSetServerCallCountUnits As System.Windows.Forms.Label
    ''' <summary>
    ''' Value is a Decimal kept between Minimum and Maximum. Assigning a value outside that range
    ''' from code throws ArgumentOutOfRangeException, while typed text is clamped to the limits when
    ''' it is validated. Converting Value with CInt rounds half to even, so 2.5 becomes 2 and 3.5
    ''' becomes 4.
    ''' </summary>
    Friend WithEvents nmSysSetServerCallCountThresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSysSetServerCallCountThresh As System.Windows.Forms.Label
    Friend WithEvents lblSysSetServerIdleUnits As System.Windows.Forms.Label
    Friend WithEvents nmSysSetServerIdleThresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSysSetServerRunTimeUnits As System.Windows.Forms.Label
    Friend WithEvents nmSysSetServerRunTimeThresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSysSetMaxConcurrSessionsUnits As System.Windows.Forms.Label
    Friend WithEvents nmSysSetServerMaxConcurrSessions As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSysSetMaxConcurSessions As System.Windows.Forms.Label
    Friend WithEvents lblSysSetSessionIdleUnits As System.Windows.Forms.Label
    Friend WithEvents nmSysSetSessionIdleThresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblARLineNumber As System.Windows.Forms.Label
    ''' <summary>
    ''' ColumnHeader fields only name the headers, and the order on screen comes from the Columns
    ''' collection. The position reported by a column click therefore need not match the order of
    ''' these declarations.
    ''' </summary>
    Friend WithEvents lvServerStatProcesses As System.Windows.Forms.ListView
    Friend WithEvents chServerStatProcessName As System.Windows.Forms.ColumnHeader
    Friend WithEvents chServerStatProcessID As System.Windows.Forms.ColumnHeader
    Friend WithEvents chServerStatStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents chServerStatStartTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chServerStatSessionCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents gpServerStatApp As System.Windows.Forms.GroupBox
    Friend WithEvents lblServerStatInstance As System.Windows.Forms.Label
    Friend WithEvents cbServerStatApp As System.Windows.Forms.ComboBox
    Friend WithEvents lblServerStatApp As System.Windows.Forms.Label
    Friend WithEvents lblReqHWPhone As System.Windows.Forms.Label
    Friend WithEvents txtReqHWComments As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWComments As System.Windows.Forms.Label
    Friend WithEvents btnReqHWSubmit As System.Windows.Forms.Button
    ''' <summary>
    ''' A LinkLabel reports a click on its link through LinkClicked, which carries the clicked Link
    ''' and its LinkData. Setting LinkVisited draws the link in the visited colour.
    ''' </summary>
    Friend WithEvents lblReqHWOverview As System.Windows.Forms.LinkLabel
    Friend WithEvents txtReqHWEmail2 As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWEmail2 As System.Windows.Forms.Label
    Friend WithEvents txtReqHWPostal As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWPostal As System.Windows.Forms.Label
    Friend WithEvents txtMngHWMachineCode As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWMachineCode As System.Windows.Forms.Label
    Friend WithEvents txtMngHWOrgCode As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWOrgCode As System.Windows.Forms.Label
    Friend WithEvents btnMngHWRevert As System.Windows.Forms.Button
    Friend WithEvents btnMngHWSave As System.Windows.Forms.Button
    Friend WithEvents txtMngHWPIN2 As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWPIN2 As System.Windows.Forms.Label
    Friend WithEvents txtMngHWPIN As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWPIN As System.Windows.Forms.Label
    ''' <summary>
    ''' A TextBox masks input only when PasswordChar is set or UseSystemPasswordChar is True, and in
    ''' either case Text still returns the unmasked characters to code.
    ''' </summary>
    Friend WithEvents txtMngHWPwd As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWPwd As System.Windows.Forms.Label
    Friend WithEvents txtMngHWUName As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWUName As System.Windows.Forms.Label
    Friend WithEvents btnMngHWVerify As System.Windows.Forms.Button
    ''' <summary>
    ''' In a ListView each row is a ListViewItem whose Text fills the first column and whose
    ''' SubItems fill the rest. If all four headers declared below are added, a full row needs three
    ''' SubItems beyond the item itself.
    ''' </summary>
    Friend WithEvents lvPubRtPublishedRoutines As System.Windows.Forms.ListView
    Friend WithEvents chPubRtName As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPubRtDescr As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPubRtStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPubRtPrivacy As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnPubRtPublishNew As System.Windows.Forms.Button
    Friend WithEvents lblPubRtRoutineList As System.Windows.Forms.Label
    Friend WithEvents btnPubRtDelete As System.Windows.Forms.Button
    Friend WithEvents lblPubRtRoutinePrivacy As System.Windows.Forms.Label
    Friend WithEvents lblPubRtRoutineStatus As System.Windows.Forms.Label
    ''' <summary>
    ''' A ComboBox's DropDownStyle decides whether free typing is allowed. With DropDown, Text can
    ''' hold a value that is not in Items, and SelectedIndex then reads -1.
    ''' </summary>
    Friend WithEvents cbPubRtRoutinePrivacy As System.Windows.Forms.ComboBox
    Friend WithEvents cbPubRtRoutineStatus As System.Windows.Forms.ComboBox
    Friend WithEvents txtPubRtRoutineName As System.Windows.Forms.TextBox
    Friend WithEvents lblPubRtRoutineName As System.Windows.Forms.Label
    Friend WithEvents btnPubRtSync As System.Windows.Forms.Button
    Friend WithEvents btnPubRtSave As System.Windows.Forms.Button
    Friend WithEvents gpPubRtArgs As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' A PictureBox cannot take focus, so Tab never reaches it and it offers no keyboard press;
    ''' only mouse events such as Click reach handlers on these four.
    ''' </summary>
    Friend WithEvents pbPubRtMoveDown As System.Windows.Forms.PictureBox
    Friend WithEvents pbPubRtMoveUp As System.Windows.Forms.PictureBox
    Friend WithEvents pbPubRtPageDown As System.Windows.Forms.PictureBox
    Friend WithEvents pbPubRtPageUp As System.Windows.Forms.PictureBox
    Friend WithEvents btnPubRtDeleteArg As System.Windows.Forms.Button
    Friend WithEvents btnPubRtNewArg As System.Windows.Forms.Button
    ''' <summary>
    ''' On a TabControl, SelectedIndex and SelectedTab change together. Selecting fires before the
    ''' switch and carries a Cancel flag, while SelectedIndexChanged fires after the switch.
    ''' </summary>
    Friend WithEvents tcPubRtArgs As System.Windows.Forms.TabControl
    Friend WithEvents tpPubRtInputs As System.Windows.Forms.TabPage
    Friend WithEvents tpPubRtOutputs As System.Windows.Forms.TabPage
    Friend WithEvents txtPubRtRoutineDescr As System.Windows.Forms.TextBox
    Friend WithEvents lblPubRtRoutineDescr As System.Windows.Forms.Label
    Friend WithEvents btnPubRtCancel As System.Windows.Forms.Button
    Friend WithEvents lblPubRtArgDescr As System.Windows.Forms.Label
    Friend WithEvents txtPubRtArgDescr As System.Windows.Forms.TextBox
    Friend WithEvents txtPubRtArgName As System.Windows.Forms.TextBox
    Friend WithEvents lblPubRtArgName As System.Windows.Forms.Label
    ''' <summary>
    ''' SelectedIndices on a ListView is empty when nothing is selected, so reading element 0 then
    ''' throws ArgumentOutOfRangeException. With MultiSelect on, several indices can be present at
    ''' once.
    ''' </summary>
    Friend WithEvents lvPubRtInArgs As System.Windows.Forms.ListView
    Friend WithEvents chPubRtInArgName As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPubRtInArgDescr As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvPubRtOutArgs As System.Windows.Forms.ListView
    Friend WithEvents chPubRtOutArgName As System.Windows.Forms.ColumnHeader
    Friend WithEvents chPubRtOutArgDescr As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' When ThreeState is on, Checked reads True for both the Checked and the Indeterminate states,
    ''' and only CheckState tells them apart.
    ''' </summary>
    Friend WithEvents chkSysSetServerDesktop As System.Windows.Forms.CheckBox
    Friend WithEvents lblSysSetServerDesktop As System.Windows.Forms.Label
    Friend WithEvents gpPubRtFile As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' With AutoCheck on, checking one radio button unchecks the others that share its parent
    ''' container. CheckedChanged fires on both the button turned off and the one turned on, so one
    ''' click raises the event twice.
    ''' </summary>
    Friend WithEvents rbPubRtEmailsFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbPubRtRendersFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbPubRtNoFile As System.Windows.Forms.RadioButton
    Friend WithEvents gpMngHWProxy As System.Windows.Forms.GroupBox
    Friend WithEvents txtMngHWProxyServer As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyServer As System.Windows.Forms.Label
    Friend WithEvents chkMngHWProxySSL As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The port arrives as text. Integer.TryParse returns False on an empty or non-numeric string
    ''' where Integer.Parse would throw. A TCP port lies from 0 to 65535, so 8080 fits, while 70000
    ''' parses as an Integer but is not a port.
    ''' </summary>
    Friend WithEvents txtMngHWProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyPort As System.Windows.Forms.Label
    Friend WithEvents chkMngHWUseProxy As System.Windows.Forms.CheckBox
    Friend WithEvents gpMngHWFTP As System.Windows.Forms.GroupBox
    Friend WithEvents txtMngHWFTPDownloadsDir As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPDownloadsDir As System.Windows.Forms.Label
    Friend WithEvents txtMngHWFTPUploadsDir As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPUploadsDir As System.Windows.Forms.Label
    Friend WithEvents chkMngHWFTPUseProxy As System.Windows.Forms.CheckBox
    Friend WithEvents txtMngHWFTPPwd As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPPwd As System.Windows.Forms.Label
    Friend WithEvents txtMngHWFTPUser As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPUser As System.Windows.Forms.Label
    Friend WithEvents chkMngHWFTPSSL As System.Windows.Forms.CheckBox
    Friend WithEvents txtMngHWFTPPort As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPPort As System.Windows.Forms.Label
    Friend WithEvents txtMngHWFTPServer As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWFTPServer As System.Windows.Forms.Label
    Friend WithEvents txtMngHWProxyBypass2 As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyBypass2 As System.Windows.Forms.Label
    Friend WithEvents txtMngHWProxyBypass1 As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyBypass1 As System.Windows.Forms.Label
    Friend WithEvents chkMngHWProxyBypassLocal As System.Windows.Forms.CheckBox
    Friend WithEvents txtMngHWProxyPwd As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyPwd As System.Windows.Forms.Label
    Friend WithEvents txtMngHWProxyUser As System.Windows.Forms.TextBox
    Friend WithEvents lblMngHWProxyUser As System.Windows.Forms.Label
    Friend WithEvents chkMngHWProxyDefaultCreds As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' A ToolStripMenuItem raises Click when it is chosen by mouse, keyboard or shortcut, and
    ''' PerformClick raises the same event from code.
    ''' </summary>
    Friend WithEvents OpenServicesAppletToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewScheduledTasksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbReqHWSecQuest As System.Windows.Forms.ComboBox
    Friend WithEvents lblReqHWSecQuest As System.Windows.Forms.Label
    Friend WithEvents lblReqHWPwdInstruct As System.Windows.Forms.Label
    Friend WithEvents txtReqHWPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWPassword As System.Windows.Forms.Label
    Friend WithEvents txtReqHWSecAnswer As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWSecAnswer As System.Windows.Forms.Label
    Friend WithEvents txtReqHWPassword2 As System.Windows.Forms.TextBox
    Friend WithEvents lblReqHWPassword2 As System.Windows.Forms.Label
    Friend WithEvents lblMngHWURL As System.Windows.Forms.LinkLabel
    Friend WithEvents UserGuideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubmitSupportRequestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
#End Region

#End Region

    ''' <summary>
    ''' String fields start as Nothing. Concatenation with &amp; treats Nothing as an empty string,
    ''' but Path.Combine throws ArgumentNullException on it and an instance call such as Trim throws
    ''' NullReferenceException. These paths must therefore be assigned before they are combined or
    ''' trimmed.
    ''' </summary>
    Private msRootDirectory As String
    Private msRootDataDirectory As String
    Private msConfigPath As String
    Private msDevSourcePath As String
    Private msDevBinPath As String
    Private msDevTemplatePath As String
    Private msDotNetHomePath As String
    Private msTestResultsPath As String
    ''' <summary>
    ''' A DateTime is a value type, so before assignment this field holds DateTime.MinValue rather
    ''' than Nothing. In Visual Basic, mdD1 = Nothing compares against that same default and stays
    ''' True until another time is stored.
    ''' </summary>
    Private mdD1 As DateTime
    ''' <summary>
    ''' Boolean fields start False and object fields start Nothing until assigned, so every
    ''' ...TabChanged flag reads False and every return structure is empty before first use.
    ''' </summary>
    Private mbSysSetTabChanged As Boolean
    ''' <summary>
    ''' Declared Integer despite the mb prefix, as are the other ...Index fields below. An
    ''' unassigned Integer field reads 0, which is also the first list position, not the -1 that a
    ''' ComboBox uses for no selection.
    ''' </summary>
    Private mbSysSetInstanceIndex As Integer
    Private mbSysSetAppIndex As Integer
    Private mbSysSetNoOpChangeInProg As Boolean
    Private mbSysSetNoPromptSave As Boolean
    Private mbSysSetNoSetDataChangedFlag As Boolean
    Private moSysSetAddAppReturnStruct As Utils.SysSetAddAppReturnStruct
    Private mbAllowDsktpInteract As Boolean
    Private mbServerSetTabChanged As Boolean
    Private mbServerSetInstanceIndex As Integer
    Private mbServerSetAppIndex As Integer
    Private mbServerSetSettingIndex As Integer
    Private mbServerSetNoOpChangeInProg As Boolean
    Private mbServerSetNoPromptSave As Boolean
    Private mbServerSetNoSetDataChangedFlag As Boolean
    Private moServerSetAddSettingReturnStruct As Utils.AddSettingReturnStruct
    Private mbLogicSetTabChanged As Boolean
    Private mbLogicSetInstanceIndex As Integer
    Private mbLogicSetAppIndex As Integer
    Private mbLogicSetSettingIndex As Integer
    Private mbLogicSetNoOpChangeInProg As Boolean
    Private mbLogicSetNoPromptSave As Boolean
    Private mbLogicSetNoSetDataChangedFlag As Boolean
    Private moLogicSetAddSettingReturnStruct As Utils.AddSettingReturnStruct
    Private mbMRTabChanged As Boolean
    Private mbMRNoOpChangeInProg As Boolean
    Private mbMRNoPromptSave As Boolean
    Private mbMRNoSetDataChangedFlag As Boolean
    ''' <summary>
    ''' Until assigned, this reads column 0, and the matching descending flag reads False.
    ''' </summary>
    Private miMRTabSortColumn As Integer
    Private mbMRLastSortDescending As Boolean
    Private mbMRRoutineFileIndex As Integer
    Private mbMRRoutineClassIndex As Integer
    Private mbMRRoutineInterfaceIndex As Integer
    Private mbEventsTabChanged As Boolean
    Private mbEventsInstanceIndex As Integer
    Private mbEventsAppIndex As Integer
    Private mbEventsNoOpChangeInProg As Boolean
    Private mbEventsNoPromptSave As Boolean
    Private mbEventsNoSetDataChangedFlag As Boolean
    Private mbARTabChanged As Boolean
    Private mbARSourceFileIndex As Integer
    Private mbARNoOpChangeInProg As Boolean
    Private mbARNoPromptSave As Boolean
    Private mbARNoSetDataChangedFlag As Boolean
    Private mbARSourceIndex As Integer
    Private msRefFileFilter As String
    ''' <summary>
    ''' Like the MR sort pair, this starts at column 0 with mbARLastSortDescending False, and the
    ''' ServerStat and PubRt pairs below start the same way.
    ''' </summary>
    Private miARTabSortColumn As Integer
    Private mbARLastSortDescending As Boolean
    Private moARAddSourceFileReturnStruct As Utils.AddSourceFileReturnStruct
    Private mbTRTabChanged As Boolean
    Private mbTRNoOpChangeInProg As Boolean
    Private moTRAddTestCaseReturnStruct As Utils.TRAddTestCaseReturnStruct
    Private mbTRTestCaseIndex As Integer
    Private mbTRInputParamIndex As Integer
    Private mbTRSuppressParamSavePrompt As Boolean
    ''' <summary>
    ''' A Hashtable holds untyped keys and values, so reads need a cast, and a missing key returns
    ''' Nothing instead of throwing. It allows many concurrent readers with a single writer, but
    ''' more than one writing thread needs a lock or Hashtable.Synchronized.
    ''' </summary>
    Private moTestThreadStatusHT As Hashtable
    ''' <summary>
    ''' A StreamWriter buffers its output. Text that has not been flushed is lost unless Flush,
    ''' Close or Dispose runs, and the underlying file stays open until Close or Dispose.
    ''' </summary>
    Private moTestResultStreamWriter As StreamWriter
    Private mbTRWriteOutputToConsole As Boolean
    Private miServerStatTabSortColumn As Integer
    Private mbServerStatLastSortDescending As Boolean
    Private mbMngHWTabChanged As Boolean
    Private mbPubRtRoutineChanged As Boolean
    Private mbPubRtArgChanged As Boolean
    Private mbPubRtNoOpChangeInProg As Boolean
    Private mbPubRtNoPromptSave As Boolean
    Private mbPubRtNoSetDataChangedFlag As Boolean
    Private miPubRtTabSortColumn As Integer
    Private mbPubRtLastSortDescending As Boolean
    Private mbPubRtRoutineFileIndex As Integer
    Private mbPubRtRoutineClassIndex As Integer
    Private mbPubRtRoutineInterfaceIndex As Integer
    Private msPubRtAddRoutineReturn As String
    ''' <summary>
    ''' Follows the same Hashtable rules as moTestThreadStatusHT: values come back as Object, and a
    ''' missing key yields Nothing.
    ''' </summary>
    Private moRoutineStatusHT As Hashtable
    ''' <summary>
    ''' Unless a Hashtable is built with its own comparer, it matches String keys by case-sensitive
    ''' Equals, so Private and private are different keys. Add throws ArgumentException on a key
    ''' that is already present, while assigning through the Item indexer replaces the old value.
    ''' </summary>
    Private moRoutinePrivacyHT As Hashtable
    Private mbPubRtArgNoOpChangeInProg As Boolean
    Private msPubRtAddArgReturn As String
    Private miPubRtRoutineIndex As Integer
    Private miPubRtArgIndex As Integer
    ''' <summary>
    ''' A Type field holds metadata only, so reading it creates nothing. An instance needs a call
    ''' such as Activator.CreateInstance, which throws MissingMethodException when no matching
    ''' public constructor exists.
    ''' </summary>
    Private moHostWorkerType As Type
    ''' <summary>
    ''' A TabPage held in a field keeps its child controls after it is removed from a TabControl's
    ''' TabPages. Adding it back places it at the end unless Insert is used with a position.
    ''' </summary>
    Private moSignupTab As TabPage

    ''' <summary>
    ''' Must equal the Win32 EM_GETLINECOUNT value. A multiline edit control answers it with its
    ''' number of lines, and answers 1 when it holds no text.
    ''' </summary>
    Private Const EM_GETLINECOUNT As Integer = 186
    ''' <summary>
    ''' Must equal the Win32 EM_LINEFROMCHAR value. The control returns the zero-based line that
    ''' holds the character index passed in wParam, and a wParam of -1 asks for the line of the
    ''' caret or of the selection start. For example, a caret on the third line gives 2, so a
    ''' one-based display needs 1 added.
    ''' </summary>
    Private Const EM_LINEFROMCHAR As Integer = 201

    ''' <summary>
    ''' Sends through the ANSI entry point with every argument passed by value as a 32-bit Integer.
    ''' Only messages whose wParam and lParam are plain numbers fit this signature; a message that
    ''' expects a pointer in lParam needs its own Declare. The Integer result is whatever the
    ''' message itself returns.
    ''' </summary>
    Private Declare Ansi Function SendMessageLong Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
End Class
