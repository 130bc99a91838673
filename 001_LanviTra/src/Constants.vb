Imports System.Xml.Serialization
Imports System.ServiceProcess


''' <summary>
''' Every member here is a Const or an Enum, so its value is copied into each assembly that uses
''' it at build time. Changing a value means rebuilding the client, server and admin tools
''' together, or they will disagree.
''' </summary>
Public Class Constants
    '--- XMLCRYPT constants
    Public Const XMLASYMENCRYPTIONKEYSIZE As Integer = 2048
    ''' <summary>
    ''' Key and block sizes are in bits. 256 bits is a 32-byte key.
    ''' </summary>
    Public Const XMLSYMENCRYPTIONKEYSIZE As Integer = 256
    ''' <summary>
    ''' This is kept apart from the key size so the two can differ. A 256-bit block is 32 bytes,
    ''' so with block padding a 40-byte input grows to 64 bytes.
    ''' </summary>
    Public Const XMLSYMENCRYPTIONBLOCKSIZE As Integer = 256

    '--- CSNETOBJCTR
    'default timeout for client session object retrieval and routine execution--seconds
    Public Const DEFAULTNETWORKTIMEOUTSECS As Integer = 30
    'channel access string construction
    Public Const HOMEDIRENVVAR As String = "CTSIPC_HOME"
    ''' <summary>
    ''' This suffix is part of the channel access string built from the home directory setting
    ''' above.
    ''' </summary>
    Public Const CHANNELADDRSUFFIX As String = "CTREMOTEOBJLOC"
    '--print queues:
    'accept connections (used on client side too)
    Public Const ACCEPTINGCONNECTIONSDIR As String = "ac"
    'not accept connections
    Public Const NOTACCEPTINGCONNECTIONSDIR As String = "nac"
    'do not recycle queue
    Public Const DUETORECYCLEDIR As String = "dtr"
    ''' <summary>
    ''' This folder name sits next to the ac, nac and dtr queue folders, so it must not equal
    ''' any of them.
    ''' </summary>
    Public Const CLEANUPTOKENDIR As String = "cleanup"
    '--- Directory suffixes
    Public Const SESSIONQUEUEDIR As String = "sessionq"
    ''' <summary>
    ''' This is a subfolder name, not a full path; the base directory is prefixed elsewhere.
    ''' </summary>
    Public Const SERVERSTATESUBDIR As String = "ServerState"
    ''' <summary>
    ''' ROUTINESSUBDIR holds the same text, "Routines". Both resolve to the same folder only
    ''' while they are kept equal.
    ''' </summary>
    Public Const ROUTINESUBDIR As String = "Routines"
    Public Const BINSUBDIR As String = "Bin"
    Public Const CONFIGSUBDIR As String = "Config"
    Public Const LOGSUBDIR As String = "Log"
    ''' <summary>
    ''' This has the same value as ROUTINESUBDIR. Changing one alone sends callers of the two
    ''' names to different folders.
    ''' </summary>
    Public Const ROUTINESSUBDIR As String = "Routines"
    Public Const DEVELOPMENTSUBDIR As String = "Development"
    Public Const SOURCESUBDIR As String = "Source"
    Public Const TEMPLATESSUBDIR As String = "Templates"
    Public Const TESTCASESSUBDIR As String = "TestCases"
    Public Const TESTRESULTSSUBDIR As String = "TestResults"
    '--- Registry
    '--- base application name
    Public Const BASESERVERPROCNAME As String = "CTRServer"
    ''' <summary>
    ''' Instance names are this base plus a number. For example, "Inst" and 2 give "Inst2", the
    ''' value of INSTANCE2.
    ''' </summary>
    Public Const BASEINSTNAME As String = "Inst"
    ''' <summary>
    ''' Processes look up these environment variables by name. On Windows the lookup ignores
    ''' case, but the spelling must match exactly.
    ''' </summary>
    Public Const APPNAMEENVVAR As String = "CT_APPName"
    Public Const INSTNAMEENVVAR As String = "CT_Instance"
    Public Const INITWORKERENVVAR As String = "CT_InitWorker"
    Public Const BEGINSHUTDOWNWORKERENVVAR As String = "CT_ShutDownWorker"

    '--- CTLogger constants
    Public Const LOGSOURCECLIENT As String = "Client"
    ''' <summary>
    ''' These are the two values for the source of a log entry.
    ''' </summary>
    Public Const LOGSOURCESERVER As String = "Server"

    '--- Original Obvezo security groups (now obsolete)
    Public Const ORIGCTCLIUSERSGRPNAME As String = "CTSIPC_CliUsers"
    Public Const ORIGCTACTORSGRPNAME As String = "CTSIPC_Actors"
    Public Const ORIGCTADMINSGRPNAME As String = "CTSIPC_Admins"

    '--- CTAdmin constants
    'config files
    Public Const LANVITRAFILENAME As String = "LanviTra.dll"
    Public Const CTSHOSTFILENAME As String = "CTSHost.dll"
    Public Const CYLERIAFILENAME As String = "CyleRia.dll"
    Public Const SYSSETTINGSCONFIG As String = "SystemSettings.config"
    Public Const SERVERSETTINGSCONFIG As String = "ServerSettings.config"
    Public Const LOGICSETTINGSCONFIG As String = "LogicSettings.config"
    Public Const MANAGEROUTINESCONFIG As String = "ManageRoutines.config"
    Public Const MANAGEEVENTSCONFIG As String = "ManageEvents.config"
    Public Const AUTHORROUTINESCONFIG As String = "AuthorRoutines.config"
    Public Const TESTROUTINESCONFIG As String = "TestRoutines.config"
    Public Const GLOBALSETTINGSCONFIG As String = "CTGlobal.config"
    Public Const MSGPEERSETTINGSCONFIG As String = "MsgPeerSettings.config"
    Public Const MSGPEERSECURESETTINGSCONFIG As String = "MsgPeerSecureSettings.config"
    '--- publish routine configuration file
    Public Const PUBLISHROUTINESCONFIG As String = "PublishRoutines.config"

    '--- Misc
    Public Const DSKTOPINTERACTPROC As String = "CTDsktpInteract"
    Public Const CTLOGONSTARTPROC As String = "CTLogonStart"
    Public Const ENVIRONFILE As String = "environ.bin"
    ''' <summary>
    ''' This is a short tag that marks a request as coming from the web service.
    ''' </summary>
    Public Const WEBSVCORIGIN As String = "WS"

    '----- Configuration XML
    Public Const XMLCONFIGURATIONTAG As String = "Configuration"
    '--- general sub-element
    Public Const XMLGENERALTAG As String = "General"
    '--- uncommon elements
    Public Const XMLUNCOMMONTAG As String = "Uncommon"
    '--- .NET framework versions
    Public Const XMLDOTNETVERTAG As String = "DotNetVersions"
    Public Const XMLPREFDOTNETVERTAG As String = "PreferredDotNetVersion"
    ''' <summary>
    ''' Version entries sit under DotNetVersions and PreferredDotNetVersion.
    ''' </summary>
    Public Const XMLVERSIONTAG As String = "Version"
    '------------------ XML elements in the general sub-element: approot.config

    '--- internal sub-element
    Public Const XMLINTERNALTAG As String = "Internal"
    '--- instances
    Public Const XMLINSTANCESTAG As String = "Instances"
    '--- setting value
    Public Const XMLSETTINGVALTAG As String = "SettingVal"

    '------------------ Routine grouping and information XML elements: manageroutines.config, authorroutines.config and testroutines.config
    '--- routines sub-element
    Public Const XMLROUTINESTAG As String = "Routines"
    '--- routine element
    Public Const XMLROUTINETAG As String = "Routine"
    '--- file element
    Public Const XMLFILETAG As String = "File"
    '--- class element
    Public Const XMLCLASSTAG As String = "Class"
    '--- interface element
    Public Const XMLINTERFACETAG As String = "Interface"
    '--- on server start
    Public Const XMLONSERVERSTARTTAG As String = "OnServerStart"
    '--- on server end
    Public Const XMLONSERVERENDTAG As String = "OnServerEnd"
    '--- on session start
    Public Const XMLONSESSIONSTARTTAG As String = "OnSessionStart"
    '--- on session end
    Public Const XMLONSESSIONENDTAG As String = "OnSessionEnd"
    '--- before routine invocation
    Public Const XMLBEFORECLIENTINVOKETAG As String = "BeforeClientInvoke"
    '--- after routine invocation
    Public Const XMLAFTERCLIENTINVOKETAG As String = "AfterClientInvoke"
    '-------xml tags in build file produced by CSBuildRoutines for app specific
    'information element
    '--- assemblies to be excluded from routine list
    Public Const XMLEXCLUDEDROUTINEFILESTAG As String = "RoutineExcludedAssemblies"
    '--- class types to be excluded from routine list
    Public Const XMLEXCLUDEDCLASSTYPESTAG As String = "RoutineExcludedClassTypes"
    '--- file extensions of rouine assemblies
    Public Const XMLROUTINEFILEEXTTAG As String = "RoutineFileExtensions"
    '------------------ Routine code production/compile configuration: authorroutines.config
    '--- source entries
    Public Const XMLSOURCEENTRIESTAG As String = "SourceEntries"
    '---xml tags in build file produced by CSBuildRoutines for 
    '--- references
    Public Const XMLREFERENCESTAG As String = "References"
    '--- a reference
    Public Const XMLREFERENCETAG As String = "Reference"
    '--- other reference directories
    Public Const XMLOTHERREFDIRSTAG As String = "OtherReferenceDirectories"
    '--- reference file filter
    Public Const XMLREFFILEFILTERTAG As String = "ReferenceFileFilter"
    '--- default references
    Public Const XMLDEFAULTREFSTAG As String = "DefaultReferences"
    '--- a compile binary file
    Public Const XMLBINARYFILETAG As String = "BinaryFile"
    '--- test cases
    Public Const XMLTESTCASESTAG As String = "TestCases"
    '--- one test case
    Public Const XMLTESTCASETAG As String = "TestCase"
    '-------java specific tags
    'general java information
    Public Const XMLJAVATAG As String = "Java"
    'java home dir
    Public Const XMLJAVAHOMEDIRTAG As String = "JavaHomeDir"
    'java command line
    Public Const XMLJAVACMDLINETAG As String = "JavaCmdLine"
    'input parameters
    Public Const XMLINPUTPARAMSTAG As String = "InputParams"
    'input param
    Public Const XMLINPUTPARAMTAG As String = "InputParam"
    '------------------ Elements on the routines listing page: manageroutines.config and authorroutines.config
    '--- routine description
    Public Const XMLROUTINEDESCRTAG As String = "Descr"
    '--- routine status
    Public Const XMLROUTINESTATUSTAG As String = "Status"
    '--- routine privacy
    Public Const XMLROUTINEPRIVACYTAG As String = "Privacy"
    'file that renders
    Public Const XMLROUTINERENDERSFILETAG As String = "BFile"
    'file that emails and sets up scheduled job to run
    Public Const XMLROUTINEEMAILSFILETAG As String = "EFile"
    'inargs
    Public Const XMLROUTINEINARGSTAG As String = "InArgs"
    'inarg
    Public Const XMLROUTINEINARGTAG As String = "InArg"
    'outargs
    Public Const XMLROUTINEOUTARGSTAG As String = "OutArgs"
    'outarg
    Public Const XMLROUTINEOUTARGTAG As String = "OutArg"
    'name
    Public Const XMLROUTINEARGNAMETAG As String = "Name"
    'descr
    Public Const XMLROUTINEARGDESCRTAG As String = "Descr"
    '------------------ Elements returned from server to client with routine listing and descriptions
    'routines
    Public Const XMLSERVERROUTINESTAG As String = "routines"
    'routine
    Public Const XMLSERVERROUTINETAG As String = "routine"
    'routine name
    Public Const XMLSERVERROUTINENAMETAG As String = "routinename"
    'rotuine description
    Public Const XMLSERVERROUTINEDESCTAG As String = "routinedesc"
    'inarg
    Public Const XMLSERVERROUTINEINARGTAG As String = "inarg"
    'inarg name
    Public Const XMLSERVERROUTINEINARGNAMETAG As String = "inargname"
    'inarg description
    Public Const XMLSERVERROUTINEINARGDESCRTAG As String = "inargdesc"
    'outarg
    Public Const XMLSERVERROUTINEOUTARGTAG As String = "outarg"
    'outarg name
    Public Const XMLSERVERROUTINEOUTARGNAMETAG As String = "outargname"
    'outarg description
    Public Const XMLSERVERROUTINEOUTARGDESCRTAG As String = "outargdesc"

    '------------------ Elements in the routine XML upload to server
    'shell
    Public Const XMLROUTINEUPLOADSHELLTAG As String = "Rout"
    'routine contents--base64 encoding
    Public Const XMLROUTINEUPLOADCONTENTSTAG As String = "Contents"
    'privacy level
    Public Const XMLROUTINEUPLOADPRIVTAG As String = "PLvl"
    'chunk number (for sync routine upload)
    Public Const XMLROUTINEUPLOADCHUNKNUMTAG As String = "ChunkNum"
    'total number of chunks to upload
    Public Const XMLROUTINEUPLOADTOTALCHUNKSTAG As String = "TotalChunks"
    'shell for returned exception info
    Public Const XMLROUTINEUPLOADRETSHELLTAG As String = "AcRoutRet"
    'return code
    Public Const XMLROUTINEUPLOADRETCODETAG As String = "Ret"
    'errors
    Public Const XMLROUTINEUPLOADERRSCODETAG As String = "Errs"

    '--- XML elements in the logic settings file: logicsettings.config
    'cog data home directory
    Public Const XMLCOGDATAHOMEDIRTAG As String = "CogDataHome"
    'actors group
    Public Const XMLCTACTORSGRPTAG As String = "CTSIPC_ActorsGrp"
    'client users group
    Public Const XMLCTCLIUSERSGRPTAG As String = "CTSIPC_CliUsersGrp"
    'admins group
    Public Const XMLCTCADMINSGRPTAG As String = "CTSIPC_AdminsGrp"
    'show server console
    Public Const XMLSHOWSRVRCONSOLETAG As String = "ShowServerConsole"
    'display depressed test result threshold
    Public Const XMLDISPLAYTESTRESULTSCALLTHRESHTAG As String = "DisplayTestResultsCallThresh"

    '--- other XML elements in the settings files
    'server shut down token
    Public Const XMLCTSRVRSHUTDOWNTOKENTAG As String = "ServerShutDownToken"

    '----- HomeWeb
    Public Const XMLHWOVERVIEWURLTAG As String = "HomeWebOverview"
    ''' <summary>
    ''' These are tag names, not addresses. The URLs themselves come from the settings file.
    ''' </summary>
    Public Const XMLHWSIGNUPURLTAG As String = "HomeWebSignup"
    'user guide and support request pages (Help menus)
    Public Const XMLUSERGUIDEURLTAG As String = "UserGuide"
    Public Const XMLSUPPORTREQUESTURLTAG As String = "SupportRequest"
    ''' <summary>
    ''' These page names are relative, with no host or path part.
    ''' </summary>
    Public Const HWENTRYPAGE As String = "index.php"
    Public Const EMAILNOTIFYPAGE As String = "CTEmailNotifySelf.php"
    'XML elements for sending out email notifications
    Public Const XMLEMAILNOTIFYTAG As String = "Notify"
    ''' <summary>
    ''' Subj and Body are child elements of the Notify element above.
    ''' </summary>
    Public Const XMLEMAILNOTIFYSUBJTAG As String = "Subj"
    Public Const XMLEMAILNOTIFYBODYTAG As String = "Body"

    '----- Debugging--these names should match the adjacent entries in the testing section
    'of the approot.config.xml file, which are manually changed
    Public Const CTOUTPROC1 As String = "CTOutProcCOMInst1"
    ''' <summary>
    ''' These must stay equal to the matching entries in the testing section of
    ''' approot.config.xml, because those entries are edited by hand.
    ''' </summary>
    Public Const CTOUTPROC2 As String = "CTOutProcCOMInst2"

    '----- Default client and server values used in case the necessary config files
    'are not found.
    'For clients:
    '--- Pause after session request is placed in file system
    Public Const PAUSEMILLSAFTERSESSIONQFILETAG As String = "PauseMillsAfterSessionQFile"
    '--- Pause between checks for session availability in the same manager
    Public Const PAUSEMILLSBETWEENSESSIONCHECKSTAG As String = "PauseMillsBetweenSessionChecks"
    '--- Maximum seconds to wait for file to be created by manager after placing request
    Public Const MAXSECONDSWAITINITSESSIONTAG As String = "MaxSecondsWaitInitSession"
    'For servers: maximum number of servers of the same package name and instance to have running at any time
    Public Const TARGETNUMREMOTEPROCESSESTAG As String = "TargetNumRemoteProcesses"
    'log level for clients
    Public Const CLIENTLOGLEVELTAG As String = "ClientLogLevel"
    'log level for servers
    Public Const SERVERLOGLEVELTAG As String = "ServerLogLevel"
    'thresholds for retiring server instances
    Public Const SERVERIDLETHRESHTAG As String = "ServerIdleThresh"
    ''' <summary>
    ''' When this tag is missing, DEFAULTSERVERCALLCOUNTTHRESH applies: 300 calls before the
    ''' instance parks itself.
    ''' </summary>
    Public Const SERVERCALLCOUNTTHRESHTAG As String = "ServerCallCountThresh"
    ''' <summary>
    ''' The fallback, DEFAULTSERVERRUNTIMETHRESH, is 5400 seconds, which is 90 minutes of
    ''' runtime. The idle fallback of 1800 seconds is 30 minutes.
    ''' </summary>
    Public Const SERVERRUNTIMETHRESHTAG As String = "ServerRunTimeThresh"
    ''' <summary>
    ''' The fallback, DEFAULTMAXSESSIONSPERSERVER, is 10 sessions. The session idle fallback of
    ''' 1200 seconds is 20 minutes.
    ''' </summary>
    Public Const MAXSESSIONSPERSERVERTAG As String = "MaxSessionsPerServer"
    'time in seconds before session is reclaimed (seconds)
    Public Const SESSIONIDLETHRESHTAG As String = "SessionIdleThresh"
    'retention period (days)
    Public Const SERVERLOGRETENTIONTAG As String = "ServerLogRetention"
    'Allow servers to interact with user desktops
    Public Const SERVERDESKTOPINTERACTTAG As String = "ServerDesktopInteract"


    '----- MsgPeer runtime and communication settings XML

    '--- Response XML elements for an ORPO request
    Public Const ORGCODETAG As String = "OrgCode"
    Public Const MACHINECODETAG As String = "MachineCode"
    'user credential elements for request and response
    Public Const MSGPEERUNAMETAG As String = "Username"
    Public Const MSGPEERPWDTAG As String = "Password"
    ''' <summary>
    ''' The user credential tags are shared by requests and responses.
    ''' </summary>
    Public Const MSGPEERPINTAG As String = "PIN"
    'http(s) proxy
    Public Const MSGPEERUSEPROXYTAG As String = "UseProxy"
    Public Const PROXYSERVERTAG As String = "ProxyServer"
    ''' <summary>
    ''' This tag holds the proxy port next to ProxyServer. The two together name the proxy
    ''' endpoint.
    ''' </summary>
    Public Const PROXYPORTTAG As String = "ProxyPort"
    Public Const PROXYSSLTAG As String = "ProxySSL"
    Public Const PROXYDEFAULTCREDSTAG As String = "ProxyDefaultCreds"
    Public Const PROXYUNAMETAG As String = "ProxyUName"
    Public Const PROXYPWDTAG As String = "ProxyPwd"
    Public Const PROXYBYPASSLOCAL As String = "ProxyBypassLocal"
    ''' <summary>
    ''' Two bypass patterns are supported, each in its own tag.
    ''' </summary>
    Public Const PROXYREGEX1TAG As String = "ProxyBypassRegex1"
    Public Const PROXYREGEX2TAG As String = "ProxyBypassRegex2"
    'FTP XML tags
    Public Const FTPSERVERTAG As String = "FTPServer"
    ''' <summary>
    ''' The FTP settings are read as a group: server, port, SSL, account, proxy and folders.
    ''' </summary>
    Public Const FTPPORTTAG As String = "FTPPort"
    Public Const FTPSSLTAG As String = "FTPSSL"
    Public Const FTPUSERTAG As String = "FTPUName"
    Public Const FTPPWDTAG As String = "FTPPwd"
    Public Const FTPPROXYTAG As String = "FTPProxy"
    Public Const FTPUPLOADDIRTAG As String = "FTPUploadDir"
    Public Const FTPDOWNLOADDIRTAG As String = "FTPDownloadDir"


    '------Settings for HomeWebBase and anyother FileDir based MsgPeer class
    '--- Base URL
    Public Const MSGPEERBASEURLTAG As String = "BaseURL"
    '--- Client log level
    Public Const MSGPEERLOGLEVELTAG As String = "LogLevel"
    '--- Timeout when trying to pull and requests, in milliseconds
    Public Const REQPULLTIMEOUTTAG As String = "ReqPullTimeout"
    '--- Timeout when trying to push an approot web service invocation, in milliseconds
    Public Const RESPPUSHTIMEOUTTAG As String = "RespPushTimeout"
    '--- Alert sender and receiver email address
    Public Const MSGPEERALERTEMAILTAG As String = "AlertEmail"
    '--- Days to retain files on server
    Public Const PEERRETENTIONTAG As String = "PeerFileRetentionDays"
    '--- Days to retain files on client
    Public Const LOCALRETENTIONTAG As String = "LocalFileRetentionDays"
    '--- Page to verify
    Public Const VERIFYPAGETAG As String = "VerifyPage"
    '--- Page to sync routines
    Public Const ROUTINESYNCPAGETAG As String = "RoutineSyncPage"
    '--- Size of upload chunks, in bytes
    Public Const UPLOADCHUNKSIZETAG As String = "UploadChunkSize"
    '--- Allowance for the clock to be different from a peer, seconds
    Public Const PEERCLOCKDIFFALLOWSECSTAG As String = "PeerClockDiffAllowanceSecs"

    '-----Names of base remoting library interfaces
    Public Const IBASICROUTINERUN1 As String = "IBasicRoutineRun1"
    ''' <summary>
    ''' These hold interface type names as plain text. The compiler does not link them to the
    ''' interface declarations, so renaming an interface leaves these unchanged.
    ''' </summary>
    Public Const IBASICSERVEROP1 As String = "IBasicServerOp1"
    Public Const IBASICSESSIONOP1 As String = "IBasicSessionOp1"

    '-----Names for specific instances
    Public Const INSTANCE1 As String = "Inst1"
    ''' <summary>
    ''' This must keep the BASEINSTNAME prefix followed by the instance number.
    ''' </summary>
    Public Const INSTANCE2 As String = "Inst2"

    '-----Template names
    'Generic template class name to change
    Public Const TEMPLATECLASSNAME As String = "ChangeThisClassName"

    '-----Configured approot values
    'default application URI configured in SystemSettings.config
    Public Const DEFAULTAPPNAMECONFIGENTRY As String = "DefaultApp"
    'remoting usergroups key in SystemSettings.config
    Public Const REMOTINGGROUPCONFIGENTRY As String = "RemotingUserGroup"

    '----non-configured items
    Public Const CONSOLEWINDOWPREFIX As String = "CT Channel"
    ''' <summary>
    ''' This name identifies the scheduled job. Changing it leaves any job created under the old
    ''' name in place.
    ''' </summary>
    Public Const DSKTOPINTERACTSCHEDJOBNAME As String = "Start Obvezo CTDsktpInteract"
    Public Const MSGPEERSERVICENAME As String = "Obvezo HomeWeb Service"
    ''' <summary>
    ''' "services.msc" opens the Windows Services console.
    ''' </summary>
    Public Const SERVICESAPPLETNAME As String = "services.msc"
    ''' <summary>
    ''' Passing "schedtasks" to control.exe opens the Windows Scheduled Tasks folder.
    ''' </summary>
    Public Const SYSTEMCONTROLEXE As String = "control.exe"
    Public Const SCHEDTASKSAPPLET As String = "schedtasks"

    '----- Default values (if the config files are not found)

    'How long to wait for a session before giving up (seconds)
    Public Const DEFAULTCLIENTSESSIONTIMEOUT As Integer = 60

    'How many remote processes to keep running
    Public Const DEFAULTTARGETSERVERCOUNT As Integer = 10
    'default client log level
    Public Const DEFAULTCLIENTLOGLEVEL As Integer = LogLevel.Errors
    'default server log level
    Public Const DEFAULTSERVERLOGLEVEL As Integer = LogLevel.Errors
    'server idle threshold before instance parks itself (seconds)
    Public Const DEFAULTSERVERIDLETHRESH As Integer = 1800
    'server call count threshold before instance parks itself
    Public Const DEFAULTSERVERCALLCOUNTTHRESH As Integer = 300
    'server runtime threshold before instance parks itself (seconds)
    Public Const DEFAULTSERVERRUNTIMETHRESH As Integer = 5400
    'max sessions
    Public Const DEFAULTMAXSESSIONSPERSERVER As Integer = 10
    'session idle threshold (seconds)
    Public Const DEFAULTSESSIONIDLETHRESH As Integer = 1200
    'server log retention (days)
    Public Const DEFAULTSERVERLOGRETENTION As Integer = 10
    'default interact with user desktop property
    Public Const DEFAULTSERVERDESKTOPINTERACT As String = "false"

    '----- CTAdmin default
    Public Const DEFAULTXMLHEADER As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
    ''' <summary>
    ''' This placeholder fills new test cases, so a test case still holding this text has not
    ''' been edited.
    ''' </summary>
    Public Const DEFAULTTESTCASEINPUTPARAM As String = "Change this input parameter"

    '----- Default Java info
    Public Const CTJOBJECTSJARFILE As String = "CTJObjects.jar"
    ''' <summary>
    ''' This is a fully qualified Java class name, so the package and class parts must match the
    ''' class inside CTJObjects.jar.
    ''' </summary>
    Public Const JAVATESTCLASS As String = "com.obvezo.TestRoutineClient"
    ''' <summary>
    ''' This is looked for in the JAVABINSUBDIR folder under the Java home folder, for example
    ''' &lt;home&gt;\bin\java.exe.
    ''' </summary>
    Public Const JAVAEXE As String = "java.exe"
    '--- Java home directory subdirectory with java executable
    Public Const JAVABINSUBDIR As String = "bin"

    '----- Entry points, which are set in the OnServerStart method in approot.config
    Public Const OUTPROCCOMENTRYPOINT As String = "Out Of Proc COM"
    ''' <summary>
    ''' These texts must match the entry point value set in the OnServerStart method of
    ''' approot.config, character for character.
    ''' </summary>
    Public Const DOTNETENTRYPOINT As String = ".NET"
    Public Const JAVAENTRYPOINT As String = "Java"

    '----- Types of call argument error
    Public Enum CallArgErrors
        ''' <summary>
        ''' Each error enum has its own thousands band: 10001 for session rejects, 11001 for
        ''' loading, 12001 for execution, 13001 for call arguments and 14001 for pooling. A bare
        ''' code then shows which enum it came from, so new members should stay in their band.
        ''' </summary>
        RoutineNotSpecified = 13001
        CannotIdentifyApp = 13002
        CannotIdentifyInstance = 13003
    End Enum
    '----- Types of scenarios under which ObtainClientSession rejects a session request
    Public Enum ObtainSessionRejectReason
        'this actually means it silently fails
        ProcessingError = 10001
        ''' <summary>
        ''' The values rise by one from 10001. Codes already in use must not be renumbered,
        ''' since callers compare the integers.
        ''' </summary>
        ServerMaxClients = 10002
        'This is when it decides to recycle itself (spontaenously)
        ServerDueToRecycle = 10003
        'this is when there's an error when checking after starting a process
        ErrAfterStartProcAttempt = 10004
        'this indicates that there was an error when releasing a session.
        ErrReleasingSession = 10005
        'this indicates that either the binary initialization of the application encounters an error
        'or it timeouts
        AppInitFailOrTimeout = 10006
        'this occurs if the startup routine specified by the session doesn't exist or it runs and
        'produces a false return code
        SessionStartupRoutineFail = 10007
    End Enum
    '----- Types of scenarios under which the ExecuteRoutine in ClientSession rejects a routine
    'execution request
    Public Enum RoutineExecutionErrors
        'this indicates that the session number isn't currently valid
        SessionInvalidOrTimedOut = 12001
        'this is a generic processing or system error. Once you figure out
        'more specifically what the circumstances of the error were, you should
        'place a call in the core code to this error.
        UnspecifiedRoutineExecutionErr = 12002
        'this indicates that the routine ran to completion but an error condition
        'was signalled through a false return value from its RunRoutine method
        RoutineSpecifiedFalseReturn = 12003
        'this is a general error that indicates that the ipc routine call was reached
        'but the result from the ipc call could not be read
        ServerCommunicationErr = 12004
        ''' <summary>
        ''' These continue the 12001 band after ServerCommunicationErr. The next member here
        ''' would be 12007.
        ''' </summary>
        ErrResumingSession = 12005
        ErrExecutingWebService = 12006
    End Enum
    '----- Types of errors associated with loading a routine
    Public Enum RoutineLoadErrors
        ''' <summary>
        ''' Codes rise in the order of the loading steps: file, assembly, class, interface,
        ''' instance.
        ''' </summary>
        FileDoesNotExist = 11001
        ErrLoadAssemFromFile = 11002
        ErrLoadClassFromAssem = 11003
        ErrGetInterfaceFromClass = 11004
        ErrCreateInstOfRoutineClass = 11005
    End Enum
    '----- Server states -- these names correspond to the queue names in the queue registry
    <Serializable()> _
    Public Enum ServerState
        ''' <summary>
        ''' The values start at 1, so an unset variable of this type holds 0, which matches no
        ''' state. The type is serializable, and the number is what travels between processes,
        ''' so renumbering breaks exchange with builds that use the old numbers.
        ''' </summary>
        AcceptingConnections = 1
        NotAcceptingConnections = 2
        DueToRecycle = 3
    End Enum

    ''' <summary>
    ''' This also starts at 1, so 0 shows that no operation type was assigned.
    ''' </summary>
    Public Enum LogOpType
        Unspecified = 1
        ServerStartUp = 2 'not used
        ServerOperation = 3
        SessionMgmt = 4
        RoutineExecution = 5
        WebServiceExecution = 6
    End Enum

    '----- Logging level class can be extended if need be to give finer grained control.
    Public Enum LogLevel
        'Use level 1 for business significant errors
        Errors = 1
        'Send errors and operational errors
        Warnings = 2
        'All error and warnings and business processing information
        Info = 3
        'Infinite detail
        Verbose = 4
    End Enum

    '----- Generic return values from SetPooledObjects
    <Serializable()> _
    Public Enum SetPooledObjectsReturn
        ''' <summary>
        ''' Success sits outside the 14001 error band. A caller can therefore test for 1
        ''' directly and treat anything else as a failure.
        ''' </summary>
        Success = 1
        InvalidArguments = 14001
        PoolAlreadyExists = 14002
        InvalidCollectionLength = 14003
        ''' <summary>
        ''' 14099 sits at the top of the band, which leaves 14004 to 14098 free for more
        ''' specific errors.
        ''' </summary>
        UnspecifiedError = 14099
    End Enum

    '----- Debugging helpers
    'Iprocess should be check that this error is emitted when the channel is first 
    'accessed by the remoting infrastructure
    Public Const IPCCHANALREADYREGERR As String = "channel 'ipc' is already registered"
    ''' <summary>
    ''' This holds the literal message text to match, so its wording and case must stay as they
    ''' are.
    ''' </summary>
    Public Const TESTCASEERRTOIGNORE As String = "Cannot write to a closed TextWriter"


    '----- Program names for the cryptographic key, this value is set in approotcfg with
    'the ensureprograms method
    Public Const CRYPTOKEYCONTAINERNAME As String = "CTSIPCKeyContainer1"
    'Three categories: permissions, key container creation and key container deletion
    Public Const ADDKEYCONTPERMISSIONSCMD As String = "aspnet_regiis.exe"
    ''' <summary>
    ''' The three command lines are built at compile time from CRYPTOKEYCONTAINERNAME, so
    ''' renaming the container changes all of them at once. The quotes keep the name as one
    ''' argument even if it contains spaces.
    ''' </summary>
    Public Const ADDKEYCONTPERMISSIONSCMDLINE As String = "-pa """ & Constants.CRYPTOKEYCONTAINERNAME & """"
    ''' <summary>
    ''' The -exp switch marks the created container as exportable. This gives the full argument
    ''' text -pc "CTSIPCKeyContainer1" -exp.
    ''' </summary>
    Public Const CREATEKEYCONTCMDLINE As String = "-pc """ & Constants.CRYPTOKEYCONTAINERNAME & """ -exp"
    ''' <summary>
    ''' With the current name this reads -pz "CTSIPCKeyContainer1", the aspnet_regiis switch
    ''' that deletes that key container.
    ''' </summary>
    Public Const DELETEKEYCONTCMDLINE As String = "-pz """ & Constants.CRYPTOKEYCONTAINERNAME & """"

    '-----Class ids for out of proc clients
    Public Const OUTPROC1CLASSID As String = "{BD8E7C02-E2B3-430B-8AB8-88237BCBC731}"
    ''' <summary>
    ''' These class IDs use the braced GUID form. They must stay identical to the IDs under
    ''' which the out-of-process classes are registered.
    ''' </summary>
    Public Const OUTPROC2CLASSID As String = "{0D16E1BE-E141-47C0-9AFE-D4221BF76CE8}"

    '----- Identification of launching user
    Public Const LAUNCHINGUSER As String = "Launching User"

    '----- Publish routine privacy level values
    Public Const PUBPLVLPRIVATE As String = "priv"
    ''' <summary>
    ''' Each value here pairs with the description of the same level below. Keep the pairs
    ''' aligned when adding a level.
    ''' </summary>
    Public Const PUBPLVLSHARED As String = "shared"
    Public Const PUBPLVLPUBLIC As String = "pub"

    '----- Publish routine privacy level descriptions mapping the values
    Public Const PUBPLVLPRIVATEDESCR As String = "Private"
    ''' <summary>
    ''' Each of these must stay paired with the value of the same privacy level above.
    ''' </summary>
    Public Const PUBPLVLSHAREDDESCR As String = "Shared"
    Public Const PUBPLVLPUBLICDESCR As String = "Public"

    '----- Publish routine status values for display
    Public Const PUBSTATUSENABLED As String = "Enabled"
    ''' <summary>
    ''' These are the display words. The codes sent to clients are PUBSTATUSENABLEDCODE and
    ''' PUBSTATUSDISABLEDCODE.
    ''' </summary>
    Public Const PUBSTATUSDISABLED As String = "Disabled"
    'Publish routine status delivered to client and used for bitwise opers
    Public Const PUBSTATUSENABLEDCODE As String = "1"
    ''' <summary>
    ''' Status codes are kept as text. They must be turned into numbers before any bitwise use,
    ''' where "1" is enabled and "0" is disabled.
    ''' </summary>
    Public Const PUBSTATUSDISABLEDCODE As String = "0"

    '----- Default prolog for a publish routine binary file, which is
    'a PHP file and therefore keywords defined in the PHP namespace 
    'inhibit publishing a file (because of suspicion of hacking). This is
    'the uuencoded (semicolons in PHP code denote comments) version of 
    '<?php exit;?> which denotes PHP code that exits the interpreter.
    'We uuencode so that the delivery from the server to the client 
    'doesn't get garbled or block due to SGC. 
    Public Const DEFAULTPHPFILEPROLOG As String = ";<?php exit;?>"

    '----- Render code in publish file
    'This is what to place in the code that populates the XMLROUTINERENDERSFILETAG element
    'in the publish routine config file
    Public Const RENDERSFILETRUECODE As String = "1"
    'This is what checks within the client app return false on whether file renders
    Public Const RENDERSFILEFALSECODE As String = "0"

    '----- Default thumbnail image specificatoin
    Public Const THUMBNAILIMAGESIZE As Integer = 100
    ''' <summary>
    ''' At 24 bits each pixel takes 3 bytes. A 100 by 100 thumbnail therefore holds 30,000 bytes
    ''' of raw pixel data.
    ''' </summary>
    Public Const THUMBNAILIMAGECOLORDEPTH As Integer = 24

    '----- New base terms
    Public Const TICKERBASEEXENAME As String = "VelreMex"

    '----- Ticker constants
    Public Const TICKERONNEWREQBINARYFILE As String = "TickerOnNewReq.dll"
    ''' <summary>
    ''' This is a folder name only, like the other subfolder constants.
    ''' </summary>
    Public Const TICKERLOGDIR As String = "tickerlog"

End Class
