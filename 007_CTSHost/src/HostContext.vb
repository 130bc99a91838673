' Hosts one server process for an instance/app pair. OnProcessStart resolves the app name, opens a
' secured IPC remoting channel that serves HostWorker, and blocks on console input until shutdown;
' Initialize reads the app name that OnProcessStart writes to the process environment, loads three
' XML config files, queues the server start routine and may start the ServerStateMaintenance
' thread. Routine classes are loaded lazily from DLLs by LoadInterfaceType and cached in the
' routine table. State is published to other processes as empty <pid>.txt token files in ac, nac
' and dtr folders, and the maintenance loop recycles the server, expires sessions and shares
' cleanup duty through timestamped files before OnProcessEnd kills the process.
Imports System.Security.Permissions
Imports LanviTra
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc


''' <summary>
''' The shared state of the process lives in the single object returned by Instance. An object built
''' with New HostContext() directly would have its own empty tables and settings, separate from the
''' one that OnProcessStart, Initialize and the maintenance thread use.
''' </summary>
Public Class HostContext
    ''' <summary>
    ''' Holds the IPC server channel that OnProcessStart creates and registers, so the channel
    ''' object stays referenced for the life of the process.
    ''' </summary>
    Private moChannel As Channels.Ipc.IpcServerChannel
    ''' <summary>
    ''' The numeric values matter because GetRoutineInterfaceCategory returns an Integer, and -1
    ''' means "none". A routine whose interface maps to -1 fails the category checks in
    ''' BasicRoutineCallServer1 and BasicRoutineCallSession1 and is reported as having no
    ''' appropriate interface.
    ''' </summary>
    Friend Enum InterfaceCategory
        BasicServerOp1 = 1
        BasicSessionOp1 = 2
        BasicRoutineRun1 = 3
    End Enum
    Private Structure InitScriptArgsStruct
        Dim Routine As String
    End Structure
    ''' <summary>
    ''' This is a value type. Reading it from a Hashtable gives a copy, so a change to a field of a
    ''' local copy, such as ClassType in LoadInterfaceType, has no effect until the whole struct is
    ''' stored back into the table under the same key.
    ''' </summary>
    Friend Structure RoutineInterfaceStruct
        Dim RoutineName As String
        Dim FileName As String
        ''' <summary>
        ''' Stays Nothing until LoadInterfaceType resolves the class from the DLL. A non-Nothing
        ''' value is the cache-hit signal that lets later calls skip loading the assembly again.
        ''' </summary>
        Dim ClassType As Type
        Dim ClassName As String
        Dim InterfaceName As String
        ''' <summary>
        ''' Set first from the configured interface name when the config is read, and set again in
        ''' LoadInterfaceType when the name matches one of the three interface names exactly.
        ''' </summary>
        Dim InterfaceCategory As InterfaceCategory
    End Structure
    ''' <summary>
    ''' The singleton, created on the first read of Instance.
    ''' </summary>
    Private Shared moInstance As HostContext
    Private miSessionInt As Integer
    ''' <summary>
    ''' Makes OnProcessStart run only once. It is set before any work is done, so a start that fails
    ''' is not retried.
    ''' </summary>
    Private mbProcStarted As Boolean
    ''' <summary>
    ''' Becomes True only at the end of RunServerInitRoutine, which runs on a thread-pool thread
    ''' after Initialize has returned, not when Initialize itself finishes.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Session limit per server, 10 by default. RemoveSession compares the session count with it
    ''' when deciding whether to go back to accepting connections.
    ''' </summary>
    Private miMaxClients As Integer
    ''' <summary>
    ''' Maps session ID to SessionContext. Code that changes it takes SyncLock on this table.
    ''' </summary>
    Private moSessionHT As Hashtable
    Private msRoutineDirectory As String
    Private msDataDirectory As String
    ''' <summary>
    ''' msRootDataDirectory is the base that is joined with the instance name to build the Routines
    ''' and ServerState paths in Initialize.
    ''' </summary>
    Private msAppName, msInstance, msRootDirectory, msRootDataDirectory As String
    ''' <summary>
    ''' Runs ServerStateMaintenance. It is started only when the process name begins with CTRServer
    ''' followed by the instance name.
    ''' </summary>
    Private moFileMonitorThread As Threading.Thread
    Private moServerContext As ServerContext
    ''' <summary>
    ''' Set True around the directory-cleanup pass in ServerStateMaintenance and False after it. It
    ''' stays True if that pass throws part way through.
    ''' </summary>
    Private mbFileMonitorThreadWorking As Boolean
    Private mbEndFileMonitoringThread As Boolean
    ''' <summary>
    ''' Used for two things: to decide whether this process runs the maintenance thread, and to list
    ''' the sibling processes whose IDs keep token files alive during cleanup.
    ''' </summary>
    Private msProcessName As String
    Private moServerContextAccessor As ServerContextAccessor
    ''' <summary>
    ''' Holds two running counters keyed by SESSIONSEQCUMCOUNT and SERVERCALLCUMCOUNT, both seeded
    ''' with 0 in Initialize. The maintenance loop reads the call count to decide whether to
    ''' recycle. The table is Nothing before Initialize runs.
    ''' </summary>
    Private moSessionCumCounts As Hashtable
    ''' <summary>
    ''' The six routine names below come from ManageEvents.config. An empty string means no routine
    ''' is configured for that event.
    ''' </summary>
    Private msServerInitRoutine As String
    Private msServerExitRoutine As String
    Private msSessionInitRoutine As String
    Private msSessionExitRoutine As String
    Private msPreRunRoutine As String
    Private msPostRunRoutine As String
    Private moLogUtil As LogUtil
    ''' <summary>
    ''' Keyed by upper-cased routine name and filled from ManageRoutines.config. LoadInterfaceType
    ''' writes back entries once their class type has been resolved.
    ''' </summary>
    Private moInterfaceClassesHT As Hashtable
    ''' <summary>
    ''' Timeouts and limits below are in seconds, except the call count and the retention days.
    ''' ReadSystemConfigEntries sets their defaults and then any overrides.
    ''' </summary>
    Private miObtainSessionTimeout As Integer
    Private miServerIdleTimeout As Integer
    Private miSessionIdleTimeout As Integer
    Private miServerMaxCalls As Integer
    Private miServerMaxOperatingTime As Integer
    Private miServerLogRetentionDays As Integer
    Private miClientLogRetentionDays As Integer
    ''' <summary>
    ''' Both times are in UTC. The maintenance loop skips the operating-time and idle checks while
    ''' they still hold Date.MinValue.
    ''' </summary>
    Friend mdServerStartTime As Date
    ''' <summary>
    ''' Within this class it is set only at process start. The idle check measures the time since
    ''' this value.
    ''' </summary>
    Friend mdLastServerInvocation As Date
    ''' <summary>
    ''' Normally changed through SetServerState, which also moves the token files. OnProcessEnd
    ''' assigns it directly so that the files are left alone.
    ''' </summary>
    Friend miServerState As LanviTra.Constants.ServerState
    ''' <summary>
    ''' Keys for moSessionCumCounts. They are instance fields set when the field is initialized, so
    ''' they hold these values before Initialize runs.
    ''' </summary>
    Friend SESSIONSEQCUMCOUNT As String = "ServerSessionSeqNum"
    Friend SERVERCALLCUMCOUNT As String = "ServerCallCount"


    ''' <summary>
    ''' Creates the object on the first read and returns that same object on every later read.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As HostContext
        Get
            If moInstance Is Nothing Then
                moInstance = New HostContext()
            End If
            Return moInstance
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty table if Initialize has not run yet. Initialize later replaces the field
    ''' with a new table, so a reference taken before that points to a table that is no longer used.
    ''' </summary>
    Friend ReadOnly Property SessionHT() As Hashtable
        Get
            If moSessionHT Is Nothing Then moSessionHT = New Hashtable()
            Return moSessionHT
        End Get
    End Property
    ''' <summary>
    ''' Falls back to the shared CTSHost.ServerContext instance. Initialize assigns the same
    ''' instance to the field.
    ''' </summary>
    Friend ReadOnly Property ServerContext() As ServerContext
        Get
            If moServerContext Is Nothing Then
                moServerContext = CTSHost.ServerContext.Instance
            End If
            Return moServerContext
        End Get
    End Property
    ''' <summary>
    ''' Creates an accessor on first use. Initialize also replaces it with a new one.
    ''' </summary>
    Friend ReadOnly Property ServerContextAccessor() As ServerContextAccessor
        Get
            If moServerContextAccessor Is Nothing Then moServerContextAccessor = New ServerContextAccessor()
            Return moServerContextAccessor
        End Get
    End Property
    ''' <summary>
    ''' This and the other string getters turn a Nothing field into String.Empty and store that
    ''' value back, so callers can test .Length without a null check.
    ''' </summary>
    Friend ReadOnly Property RoutineDirectory() As String
        Get
            If msRoutineDirectory Is Nothing Then msRoutineDirectory = String.Empty
            Return msRoutineDirectory
        End Get
    End Property
    Friend ReadOnly Property DataDirectory() As String
        Get
            If msDataDirectory Is Nothing Then msDataDirectory = String.Empty
            Return msDataDirectory
        End Get
    End Property
    Friend ReadOnly Property RootFileDirectory() As String
        Get
            If msRootDirectory Is Nothing Then msRootDirectory = String.Empty
            Return msRootDirectory
        End Get
    End Property
    Friend ReadOnly Property AppName() As String
        Get
            If msAppName Is Nothing Then msAppName = String.Empty
            Return msAppName
        End Get
    End Property
    Friend ReadOnly Property InstanceName() As String
        Get
            If msInstance Is Nothing Then msInstance = String.Empty
            Return msInstance
        End Get
    End Property
    ''' <summary>
    ''' Seconds to wait when obtaining a session, 60 by default. PerformSessionQFileCleanup deletes
    ''' queue files older than twice this value.
    ''' </summary>
    Friend ReadOnly Property ObtainSessionTimeout() As Integer
        Get
            Return miObtainSessionTimeout
        End Get
    End Property
    Friend ReadOnly Property MaxClients() As Integer
        Get
            Return miMaxClients
        End Get
    End Property
    ''' <summary>
    ''' Maximum server run time in seconds, 5400 by default. A value of 0 or less turns off the
    ''' operating-time recycle check.
    ''' </summary>
    Friend ReadOnly Property MaxOperatingTime() As Integer
        Get
            Return miServerMaxOperatingTime
        End Get
    End Property
    Friend ReadOnly Property ServerStartTime() As Date
        Get
            Return mdServerStartTime
        End Get
    End Property
    Friend ReadOnly Property IsInitialized() As Boolean
        Get
            Return mbInitialized
        End Get
    End Property
    ''' <summary>
    ''' Idle seconds before the server is marked for recycle, 1800 by default. A value of 0 or less
    ''' turns off the check.
    ''' </summary>
    Friend ReadOnly Property ServerIdleTimeout() As Integer
        Get
            Return miServerIdleTimeout
        End Get
    End Property
    ''' <summary>
    ''' Idle seconds before a session is expired, 1200 by default. A value of 0 or less turns off
    ''' expiry in RemoveIdleSessions.
    ''' </summary>
    Friend ReadOnly Property SessionIdleTimeout() As Integer
        Get
            Return miSessionIdleTimeout
        End Get
    End Property
    ''' <summary>
    ''' Call count at which the server is marked for recycle, 300 by default. A value of 0 or less
    ''' turns off the check.
    ''' </summary>
    Friend ReadOnly Property ServerMaxCalls() As Integer
        Get
            Return miServerMaxCalls
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other table getters, this one does not create a table, so it returns Nothing
    ''' until Initialize has run.
    ''' </summary>
    Friend ReadOnly Property SessionCumCounts() As Hashtable
        Get
            Return moSessionCumCounts
        End Get
    End Property
    Friend ReadOnly Property ServerInitRoutine() As String
        Get
            If msServerInitRoutine Is Nothing Then msServerInitRoutine = String.Empty
            Return msServerInitRoutine
        End Get
    End Property
    Friend ReadOnly Property ServerExitRoutine() As String
        Get
            If msServerExitRoutine Is Nothing Then msServerExitRoutine = String.Empty
            Return msServerExitRoutine
        End Get
    End Property
    Friend ReadOnly Property SessionInitRoutine() As String
        Get
            If msSessionInitRoutine Is Nothing Then msSessionInitRoutine = String.Empty
            Return msSessionInitRoutine
        End Get
    End Property
    Friend ReadOnly Property SessionExitRoutine() As String
        Get
            If msSessionExitRoutine Is Nothing Then msSessionExitRoutine = String.Empty
            Return msSessionExitRoutine
        End Get
    End Property
    Friend ReadOnly Property PreRunRoutine() As String
        Get
            If msPreRunRoutine Is Nothing Then msPreRunRoutine = String.Empty
            Return msPreRunRoutine
        End Get
    End Property
    Friend ReadOnly Property PostRunRoutine() As String
        Get
            If msPostRunRoutine Is Nothing Then msPostRunRoutine = String.Empty
            Return msPostRunRoutine
        End Get
    End Property
    ''' <summary>
    ''' Reports only the field. The token files that other processes look at may lag behind it,
    ''' because OnProcessEnd changes the field without touching them.
    ''' </summary>
    Public ReadOnly Property ServerState() As LanviTra.Constants.ServerState
        Get
            Return miServerState
        End Get
    End Property
    ''' <summary>
    ''' Creates an empty table on demand. ReadRoutineDefinitions replaces it each time it runs.
    ''' </summary>
    Friend ReadOnly Property RoutineInterfaceClasses() As Hashtable
        Get
            If moInterfaceClassesHT Is Nothing Then moInterfaceClassesHT = New Hashtable()
            Return moInterfaceClassesHT
        End Get
    End Property
    ''' <summary>
    ''' Order matters: the app and instance names are read first because the directory paths and
    ''' both per-instance config readers depend on them, and routine definitions are loaded before
    ''' the server start routine is queued because that routine is looked up in them. Any exception
    ''' ends the method, and the step named in sMsg is logged.
    ''' </summary>
    Friend Sub Initialize()
        Dim sMsg As String = String.Empty
        Dim oEx As Exception

        Try


            ' The logger is fetched before the guard, so even a repeated call can log the "already
            ' initialized" message.
            moLogUtil = LogUtil.Instance()

            If mbInitialized = False Then

                sMsg = "Reading app name and instance from process-wide environmental variable"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)

                ' Each field is overwritten only when its variable is set. Otherwise it keeps its
                ' current value, which is Nothing on a first run.
                If Environment.GetEnvironmentVariable("CT_APPName", EnvironmentVariableTarget.Process) IsNot Nothing Then msAppName = Environment.GetEnvironmentVariable("CT_APPName", EnvironmentVariableTarget.Process)
                If Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process) IsNot Nothing Then msInstance = Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process)


                '***************************************************************
                '*******Now read the system information from Registry File
                '***************************************************************
                sMsg = "Reading registry for base settings"
                Dim sErrors As String = String.Empty
                msRootDirectory = Common.GetCTSIPCHome(sErrors)

                '***************************************************************
                '*******Determine log directory name
                '***************************************************************
                sMsg = "Determining log directory name"
                ' Trims the root directory and makes sure it ends with a separator; for example, a
                ' value of root becomes root followed by the separator before anything is appended
                ' to it.
                msRootDirectory = msRootDirectory.Trim
                If Not msRootDirectory.EndsWith(IO.Path.DirectorySeparatorChar) Then msRootDirectory &= IO.Path.DirectorySeparatorChar
                msRootDataDirectory = LanviTra.Common.GetRootDataDirectory(sErrors) & IO.Path.DirectorySeparatorChar

                '***************************************************************
                '*******Instantiate the server context object
                '***************************************************************
                sMsg = "Instantiating server context"
                moServerContext = CTSHost.ServerContext.Instance

                '***************************************************************
                '*******Set up directory pathing variables
                '***************************************************************
                sMsg = "Initializing server variables and directory paths"
                moSessionHT = New Hashtable()
                moServerContextAccessor = New ServerContextAccessor()
                msProcessName = System.Diagnostics.Process.GetCurrentProcess.ProcessName
                msRoutineDirectory = msRootDataDirectory & msInstance & IO.Path.DirectorySeparatorChar & "Routines" & IO.Path.DirectorySeparatorChar
                ' The data directory has no trailing separator. Every user of it adds a separator
                ' before the subfolder name (ac, nac, dtr, cleanup, sessionq, Log).
                msDataDirectory = msRootDataDirectory & msInstance & IO.Path.DirectorySeparatorChar & "ServerState" & IO.Path.DirectorySeparatorChar & msAppName
                ' Both counters start at 0. The recycle check treats 0 as "no calls yet" and never
                ' recycles on it.
                moSessionCumCounts = New Hashtable
                moSessionCumCounts.Add(SESSIONSEQCUMCOUNT, 0)
                moSessionCumCounts.Add(SERVERCALLCUMCOUNT, 0)


                '***************************************************************
                '*******Now read the system settings from the configuration file
                '***************************************************************
                sMsg = "Reading system setting configuration file information for instance " & moServerContext.InstanceName & "; app " & moServerContext.AppName
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                ' Each reader below catches and logs its own errors. A missing or malformed file
                ' leaves that reader's defaults or empty values in place, and Initialize
                ' continues.
                ReadSystemConfigEntries()

                '***************************************************************
                '*******Now read the event routine entries from the configuration file
                '***************************************************************
                sMsg = "Reading event configuration file information for instance " & moServerContext.InstanceName & "; app " & moServerContext.AppName
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                ReadEventRoutineEntries()

                '***************************************************************
                '*******Read all the routine definitions from the config file
                '***************************************************************
                sMsg = "Reading routine definitions from config file"
                ' Must finish before the start routine is queued, since BasicRoutineCallServer1
                ' looks the routine up in the table built here.
                ReadRoutineDefinitions()

                '***************************************************************
                '*******Spawn a thread to call initialization routine
                '***************************************************************
                sMsg = "Spawning a new thread to run the server initialization routine"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                ' The start routine runs on a thread-pool thread, so Initialize returns before it
                ' finishes. The nac token created at process start stays in place until
                ' RunServerInitRoutine switches the state to AcceptingConnections.
                Threading.ThreadPool.QueueUserWorkItem(AddressOf RunServerInitRoutine)

                '***********************************************************
                '*******If in the right mode then create a thread to periodically
                '*******process maintenance operations on the directory
                '***********************************************************
                If msProcessName.ToUpper.StartsWith("CTRServer".ToUpper & moServerContext.InstanceName.ToUpper) Then
                    sMsg = "Starting worker thread for file cleanup"
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                    ' A new Thread is a foreground thread by default, so this loop keeps the
                    ' process alive. In practice the process ends through the Kill in
                    ' OnProcessEnd.
                    moFileMonitorThread = New Threading.Thread(AddressOf ServerStateMaintenance)
                    moFileMonitorThread.Start()
                End If

            Else
                ' A repeated call changes nothing; it only writes this log line.
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "Server initialization called, but server already initialized, so ignoring.")

            End If

        Catch oEx
            ' The shared LogOutputGeneric is used because moLogUtil may still be Nothing if
            ' fetching the logger was what failed.
            LogUtil.LogOutputGeneric("Error initializing server : " & sMsg & "; " & oEx.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Reads ManageRoutines.config. Under the first Routines element, each element child is one
    ''' routine, named by its element name, with File, Class and Interface children matched without
    ''' regard to case. Other children are ignored. A duplicate routine name makes Hashtable.Add
    ''' throw, which ends the read: earlier routines stay loaded and later ones are not loaded.
    ''' </summary>
    Private Sub ReadRoutineDefinitions()
        Dim sErrors As String = String.Empty

        Try


            sErrors = "Initializing routine collection to empty hashtable"
            ' The table is replaced before the file is read, so a failed read leaves an empty
            ' table and not stale entries.
            moInterfaceClassesHT = New Hashtable()

            Dim sFilePath As String = String.Empty
            sFilePath = Common.GetConfigFilePath(sFilePath) & IO.Path.DirectorySeparatorChar & "ManageRoutines.config"
            sErrors = "Loading XML from " & sFilePath
            Dim oXMLDoc As New Xml.XmlDocument()
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            Dim oRoutineNodeList As Xml.XmlNodeList
            Dim oRoutineNode As Xml.XmlNode
            Dim oChildNodeList As Xml.XmlNodeList
            Dim oChildNode As Xml.XmlNode
            Dim iCount, iNdx, iChildNdx As Integer
            Dim oInterfaceClassValue As RoutineInterfaceStruct

            sErrors = "Finding Routines node in XML doc"
            ' GetElementsByTagName searches the whole document. Only the first Routines element is
            ' used.
            oRoutineNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oRoutineNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sErrors = "Reading routines defined in config file"
            oRoutineNode = oRoutineNodeList(0)
            oChildNodeList = oRoutineNode.ChildNodes
            iCount = oChildNodeList.Count
            Do While iNdx < iCount
                oRoutineNode = oChildNodeList(iNdx)
                ' Comments and whitespace nodes are skipped. Only element nodes define routines.
                If oRoutineNode.NodeType = Xml.XmlNodeType.Element Then
                    oInterfaceClassValue = New RoutineInterfaceStruct
                    oInterfaceClassValue.RoutineName = oRoutineNode.Name
                    ' The variable is reused for this routine's children. The outer loop walks
                    ' oChildNodeList with the cached count iCount, so this reuse does not change
                    ' the outer iteration.
                    oRoutineNodeList = oRoutineNode.ChildNodes
                    For iChildNdx = 0 To oRoutineNodeList.Count - 1
                        oChildNode = oRoutineNodeList(iChildNdx)
                        If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                            If oChildNode.Name.ToUpper.Trim = "File".ToUpper Then
                                oInterfaceClassValue.FileName = oChildNode.InnerText.Trim
                            ElseIf oChildNode.Name.ToUpper.Trim = "Class".ToUpper Then
                                oInterfaceClassValue.ClassName = oChildNode.InnerText.Trim
                            ElseIf oChildNode.Name.ToUpper.Trim = "Interface".ToUpper Then
                                oInterfaceClassValue.InterfaceName = oChildNode.InnerText.Trim
                                ' The category is inferred here from the end of the name.
                                ' LoadInterfaceType recomputes it later from an exact match once
                                ' the class has been loaded.
                                oInterfaceClassValue.InterfaceCategory = GetRoutineInterfaceCategory(oInterfaceClassValue.InterfaceName)
                            End If
                        End If
                    Next
                    ' A routine with no File, Class or Interface child is still stored, with those
                    ' fields left Nothing. LoadInterfaceType then fails when it tries to load it.
                    moInterfaceClassesHT.Add(oInterfaceClassValue.RoutineName.ToUpper(), oInterfaceClassValue)
                End If
                iNdx = iNdx + 1
            Loop
        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "Error reading routine information from config file: " & sErrors & "; " & oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches on the end of the name without regard to case, so a qualified name such as
    ''' Lib.IBasicServerOp1 maps to BasicServerOp1. Nothing or an unknown name returns -1.
    ''' </summary>
    Private Function GetRoutineInterfaceCategory(ByVal sInterfaceName As String) As Integer

        Dim iRes As Integer = -1
        If sInterfaceName IsNot Nothing Then
            If sInterfaceName.ToUpper.EndsWith("IBASICSERVEROP1") Then
                iRes = InterfaceCategory.BasicServerOp1
            ElseIf sInterfaceName.ToUpper.EndsWith("IBASICSESSIONOP1") Then
                iRes = InterfaceCategory.BasicSessionOp1
            ElseIf sInterfaceName.ToUpper.EndsWith("IBASICROUTINERUN1") Then
                iRes = InterfaceCategory.BasicRoutineRun1
            End If
        End If
        Return iRes

    End Function

    ''' <summary>
    ''' Reads ManageEvents.config, laid out as Instances, then an element named for the instance,
    ''' then one for the app, then the event elements. All six names are cleared first, so a missing
    ''' file or missing entries means no routines run.
    ''' </summary>
    Private Sub ReadEventRoutineEntries()
        Dim sErrors As String = String.Empty

        Try


            sErrors = "Initializing event routine names to empty strings"
            msServerInitRoutine = String.Empty
            msServerExitRoutine = String.Empty
            msSessionInitRoutine = String.Empty
            msSessionExitRoutine = String.Empty
            msPreRunRoutine = String.Empty
            msPostRunRoutine = String.Empty


            Dim sFilePath As String = String.Empty
            sFilePath = Common.GetConfigFilePath(sFilePath) & IO.Path.DirectorySeparatorChar & "ManageEvents.config"
            sErrors = "Loading XML from " & sFilePath
            Dim oXMLDoc As New Xml.XmlDocument()
            Dim sInstance, sAppName As String
            sInstance = String.Empty
            sAppName = String.Empty
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            Dim oInstNodeList As Xml.XmlNodeList
            Dim oInstNode As Xml.XmlNode
            Dim oReadNodeList As Xml.XmlNodeList
            Dim oReadNode As Xml.XmlNode
            Dim oChildNodeList As Xml.XmlNodeList
            Dim oChildNode As Xml.XmlNode
            Dim iCount, iNdx, iChildCount, iChildNdx, iFileNdx As Integer

            sErrors = "Finding Instances node in XML doc"
            oInstNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oInstNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sErrors = "Reading routines for named instance/app combination"
            oInstNode = oInstNodeList(0)
            oReadNodeList = oInstNode.ChildNodes
            iCount = oReadNodeList.Count
            Do While iNdx < iCount
                oReadNode = oReadNodeList(iNdx)
                If oReadNode.NodeType = Xml.XmlNodeType.Element Then
                    ' Instance and app element names are compared without regard to case. If
                    ' CT_Instance was not set, msInstance is Nothing and ToUpper throws; the
                    ' exception is logged and all routine names stay empty.
                    If oReadNode.Name.ToUpper = msInstance.ToUpper Then
                        oChildNodeList = oReadNode.ChildNodes
                        For iChildNdx = 0 To oChildNodeList.Count - 1
                            oChildNode = oChildNodeList(iChildNdx)
                            If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                                If oChildNode.Name.ToUpper = msAppName.ToUpper Then
                                    'The current oChildNode now represents the files node for this instance/app combination
                                    oReadNodeList = oChildNode.ChildNodes
                                    For iFileNdx = 0 To oReadNodeList.Count - 1
                                        oChildNode = oReadNodeList(iFileNdx)
                                        If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                                            ' Names are trimmed and upper-cased before comparison.
                                            ' If an event element appears twice, the later one
                                            ' wins. OnServerStart and OnServerEnd map to the
                                            ' server routines, OnSessionStart and OnSessionEnd to
                                            ' the session routines, and BeforeClientInvoke and
                                            ' AfterClientInvoke to the run routines.
                                            If oChildNode.Name.ToUpper.Trim = "OnServerStart".ToUpper Then
                                                msServerInitRoutine = oChildNode.InnerText.Trim
                                            ElseIf oChildNode.Name.ToUpper.Trim = "OnServerEnd".ToUpper Then
                                                msServerExitRoutine = oChildNode.InnerText.Trim
                                            ElseIf oChildNode.Name.ToUpper.Trim = "OnSessionStart".ToUpper Then
                                                msSessionInitRoutine = oChildNode.InnerText.Trim
                                            ElseIf oChildNode.Name.ToUpper.Trim = "OnSessionEnd".ToUpper Then
                                                msSessionExitRoutine = oChildNode.InnerText.Trim
                                            ElseIf oChildNode.Name.ToUpper.Trim = "BeforeClientInvoke".ToUpper Then
                                                msPreRunRoutine = oChildNode.InnerText.Trim
                                            ElseIf oChildNode.Name.ToUpper.Trim = "AfterClientInvoke".ToUpper Then
                                                msPostRunRoutine = oChildNode.InnerText.Trim
                                            End If
                                        End If
                                    Next
                                    ' Only the first matching app element under the instance is
                                    ' read.
                                    Exit For
                                End If
                            End If
                        Next
                        ' Only the first matching instance element is read. If that instance has
                        ' no matching app element, every routine name stays empty.
                        Exit Do
                    End If
                End If
                iNdx = iNdx + 1
            Loop

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "Error reading event information from config file: " & sErrors & "; " & oEx.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Sets the defaults first and then applies any overrides for this instance/app from
    ''' SystemSettings.config, which has the same layout as ManageEvents.config. A value that is not
    ''' numeric makes Convert.ToInt32 throw and ends the read. Settings already applied keep their
    ''' parsed values, and the rest keep their defaults.
    ''' </summary>
    Private Sub ReadSystemConfigEntries()

        Dim sErrors As String = String.Empty
        Dim sInstance, sAppName As String
        Dim iCount, iNdx, iChildCount, iChildNdx, iSettingNdx As Integer

        Try


            '***************************************************************
            '*******Establish default system settings
            '***************************************************************
            sErrors = "Initializing system settings to default values"
            ' Defaults: 60 s to obtain a session, 1800 s server idle, 1200 s session idle, 5400 s
            ' maximum run time, 300 calls, 10 sessions and 10 days of log retention.
            miObtainSessionTimeout = 60
            miServerIdleTimeout = 1800
            miSessionIdleTimeout = 1200
            miServerMaxOperatingTime = 5400
            miServerMaxCalls = 300
            miMaxClients = 10
            miServerLogRetentionDays = 10


            '***************************************************************
            '*******Now read the system settings from the configuration file
            '***************************************************************

            Dim sFilePath As String = String.Empty
            sFilePath = Common.GetConfigFilePath(sFilePath) & IO.Path.DirectorySeparatorChar & "SystemSettings.config"
            sErrors = "Loading XML from " & sFilePath
            Dim oXMLDoc As New Xml.XmlDocument()
            sInstance = String.Empty
            sAppName = String.Empty
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFilePath)

            Dim oInstNodeList As Xml.XmlNodeList
            Dim oInstNode As Xml.XmlNode
            Dim oReadNodeList As Xml.XmlNodeList
            Dim oReadNode As Xml.XmlNode
            Dim oChildNodeList As Xml.XmlNodeList
            Dim oChildNode As Xml.XmlNode

            sErrors = "Finding Instances node in XML doc"
            oInstNodeList = oXMLDoc.GetElementsByTagName("Instances")
            If oInstNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sErrors = "Reading settings for named instance/app combination"
            oInstNode = oInstNodeList(0)
            oReadNodeList = oInstNode.ChildNodes
            iCount = oReadNodeList.Count
            Do While iNdx < iCount
                oReadNode = oReadNodeList(iNdx)
                If oReadNode.NodeType = Xml.XmlNodeType.Element Then
                    ' A missing instance or app element leaves every default in place and is not
                    ' treated as an error.
                    If oReadNode.Name.ToUpper = msInstance.ToUpper Then
                        oChildNodeList = oReadNode.ChildNodes
                        For iChildNdx = 0 To oChildNodeList.Count - 1
                            oChildNode = oChildNodeList(iChildNdx)
                            If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                                If oChildNode.Name.ToUpper = msAppName.ToUpper Then
                                    'The current oChildNode now represents the files node for this instance/app combination
                                    oReadNodeList = oChildNode.ChildNodes
                                    For iSettingNdx = 0 To oReadNodeList.Count - 1
                                        oChildNode = oReadNodeList(iSettingNdx)
                                        If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                                            ' Element names are matched after Trim and ToUpper,
                                            ' and values are trimmed first; for example, " 90 "
                                            ' under ServerIdleThresh gives 90 seconds.
                                            If oChildNode.Name.ToUpper.Trim = "MaxSecondsWaitInitSession".ToUpper Then
                                                miObtainSessionTimeout = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "ServerIdleThresh".ToUpper Then
                                                miServerIdleTimeout = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "SessionIdleThresh".ToUpper Then
                                                miSessionIdleTimeout = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "ServerRunTimeThresh".ToUpper Then
                                                miServerMaxOperatingTime = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "ServerCallCountThresh".ToUpper Then
                                                miServerMaxCalls = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "MaxSessionsPerServer".ToUpper Then
                                                miMaxClients = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            ElseIf oChildNode.Name.ToUpper.Trim = "ServerLogRetention".ToUpper Then
                                                miServerLogRetentionDays = Convert.ToInt32(oChildNode.InnerText.Trim)
                                            End If
                                        End If
                                    Next
                                    ' Only the first matching app element is read, and then the
                                    ' loops are left.
                                    Exit For
                                End If
                            End If
                        Next
                        Exit Do
                    End If
                End If
                iNdx = iNdx + 1
            Loop
        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "Error reading system configuration settings: " & sErrors & "; " & oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Takes an Object parameter so it can be queued as a thread-pool WaitCallback. A start routine
    ''' that fails or returns False is only logged. The server still opens for connections and is
    ''' marked initialized.
    ''' </summary>
    Public Sub RunServerInitRoutine(ByVal oParams As Object)
        Dim sErrors As String = String.Empty

        Try


            sErrors = "Checking if a server initialization routine has been specified"
            ' An empty name means no start routine is configured. The method then goes straight to
            ' opening the server.
            If msServerInitRoutine.Length > 0 Then
                sErrors = "Beginning process of running server initialization routine " & msServerInitRoutine
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerInitRoutine: Beginning procedure of evaluating and executing server initialization routine " & msServerInitRoutine)

                If Not BasicRoutineCallServer1(msServerInitRoutine) Then
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerInitRoutine: Server initialization routine " & msServerInitRoutine & " returned false")
                Else
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerInitRoutine: Server initialization routine " & msServerInitRoutine & " successfully completed")
                End If
            End If
            sErrors = "Setting server state to accepting connections"
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sErrors)
            ' This moves the token from nac to ac, so other processes now see this server as able
            ' to take sessions.
            SetServerState(LanviTra.Constants.ServerState.AcceptingConnections)
            mbInitialized = True

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerInitRoutine: Exception thrown: " & sErrors & "; " & oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the configured exit routine the same way the start routine is run, without changing the
    ''' server state. OnProcessEnd calls BasicRoutineCallServer1 itself and does not go through this
    ''' method.
    ''' </summary>
    Public Sub RunServerExitRoutine()
        Dim sErrors As String = String.Empty

        Try


            sErrors = "Checking if a server exit routine has been specified"
            If msServerExitRoutine.Length > 0 Then
                sErrors = "Beginning process of running server exit routine " & msServerExitRoutine
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerExitRoutine: Beginning procedure of evaluating and executing server initialization routine " & msServerExitRoutine)

                If Not BasicRoutineCallServer1(msServerExitRoutine) Then
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerExitRoutine: Server initialization routine " & msServerExitRoutine & " returned false")
                Else
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerExitRoutine: Server initialization routine " & msServerExitRoutine & " successfully completed")
                End If
            End If

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "RunServerExitRoutine: Exception thrown: " & sErrors & "; " & oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the routine's class is loaded, requires the BasicServerOp1 category, creates a
    ''' new object through its public parameterless constructor and calls RunRoutine with the shared
    ''' server accessor. A new object is created on every call. An exception inside the routine is
    ''' logged apart from host errors, and every failure path returns False.
    ''' </summary>
    Private Function BasicRoutineCallServer1(ByVal sRoutine As String) As Boolean
        Dim bRes, bTemp As Boolean
        Dim sErrors As String = String.Empty
        Dim sTemp As String = String.Empty
        Dim oInterfaceClassValue As RoutineInterfaceStruct
        Dim oObj As IBasicServerOp1

        Try


            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Beginning procedure of evaluating and executing routine " & sRoutine)

            'Make sure the strings aren't nothing
            sErrors = "Making sure the method parameters are not null"
            ' A Nothing name becomes an empty string, which has no table entry, so the load below
            ' fails and the failure is logged.
            If sRoutine Is Nothing Then sRoutine = String.Empty

            sErrors = "Looking up the definition of the specified routine"
            'Make sure the type has been loaded into memory
            If Me.LoadInterfaceType(sRoutine, Nothing, sTemp) = False Then
                Throw New Exception("Unable to load assembly/class/interface for specified routine")
            End If
            ' Read after the load so the copy taken here carries the resolved ClassType.
            oInterfaceClassValue = RoutineInterfaceClasses.Item(sRoutine.ToUpper)

            If oInterfaceClassValue.InterfaceCategory = InterfaceCategory.BasicServerOp1 Then

                sErrors = "Creating instance of " & oInterfaceClassValue.ClassName & " class"
                ' The created object is converted to IBasicServerOp1 at run time. A class that
                ' does not implement that interface throws here, and the exception is caught by
                ' the outer handler.
                oObj = oInterfaceClassValue.ClassType.InvokeMember(Nothing, Reflection.BindingFlags.CreateInstance, Nothing, Nothing, New Object() {})
                If oObj Is Nothing Then Throw New Exception("Unable to create instance of class")

                sErrors = "Invoking the interface method of the " & oInterfaceClassValue.ClassName & " class"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallServer1: Executing routine " & sRoutine)
                Try
                    ' Passes the accessor built in Initialize. Before Initialize has run, this
                    ' field is Nothing.
                    bTemp = oObj.RunRoutine(moServerContextAccessor)
                Catch oMemberEx As Exception
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallServer1: Exception thrown in routine " & sRoutine & "; " & oMemberEx.Message)
                End Try
            Else
                Throw New Exception("No appropriate interface found for routine")
            End If

            bRes = bTemp

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallServer1: Routine " & sRoutine & "; " & sErrors & "; " & oEx.Message)
        End Try

        Return bRes

    End Function


    ''' <summary>
    ''' Looks up the definition and returns True at once if the class type is already cached.
    ''' Otherwise it checks that the DLL exists, loads it with LoadFrom, resolves the class ignoring
    ''' case, checks for the interface, and stores the updated struct back in the table. iErrCode
    ''' tells the kind of failure. When the routine is not in the table, the method returns False
    ''' with sErrors set but writes no log entry.
    ''' </summary>
    Friend Function LoadInterfaceType(ByVal sRoutine As String, ByRef iErrCode As LanviTra.Constants.RoutineLoadErrors,
                                      ByRef sErrors As String) As Boolean 'Must not hold the lock on server / session context when this is called
        Dim bRes As Boolean = False
        Dim oInterfaceClassValue As RoutineInterfaceStruct
        Dim sMsg As String = String.Empty

        Try


            sMsg = "Looking up the definition of the specified routine"
            ' A Nothing routine name makes ToUpper throw. The catch then logs it and returns
            ' False.
            If Not moInterfaceClassesHT.ContainsKey(sRoutine.ToUpper) Then
                sErrors = "Definition of routine " & sRoutine & " not found in routine config file"
                Exit Function
            End If
            ' This read takes a copy of the struct. The table lock is taken only for the
            ' write-back further down.
            oInterfaceClassValue = moInterfaceClassesHT.Item(sRoutine.ToUpper)

            '***********************************************************************************
            '*******Check to see if the interface type has already been loaded
            '***********************************************************************************
            If oInterfaceClassValue.ClassType IsNot Nothing Then
                Return True
            End If

            '***********************************************************************************
            '*******Make sure the DLL actually exists
            '***********************************************************************************
            sMsg = "Checking for existence of file: " & msRoutineDirectory & oInterfaceClassValue.FileName
            ' The path is the routine directory plus the configured file name, for example
            ' D/I/Routines/ followed by the DLL name.
            If Not IO.File.Exists(msRoutineDirectory & oInterfaceClassValue.FileName) Then
                iErrCode = LanviTra.Constants.RoutineLoadErrors.FileDoesNotExist
                Throw New Exception("File " & msRoutineDirectory & oInterfaceClassValue.FileName & " does not exist")
            End If

            '***********************************************************************************
            '*******Try to load the assembly
            '***********************************************************************************
            sMsg = "Loading assembly " & oInterfaceClassValue.FileName & " from " & msRoutineDirectory & " directory"
            Dim oInterfaceAssembly As Reflection.Assembly
            Try
                oInterfaceAssembly = Reflection.Assembly.LoadFrom(msRoutineDirectory & oInterfaceClassValue.FileName)
                If oInterfaceAssembly Is Nothing Then
                    iErrCode = LanviTra.Constants.RoutineLoadErrors.ErrLoadAssemFromFile
                    Throw New Exception("Unable to load assembly")
                End If
            Catch oEx As Exception
                iErrCode = LanviTra.Constants.RoutineLoadErrors.ErrLoadAssemFromFile
                Throw New Exception("Unable to load assembly")
            End Try

            '***********************************************************************************
            '*******Try to load the type
            '***********************************************************************************
            sMsg = "Getting " & oInterfaceClassValue.ClassName & " type from " & oInterfaceClassValue.FileName & " assembly"
            Dim oInterfaceClassType As Type
            ' With throwOnError True, a missing class raises an exception here instead of
            ' returning Nothing, so that case reaches the catch with iErrCode unchanged. The third
            ' argument makes the class name match without regard to case.
            oInterfaceClassType = oInterfaceAssembly.GetType(oInterfaceClassValue.ClassName, True, True)
            If oInterfaceClassType Is Nothing Then
                iErrCode = LanviTra.Constants.RoutineLoadErrors.ErrLoadClassFromAssem
                Throw New Exception("Unable to load type")
            Else
                ' Only the local copy is updated at this point. It reaches the table at the
                ' write-back below.
                oInterfaceClassValue.ClassType = oInterfaceClassType
            End If

            '***********************************************************************************
            '*******Try to load the interface
            '***********************************************************************************
            sMsg = "Getting " & oInterfaceClassValue.InterfaceName & " interface from " & oInterfaceClassValue.ClassName & " type"
            Dim oTypeInterfaceType As Type
            ' GetInterface matches the interface name with case taken into account. If it finds
            ' nothing, the routine is rejected even though the class itself loaded.
            oTypeInterfaceType = oInterfaceClassType.GetInterface(oInterfaceClassValue.InterfaceName)
            If oTypeInterfaceType Is Nothing Then
                iErrCode = LanviTra.Constants.RoutineLoadErrors.ErrGetInterfaceFromClass
                Throw New Exception("Unable to load interface")
            End If

            '***********************************************************
            '*******Load the interface type into private scoped memory for
            '*******repetitive future use
            '***********************************************************
            sMsg = "Loading interface reference into collection for future use"
            ' These are exact, case-sensitive matches. A qualified name such as
            ' Lib.IBasicServerOp1 matches none of them and keeps the category set when the config
            ' was read.
            Select Case oInterfaceClassValue.InterfaceName
                Case "IBasicServerOp1"
                    oInterfaceClassValue.InterfaceCategory = InterfaceCategory.BasicServerOp1
                Case "IBasicSessionOp1"
                    oInterfaceClassValue.InterfaceCategory = InterfaceCategory.BasicSessionOp1
                Case "IBasicRoutineRun1"
                    oInterfaceClassValue.InterfaceCategory = InterfaceCategory.BasicRoutineRun1
            End Select
            ' The struct is written back under the lock so the resolved ClassType is kept for
            ' later calls. The add branch covers a table that was rebuilt by
            ' ReadRoutineDefinitions after the lookup above.
            SyncLock moInterfaceClassesHT
                If Not moInterfaceClassesHT.ContainsKey(sRoutine.ToUpper) Then
                    moInterfaceClassesHT.Add(sRoutine.ToUpper, oInterfaceClassValue)
                Else
                    moInterfaceClassesHT.Item(sRoutine.ToUpper) = oInterfaceClassValue
                End If
            End SyncLock

            '***********************************************************************************
            '*******If we have made it to this point then return True
            '***********************************************************************************
            bRes = True

        Catch oEx As Exception
            ' Gives the caller both the step that failed and the exception text.
            sErrors = sMsg & "; " & oEx.Message
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "LoadInterfaceType: Routine " & sRoutine & "; " & sMsg & "; " & oEx.Message)
        End Try
        Return bRes

    End Function

    ''' <summary>
    ''' Runs once per process. It resolves the app name (from the arguments, or else from the
    ''' DefaultApp setting), creates the nac token, configures remoting, opens the IPC channel and
    ''' registers HostWorker, then blocks on console input. After input arrives it sets
    ''' CT_ShutDownWorker, which the maintenance loop acts on. Any exception is logged together with
    ''' the step in sMsg.
    ''' </summary>
    Public Sub OnProcessStart(ByVal sArgs() As String)
        Dim iProcessID As Integer
        Dim sMsg, sErrors, sServerChannelPort, sAppName, sDataDirectory, sIPCGroup As String
        Dim oCurProc As System.Diagnostics.Process

        Dim bAppNameFound As Boolean = False

        'Ensure that operation is only invoked once per HostContext class instance
        If mbProcStarted = False Then

            mbProcStarted = True
            sMsg = String.Empty
            sErrors = String.Empty
            Dim sHostSystem As String = Net.Dns.GetHostName

            iProcessID = System.Diagnostics.Process.GetCurrentProcess().Id

            Try


                Dim iLogRetentionDays, iIdleThresh As Integer
                sAppName = String.Empty
                sServerChannelPort = String.Empty
                iLogRetentionDays = 5 'Default
                iIdleThresh = 5
                Dim sDefaultApp As String = String.Empty

                Dim sFilePath, sRootDataDirectory As String
                Dim sFilesDirectory, sInstance As String

                'Check the config file to see if there is a default app name that should be used instead of normal processing
                Try
                    ' AppSettingsReader.GetValue throws when the key is missing. The empty catch
                    ' makes DefaultApp optional, leaving an empty default.
                    Dim oAppSettingsReader As New System.Configuration.AppSettingsReader()
                    sDefaultApp = CType(oAppSettingsReader.GetValue("DefaultApp", Type.GetType("System.String")), String)
                    sDefaultApp = sDefaultApp.Trim
                Catch oEx As Exception
                    'Do nothing - eat error, the setting is optional in the config file
                End Try
                If sDefaultApp Is Nothing Then sDefaultApp = String.Empty

                'Get group name for which read permission must be provided
                sIPCGroup = Common.GetCTSIPCCliUsersGroup(sErrors)
                If sIPCGroup Is Nothing Then sIPCGroup = String.Empty

                '***********************************************************************************
                '*******Now read the system information from Registry File
                '***********************************************************************************
                sMsg = "Reading registry to determine base server settings"
                Dim sCTSIPCHome, sRootDirectory As String
                sCTSIPCHome = String.Empty
                sRootDirectory = String.Empty
                sMsg = "Getting CTSIPC_HOME value from the registry"
                sCTSIPCHome = Common.GetCTSIPCHome(sErrors)
                ' Startup stops if the home directory cannot be found. The exception message is
                ' the error text that GetCTSIPCHome returned.
                If sCTSIPCHome.Length = 0 Then Throw New Exception(sErrors)
                If Not sCTSIPCHome.EndsWith(IO.Path.DirectorySeparatorChar) Then sCTSIPCHome &= IO.Path.DirectorySeparatorChar
                ' The root data directory must match the one Initialize builds from the same call,
                ' so that the nac token created here is the one SetServerState later deletes.
                sRootDirectory = Common.GetRootDataDirectory(sErrors) & IO.Path.DirectorySeparatorChar

                '***************************************************************
                '*******Now read the system information from command line
                '***************************************************************
                sMsg = "Getting command line arguments - looking for app name"
                ' Only an argument array of exactly two entries is used, with the app name at
                ' index 1; for example, an array whose second entry is Sales gives app Sales. Any
                ' other count falls back to DefaultApp. A blank second entry stops startup instead
                ' of falling back.
                If sArgs IsNot Nothing AndAlso sArgs.Length = 2 Then
                    sAppName = sArgs(1).Trim
                    If sAppName.Length = 0 Then
                        Throw New Exception("Command-line arguments provided, but unable to determine application name")
                    Else
                        bAppNameFound = True
                    End If
                End If
                If bAppNameFound = False Then
                    'App name not found in command line, check sDefaultApp variable
                    If sDefaultApp.Length > 0 Then
                        sAppName = sDefaultApp
                    Else
                        Throw New Exception("Unable to determine application name from either command-line arguments or config file.")
                    End If
                End If

                '***************************************************************
                '*******Read the instance name from the process-wide variable
                '***************************************************************
                sMsg = "Getting the instance name from the process-wide environmental variable"
                ' The instance name must already be in the process environment. If it is not,
                ' msInstance is Nothing and the paths below have no instance segment.
                msInstance = Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process)

                '***************************************************************
                '*******Set the app name into the process-wide variable
                '***************************************************************
                sMsg = "Setting the app name into the process-wide environmental variable"
                ' Initialize reads this variable, so both steps work with the same app name.
                Environment.SetEnvironmentVariable("CT_APPName", sAppName, EnvironmentVariableTarget.Process)

                moLogUtil = LogUtil.Instance()
                ' Forces verbose logging for the rest of startup.
                moLogUtil.LogLevel = LanviTra.Constants.LogLevel.Verbose


                sDataDirectory = sRootDirectory & msInstance & IO.Path.DirectorySeparatorChar & "ServerState" & IO.Path.DirectorySeparatorChar & sAppName
                ' The home path already ends with a separator, so this gives home followed by Bin.
                sFilesDirectory = sCTSIPCHome & "Bin"

                '***************************************************************
                '******* Setting up the directories for communication
                '***************************************************************
                sMsg = "Creating the " & sDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & " directory if it doesn't already exist"
                ' A failure to create the folder is ignored. File.Create below then fails as well,
                ' and that failure is also ignored, leaving no nac token.
                Try
                    If Not IO.Directory.Exists(sDataDirectory & IO.Path.DirectorySeparatorChar & "nac") Then
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                        IO.Directory.CreateDirectory(sDataDirectory & IO.Path.DirectorySeparatorChar & "nac")
                    End If
                Catch oDirCreateEx As Exception
                End Try

                '********************************************************************
                '****** Create not accepting connections file manually
                '********************************************************************
                sMsg = "Creating the not accepting connections file"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                Try
                    Dim oFileStream As IO.FileStream
                    ' The empty file is named with the process ID, for example 4120.txt. Its
                    ' presence marks this server as not accepting connections until SetServerState
                    ' moves the token to ac.
                    oFileStream = IO.File.Create(sDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
                    oFileStream.Dispose()
                Catch oCCEx As Exception

                End Try
                ' Both times are set to the same UTC instant, so idle time and operating time are
                ' both counted from startup.
                mdServerStartTime = Now.ToUniversalTime
                mdLastServerInvocation = mdServerStartTime

                '***************************************************************
                '*******Create IPC Channel
                '***************************************************************
                Dim sConfigFile As String = sFilesDirectory & IO.Path.DirectorySeparatorChar & "CTRServer" & msInstance & ".exe.config"
                Try
                    ' Passing True for ensureSecurity asks remoting to enforce security for the
                    ' channels in that file. A failure is only logged, and startup continues with
                    ' the channel built in code below.
                    Runtime.Remoting.RemotingConfiguration.Configure(sConfigFile, True)
                Catch oEx As Exception
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "Error calling RemotingConfiguration.Configure on " & sConfigFile & " (it may have already been called) " & oEx.Message)
                End Try

                ' The port name joins process ID, instance and app with +; for example, process
                ' 4120, instance Dev and app Sales give 4120+Dev+Sales. A client has to build the
                ' same name to connect.
                sServerChannelPort = System.Diagnostics.Process.GetCurrentProcess().Id & "+" & msInstance & "+" & sAppName
                sMsg = "Instantiating new IpcServerChannel " & sServerChannelPort & "; authorized group specified is " & sIPCGroup & "; server exit immediately after this point might indicate a security issue with the authorized group"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                Dim oChannelProps As New Hashtable()
                ' Adding the process ID keeps the channel name unique for each process.
                oChannelProps.Item("name") = "CTIPCSERVER" & CStr(System.Diagnostics.Process.GetCurrentProcess().Id())
                oChannelProps.Item("portName") = sServerChannelPort
                oChannelProps.Item("authorizedGroup") = sIPCGroup
                ' secure with Impersonation makes the channel authenticate callers and lets the
                ' server act with the caller's identity. includeVersions False and strictBinding
                ' False relax assembly version matching during serialization.
                oChannelProps.Item("secure") = True
                oChannelProps.Item("includeVersions") = False
                oChannelProps.Item("strictBinding") = False
                oChannelProps.Item("tokenImpersonationLevel") = Security.Principal.TokenImpersonationLevel.Impersonation

                moChannel = New Channels.Ipc.IpcServerChannel(oChannelProps, Nothing)
                sMsg = "Registering IpcServerChannel"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                ' Mono's IPC channel (a Unix socket) cannot enforce security and refuses True.
                Channels.ChannelServices.RegisterChannel(moChannel, False)


                '***************************************************************
                '*******Instantiate the worker class and register it for remoting
                '***************************************************************
                System.Environment.SetEnvironmentVariable("CT_InitWorker", "1", EnvironmentVariableTarget.Process)

                sMsg = "Instantiating remoting object to be hosted by this server"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                ' The object is used only for GetType. With WellKnownObjectMode.Singleton, the
                ' remoting runtime creates and serves its own single instance of the type under
                ' the CTREMOTEOBJLOC URI.
                Dim oWorker As New HostWorker()

                sMsg = "Registering remoting object"
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, sMsg)
                Runtime.Remoting.RemotingConfiguration.RegisterWellKnownServiceType(oWorker.GetType(), "CTREMOTEOBJLOC", Runtime.Remoting.WellKnownObjectMode.Singleton)

                System.Console.Title = "CT Channel " & sServerChannelPort
                System.Console.WriteLine(System.Diagnostics.Process.GetCurrentProcess.ProcessName & ", process id " & iProcessID & ", Channel name = " & sServerChannelPort & ", Press any key to initiate shutdown")
                ' Blocks this thread until a line is read from standard input. Remoting calls are
                ' served on other threads in the meantime.
                System.Console.ReadLine()

                Try
                    ' The maintenance loop checks this flag on its next pulse and then recycles
                    ' and ends the process. In a process that runs no maintenance thread,
                    ' OnProcessStart simply returns after setting it.
                    System.Environment.SetEnvironmentVariable("CT_ShutDownWorker", "1", EnvironmentVariableTarget.Process)
                Catch oEx As Exception

                End Try


            Catch oEx As Exception

                ' The logger is created here if startup failed before it was obtained above.
                If moLogUtil Is Nothing Then
                    moLogUtil = LogUtil.Instance()
                    moLogUtil.LogLevel = LanviTra.Constants.LogLevel.Verbose
                End If
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, sMsg & "; " & oEx.Message)
            End Try

        End If 'Check if already invoked

    End Sub 'OnProcessStart

    ''' <summary>
    ''' Sets the field first, then moves this process's &lt;pid&gt;.txt token among the ac, nac and
    ''' dtr folders. AcceptingConnections creates ac and deletes nac; NotAcceptingConnections
    ''' creates nac and deletes ac; DuetoRecycle creates dtr and deletes both ac and nac. Each file
    ''' step has its own handler, so one failure does not stop the others.
    ''' </summary>
    Friend Sub SetServerState(ByVal iState As LanviTra.Constants.ServerState)
        Dim sMsg As String = String.Empty
        Dim sFile As String
        Dim oFileStream As IO.FileStream

        Try


            miServerState = iState
            sFile = String.Empty
            Dim sDir As String = String.Empty

            Select Case iState
                Case LanviTra.Constants.ServerState.AcceptingConnections
                    'First we need to create the "ac" directory if it doesn't exist
                    sDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "ac"

                    sMsg = "Creating the " & sDir & " directory if it doesn't already exist"
                    Try
                        ' The folder is created on demand, so the first switch of state works even
                        ' when only nac existed.
                        If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
                    Catch oDirCreateEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDirCreateEx.Message)
                    End Try

                    '********************************************************************
                    '****** Create accepting connections file manually
                    '********************************************************************
                    sMsg = "Creating the accepting connections file"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "ac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        ' The existence check means a repeated call with the same state leaves the
                        ' file alone instead of recreating it.
                        If Not IO.File.Exists(sFile) Then
                            oFileStream = IO.File.Create(sFile)
                            oFileStream.Dispose()
                        End If
                    Catch oCreateFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oCreateFileEx.Message)
                    End Try

                    '********************************************************************
                    '****** Delete not accepting connections file, if it exists
                    '********************************************************************
                    sMsg = "Deleting the not accepting connections file, if it exists"
                    Try
                        ' Removing the nac token completes the move, so only the ac token names
                        ' this process.
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If IO.File.Exists(sFile) Then
                            IO.File.Delete(sFile)
                        End If
                    Catch oDeleteFUileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDeleteFUileEx.Message)
                    End Try

                Case LanviTra.Constants.ServerState.NotAcceptingConnections
                    'First we need to create the "nac" directory if it doesn't exist
                    sDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "nac"
                    sMsg = "Creating the " & sDir & " directory if it doesn't already exist"
                    Try
                        If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
                    Catch oDirCreateEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDirCreateEx.Message)
                    End Try

                    '********************************************************************
                    '****** Create not accepting connections file manually
                    '********************************************************************
                    sMsg = "Creating the not accepting connections file"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If Not IO.File.Exists(sFile) Then
                            oFileStream = IO.File.Create(sFile)
                            oFileStream.Dispose()
                        End If
                    Catch oCreateFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oCreateFileEx.Message)
                    End Try

                    '********************************************************************
                    '****** Delete accepting connections file, if it exists
                    '********************************************************************
                    sMsg = "Deleting the accepting connections file, if it exists"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "ac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If IO.File.Exists(sFile) Then
                            IO.File.Delete(sFile)
                        End If
                    Catch oDeleteFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDeleteFileEx.Message)
                    End Try

                ' A recycling server keeps only a dtr token. ServerStateMaintenance ends the
                ' process once no sessions remain.
                Case LanviTra.Constants.ServerState.DuetoRecycle
                    'First we need to create the "dtr" directory if it doesn't exist
                    sDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "dtr"
                    sMsg = "Creating the " & sDir & " directory if it doesn't already exist"
                    Try
                        If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
                    Catch oDirCreateEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDirCreateEx.Message)
                    End Try

                    '********************************************************************
                    '****** Create due to recycle file manually
                    '********************************************************************
                    sMsg = "Creating the due to recycle file"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "dtr" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If Not IO.File.Exists(sFile) Then
                            oFileStream = IO.File.Create(sFile)
                            oFileStream.Dispose()
                        End If
                    Catch oCreateFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oCreateFileEx.Message)
                    End Try

                    '********************************************************************
                    '****** Delete accepting connections file, if it exists
                    '********************************************************************
                    sMsg = "Deleting the accepting connections file, if it exists"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "ac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If IO.File.Exists(sFile) Then
                            IO.File.Delete(sFile)
                        End If
                    Catch oDeleteFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDeleteFileEx.Message)
                    End Try
                    '********************************************************************
                    '****** Delete not accepting connections file, if it exists
                    '********************************************************************
                    sMsg = "Deleting the not accepting connections file"
                    Try
                        sFile = msDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt"
                        If IO.File.Exists(sFile) Then
                            IO.File.Delete(sFile)
                        End If
                    Catch oDeleteFileEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oDeleteFileEx.Message)
                    End Try
                ' Any other state value updates only the field, and no token file changes.
                Case Else
                    Return
            End Select

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "SetServerState: " & sMsg & "; " & oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loops every five seconds. Each pass creates the cleanup folder once; ends the process if the
    ''' server is recycling and has no sessions; marks it for recycle on call count, idle time or
    ''' run time; expires idle sessions; takes part in shared cleanup; and finally checks the
    ''' shutdown flag. Each pass is wrapped so that an error is logged and the loop goes on after
    ''' the sleep.
    ''' </summary>
    Private Sub ServerStateMaintenance()
        Dim bStartMaintenance As Boolean
        Dim dLastFileCreated, dMyStart As Date
        Dim iCallsSinceLastRelease, iLastPulse, iServerOperatingTime As Integer
        Dim sMsg As String = String.Empty
        ' Timing is in pulses of 5 s: a cleanup interval of 3 pulses is 15 s, and the
        ' token-takeover threshold of 12 pulses is 60 s.
        Dim iPulseInterval As Integer = 5
        Dim iCleanupInterval As Integer = 3
        Dim iFileCleanupTokenSecondsThreshold As Integer = 12
        Dim oFileStream As IO.FileStream

        Dim dCleanupFileTime As DateTime
        Dim sCleanupFileProcessID As String = String.Empty
        Dim sTargetDir As String = String.Empty
        Dim sTempFileName As String = String.Empty


        sMsg = "Checking to see if the server is in a state such that the thread should keep running"

        'The only time we should stop this thread is when we are shutting down the server
        Do While sTempFileName <> "1"


            Try

                ' The folder is created only once. If creating it fails, bStartMaintenance stays
                ' False and the next pass tries again.
                If Not bStartMaintenance Then
                    Try
                        '***********************************************************************
                        '*******Initializing directories under ServerState
                        '***********************************************************************
                        sMsg = "Checking if the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory already exists"

                        If Not IO.Directory.Exists(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup") Then
                            sMsg = "Attempting to create the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory"
                            IO.Directory.CreateDirectory(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup")
                        End If

                        bStartMaintenance = True

                    Catch oExCDI As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: " & sMsg & "; " & oExCDI.Message)
                    End Try
                End If

                '************************************************************************************
                'Check to see if there are any sessions attached - terminate server if not
                '************************************************************************************
                If Me.miServerState = LanviTra.Constants.ServerState.DuetoRecycle Then
                    sMsg = "Checking if there are any connected sessions, otherwise terminating the server"
                    If moSessionHT.Count = 0 Then
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Server is due to recycle and there are no connected sessions, so terminating")
                        OnProcessEnd()
                    End If
                End If

                '************************************************************************************
                'Check the number of calls to see if server is due to recycle
                '************************************************************************************
                If Me.miServerState <> LanviTra.Constants.ServerState.DuetoRecycle Then
                    sMsg = "Checking the server call count to see if the server should be due to recycle"
                    Dim iCallCount As Integer = 0
                    ' The counter table may be Nothing before Initialize, and the stored value is
                    ' a boxed Integer, so both are checked before it is read.
                    If Me.moSessionCumCounts IsNot Nothing AndAlso Me.moSessionCumCounts.Item(SERVERCALLCUMCOUNT) IsNot Nothing Then
                        iCallCount = Me.moSessionCumCounts.Item(SERVERCALLCUMCOUNT)
                    End If
                    ' With the default limit of 300, a count of 300 triggers recycling and 299
                    ' does not. A limit of 0 turns the check off.
                    If iCallCount > 0 AndAlso iCallCount >= Me.miServerMaxCalls And Me.miServerMaxCalls > 0 Then
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Call count is " & iCallCount & ", which exceeds threshold of " & Me.miServerMaxCalls & " so setting server status to due to recycle")
                        SetServerState(LanviTra.Constants.ServerState.DuetoRecycle)
                    End If
                End If

                '************************************************************************************
                'Check the idle time for the server to see if it is due to recycle
                '************************************************************************************
                If Me.miServerState <> LanviTra.Constants.ServerState.DuetoRecycle Then
                    sMsg = "Checking the server idle time to see if the server should be due to recycle"
                    Dim iIdleTime As Integer
                    ' Date.MinValue means the time has not been recorded yet, so the check is
                    ' skipped.
                    If Me.mdLastServerInvocation > Date.MinValue Then
                        ' Both times are in UTC. With the default of 1800, an idle time of 1801 s
                        ' triggers recycling and exactly 1800 s does not, because the test is
                        ' strictly greater than.
                        iIdleTime = DateDiff(DateInterval.Second, mdLastServerInvocation, Now.ToUniversalTime)
                        If iIdleTime > Me.miServerIdleTimeout And Me.miServerIdleTimeout > 0 Then
                            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Server idle for " & iIdleTime & " seconds, which exceeds threshold of " & Me.miServerIdleTimeout & " seconds so setting server status to due to recycle")
                            SetServerState(LanviTra.Constants.ServerState.DuetoRecycle)
                        End If
                    End If
                End If

                '************************************************************************************
                'Check the operating time for the server to see if it is due to recycle
                '************************************************************************************
                If Me.miServerState <> LanviTra.Constants.ServerState.DuetoRecycle Then
                    sMsg = "Checking the server operating time to see if the server should be due to recycle"
                    Dim iOperatingTime As Integer
                    If Me.mdServerStartTime > Date.MinValue Then
                        ' With the default of 5400, a process that has run for 5401 s is marked
                        ' for recycle.
                        iOperatingTime = DateDiff(DateInterval.Second, mdServerStartTime, Now.ToUniversalTime)
                        If iOperatingTime > Me.miServerMaxOperatingTime And Me.miServerMaxOperatingTime > 0 Then
                            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Server has been running for " & iOperatingTime & " seconds, which exceeds threshold of " & Me.miServerMaxOperatingTime & " seconds so setting server status to due to recycle")
                            SetServerState(LanviTra.Constants.ServerState.DuetoRecycle)
                        End If
                    End If
                End If

                '************************************************************************************
                'Perform maintenance on the session collection, removing idle sessions
                '************************************************************************************
                sMsg = "Removing any idle sessions from the server's session collection"
                ' Idle sessions are expired on every pass, even when the server is already
                ' recycling, which lets a recycling server empty out and end.
                Me.RemoveIdleSessions()

                '***********************************************************************************
                '*******Clean up cleanup temp token files
                '***********************************************************************************

                sMsg = "Listing and parsing the files in the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory to determine the newest token file"
                ' Returns the time in the newest valid cleanup token and sets
                ' sCleanupFileProcessID to the process that wrote it.
                dCleanupFileTime = Me.GetNewestCleanupFileTime(sCleanupFileProcessID)

                ' Cleanup duty is shared through these tokens. If the newest one is older than 60
                ' s, this process claims the duty by writing its own token. If it is older than 15
                ' s and written by this process, this process cleans. For example, if A's token is
                ' 20 s old, A cleans and B waits. If A stops, B claims after 60 s, then cleans
                ' once its own token is more than 15 s old.
                If DateDiff(DateInterval.Second, dCleanupFileTime, Now.ToUniversalTime) > (iFileCleanupTokenSecondsThreshold * iPulseInterval) Then
                    Try
                        sMsg = "Attempting to create a new file in the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory"
                        dMyStart = Now.ToUniversalTime
                        ' The token name is the time text, an underscore and the process ID.
                        ' GetNewestCleanupFileTime accepts only names whose time part is 14
                        ' characters long.
                        oFileStream = IO.File.Create(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup" & IO.Path.DirectorySeparatorChar & LanviTra.Common.DateTime1ToString(dMyStart) & "_" & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
                        oFileStream.Dispose()

                    Catch oExfile As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: " & sMsg & "; " & oExfile.Message)
                    End Try
                ElseIf DateDiff(DateInterval.Second, dCleanupFileTime, Now.ToUniversalTime) > (iCleanupInterval * iPulseInterval) And sCleanupFileProcessID = CStr(System.Diagnostics.Process.GetCurrentProcess().Id) Then
                    Try
                        sMsg = "Attempting to create a new file in the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory"
                        dMyStart = Now.ToUniversalTime
                        ' A fresh token is written before the cleanup pass, which renews this
                        ' process's claim so others do not take over while it is working.
                        oFileStream = IO.File.Create(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup" & IO.Path.DirectorySeparatorChar & LanviTra.Common.DateTime1ToString(dMyStart) & "_" & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
                        oFileStream.Dispose()

                        mbFileMonitorThreadWorking = True

                        Dim sErrors As String = String.Empty

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "ac"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        ' The ac, nac and dtr folders lose every token whose process ID is not a
                        ' running process with this process's name. Return values are not checked,
                        ' and sErrors is overwritten by each call.
                        PerformFileCleanup(sTargetDir, sErrors)

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "nac"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        PerformFileCleanup(sTargetDir, sErrors)

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "dtr"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        PerformFileCleanup(sTargetDir, sErrors)

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        ' Cleanup tokens are pruned by the process ID after the underscore, so
                        ' claims left by ended processes disappear.
                        PerformCleanupTokenFileCleanup(sTargetDir, sErrors)

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "sessionq"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        PerformSessionQFileCleanup(sTargetDir, sErrors)

                        sTargetDir = msDataDirectory & IO.Path.DirectorySeparatorChar & "Log"
                        sMsg = "Attempting to clean up " & sTargetDir & " directory"
                        ' Log subfolders older than the configured retention are removed.
                        PerformLogDirectoryCleanup(sTargetDir, sErrors)

                        mbFileMonitorThreadWorking = False

                        sMsg = "Attempting to create a new file in the " & msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup directory"

                        dMyStart = Now.ToUniversalTime
                        ' Another token is written after the pass, so the 15 s wait before the
                        ' next cleanup counts from the end of this one.
                        oFileStream = IO.File.Create(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup" & IO.Path.DirectorySeparatorChar & LanviTra.Common.DateTime1ToString(dMyStart) & "_" & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
                        oFileStream.Dispose()
                    Catch oFilecleanupEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: " & sMsg & "; " & oFilecleanupEx.Message)
                    End Try

                End If

                '***********************************************************************************
                '*******Now check the environmental flag for the ability to end processing and quit
                '***********************************************************************************

                sMsg = "Reading flag to begin shut-down from process-wide environmental variable"
                ' Any value of the variable starts shutdown: the state becomes DuetoRecycle and
                ' OnProcessEnd runs. OnProcessEnd ends the process, so the loop does not come back
                ' here.
                If System.Environment.GetEnvironmentVariable("CT_ShutDownWorker", EnvironmentVariableTarget.Process) IsNot Nothing Then

                    sTempFileName = System.Environment.GetEnvironmentVariable("CT_ShutDownWorker", EnvironmentVariableTarget.Process)

                    SetServerState(LanviTra.Constants.ServerState.DuetoRecycle)
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Terminating server")

                    OnProcessEnd()
                End If

            Catch oExLoop As Exception

                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: " & sMsg & "; " & oExLoop.Message)
            End Try
            ' The sleep runs after every pass, including passes that ended in an error.
            System.Threading.Thread.Sleep(iPulseInterval * 1000)

        Loop     'Master server loop

        ' Reached only if the loop condition ends the loop. OnProcessEnd is then called to release
        ' sessions and ends the process.
        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "ServerStateMaintenance: Terminating server")
        Me.OnProcessEnd()

    End Sub  'FileMonitor thread

    ''' <summary>
    ''' Works in three phases. It first collects candidates without the lock, then re-checks each
    ''' one under the lock, because a session may have been used in the meantime, and marks it
    ''' Expiring. Finally it removes them after the lock is released, so the lock is not held while
    ''' session exit routines run.
    ''' </summary>
    Private Sub RemoveIdleSessions()
        Dim sMsg As String = String.Empty
        Dim dCurDate As Date
        Dim iTimeDiff As Integer
        Dim oSession As SessionContext
        Dim aSessionsToExpire As ArrayList
        Dim aSessionsToRemove As ArrayList

        Try

            sMsg = "Checking the session collection for idle sessions"

            aSessionsToExpire = New ArrayList()
            aSessionsToRemove = New ArrayList()

            dCurDate = Now.ToUniversalTime
            ' The values are enumerated without the lock. If another thread changes the table
            ' during the loop, the enumerator throws, the error is logged, and idle sessions are
            ' handled on a later pass.
            For Each oSession In moSessionHT.Values
                ' With the default of 1200, a session last used 1201 s ago becomes a candidate. A
                ' timeout of 0 or less produces no candidates.
                If DateDiff(DateInterval.Second, oSession.LastInvocation, dCurDate) > Me.miSessionIdleTimeout And Me.miSessionIdleTimeout > 0 Then aSessionsToExpire.Add(oSession.SessionID)
            Next

            If aSessionsToExpire.Count > 0 Then

                sMsg = "Removing idle sessions from the session collection"
                dCurDate = Now.ToUniversalTime
                SyncLock moSessionHT
                    For Each sTempSessionID As String In aSessionsToExpire
                        ' A session removed since the scan returns Nothing here and is skipped.
                        If moSessionHT.Item(sTempSessionID) IsNot Nothing Then
                            oSession = CType(moSessionHT.Item(sTempSessionID), SessionContext)
                            iTimeDiff = DateDiff(DateInterval.Second, oSession.LastInvocation, dCurDate)
                            ' The idle time is measured again against a fresh clock, so a session
                            ' that was used after the scan is kept.
                            If iTimeDiff > Me.miSessionIdleTimeout Then
                                aSessionsToRemove.Add(sTempSessionID)
                                oSession.Expiring = True
                                moSessionHT.Item(sTempSessionID) = oSession

                                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "Session " & sTempSessionID & " has been idle for " & iTimeDiff & " which exceeds the threshold of " & Me.miSessionIdleTimeout & " seconds, so removing it")
                            End If
                        End If
                    Next
                End SyncLock

                ' Each removal runs the session exit routine and frees pooled objects through
                ' RemoveSession.
                For Each sTempSessionID As String In aSessionsToRemove
                    Me.RemoveSession(sTempSessionID)
                Next

            End If

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "RemoveIdleSessions: " & sMsg & "; " & oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Asks the server context to free every pooled object held by the session and collects the
    ''' messages for those that fail. It returns False if any of them fails, or if the server
    ''' context is not available.
    ''' </summary>
    Private Function FreePooledObjsFromExitingSession(ByVal sSessionID As String, ByRef sErrors As String) As Boolean
        Try
            Dim sMsg As String = String.Empty
            Dim sName As String = String.Empty
            Dim bRes As Boolean = True
            sErrors = String.Empty
            For Each sName In moServerContext.PooledObjects.Keys
                If Not moServerContext.FreePooledObject(sName, sSessionID, sMsg) Then
                    sErrors &= sMsg & "; "
                    bRes = False
                End If
            Next
            Return bRes
        Catch oEx As Exception
            sErrors = oEx.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the session exit routine while the session is still in the table, because
    ''' BasicRoutineCallSession1 needs it there. It then removes the session under the lock, may
    ''' reopen the server, and frees the session's pooled objects. A Nothing ID is ignored, and an
    ''' unknown ID only logs a warning.
    ''' </summary>
    Friend Sub RemoveSession(ByVal sSessionID As String)
        Dim sMsg As String = String.Empty
        Dim bRes As Boolean

        Try


            Dim bSessionRemovedFromServerSessions As Boolean
            Dim sTempErrMsg As String = String.Empty

            If sSessionID IsNot Nothing Then

                '**************************************************************
                '*******If an exit routine has been specified then call that first
                '**************************************************************
                If msSessionExitRoutine.Length > 0 AndAlso moSessionHT.ContainsKey(sSessionID) Then
                    sMsg = "Calling session exit routine"
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: preparing to call on-session-exit routine " & msSessionExitRoutine)

                    bRes = BasicRoutineCallSession1(sSessionID, msSessionExitRoutine)

                    If bRes = True Then
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: on-session-exit routine " & msSessionExitRoutine & " completed successfully")
                    Else
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: on-session-exit routine " & msSessionExitRoutine & " returned false")
                    End If

                End If

                '************************************************************************************
                '*******Remove from session collection
                '************************************************************************************
                sMsg = "Removing the session from the server's collection"
                SyncLock moSessionHT 'Whenever performing an operation on the session collection
                    If moSessionHT.ContainsKey(sSessionID) Then
                        moSessionHT.Remove(sSessionID)
                        bSessionRemovedFromServerSessions = True
                    Else
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Warnings, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: Received request to remove Session " & sSessionID & ", but session not present in server collection")
                    End If
                End SyncLock
                If bSessionRemovedFromServerSessions Then
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: Session " & sSessionID & " removed from server collection")
                    sMsg = "Checking if the removal of this session should change the server status"
                    ' The server reopens only when it is in NotAcceptingConnections and below the
                    ' limit. For example, with a limit of 10 and the count falling from 10 to 9,
                    ' it switches back to AcceptingConnections. A recycling server is never
                    ' reopened.
                    If moSessionHT.Count < Me.miMaxClients And Not Me.miServerState = LanviTra.Constants.ServerState.DuetoRecycle AndAlso Me.miServerState = LanviTra.Constants.ServerState.NotAcceptingConnections Then SetServerState(LanviTra.Constants.ServerState.AcceptingConnections)

                    '*************************************************
                    '*******Free pooled objects so that they can be used by other sessions
                    '*************************************************
                    sTempErrMsg = String.Empty
                    ' Pooled objects are freed only when this call actually removed the session.
                    If Not FreePooledObjsFromExitingSession(sSessionID, sTempErrMsg) Then
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: Error freeing pooled objects for session " & sSessionID & "; " & sTempErrMsg)
                    End If
                End If

            End If

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSession: " & sMsg & "; " & oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks that the session exists and stamps its last use under the lock, builds new accessors,
    ''' loads the routine, requires the BasicSessionOp1 category, creates an object and calls
    ''' RunRoutine. The Finally block stamps the last use again after the routine, so idle time
    ''' counts from the end of the call. A missing session returns False and is logged.
    ''' </summary>
    Friend Function BasicRoutineCallSession1(ByVal sSessionID As String, ByVal sRoutine As String) As Boolean
        Dim bRes, bTemp As Boolean
        Dim sErrors As String = String.Empty
        Dim sTemp As String = String.Empty
        Dim oInterfaceClassValue As RoutineInterfaceStruct
        Dim dInvocationTime As Date
        Dim bSessionFound As Boolean
        Dim oSessionContext As SessionContext
        Dim oObj As IBasicSessionOp1

        Try


            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Beginning procedure of evaluating and executing routine " & sRoutine)

            'Make sure the strings aren't nothing
            sErrors = "Making sure the method parameters are not null"
            If sSessionID Is Nothing Then sSessionID = String.Empty
            If sRoutine Is Nothing Then sRoutine = String.Empty

            'Make sure the session exists - and if so update the last access time
            sErrors = "Validating the specified session"
            dInvocationTime = Now.ToUniversalTime
            ' The lookup and the time stamp happen under one lock, so the idle scan cannot expire
            ' the session between them.
            SyncLock moSessionHT
                If moSessionHT.ContainsKey(sSessionID) Then
                    bSessionFound = True
                    oSessionContext = CType(moSessionHT.Item(sSessionID), SessionContext)
                    oSessionContext.LastInvocation = dInvocationTime
                    moSessionHT.Item(sSessionID) = oSessionContext
                End If
            End SyncLock

            If bSessionFound Then

                sErrors = "Instantiating session context accessor for session " & sSessionID
                ' New accessors are created for each call. The server accessor here is a new one,
                ' not the shared field that server routines receive.
                Dim oSCA As New SessionContextAccessor(sSessionID)

                sErrors = "Instantiating server context accessor"
                Dim oSessCA As New ServerContextAccessor()

                sErrors = "Looking up the definition of the specified routine"
                'Make sure the type has been loaded into memory
                If Me.LoadInterfaceType(sRoutine, Nothing, sTemp) = False Then
                    Throw New Exception("Unable to load assembly/class/interface for specified routine")
                End If
                oInterfaceClassValue = RoutineInterfaceClasses.Item(sRoutine.ToUpper)

                If oInterfaceClassValue.InterfaceCategory = InterfaceCategory.BasicSessionOp1 Then

                    sErrors = "Creating instance of " & oInterfaceClassValue.ClassName & " class"
                    oObj = oInterfaceClassValue.ClassType.InvokeMember(Nothing, Reflection.BindingFlags.CreateInstance, Nothing, Nothing, New Object() {})
                    If oObj Is Nothing Then Throw New Exception("Unable to create instance of class")

                    sErrors = "Invoking the interface method of the " & oInterfaceClassValue.ClassName & " class"
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Executing routine " & sRoutine)
                    Try
                        ' oSessCA holds the server context accessor and oSCA the session one. The
                        ' interface receives them in that order.
                        bTemp = oObj.RunRoutine(oSessCA, oSCA)
                    Catch oMemberEx As Exception
                        moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Exception thrown in routine " & sRoutine & "; " & oMemberEx.Message)
                    End Try
                Else
                    Throw New Exception("No appropriate interface found for routine")
                End If

                ' A routine that threw leaves bTemp False, so the call reports False.
                bRes = bTemp 'Retun the value to the proper variable
            Else
                bRes = False
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Session " & sSessionID & " was not found in the server's session cache.  The session may have timed out.")
            End If


        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Session " & sSessionID & ", Routine " & sRoutine & "; " & sErrors & "; " & oEx.Message)
        Finally
            Try

                ' The block runs only when the session was found. Assigning through Item adds the
                ' entry again if another thread removed the session while the routine ran.
                If Not oSessionContext Is Nothing Then
                    sErrors = "Applying any changes to the session context back to the session context collection"

                    dInvocationTime = Now.ToUniversalTime
                    oSessionContext.LastInvocation = dInvocationTime
                    SyncLock moSessionHT
                        moSessionHT.Item(sSessionID) = oSessionContext
                    End SyncLock
                End If

            Catch oEx As Exception
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.SessionMgmt, "BasicRoutineCallSession1: Session " & sSessionID & ", Routine " & sRoutine & "; " & sErrors & "; " & oEx.Message)
            End Try
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Token files in this folder are created as &lt;pid&gt;.txt. A file whose parsed name is not
    ''' the ID of a running process with this process's name is deleted, so tokens of ended servers
    ''' disappear. This process's own ID is in the list, so its token is kept. It returns False only
    ''' when listing the folder or the processes fails.
    ''' </summary>
    Private Function PerformFileCleanup(ByVal sDirectory As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean
        Dim sMsg As String = String.Empty
        sErrors = String.Empty

        Dim oProc As System.Diagnostics.Process

        Try
            Dim aProcessIDs As New ArrayList
            Dim sFileName As String
            Dim aProcs() As System.Diagnostics.Process
            Dim aFileNames() As String
            Dim sTempFile As String

            sMsg = "Performing token file maintenance in " & sDirectory & " directory"
            If IO.Directory.Exists(sDirectory) Then
                aFileNames = IO.Directory.GetFiles(sDirectory)

                aProcs = Common.GetProcessesByName(Me.msProcessName)
                For Each oProc In aProcs
                    aProcessIDs.Add(CStr(oProc.Id))
                Next

                'Now go through each file and if it has a process ID that is no longer running then delete that file
                For Each sFileName In aFileNames
                    sTempFile = LanviTra.Common.ParseTokenFileName(sFileName)
                    If Not aProcessIDs.Contains(sTempFile) Then
                        Try
                            ' A failed delete is ignored. The file is tried again on the next
                            ' cleanup pass.
                            IO.File.Delete(sFileName)
                        Catch oEx As Exception
                        End Try
                    End If
                Next

            End If
            bRes = True
        Catch oEx As Exception
            sErrors = sMsg & "; " & oEx.Message
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "PerformFileCleanup: " & sMsg & "; " & oEx.Message)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Cleanup token names split on the underscore into a time part and a process ID. A name that
    ''' does not split into exactly two parts is left alone, and a token is deleted when its process
    ''' ID is not a running process with this process's name.
    ''' </summary>
    Private Function PerformCleanupTokenFileCleanup(ByVal sDirectory As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean
        Dim sMsg As String = String.Empty
        sErrors = String.Empty

        Dim oProc As System.Diagnostics.Process

        Try
            Dim aProcessIDs As New ArrayList
            Dim sFileName As String
            Dim aProcs() As System.Diagnostics.Process
            Dim aFileNames(), aTemp() As String

            sMsg = "Performing token file maintenance in " & sDirectory & " directory"
            If IO.Directory.Exists(sDirectory) Then
                aFileNames = IO.Directory.GetFiles(sDirectory)

                aProcs = Common.GetProcessesByName(Me.msProcessName)
                For Each oProc In aProcs
                    aProcessIDs.Add(CStr(oProc.Id))
                Next

                'Now go through each file and if it has a process ID that is no longer running then delete that file
                Dim sTempFile As String
                For Each sFileName In aFileNames
                    sTempFile = LanviTra.Common.ParseTokenFileName(sFileName)
                    aTemp = sTempFile.Split("_")
                    If aTemp.Length = 2 Then
                        If Not aProcessIDs.Contains(aTemp(1)) Then
                            Try
                                IO.File.Delete(sFileName)
                            Catch oEx As Exception
                            End Try
                        End If
                    End If
                Next

            End If

            bRes = True

        Catch oEx As Exception
            sErrors = sMsg & "; " & oEx.Message
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "PerformCleanupTokenFileCleanup: " & sMsg & "; " & oEx.Message)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Queue file names split on the underscore, with the time first. A file older than twice the
    ''' session-obtain timeout is deleted; with the default of 60, that means older than 120 s. A
    ''' name that cannot be parsed is skipped quietly.
    ''' </summary>
    Private Function PerformSessionQFileCleanup(ByVal sDirectory As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean
        Dim sMsg As String = String.Empty
        sErrors = String.Empty

        Dim oProc As System.Diagnostics.Process

        Try
            Dim aProcessIDs As New ArrayList
            Dim sFileName As String
            Dim aTemp(), aFileNames() As String

            sMsg = "Performing session queue file maintenance in " & sDirectory & " directory"
            If IO.Directory.Exists(sDirectory) Then
                Dim sTempFile As String
                aFileNames = IO.Directory.GetFiles(sDirectory)
                Dim dCheck As Date = Now.ToUniversalTime

                For Each sFileName In aFileNames
                    sTempFile = LanviTra.Common.ParseTokenFileName(sFileName)
                    aTemp = sTempFile.Split("_")
                    If aTemp.Length = 2 Then
                        Try
                            If DateDiff(DateInterval.Second, LanviTra.Common.String1ToDateTime(aTemp(0)), dCheck) > (2 * Me.miObtainSessionTimeout) Then IO.File.Delete(sFileName)
                        Catch oEx As Exception
                        End Try
                    End If
                Next
            End If

            bRes = True

        Catch oEx As Exception
            sErrors = sMsg & "; " & oEx.Message
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "PerformSessionQFileCleanup: " & sMsg & "; " & oEx.Message)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Applies the server's retention setting to its own Log folder, passes a list it does not use
    ''' afterwards, and logs any failure.
    ''' </summary>
    Private Function PerformLogDirectoryCleanup(ByVal sDirectory As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean = RemoveOldLogDirectories(sDirectory, Me.miServerLogRetentionDays, New List(Of String), sErrors)
        If Not bRes Then moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "PerformLogDirectoryCleanup: " & sErrors)
        Return bRes
    End Function

    ''' <summary>
    ''' Deletes each subfolder of the Log folder whose name sorts before a cutoff day, which is the
    ''' current UTC day minus the retention days. The comparison is on names, so any subfolder whose
    ''' name sorts before the cutoff is removed, whether or not it is a date. The servers run it on
    ''' their own Log folder; the console's Log File Cleanup runs it on every app's. Each folder
    ''' removed is added to oRemoved.
    ''' </summary>
    Public Shared Function RemoveOldLogDirectories(ByVal sDirectory As String, ByVal iRetentionDays As Integer, ByVal oRemoved As List(Of String), ByRef sErrors As String) As Boolean
        ' Returns False with sErrors set when the cutoff or the folder listing fails, for example
        ' when the Log folder does not exist. Failures on a single subfolder are ignored.
        Dim bRes As Boolean
        Dim sMsg As String = String.Empty
        sErrors = String.Empty

        Dim oProc As System.Diagnostics.Process

        Try
            Dim dCheck As Date
            Dim sDirToCheck, sTempDir, sFileName, aTempDirs(), aFiles() As String

            sMsg = "Performing date addition in accordance with log retention setting"
            dCheck = Now.ToUniversalTime
            ' A retention of 0 sets the cutoff to today. A negative value moves it into the
            ' future, so today's folder is removed too.
            dCheck = DateAdd(DateInterval.Day, -1 * iRetentionDays, dCheck)

            sMsg = "Constructing directory name from current date"
            ' Builds the cutoff name as the year followed by a zero-padded month and day; month 3
            ' and day 7 give 03 and 07, so names of this form compare correctly as strings.
            sDirToCheck = dCheck.Year
            If dCheck.Month < 10 Then sDirToCheck &= "0"
            sDirToCheck &= dCheck.Month
            If dCheck.Day < 10 Then sDirToCheck &= "0"
            sDirToCheck &= dCheck.Day

            sMsg = "Cleaning up sub-directories under " & sDirectory & " directory"
            aTempDirs = IO.Directory.GetDirectories(sDirectory)
            For Each sTempDir In aTempDirs
                ' The test is strictly less than. With a retention of 10, a folder from exactly 10
                ' days ago equals the cutoff and is kept, while one from 11 days ago is removed.
                If String.Compare(LanviTra.Common.ParseCurrentDirectoryFromPath(sTempDir), sDirToCheck) < 0 Then
                    Try
                        ' Files are deleted first, and then the folder is deleted recursively.
                        ' Each step has its own handler, and only a folder that was actually
                        ' deleted is added to oRemoved. A Nothing oRemoved makes that Add throw
                        ' inside the handler, after the folder is already gone.
                        aFiles = IO.Directory.GetFiles(sTempDir)
                        For Each sFileName In aFiles
                            IO.File.Delete(sFileName)
                        Next
                    Catch oEx As Exception
                    End Try
                    Try
                        IO.Directory.Delete(sTempDir, True)
                        oRemoved.Add(sTempDir)
                    Catch oDIREx As Exception
                    End Try
                End If
            Next

            bRes = True

        Catch oEx As Exception
            sErrors = sMsg & "; " & oEx.Message
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Deletes the cleanup tokens whose process ID is this process, so the newest remaining token
    ''' no longer names it.
    ''' </summary>
    Private Function RemoveSelfFromCleanupQueue(ByVal sDirectory As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean
        Dim sMsg As String = String.Empty
        sErrors = String.Empty

        Try
            Dim aProcessIDs As New ArrayList
            Dim sFileName, aTemp(), aFileNames() As String

            sMsg = "Performing token file maintenance in " & sDirectory & " directory"
            If IO.Directory.Exists(sDirectory) Then
                Dim sTempFile As String
                aFileNames = IO.Directory.GetFiles(sDirectory)

                For Each sFileName In aFileNames
                    sTempFile = LanviTra.Common.ParseTokenFileName(sFileName)
                    aTemp = sTempFile.Split("_")
                    If aTemp.Length = 2 AndAlso aTemp(1) = CStr(System.Diagnostics.Process.GetCurrentProcess().Id) Then
                        Try
                            IO.File.Delete(sFileName)
                        Catch oEx As Exception
                        End Try
                    End If
                Next
            End If

        Catch oEx As Exception
            sErrors = sMsg & "; " & oEx.Message
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "RemoveSelfFromCleanupQueue: " & sMsg & "; " & oEx.Message)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Returns the current time when the folder is missing or an error occurs, so neither cleanup
    ''' branch acts on this pass. When no valid token exists, it returns one day ago, so the next
    ''' check sees an age over 60 s and claims the duty.
    ''' </summary>
    Private Function GetNewestCleanupFileTime(ByRef sProcessID As String) As DateTime
        Dim dRes As Date = Now.ToUniversalTime
        Dim sMsg As String = String.Empty

        sProcessID = String.Empty

        Dim sFileName As String = String.Empty
        Dim sCleanupDirectory As String
        Dim aResults As ArrayList
        Dim sTempFile As String
        Dim aFileNames(), aTemp(), aFiles() As String

        Try
            sCleanupDirectory = msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup"
            sMsg = "Checking for existence of " & sCleanupDirectory & " directory"
            If IO.Directory.Exists(sCleanupDirectory) Then

                sMsg = "Getting directory listing of " & sCleanupDirectory & " directory"
                aFiles = IO.Directory.GetFiles(sCleanupDirectory)
                aResults = New ArrayList()

                For Each sFileName In aFiles
                    sMsg = "Parsing file name: " & sFileName
                    sFileName = LanviTra.Common.ParseTokenFileName(sFileName)
                    aTemp = sFileName.Split("_")
                    ' A valid token splits into two parts, the first 14 characters long, and that
                    ' first part must parse to a real time.
                    If aTemp.Length = 2 AndAlso aTemp(0).Length = 14 Then
                        If LanviTra.Common.String1ToDateTime(aTemp(0)) > Date.MinValue Then aResults.Add(sFileName)
                    End If
                Next

                If aResults.Count = 0 Then
                    dRes = DateAdd(DateInterval.Day, -1, Now.ToUniversalTime)
                Else

                    sMsg = "Converting file names list to string array"
                    aFileNames = aResults.ToArray(Type.GetType("System.String"))
                    ' The last name after sorting is taken as the newest. This relies on the
                    ' 14-character time part sorting in time order.
                    Array.Sort(aFileNames)
                    sTempFile = aFileNames(aFileNames.Length - 1)
                    aTemp = sTempFile.Split("_")
                    dRes = LanviTra.Common.String1ToDateTime(aTemp(0))
                    sProcessID = aTemp(1)

                End If

            End If

        Catch oEx As Exception
            moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "GetNewestCleanupFileTime: " & sMsg & "; " & oEx.Message)
        End Try

        Return dRes

    End Function

    ''' <summary>
    ''' Shuts down the process. It sets the shutdown flag, marks the state as recycling, removes
    ''' every session (running exit routines and freeing pooled objects), deletes the ac, nac and
    ''' own cleanup tokens, runs the server exit routine, deletes the dtr token and kills the
    ''' process. Every step swallows its errors, so later steps still run.
    ''' </summary>
    Private Sub OnProcessEnd()

        Dim sMsg As String = String.Empty
        Dim sErrors As String = String.Empty

        'Set environmental flag to end monitor processing
        Try
            ' Setting the flag first means a maintenance loop still running on another thread will
            ' also go down the shutdown path.
            System.Environment.SetEnvironmentVariable("CT_ShutDownWorker", "1", EnvironmentVariableTarget.Process)
        Catch oEx As Exception
            'No error handling possible, no logging possible
        End Try


        Try
            ' The state is assigned directly and not through SetServerState. This keeps
            ' RemoveSession from reopening the server and recreating the ac token while sessions
            ' are being removed.
            miServerState = LanviTra.Constants.ServerState.DuetoRecycle
            Dim aSessionsToRemove As New ArrayList
            Dim sTempSessionID As String = String.Empty

            ' The keys are copied first because RemoveSession changes the table, and enumerating
            ' the table while removing from it would throw.
            aSessionsToRemove.AddRange(moSessionHT.Keys)
            For Each sTempSessionID In aSessionsToRemove
                RemoveSession(sTempSessionID)
            Next
        Catch oEx As Exception

        End Try


        '***********************************************************************
        '*******Clean up server state files 
        '***********************************************************************
        Try
            IO.File.Delete(msDataDirectory & IO.Path.DirectorySeparatorChar & "ac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
        Catch
        End Try
        Try
            IO.File.Delete(msDataDirectory & IO.Path.DirectorySeparatorChar & "nac" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
        Catch
        End Try
        Try
            ' Other processes stop seeing this one as the cleanup owner.
            RemoveSelfFromCleanupQueue(msDataDirectory & IO.Path.DirectorySeparatorChar & "cleanup", sErrors)
        Catch oEx As Exception

        End Try

        '**************************************************************
        '*******If an exit routine has been specified then call that first
        '**************************************************************
        Try
            ' The server exit routine runs after the sessions are removed, so it runs with no
            ' sessions left.
            If msServerExitRoutine.Length > 0 Then
                moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "OnProcessEnd: preparing to call on-server-exit routine " & msServerExitRoutine)

                Dim bRes As Boolean = BasicRoutineCallServer1(msServerExitRoutine)

                If bRes = True Then
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Verbose, LanviTra.Constants.LogOpType.ServerOperation, "OnProcessEnd: on-server-exit routine " & msServerExitRoutine & " completed successfully")
                Else
                    moLogUtil.LogOutput(LanviTra.Constants.LogLevel.Errors, LanviTra.Constants.LogOpType.ServerOperation, "OnProcessEnd: on-server-exit routine " & msServerExitRoutine & " returned false")
                End If
            End If
        Catch
        End Try
        Try
            ' The dtr token is deleted last, so other processes see this server as recycling until
            ' just before the process is killed.
            IO.File.Delete(msDataDirectory & IO.Path.DirectorySeparatorChar & "dtr" & IO.Path.DirectorySeparatorChar & System.Diagnostics.Process.GetCurrentProcess().Id & ".txt")
        Catch
        End Try

        '***********************************************************************
        '*******Terminate this thread and process
        '***********************************************************************
        System.Diagnostics.Process.GetCurrentProcess().Kill()

    End Sub
End Class
