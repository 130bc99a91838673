' Writes pipe-delimited log lines to the console, to a per-day, per-process file and to event
' subscribers, filtered by a level from 1 (errors only) to 4 (verbose). One shared instance,
' created lazily through Instance, works out its base directory once in its constructor from the
' root data directory, the executable's name and two process environment variables. LogOutput then
' adds a UTC date folder for each message and serializes its writes under one lock.
' LogOutputGeneric is shared and needs no instance, so the constructor and other failure paths can
' report through it into a separate Log folder.
Imports System.IO
Imports System.Diagnostics
Imports System.Text
Imports System.Threading

Public Class LogUtil
    'This class is implemented as a singleton. Logging is serialized between all the
    'threads in the app.
    Private Shared moInstance As LogUtil
    ''' <summary>
    ''' Starts at 1, so only errors pass LogOutput until LogLevel or ReadSystemConfigEntries raises
    ''' it.
    ''' </summary>
    Private miLogLevel As Integer = 1
    Private msInstance As String
    Private msAppName As String
    Private msRootDataDirectory As String
    ''' <summary>
    ''' Ends with a directory separator when set, because LogOutput appends the date folder straight
    ''' onto it.
    ''' </summary>
    Private msBaseDirectoryName As String
    ''' <summary>
    ''' Raised by LogOutput while its lock is held, with the level after clamping, the operation
    ''' type as passed in, and the fully formatted line as the message; handlers run on the logging
    ''' thread.
    ''' </summary>
    Public Event LoggedMsg(ByVal iLevel As Integer, ByVal iOpType As Integer, ByVal sInstanceName As String, ByVal sAppName As String, ByVal iProcessID As Integer, ByVal sMessage As String)

    ''' <summary>
    ''' Private so instances come only from Instance. If a step throws, its name goes to
    ''' LogOutputGeneric and the fields set so far are kept, so msBaseDirectoryName can remain
    ''' Nothing.
    ''' </summary>
    Private Sub New()
        Dim sStep As String = String.Empty
        Try
            sStep = "Reading environmental variable for base settings"
            Dim sValidationDetails As String = String.Empty
            sStep = "Determining log directory name"
            msRootDataDirectory = Common.GetRootDataDirectory(sValidationDetails) & IO.Path.DirectorySeparatorChar
            sStep = "Determining executing assembly"
            Dim sTempName As String = Diagnostics.Process.GetCurrentProcess.MainModule.FileName
            ' With no separator in the path, LastIndexOf gives -1, the increment makes it 0, and
            ' the whole string is kept as the file name.
            Dim iIndexOfLastDirectorySeparator As Integer = sTempName.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            iIndexOfLastDirectorySeparator += 1
            sTempName = sTempName.Substring(iIndexOfLastDirectorySeparator, sTempName.Length - iIndexOfLastDirectorySeparator)
            ' For executables whose name starts with this prefix, in any letter case, logs go
            ' under the root's tickerlog folder and the environment variables are not read, so
            ' msInstance and msAppName stay Nothing.
            If sTempName.ToUpper.StartsWith("VelreMex".ToUpper) Then
                msBaseDirectoryName = msRootDataDirectory & "tickerlog" & IO.Path.DirectorySeparatorChar
                Exit Sub
            End If
            sStep = "Reading process-wide environmental variables"
            ' A missing variable becomes an empty string and leaves an empty path segment. With
            ' CT_Instance "A" and CT_APPName "B" the base is root, A, ServerState, B, Log, each
            ' followed by a separator.
            If Environment.GetEnvironmentVariable("CT_APPName", EnvironmentVariableTarget.Process) IsNot Nothing Then
                msAppName = Environment.GetEnvironmentVariable("CT_APPName", EnvironmentVariableTarget.Process)
            Else
                msAppName = String.Empty
            End If
            If Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process) IsNot Nothing Then
                msInstance = Environment.GetEnvironmentVariable("CT_Instance", EnvironmentVariableTarget.Process)
            Else
                msInstance = String.Empty
            End If
            msBaseDirectoryName = msRootDataDirectory & msInstance & IO.Path.DirectorySeparatorChar & "ServerState" & IO.Path.DirectorySeparatorChar & msAppName & IO.Path.DirectorySeparatorChar & "Log" & IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            LogOutputGeneric("Error instantiating LogUtil: " & sStep & "; " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the level in SystemSettings.config by walking from Instances to the element named like
    ''' msInstance, then the element named like msAppName, then ServerLogLevel, comparing names
    ''' without regard to case. Only the first matching instance and app elements are searched, and
    ''' if several ServerLogLevel elements exist the last one read wins.
    ''' </summary>
    Private Sub ReadSystemConfigEntries()
        Dim sStep As String = String.Empty
        Try
            sStep = "Initializing system settings to default values"
            ' Reset first, so a load or parse failure leaves the level at 1 when the catch logs
            ' it.
            miLogLevel = 1
            Dim xmlDoc As System.Xml.XmlDocument
            Dim sFileName As String
            Dim tmpVal As String = String.Empty
            sFileName = Common.GetConfigFilePath(tmpVal) & IO.Path.DirectorySeparatorChar & "SystemSettings.config"
            sStep = "Loading XML from " & sFileName
            xmlDoc = New System.Xml.XmlDocument
            ' With no resolver, external resources referenced by the file are not fetched while
            ' loading.
            xmlDoc.XmlResolver = Nothing
            Dim sSQLFragment As String = String.Empty
            Dim sMessage As String = String.Empty
            xmlDoc.PreserveWhitespace = False
            xmlDoc.Load(sFileName)
            sStep = "Finding Instances node in XML doc"
            Dim xmlInstancesNodeList As Xml.XmlNodeList
            xmlInstancesNodeList = xmlDoc.GetElementsByTagName("Instances")
            ' Only the first Instances element in the document is used; with none, the method
            ' throws into its own catch.
            If xmlInstancesNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            Dim oChildNode As Xml.XmlNode
            Dim oParentNode As Xml.XmlNode
            oParentNode = xmlInstancesNodeList(0)
            Dim iChildCount, j As Integer
            Dim oAppNode As Xml.XmlNode
            Dim oAppChildNodeList As Xml.XmlNodeList
            Dim oGrandChildNode As Xml.XmlNode
            Dim oGrandChildNodeList As Xml.XmlNodeList
            Dim iLogLevelDB As Int32
            sStep = "Reading settings for named instance/app combination"
            With oParentNode
                '   get a list of child nodes
                oAppChildNodeList = .ChildNodes
                '   loop thru this list of nodes, look for the instance name node
                For iChildCount = 0 To oAppChildNodeList.Count - 1
                    '   reference this working childnode
                    oAppNode = oAppChildNodeList(iChildCount)
                    '   look for instance node of interest
                    If oAppNode.NodeType = Xml.XmlNodeType.Element Then
                        If oAppNode.Name.ToUpper = msInstance.ToUpper Then
                            '   get a list of grandchild nodes
                            oGrandChildNodeList = oAppNode.ChildNodes
                            '   loop thru this list of nodes, look for the app name node of interest
                            For j = 0 To oGrandChildNodeList.Count - 1
                                '   reference childnode
                                oGrandChildNode = oGrandChildNodeList(j)
                                '   look for childnode name of interest
                                If oGrandChildNode.NodeType = Xml.XmlNodeType.Element Then
                                    If oGrandChildNode.Name.ToUpper = msAppName.ToUpper Then
                                        Dim oGreatGrandChildNodeList As Xml.XmlNodeList
                                        Dim oGreatGrandChildNode As Xml.XmlNode
                                        oGreatGrandChildNodeList = oGrandChildNode.ChildNodes
                                        For k = 0 To oGreatGrandChildNodeList.Count - 1
                                            oGreatGrandChildNode = oGreatGrandChildNodeList(k)
                                            If oGreatGrandChildNode.NodeType = Xml.XmlNodeType.Element Then
                                                If oGreatGrandChildNode.Name.ToUpper.Trim = "ServerLogLevel".ToUpper Then
                                                    ' Convert.ToInt32 throws on non-numeric text, which
                                                    ' lands in the catch with the level still 1.
                                                    iLogLevelDB = Convert.ToInt32(oGreatGrandChildNode.InnerText.Trim)
                                                End If
                                            End If
                                        Next
                                        Exit For
                                    End If
                                End If
                            Next    'app names
                            Exit For
                        End If
                    End If
                Next    'instance names
            End With
            ' A missing node leaves iLogLevelDB at 0, which maps to 1; 7 becomes 4, and 3 is kept
            ' as is.
            If iLogLevelDB < 1 Then
                miLogLevel = 1
                Exit Sub
            End If
            If iLogLevelDB > 4 Then
                miLogLevel = 4
                Exit Sub
            End If
            miLogLevel = iLogLevelDB
        Catch ex As Exception
            ' Logged at level 1 so it passes the filter even with the level just reset.
            LogOutput(1, 2, "Error reading system configuration settings to get server log level: " & sStep & "; " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Creation happens under a lock on the type, so threads racing on the first call all get the
    ''' same instance.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As LogUtil
        Get
            SyncLock GetType(LogUtil)
                If moInstance Is Nothing Then
                    moInstance = New LogUtil
                End If
                Return moInstance
            End SyncLock
        End Get
    End Property


    Public Property LogLevel() As Integer
        Get
            Return miLogLevel
        End Get
        Set(ByVal iValue As Integer)
            ' Clamps into 1 to 4: 9 becomes 4, and 0 or -2 becomes 1, so the stored level is
            ' always within that range.
            If iValue > 4 Then
                iValue = 4
            End If
            If iValue < 1 Then
                iValue = 1
            End If
            Select Case iValue
                Case 1, 2, 3, 4
                Case Else
                    iValue = 1
            End Select
            SyncLock Me 'make certain that no other thread is changing the level
                miLogLevel = iValue
            End SyncLock
        End Set
    End Property

    'arguments:
    '   iLevel:     1 = Error, 2 = Warning, 3 = Info, 4 = Verbose
    '   iOpType:    1 = Unspecified, 2 = ServerStartup, 3 = ServerOperation, 4 = SessionMgmt, 5 = RoutineExecution
    Public Sub LogOutput(ByVal iLevel As Integer, ByVal iOpType As Integer, ByVal sMessage As String)
        ' A message passes only when its level is at or below the current one. With the level at
        ' 2, errors and warnings are written and Info (3) is dropped before any work is done.
        If iLevel > miLogLevel Then
            Exit Sub
        End If
        Dim sStep As String = String.Empty
        ' Every failure after the filter ends in this try's catch and is swallowed, so LogOutput
        ' never throws to its caller.
        Try
            Dim sDirectoryName As String
            Dim dt As Date
            Dim oLogText As StringBuilder
            Dim sTempName As String
            Dim sLoggedMsg As String = String.Empty
            Dim sOpType As String
            sStep = "Constructing directory name from current date"
            dt = Now.ToUniversalTime
            ' Builds the folder name as year, two-digit month and two-digit day from the UTC date;
            ' month 3, day 7 gives the year followed by 0307.
            sTempName = dt.Year
            If dt.Month < 10 Then sTempName &= "0"
            sTempName &= dt.Month
            If dt.Day < 10 Then sTempName &= "0"
            sTempName &= dt.Day
            sDirectoryName = msBaseDirectoryName & sTempName & IO.Path.DirectorySeparatorChar
            sStep = "Assembling message to be logged"
            Dim sLevel As String = String.Empty
            ' Only levels below 1 can still be out of range here, since higher ones exit at the
            ' filter. They are written and raised as 1 (Error).
            If iLevel >= 4 Then iLevel = 4
            If iLevel <= 1 Then iLevel = 1
            Select Case iLevel
                Case 4
                    sLevel = "Verbose"
                Case 3
                    sLevel = "Info"
                Case 2
                    sLevel = "Warn"
                Case Else
                    sLevel = "Error"
            End Select
            sOpType = String.Empty
            ' Unknown operation types read as Unspecified in the text, but the original number is
            ' still passed to the event.
            Select Case iOpType
                Case 2
                    sOpType = "ServerStartUp"
                Case 3
                    sOpType = "ServerOperation"
                Case 4
                    sOpType = "SessionMgmt"
                Case 5
                    sOpType = "RoutineExecution"
                Case Else
                    sOpType = "Unspecified"
            End Select
            oLogText = New StringBuilder
            ' The line holds the UTC date and time, level, operation type, process id, managed
            ' thread id, instance, app and message, separated by "|"; the date and time formats
            ' follow the current culture.
            oLogText.Append(dt.ToShortDateString & " " & dt.ToLongTimeString)
            oLogText.Append("|")
            oLogText.Append(sLevel)
            oLogText.Append("|")
            oLogText.Append(sOpType)
            oLogText.Append("|")
            oLogText.Append(Diagnostics.Process.GetCurrentProcess.Id)
            oLogText.Append("|")
            oLogText.Append(Thread.CurrentThread.ManagedThreadId)
            oLogText.Append("|")
            oLogText.Append(msInstance)
            oLogText.Append("|")
            oLogText.Append(msAppName)
            oLogText.Append("|")
            oLogText.Append(sMessage)
            sLoggedMsg = oLogText.ToString
            sStep = "Confirming that the current day's log directory has been created"
            ' A failure here is reported through LogOutputGeneric and logging goes on; the file
            ' write below then fails and is swallowed.
            Try
                If Not Directory.Exists(sDirectoryName) Then
                    Directory.CreateDirectory(sDirectoryName)
                End If
            Catch ex As Exception
                LogOutputGeneric("Error creating directory: " & sDirectoryName & "; " & ex.Message)
            End Try
            ' One lock around the console, file and event output keeps each line whole, and in the
            ' same order across all three, for threads that use this instance.
            SyncLock Me
                sStep = "Logging the message to the console"
                Try
                    Console.WriteLine(sLoggedMsg)
                Catch ex As Exception
                    'do nothing
                End Try
                sStep = "Logging the message to the log file"
                Dim oWriter As System.IO.StreamWriter = Nothing
                Try
                    ' One file per process per UTC day, opened in append mode for each message and
                    ' closed right away, so no handle is held between calls.
                    oWriter = New StreamWriter(sDirectoryName & "Server_" & Diagnostics.Process.GetCurrentProcess.Id & ".log", True)
                    oWriter.WriteLine(sLoggedMsg)
                    oWriter.Close()
                    oWriter.Dispose()
                Catch ex As Exception
                    ' Closing again only releases the handle; the message itself is lost without
                    ' notice.
                    If oWriter IsNot Nothing Then
                        Try
                            oWriter.Close()
                            oWriter.Dispose()
                        Catch ex2 As Exception

                        End Try
                    End If
                End Try
                sStep = "Raising the log event"
                Try
                    RaiseEvent LoggedMsg(iLevel, iOpType, msInstance, msAppName, Diagnostics.Process.GetCurrentProcess.Id, sLoggedMsg)
                Catch ex As Exception
                    'do nothing
                End Try
            End SyncLock    'self
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Needs no instance or lock, so it works before or during construction. Its folder is root,
    ''' Log and the local date. The file name adds the local hour, minute and second plus the
    ''' process id, so each second starts a new file; a message at 09:05:03 goes to a name ending
    ''' 090503_ followed by the pid and .log.
    ''' </summary>
    Public Shared Sub LogOutputGeneric(ByVal sMessage As String)
        Dim sStep As String = String.Empty
        Try
            Dim sDirectoryName As String
            Dim dt As Date
            Dim oLogText As StringBuilder
            Dim sTempName As String
            Dim sLoggedMsg As String = String.Empty
            Dim sValidationDetails As String = String.Empty
            sStep = "Determining log directory name"
            Dim msRootDataDirectory As String = Common.GetRootDataDirectory(sValidationDetails) & IO.Path.DirectorySeparatorChar
            sStep = "Constructing directory name from current date"
            ' The timestamp text uses UTC, while the folder and file names below come from local
            ' time via Now.
            dt = Now.ToUniversalTime
            sTempName = Now.Year
            If Now.Month < 10 Then sTempName &= "0"
            sTempName &= Now.Month
            If Now.Day < 10 Then sTempName &= "0"
            sTempName &= Now.Day
            sDirectoryName = msRootDataDirectory & "Log" & IO.Path.DirectorySeparatorChar & sTempName & IO.Path.DirectorySeparatorChar
            sStep = "Assembling message to be logged"
            oLogText = New StringBuilder
            oLogText.Append(dt.ToShortDateString & " " & dt.ToLongTimeString)
            oLogText.Append("|")
            oLogText.Append(Diagnostics.Process.GetCurrentProcess.Id)
            oLogText.Append("|")
            oLogText.Append(Thread.CurrentThread.ManagedThreadId)
            oLogText.Append("|")
            oLogText.Append(sMessage)
            sLoggedMsg = oLogText.ToString
            sStep = "Constructing file name from current date"
            dt = Now.ToUniversalTime
            sTempName = Now.Year
            If Now.Month < 10 Then sTempName &= "0"
            sTempName &= Now.Month
            If Now.Day < 10 Then sTempName &= "0"
            sTempName &= Now.Day
            If Now.Hour < 10 Then sTempName &= "0"
            sTempName &= Now.Hour
            If Now.Minute < 10 Then sTempName &= "0"
            sTempName &= Now.Minute
            If Now.Second < 10 Then sTempName &= "0"
            sTempName &= Now.Second
            sTempName &= "_" & Diagnostics.Process.GetCurrentProcess.Id
            sStep = "Confirming that the current day's log directory has been created"
            Try
                ' Directory errors are ignored because there is no further place to report them;
                ' the file write then fails silently as well.
                If Not Directory.Exists(sDirectoryName) Then
                    Directory.CreateDirectory(sDirectoryName)
                End If
            Catch ex As Exception
                'do nothing. 
            End Try
            sStep = "Logging the message to the console"
            Try
                Console.WriteLine(sLoggedMsg)
            Catch ex As Exception
                'do nothing
            End Try
            sStep = "Logging the message to the log file"
            Dim oWriter As System.IO.StreamWriter = Nothing
            Try
                oWriter = New StreamWriter(sDirectoryName & sTempName & ".log", True)
                oWriter.WriteLine(sLoggedMsg)
                oWriter.Close()
                oWriter.Dispose()
            Catch ex As Exception
                If oWriter IsNot Nothing Then
                    Try
                        oWriter.Close()
                        oWriter.Dispose()
                    Catch ex2 As Exception

                    End Try
                End If
            End Try
        Catch ex As Exception
        End Try
    End Sub

End Class   'LogUtil
