Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' Shared helpers for every part: install and data locations, the settings readers, the message
''' peer's HTTP post and string checks. Failures come back as False or "" with text in the ByRef
''' sErrors argument; nothing throws. Nothing here logs through LogUtil, whose constructor calls
''' GetRootDataDirectory.
''' </summary>
Public Class Common

    ''' <summary>
    ''' MsgPeerSettings.config, read by GetMsgPeerConfigSettings. Numbers stay text; callers convert.
    ''' </summary>
    Public Structure MsgPeerSettingsStruct
        Public BaseURL As String
        Public ReqPullTimeout As String
        Public RespPushTimeout As String
        Public UploadChunkSize As String
        Public LocalFileRetentionDays As String
        Public PeerClockDiffAllowanceSecs As String
        Public VerifyPage As String
        Public RoutineSyncPage As String
    End Structure

    ''' <summary>
    ''' The encrypted MsgPeerSecureSettings.config, filled by FileCryptUtil.GetDecryptedMsgPeerSettings.
    ''' </summary>
    Public Structure MsgPeerSecureSettingsStruct
        Public OrgCode As String
        Public MachineCode As String
        Public UserName As String
        Public Password As String
        Public PIN As String
        Public UseProxy As Boolean
        Public ProxyServer As String
        Public ProxyPort As Integer
        Public ProxyUseSSL As Boolean
        Public ProxyUseDefaultCreds As Boolean
        Public ProxyUName As String
        Public ProxyPwd As String
        Public ProxyBypassLocal As Boolean
        Public ProxyRegex1 As String
        Public ProxyRegex2 As String
        Public FTPServer As String
        Public FTPPort As Integer
        Public FTPUseSSL As Boolean
        Public FTPUser As String
        Public FTPPwd As String
        Public FTPUseProxy As Boolean
        Public FTPUploadsDir As String
        Public FTPDownloadsDir As String
    End Structure

    ''' <summary>
    ''' A server's figures, returned by HostWorker.GetServerStats across IPC remoting.
    ''' </summary>
    <Serializable()> _
    Public Structure ServerStatStruct
        Public Application As String
        Public Status As Constants.ServerState
        Public StartTimeUTC As Date
        Public LastInvocationUTC As Date
        Public SessionCount As Integer
        Public CallCount As Integer
    End Structure

    Public Structure PublishedArgStruct
        Public Name As String
        Public Description As String
    End Structure

    ''' <summary>
    ''' A routine published to the message peer (PublishRoutines.config). Status is "1" (enabled) or
    ''' "0"; Privacy is "priv", "shared" or "pub".
    ''' </summary>
    Public Structure PublishedRoutineStruct
        Public Name As String
        Public Description As String
        Public Status As String
        Public Privacy As String
        Public RendersFile As Boolean
        Public EmailsFile As Boolean
        Public InArgs As List(Of PublishedArgStruct)
        Public OutArgs As List(Of PublishedArgStruct)
    End Structure

    ''' <summary>
    ''' One instance/app of SystemSettings.config, as far as the console reads it.
    ''' </summary>
    Public Structure SysSettingsStruct
        Public Instance As String
        Public App As String
        Public ServerDesktopInteract As Boolean
        Public ServerLogRetention As Integer
    End Structure

    ''' <summary>
    ''' The install folder, from the process environment variable CTSIPC_HOME.
    ''' </summary>
    Public Shared Function GetCTSIPCHome(ByRef sErrors As String) As String
        Dim sHome As String = Environment.GetEnvironmentVariable(Constants.HOMEDIRENVVAR, EnvironmentVariableTarget.Process)
        If sHome Is Nothing OrElse sHome.Trim.Length = 0 Then
            sErrors = "Environment variable " & Constants.HOMEDIRENVVAR & " is not set"
            Return String.Empty
        End If
        Return sHome.Trim
    End Function

    ''' <summary>
    ''' A value under Configuration in &lt;CTSIPC_HOME&gt;\Bin\CTGlobal.config, for example
    ''' ServerShutDownToken.
    ''' </summary>
    Public Shared Function GetGlobalConfigSetting(ByVal sName As String, ByRef sErrors As String) As String
        Dim sHome As String = GetCTSIPCHome(sErrors)
        If sHome.Length = 0 Then Return String.Empty
        Dim sPath As String = Path.Combine(sHome, Constants.BINSUBDIR, Constants.GLOBALSETTINGSCONFIG)
        Try
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sPath)
            Dim oNode As XmlNode = oXmlDoc.SelectSingleNode("//Configuration/" & sName)
            If oNode Is Nothing Then
                sErrors = sName & " not found in " & sPath
                Return String.Empty
            End If
            Return oNode.InnerText.Trim
        Catch ex As Exception
            sErrors = "Error reading " & sPath & "; " & ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The data root, CogDataHome in CTGlobal.config, with no trailing separator.
    ''' </summary>
    Public Shared Function GetRootDataDirectory(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLCOGDATAHOMEDIRTAG, sErrors).TrimEnd(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' &lt;data root&gt;\Config, with no trailing separator.
    ''' </summary>
    Public Shared Function GetConfigFilePath(ByRef sErrors As String) As String
        Dim sRoot As String = GetRootDataDirectory(sErrors)
        If sRoot.Length = 0 Then Return String.Empty
        Return sRoot & Path.DirectorySeparatorChar & Constants.CONFIGSUBDIR
    End Function

    ''' <summary>
    ''' The local group whose members may use the servers, CTSIPC_CliUsersGrp in CTGlobal.config.
    ''' </summary>
    Public Shared Function GetCTSIPCCliUsersGroup(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLCTCLIUSERSGRPTAG, sErrors)
    End Function

    ''' <summary>
    ''' ShowServerConsole in CTGlobal.config: whether started servers get a console window.
    ''' </summary>
    Public Shared Function GetShowServerConsoleFlag(ByRef sErrors As String) As Boolean
        Return StringIsBooleanTrue(GetGlobalConfigSetting(Constants.XMLSHOWSRVRCONSOLETAG, sErrors))
    End Function

    ''' <summary>
    ''' Loads &lt;Config&gt;\sFileName; Nothing, with the reason in sErrors, when it cannot be read.
    ''' </summary>
    Private Shared Function LoadConfigFile(ByVal sFileName As String, ByRef sErrors As String) As XmlDocument
        Dim sPath As String = GetConfigFilePath(sErrors)
        If sPath.Length = 0 Then Return Nothing
        sPath &= Path.DirectorySeparatorChar & sFileName
        Try
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sPath)
            Return oXmlDoc
        Catch ex As Exception
            sErrors = "Error reading " & sPath & "; " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads &lt;Config&gt;\MsgPeerSettings.config; a missing element leaves its field empty.
    ''' </summary>
    Public Shared Function GetMsgPeerConfigSettings(ByRef oSettings As MsgPeerSettingsStruct, ByRef sErrors As String) As Boolean
        Dim oXmlDoc As XmlDocument = LoadConfigFile(Constants.MSGPEERSETTINGSCONFIG, sErrors)
        If oXmlDoc Is Nothing Then Return False
        Dim GetTag = Function(sTag As String) As String
                         Dim oNodes As XmlNodeList = oXmlDoc.GetElementsByTagName(sTag)
                         Return If(oNodes.Count = 0, String.Empty, oNodes(0).InnerText.Trim)
                     End Function
        oSettings = New MsgPeerSettingsStruct
        oSettings.BaseURL = GetTag(Constants.MSGPEERBASEURLTAG)
        oSettings.ReqPullTimeout = GetTag(Constants.REQPULLTIMEOUTTAG)
        oSettings.RespPushTimeout = GetTag(Constants.RESPPUSHTIMEOUTTAG)
        oSettings.UploadChunkSize = GetTag(Constants.UPLOADCHUNKSIZETAG)
        oSettings.LocalFileRetentionDays = GetTag(Constants.LOCALRETENTIONTAG)
        oSettings.PeerClockDiffAllowanceSecs = GetTag(Constants.PEERCLOCKDIFFALLOWSECSTAG)
        oSettings.VerifyPage = GetTag(Constants.VERIFYPAGETAG)
        oSettings.RoutineSyncPage = GetTag(Constants.ROUTINESYNCPAGETAG)
        Return True
    End Function

    ''' <summary>
    ''' The local group of the product's actors, CTSIPC_ActorsGrp in CTGlobal.config.
    ''' </summary>
    Public Shared Function GetCTSIPCActorsGroup(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLCTACTORSGRPTAG, sErrors)
    End Function

    ''' <summary>
    ''' The routine sName of &lt;Config&gt;\PublishRoutines.config, whose names are stored upper-cased
    ''' (//Routines/&lt;name&gt;/{Descr, Status, Privacy, BFile, EFile, InArgs/InArg, OutArgs/OutArg}).
    ''' </summary>
    Public Shared Function GetPublishedRoutineDetails(ByVal sName As String, ByRef oRoutine As PublishedRoutineStruct, ByRef sErrors As String) As Boolean
        Dim oXmlDoc As XmlDocument = LoadConfigFile("PublishRoutines.config", sErrors)
        If oXmlDoc Is Nothing Then Return False
        Dim oNode As XmlNode = oXmlDoc.SelectSingleNode("//Routines/" & sName.ToUpper)
        If oNode Is Nothing Then
            sErrors = "Routine " & sName & " is not published"
            Return False
        End If
        oRoutine = PublishedRoutineFromNode(oNode)
        Return True
    End Function

    Private Shared Function PublishedRoutineFromNode(ByVal oNode As XmlNode) As PublishedRoutineStruct
        Dim oRoutine As New PublishedRoutineStruct
        oRoutine.Name = oNode.Name
        oRoutine.Description = If(oNode("Descr") Is Nothing, String.Empty, oNode("Descr").InnerText)
        oRoutine.Status = If(oNode("Status") Is Nothing, String.Empty, oNode("Status").InnerText.Trim)
        oRoutine.Privacy = If(oNode("Privacy") Is Nothing, String.Empty, oNode("Privacy").InnerText.Trim)
        oRoutine.RendersFile = oNode("BFile") IsNot Nothing AndAlso StringIsBooleanTrue(oNode("BFile").InnerText)
        oRoutine.EmailsFile = oNode("EFile") IsNot Nothing AndAlso StringIsBooleanTrue(oNode("EFile").InnerText)
        oRoutine.InArgs = GetPublishedArgs(oNode.SelectNodes("InArgs/InArg"))
        oRoutine.OutArgs = GetPublishedArgs(oNode.SelectNodes("OutArgs/OutArg"))
        Return oRoutine
    End Function

    Private Shared Function GetPublishedArgs(ByVal oNodes As XmlNodeList) As List(Of PublishedArgStruct)
        Dim oArgs As New List(Of PublishedArgStruct)
        For Each oArg As XmlNode In oNodes
            Dim oArgStruct As New PublishedArgStruct
            oArgStruct.Name = If(oArg("Name") Is Nothing, String.Empty, oArg("Name").InnerText)
            oArgStruct.Description = If(oArg("Descr") Is Nothing, String.Empty, oArg("Descr").InnerText)
            oArgs.Add(oArgStruct)
        Next
        Return oArgs
    End Function

    ''' <summary>
    ''' A file's name with its extension, without its folder.
    ''' </summary>
    Public Shared Function ParseFileNameFromPath(ByVal sPath As String) As String
        Return Path.GetFileName(sPath)
    End Function

    ''' <summary>
    ''' The local group of the product's administrators, CTSIPC_AdminsGrp in CTGlobal.config.
    ''' </summary>
    Public Shared Function GetCTSIPCAdminsGroup(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLCTCADMINSGRPTAG, sErrors)
    End Function

    ''' <summary>
    ''' The Windows folder, from the SystemRoot environment variable.
    ''' </summary>
    Private Shared Function GetSystemRoot(ByRef sErrors As String) As String
        Dim sRoot As String = Environment.GetEnvironmentVariable("SystemRoot")
        If sRoot Is Nothing OrElse sRoot.Length = 0 Then
            sErrors = "Environment variable SystemRoot is not set"
            Return String.Empty
        End If
        Return sRoot
    End Function

    Public Shared Function GetNetEXEPath(ByRef sErrors As String) As String
        Dim sRoot As String = GetSystemRoot(sErrors)
        Return If(sRoot.Length = 0, String.Empty, Path.Combine(sRoot, "System32", "net.exe"))
    End Function

    Public Shared Function GetDCOMPermEXEPath(ByRef sErrors As String) As String
        Dim sRoot As String = GetSystemRoot(sErrors)
        Return If(sRoot.Length = 0, String.Empty, Path.Combine(sRoot, "System32", "dcomperm.exe"))
    End Function

    ''' <summary>
    ''' The .NET Framework 4 folder (regtlibv12.exe, aspnet_regiis.exe), with a trailing separator.
    ''' </summary>
    Public Shared Function GetDotNetHome(ByRef sErrors As String) As String
        Dim sRoot As String = GetSystemRoot(sErrors)
        Return If(sRoot.Length = 0, String.Empty, Path.Combine(sRoot, "Microsoft.NET", "Framework", "v4.0.30319") & Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The Java home folder from JAVA_HOME; empty when Java is not installed.
    ''' </summary>
    Public Shared Function GetJavaHome(ByRef sErrors As String) As String
        Return If(Environment.GetEnvironmentVariable("JAVA_HOME"), String.Empty)
    End Function

    ''' <summary>
    ''' Runs a tool, waits for it and gives back what it printed. False when it cannot start or
    ''' exits with an error.
    ''' </summary>
    Private Shared Function RunTool(ByVal sExePath As String, ByVal sArguments As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Try
            Dim oStartInfo As New ProcessStartInfo(sExePath, sArguments)
            oStartInfo.CreateNoWindow = True
            oStartInfo.UseShellExecute = False
            oStartInfo.RedirectStandardOutput = True
            Dim oProcess As Process = Process.Start(oStartInfo)
            sOutput = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            If oProcess.ExitCode <> 0 Then
                sErrors = Path.GetFileName(sExePath) & " " & sArguments & " failed: " & sOutput
                Return False
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error running " & sExePath & "; " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The members of a local group as net.exe lists them (DOMAIN\user).
    ''' </summary>
    Public Shared Function GetLocalGroupMembers(ByVal sGroup As String, ByRef oMembers As ArrayList, ByRef sErrors As String) As Boolean
        Dim sOutput As String = String.Empty
        oMembers = New ArrayList
        Dim sNet As String = GetNetEXEPath(sErrors)
        If sNet.Length = 0 OrElse Not RunTool(sNet, "localgroup """ & sGroup & """", sOutput, sErrors) Then Return False
        Dim bInList As Boolean = False
        For Each sLine As String In sOutput.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If sLine.StartsWith("-----") Then
                bInList = True
            ElseIf bInList AndAlso Not sLine.StartsWith("The command completed") Then
                oMembers.Add(sLine.Trim)
            End If
        Next
        Return True
    End Function

    Public Shared Function AddUserToGroup(ByVal sDomain As String, ByVal sUser As String, ByVal sGroup As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sNet As String = GetNetEXEPath(sErrors)
        Dim sAccount As String = If(String.IsNullOrEmpty(sDomain), sUser, sDomain & "\" & sUser)
        Return sNet.Length > 0 AndAlso RunTool(sNet, "localgroup """ & sGroup & """ """ & sAccount & """ /ADD", sOutput, sErrors)
    End Function

    ''' <summary>
    ''' Creates the exportable RSA key container CTSIPCKeyContainer1 (aspnet_regiis -pc).
    ''' </summary>
    Public Shared Function CreateKeyContainer(ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sDotNet As String = GetDotNetHome(sErrors)
        Return sDotNet.Length > 0 AndAlso RunTool(sDotNet & Constants.ADDKEYCONTPERMISSIONSCMD, Constants.CREATEKEYCONTCMDLINE, sOutput, sErrors)
    End Function

    ''' <summary>
    ''' Lets an account or group use the key container (aspnet_regiis -pa).
    ''' </summary>
    Public Shared Function AddKeyContainerPermissions(ByVal sUserOrGroup As String, ByVal sDomain As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sDotNet As String = GetDotNetHome(sErrors)
        Dim sAccount As String = If(String.IsNullOrEmpty(sDomain), sUserOrGroup, sDomain & "\" & sUserOrGroup)
        Return sDotNet.Length > 0 AndAlso RunTool(sDotNet & Constants.ADDKEYCONTPERMISSIONSCMD, Constants.ADDKEYCONTPERMISSIONSCMDLINE & " """ & sAccount & """", sOutput, sErrors)
    End Function

    ''' <summary>
    ''' True when every character is a letter (and there is at least one).
    ''' </summary>
    Public Shared Function StringIsAlphaChars(ByVal sVal As String) As Boolean
        Return Not String.IsNullOrEmpty(sVal) AndAlso sVal.All(Function(c) Char.IsLetter(c))
    End Function

    ''' <summary>
    ''' The number of calls up to which a test run's results are shown as well as written,
    ''' DisplayTestResultsCallThresh in CTGlobal.config.
    ''' </summary>
    Public Shared Function GetDisplayTestResultsCallThresh(ByRef sErrors As String) As Integer
        Dim iThresh As Integer
        Integer.TryParse(GetGlobalConfigSetting(Constants.XMLDISPLAYTESTRESULTSCALLTHRESHTAG, sErrors), iThresh)
        Return iThresh
    End Function

    ''' <summary>
    ''' The message peer's overview page, HomeWebOverview in CTGlobal.config.
    ''' </summary>
    Public Shared Function GetHWOverviewURL(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLHWOVERVIEWURLTAG, sErrors)
    End Function

    ''' <summary>
    ''' Opens the address kept under sTag in CTGlobal.config (UserGuide, SupportRequest) in the
    ''' browser, as the console opens the HomeWeb overview.
    ''' </summary>
    Public Shared Function OpenGlobalConfigPage(ByVal sTag As String, ByRef sErrors As String) As Boolean
        Dim sURL As String = GetGlobalConfigSetting(sTag, sErrors)
        If sURL.Length = 0 Then Return False
        Try
            Process.Start(New ProcessStartInfo With {.UseShellExecute = True, .FileName = "iexplore", .Arguments = "-new " & sURL})
            Return True
        Catch ex As Exception
            sErrors = "Unable to open " & sURL & "; " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every instance/app of SystemSettings.config (Instances/&lt;inst&gt;/&lt;app&gt;).
    ''' </summary>
    Public Shared Function GetSysSettingList(ByRef oList As List(Of SysSettingsStruct), ByRef sErrors As String) As Boolean
        Dim oXmlDoc As XmlDocument = LoadConfigFile("SystemSettings.config", sErrors)
        If oXmlDoc Is Nothing Then Return False
        oList = New List(Of SysSettingsStruct)
        For Each oApp As XmlNode In oXmlDoc.SelectNodes("//Instances/*/*")
            Dim oSetting As New SysSettingsStruct
            oSetting.Instance = oApp.ParentNode.Name
            oSetting.App = oApp.Name
            oSetting.ServerDesktopInteract = oApp("ServerDesktopInteract") IsNot Nothing AndAlso StringIsBooleanTrue(oApp("ServerDesktopInteract").InnerText)
            oSetting.ServerLogRetention = If(oApp(Constants.SERVERLOGRETENTIONTAG) Is Nothing, Constants.DEFAULTSERVERLOGRETENTION, CInt(Val(oApp(Constants.SERVERLOGRETENTIONTAG).InnerText)))
            oList.Add(oSetting)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Every published routine, Status and Privacy in display words (Enabled/Disabled,
    ''' Private/Shared/Public).
    ''' </summary>
    Public Shared Function GetAllPublishedRoutineDetails(ByRef oList As List(Of PublishedRoutineStruct), ByRef sErrors As String) As Boolean
        Dim oXmlDoc As XmlDocument = LoadConfigFile("PublishRoutines.config", sErrors)
        If oXmlDoc Is Nothing Then Return False
        oList = New List(Of PublishedRoutineStruct)
        For Each oNode As XmlNode In oXmlDoc.SelectNodes("//Routines/*")
            Dim oRoutine As PublishedRoutineStruct = PublishedRoutineFromNode(oNode)
            oRoutine.Status = If(oRoutine.Status = "1", "Enabled", "Disabled")
            Select Case oRoutine.Privacy
                Case Constants.PUBPLVLPRIVATE : oRoutine.Privacy = "Private"
                Case Constants.PUBPLVLSHARED : oRoutine.Privacy = "Shared"
                Case Else : oRoutine.Privacy = "Public"
            End Select
            oList.Add(oRoutine)
        Next
        Return True
    End Function

    Public Shared Function GetPublishedRoutines(ByRef oList As List(Of PublishedRoutineStruct), ByRef sErrors As String) As Boolean
        Return GetAllPublishedRoutineDetails(oList, sErrors)
    End Function

    ''' <summary>
    ''' The routines of ManageRoutines.config that PublishRoutines.config does not hold yet.
    ''' </summary>
    Public Shared Function GetUnPublishedRoutines(ByRef oList As List(Of String), ByRef sErrors As String) As Boolean
        Dim oManaged As XmlDocument = LoadConfigFile("ManageRoutines.config", sErrors)
        Dim oPublished As XmlDocument = LoadConfigFile("PublishRoutines.config", sErrors)
        If oManaged Is Nothing OrElse oPublished Is Nothing Then Return False
        oList = New List(Of String)
        For Each oNode As XmlNode In oManaged.SelectNodes("//Routines/*")
            If oPublished.SelectSingleNode("//Routines/" & oNode.Name.ToUpper) Is Nothing Then oList.Add(oNode.Name)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The full names of the classes an assembly file defines.
    ''' </summary>
    Public Shared Function GetTypesInAssembly(ByVal sPath As String, ByRef sErrors As String) As ArrayList
        Dim oTypes As New ArrayList
        Try
            For Each oType As Type In Reflection.Assembly.LoadFrom(sPath).GetTypes()
                If oType.IsClass Then oTypes.Add(oType.FullName)
            Next
        Catch ex As Exception
            sErrors = "Error reading the classes of " & sPath & "; " & ex.Message
        End Try
        Return oTypes
    End Function

    ''' <summary>
    ''' Creates a local account (net user /ADD).
    ''' </summary>
    Public Shared Function CreateLocalUser(ByVal sUser As String, ByVal sPassword As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sNet As String = GetNetEXEPath(sErrors)
        Return sNet.Length > 0 AndAlso RunTool(sNet, "user """ & sUser & """ """ & sPassword & """ /ADD", sOutput, sErrors)
    End Function

    ''' <summary>
    ''' Deletes the key container CTSIPCKeyContainer1 (aspnet_regiis -pz).
    ''' </summary>
    Public Shared Function DeleteKeyContainer(ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sDotNet As String = GetDotNetHome(sErrors)
        Return sDotNet.Length > 0 AndAlso RunTool(sDotNet & Constants.ADDKEYCONTPERMISSIONSCMD, Constants.DELETEKEYCONTCMDLINE, sOutput, sErrors)
    End Function

    Private Shared Function OutProcAppID(ByVal iInstance As Integer) As String
        Return If(iInstance = 1, Constants.OUTPROC1CLASSID, Constants.OUTPROC2CLASSID)
    End Function

    ''' <summary>
    ''' The account the out-of-process COM server 1 or 2 runs as (dcomperm -runas AppID).
    ''' </summary>
    Public Shared Function GetRunAsUser(ByVal iInstance As Integer, ByRef sErrors As String) As String
        Dim sOutput As String = String.Empty
        Dim sDComPerm As String = GetDCOMPermEXEPath(sErrors)
        If sDComPerm.Length = 0 OrElse Not RunTool(sDComPerm, "-runas " & OutProcAppID(iInstance), sOutput, sErrors) Then Return String.Empty
        Return sOutput.Trim
    End Function

    ''' <summary>
    ''' Sets the account the out-of-process COM server 1 or 2 runs as (dcomperm -runas AppID user
    ''' password); "Launching User" with no password resets it.
    ''' </summary>
    Public Shared Function SetOutProcRunAsUser(ByVal iInstance As Integer, ByVal sUser As String, ByVal sDomain As String, ByVal sPassword As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean
        Dim sDComPerm As String = GetDCOMPermEXEPath(sErrors)
        Dim sAccount As String = If(String.IsNullOrEmpty(sDomain), sUser, sDomain & "\" & sUser)
        Return sDComPerm.Length > 0 AndAlso RunTool(sDComPerm, "-runas " & OutProcAppID(iInstance) & " """ & sAccount & """ """ & sPassword & """", sOutput, sErrors)
    End Function

    ''' <summary>
    ''' Restarts the message worker's Windows service (Constants.MSGPEERSERVICENAME) through the
    ''' service manager's net stop / net start; a service that was not running is just started.
    ''' </summary>
    Public Shared Function RestartHWService(ByRef sErrors As String) As Boolean
        Dim sNet As String = GetNetEXEPath(sErrors)
        If sNet.Length = 0 Then Return False
        RunTool(sNet, "stop """ & Constants.MSGPEERSERVICENAME & """", String.Empty, String.Empty)
        Return RunTool(sNet, "start """ & Constants.MSGPEERSERVICENAME & """", String.Empty, sErrors)
    End Function

    ''' <summary>
    ''' yyyy-MM-dd HH:mm:ss, for display.
    ''' </summary>
    Public Shared Function DateTime2ToString(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' yyyy-MM-dd HH:mm:ss.fff, the stamp of test-run log lines.
    ''' </summary>
    Public Shared Function DateTime3ToString(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True when every character is a letter or digit (and there is at least one).
    ''' </summary>
    Public Shared Function StringIsAlphaNumeric(ByVal sVal As String) As Boolean
        Return Not String.IsNullOrEmpty(sVal) AndAlso sVal.All(Function(c) Char.IsLetterOrDigit(c))
    End Function

    ''' <summary>
    ''' Letters, digits and underscores only: a name that can become an XML element.
    ''' </summary>
    Public Shared Function StringIsAlphaNumericOrUBar(ByVal sVal As String) As Boolean
        Return Not String.IsNullOrEmpty(sVal) AndAlso sVal.All(Function(c) Char.IsLetterOrDigit(c) Or c = "_"c)
    End Function

    ''' <summary>
    ''' True when the text holds none of the HTML-special characters &lt; &gt; &amp; " '.
    ''' </summary>
    Public Shared Function StringIsNonHTMLChars(ByVal sVal As String) As Boolean
        Return sVal Is Nothing OrElse sVal.IndexOfAny({"<"c, ">"c, "&"c, """"c, "'"c}) < 0
    End Function

    ''' <summary>
    ''' yyyyMMddHHmmss, the sortable stamp of token and result file names.
    ''' </summary>
    Public Shared Function DateTime1ToString(ByVal dt As Date) As String
        Return dt.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The inverse of DateTime1ToString; Date.MinValue when the text is no such stamp.
    ''' </summary>
    Public Shared Function String1ToDateTime(ByVal sVal As String) As Date
        Dim dt As Date
        If sVal Is Nothing OrElse Not Date.TryParseExact(sVal.Trim, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
            Return Date.MinValue
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Left-pads the value with zeroes to iWidth characters.
    ''' </summary>
    Public Shared Function PrefixWithZeroes(ByVal oVal As Object, ByVal iWidth As Integer) As String
        Return CStr(oVal).PadLeft(iWidth, "0"c)
    End Function

    ''' <summary>
    ''' A file's name without its folder and extension: the pid of a marker file, the stamp_pid of a token.
    ''' </summary>
    Public Shared Function ParseTokenFileName(ByVal sPath As String) As String
        Return Path.GetFileNameWithoutExtension(sPath)
    End Function

    ''' <summary>
    ''' The last folder's name of a folder path, for example the yyyyMMdd of a dated log folder.
    ''' </summary>
    Public Shared Function ParseCurrentDirectoryFromPath(ByVal sPath As String) As String
        Return Path.GetFileName(sPath.TrimEnd(Path.DirectorySeparatorChar))
    End Function

    Private Shared moRandom As New Random

    ''' <summary>
    ''' Three random capital letters that lead the sequence part of a session id.
    ''' </summary>
    Public Shared Function GetAlphaSequence1() As String
        SyncLock moRandom
            Return New String({ChrW(65 + moRandom.Next(26)), ChrW(65 + moRandom.Next(26)), ChrW(65 + moRandom.Next(26))})
        End SyncLock
    End Function

    ''' <summary>
    ''' A session id is host+pid+instance+app+sequence: the instance and app are parts 2 and 3.
    ''' </summary>
    Public Shared Function GetInstAndAppFromSessionID(ByVal sSessionID As String, ByRef sInstance As String, ByRef sApp As String) As Boolean
        Dim sParts As String() = If(sSessionID, String.Empty).Split("+"c)
        If sParts.Length <> 5 Then Return False
        sInstance = sParts(2)
        sApp = sParts(3)
        Return True
    End Function

    ''' <summary>
    ''' The file's bytes, gzip-compressed.
    ''' </summary>
    Public Shared Function GetCompressedFileBytes(ByVal sPath As String, ByRef oBytes As Byte(), ByRef sErrors As String) As Boolean
        Try
            Using oOut As New MemoryStream
                Using oZip As New IO.Compression.GZipStream(oOut, IO.Compression.CompressionMode.Compress)
                    Dim oIn As Byte() = File.ReadAllBytes(sPath)
                    oZip.Write(oIn, 0, oIn.Length)
                End Using
                oBytes = oOut.ToArray
            End Using
            Return True
        Catch ex As Exception
            sErrors = "Error compressing " & sPath & "; " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The folder tree under sStartPath as &lt;Dir Name Path&gt; elements holding their &lt;Dir&gt; and
    ''' &lt;File Name Size&gt; children. Folders that cannot be read are left empty. bIcons asks for the
    ''' shell's icons, which this platform has not: the tree comes without them.
    ''' </summary>
    Public Shared Function GetDirectoryTreeXML(ByVal sStartPath As String, ByVal bIcons As Boolean, ByRef sXml As String, ByRef sErrors As String) As Boolean
        Try
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.AppendChild(AddDirElement(oXmlDoc, New DirectoryInfo(sStartPath)))
            sXml = oXmlDoc.OuterXml
            Return True
        Catch ex As Exception
            sErrors = "Error listing " & sStartPath & "; " & ex.Message
            Return False
        End Try
    End Function

    Private Shared Function AddDirElement(ByVal oXmlDoc As XmlDocument, ByVal oDir As DirectoryInfo) As XmlElement
        Dim oElem As XmlElement = oXmlDoc.CreateElement("Dir")
        oElem.SetAttribute("Name", oDir.Name)
        oElem.SetAttribute("Path", oDir.FullName)
        Try
            For Each oSub As DirectoryInfo In oDir.GetDirectories
                oElem.AppendChild(AddDirElement(oXmlDoc, oSub))
            Next
            For Each oFile As FileInfo In oDir.GetFiles
                Dim oFileElem As XmlElement = oXmlDoc.CreateElement("File")
                oFileElem.SetAttribute("Name", oFile.Name)
                oFileElem.SetAttribute("Size", CStr(oFile.Length))
                oElem.AppendChild(oFileElem)
            Next
        Catch ex As UnauthorizedAccessException
        End Try
        Return oElem
    End Function

    ''' <summary>
    ''' Process.GetProcessesByName, which also finds the programs that Mono runs: seen from another
    ''' process those bear the runtime's name, so a process whose command line runs the program file
    ''' sName.exe counts too.
    ''' </summary>
    Public Shared Function GetProcessesByName(ByVal sName As String) As Process()
        Dim oFound As New List(Of Process)(Process.GetProcessesByName(sName))
        For Each oProc As Process In Process.GetProcesses()
            Try
                Dim sCmdLine As String = "/proc/" & oProc.Id & "/cmdline"
                If oFound.Exists(Function(p) p.Id = oProc.Id) OrElse Not File.Exists(sCmdLine) Then Continue For
                If File.ReadAllText(sCmdLine).Split(ChrW(0)).Take(2).Any(Function(sArg) Path.GetFileName(sArg).Equals(sName & ".exe", StringComparison.OrdinalIgnoreCase)) Then
                    oFound.Add(oProc)
                End If
            Catch ex As Exception
            End Try
        Next
        Return oFound.ToArray
    End Function

    ''' <summary>
    ''' True for "1" or "true" in any case.
    ''' </summary>
    Public Shared Function StringIsBooleanTrue(ByVal sVal As String) As Boolean
        If sVal Is Nothing Then Return False
        sVal = sVal.Trim.ToLower
        Return sVal = "1" Or sVal = "true"
    End Function

    ''' <summary>
    ''' True when every character is a digit 0-9 (and there is at least one).
    ''' </summary>
    Public Shared Function StringIsNumeric(ByVal sVal As String) As Boolean
        If sVal Is Nothing OrElse sVal.Trim.Length = 0 Then Return False
        For Each c As Char In sVal.Trim
            If c < "0"c Or c > "9"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a WebProxy from separate values. An empty port keeps the server's default.
    ''' </summary>
    Public Shared Function GetNetworkProxy(ByVal sServer As String, ByVal iPort As Integer, ByVal bSSL As Boolean, _
                                           ByVal bDefaultCreds As Boolean, ByVal sUser As String, ByVal sPwd As String, _
                                           ByVal bBypassLocal As Boolean, ByVal sRegex1 As String, ByVal sRegex2 As String, _
                                           ByRef oProxy As WebProxy, ByRef sErrors As String) As Boolean
        Try
            Dim oBuilder As New UriBuilder(If(bSSL, "https", "http"), sServer)
            If iPort > 0 Then oBuilder.Port = iPort
            oProxy = New WebProxy(oBuilder.Uri, bBypassLocal)
            Dim oBypass As New List(Of String)
            If sRegex1 IsNot Nothing AndAlso sRegex1.Trim.Length > 0 Then oBypass.Add(sRegex1.Trim)
            If sRegex2 IsNot Nothing AndAlso sRegex2.Trim.Length > 0 Then oBypass.Add(sRegex2.Trim)
            oProxy.BypassList = oBypass.ToArray
            If bDefaultCreds Then
                oProxy.UseDefaultCredentials = True
            ElseIf sUser IsNot Nothing AndAlso sUser.Length > 0 Then
                oProxy.Credentials = New NetworkCredential(sUser, sPwd)
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error creating network proxy; " & ex.Message
            Return False
        End Try
    End Function

    Public Shared Function GetNetworkProxyFromStruct(ByVal oSettings As MsgPeerSecureSettingsStruct, ByRef oProxy As WebProxy, ByRef sErrors As String) As Boolean
        Return GetNetworkProxy(oSettings.ProxyServer, oSettings.ProxyPort, oSettings.ProxyUseSSL, oSettings.ProxyUseDefaultCreds, _
                               oSettings.ProxyUName, oSettings.ProxyPwd, oSettings.ProxyBypassLocal, _
                               oSettings.ProxyRegex1, oSettings.ProxyRegex2, oProxy, sErrors)
    End Function

    ''' <summary>
    ''' POSTs sBody (UTF-8 XML or text) to sURL with basic credentials and, when bUseProxy is set,
    ''' oProxy. The answer's text comes back in sResponse. bNetworkFailure is set when the request
    ''' failed on the network (no answer, time-out, refused connection).
    ''' </summary>
    Public Shared Function DoPost(ByVal sURL As String, ByVal sUser As String, ByVal sPwd As String, ByVal iTimeoutMs As Integer, _
                                  ByVal sBody As String, ByVal bUseProxy As Boolean, ByVal oProxy As WebProxy, _
                                  ByRef sResponse As String, ByRef bNetworkFailure As Boolean, ByRef sErrors As String) As Boolean
        sResponse = String.Empty
        bNetworkFailure = False
        Try
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            oRequest.Method = "POST"
            oRequest.ContentType = "text/xml; charset=utf-8"
            If iTimeoutMs > 0 Then
                oRequest.Timeout = iTimeoutMs
                oRequest.ReadWriteTimeout = iTimeoutMs
            End If
            If sUser IsNot Nothing AndAlso sUser.Length > 0 Then
                oRequest.Credentials = New NetworkCredential(sUser, sPwd)
                oRequest.PreAuthenticate = True
            End If
            If bUseProxy AndAlso oProxy IsNot Nothing Then
                oRequest.Proxy = oProxy
            Else
                oRequest.Proxy = Nothing
            End If
            Dim oBytes As Byte() = Encoding.UTF8.GetBytes(If(sBody, String.Empty))
            oRequest.ContentLength = oBytes.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(oBytes, 0, oBytes.Length)
            End Using
            Using oResponse As HttpWebResponse = CType(oRequest.GetResponse(), HttpWebResponse)
                Using oReader As New StreamReader(oResponse.GetResponseStream(), Encoding.UTF8)
                    sResponse = oReader.ReadToEnd()
                End Using
            End Using
            Return True
        Catch ex As WebException
            bNetworkFailure = (ex.Response Is Nothing)
            sErrors = "Error posting to " & sURL & "; " & ex.Message
        Catch ex As Exception
            sErrors = "Error posting to " & sURL & "; " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the message peer to e-mail the account's alert address: posts
    ''' &lt;Notify&gt;&lt;Subj/&gt;&lt;Body/&gt;&lt;/Notify&gt; to BaseURL/OrgCode/MachineCode/CTEmailNotifySelf.php.
    ''' </summary>
    Public Shared Function EmailNotifySelf(ByVal oSettings As MsgPeerSettingsStruct, ByVal oSecureSettings As MsgPeerSecureSettingsStruct, _
                                           ByVal sSubject As String, ByVal sBody As String, ByRef sErrors As String) As Boolean
        Try
            Dim sURL As String = If(oSettings.BaseURL, String.Empty)
            If Not sURL.EndsWith("/") Then sURL &= "/"
            sURL = String.Concat(sURL, oSecureSettings.OrgCode, "/", oSecureSettings.MachineCode, "/", Constants.EMAILNOTIFYPAGE)
            Dim oXmlDoc As New XmlDocument
            Dim oRoot As XmlElement = oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYTAG)
            oXmlDoc.AppendChild(oRoot)
            oRoot.AppendChild(oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYSUBJTAG)).InnerText = sSubject
            oRoot.AppendChild(oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYBODYTAG)).InnerText = sBody
            Dim oProxy As New WebProxy
            If oSecureSettings.UseProxy AndAlso Not GetNetworkProxyFromStruct(oSecureSettings, oProxy, sErrors) Then
                Return False
            End If
            Dim iTimeout As Integer
            If Not Integer.TryParse(oSettings.RespPushTimeout, iTimeout) Then iTimeout = Constants.DEFAULTNETWORKTIMEOUTSECS * 1000
            Return DoPost(sURL, oSecureSettings.UserName, oSecureSettings.Password, iTimeout, oXmlDoc.OuterXml, _
                          oSecureSettings.UseProxy, oProxy, String.Empty, False, sErrors)
        Catch ex As Exception
            sErrors = "Error sending notification; " & ex.Message
            Return False
        End Try
    End Function

End Class
