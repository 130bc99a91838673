Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Runtime.Remoting
Imports LanviTra

''' <summary>
''' Per-process client state: one set of settings read from SystemSettings.config, plus the remoting
''' types used to build worker proxies for every call.
''' </summary>
Public Class SessionEntry
    Implements IDisposable

#Region "Instance Variables"

    'Used to store the path to the dir containing this dll (and presumably others)
    Private msExePath As String 'Bin dir for CyleRia (usually in CTSInstallRoot\Bin)

    'Namefile of the session queue file for this client
    Private msSessionQueueFileName As String

    ''' <summary>
    ''' Both roots end with a directory separator once set; paths below them are built by
    ''' concatenation.
    ''' </summary>
    Private msRootDirectory As String
    Private msRootDataDirectory As String

    'HostWorker and DsktpWorker objects created for this dll. These will
    '  used to quickly instantiate remote HostWorker object (in CTSHost) or
    '  the DsktpWorker object (in CTDsktpInteract). This is much faster than
    '  creating a new AppDomain every time we want to call a method
    Private moHostWorkerType As Type
    Private moDsktpWorkerType As Type

    'Configuration stuff
    Private miSessionArbitPauseMills As Integer = 250 'Pause after placing session token on the queue and then deleting files
    Private miInitSessionCheckMills As Integer = 750 'Pause each time through while loop when starting a new session

    'Stuff for logging
    Private moClientLogUtil As ClientLogUtil

    'Hashtable to keep track of app settings including client log level, max secs wait when obtaining a session,
    '  how many remote processes to allow on this machine per instance/app
    'Entries in this hashtable are keyed by InstName|AppName
    Private moAppSettingsHT As Hashtable

#End Region

#Region "New and Dispose"

    'Internal structure to store the app settings configured in the
    '  SystemSettings.config file. There is one of these entries for
    '  each instance/app combination

    Friend Structure AppSettingsStruct
        ''' <summary>
        ''' For pairs read from the file, the defaults are 60 seconds, 10 processes, level 1 and no
        ''' desktop interaction.
        ''' </summary>
        Dim MaxSecondsWaitInitSession As Integer
        Dim MaxRemoteProcesses As Integer
        Dim ClientLogLevel As Integer
        Dim AllowDsktpInteract As Boolean
    End Structure

    ''' <summary>
    ''' The constructor never throws. Any failure is logged with the step reached, and later fields
    ''' are left unset, so later calls fail inside their own handlers and are logged there.
    ''' </summary>
    Public Sub New()

        Dim sStep As String = ""
        Dim exOuter As Exception
        Dim sErrors As String
        Dim sConfigPath As String

        Try

            sErrors = ""

            sStep = "Getting CTSIPC_HOME value from the registry"

            'First, get root directory
            msRootDirectory = Common.GetCTSIPCHome(sErrors)
            ' An empty CTSIPC_HOME aborts construction before any path, logger or settings are set
            ' up.
            If msRootDirectory.Length = 0 Then Throw New Exception(sErrors)
            ' Every path in this class is built by plain concatenation, so the root must end with
            ' a separator.
            If Not msRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then msRootDirectory = msRootDirectory & Path.DirectorySeparatorChar
            'Next, get the data root directory (apps dir and server state dir live under this)
            msRootDataDirectory = Common.GetRootDataDirectory(sErrors) & Path.DirectorySeparatorChar

            'Build path to Bin dir in CTS install directory (used for launching the process
            '  for the server)
            msExePath = msRootDirectory & "Bin" & Path.DirectorySeparatorChar

            'This is where CyleRia.dll and config file lives
            sConfigPath = msRootDirectory & "Bin"

            sStep = "Instantiating the logger"

            'Instantiate the logger; we need to call this before we do anything else
            moClientLogUtil = ClientLogUtil.Instance

            'Initialize our collection of app settings
            moAppSettingsHT = New Hashtable

            Dim sReadSettingsErrors As String = ""

            'Load of app settings from the systemsettings.config file. First it loads
            '  global settings and then settings for instance/application pairs
            ReadSystemConfigEntries(sReadSettingsErrors)

            If sReadSettingsErrors.Length > 0 Then
                LogUtil.LogOutputGeneric("Problem reading SystemSettings.config file: " & sReadSettingsErrors)
            End If

            'Provide the instance/app specific app settings to the logger class. Do this
            '  so that loading of settings for this instance/app is read during this call
            '  (this is part of an effort to configure tracing all verbose on initial load
            '  of CTSHost.dll)
            moClientLogUtil.AppSettingsHT = moAppSettingsHT

            'Let's get our config options loaded from the config file
            Try
                ' The second argument asks remoting to enable security on the channels this file
                ' configures.
                RemotingConfiguration.Configure(sConfigPath & Path.DirectorySeparatorChar & "CyleRia.dll.config", True)
            Catch exInner As Exception
                'This it to avoid having the client throw errors on every call
                '  beyond the first one. We get exceptions like the one trapped
                '  here if another CTS dll has already executed the
                '  RemotingConfiguration.Configure call first
                If exInner.Message.ToUpper.IndexOf("channel 'ipc' is already registered".ToUpper) = -1 Then
                    ' Only the duplicate IPC channel message is suppressed, matched
                    ' case-insensitively on its text. Construction continues after either outcome.
                    LogUtil.LogOutputGeneric("Client calling RemotingConfiguration.Configure on " & sConfigPath & Path.DirectorySeparatorChar & "CyleRia.dll.config (may have already been called); " & exInner.Message)
                End If
            End Try

            sStep = "Creating an instance of the HostWorker object"
            'Create an instance of the HostWorker class and store it's type; we will use it
            '  repeatedly to save startup time
            Dim oHostWorker As New CTSHost.HostWorker

            ' Only the Type is kept; it is passed to Activator.GetObject for every remote
            ' HostWorker proxy. If creating the object throws, this field stays Nothing.
            moHostWorkerType = oHostWorker.GetType

            sStep = "Creating an instance of the DsktpWorker object"
            Dim oDsktpInteractClass As New CTDsktpInteract.DsktpWorker
            moDsktpWorkerType = oDsktpInteractClass.GetType

            'Register a callback for certificates. This is so we
            '  can authenticate to secure servers
            Try
                ' ServicePointManager is shared by the whole AppDomain, so this replaces any
                ' callback set earlier and applies to every TLS connection made in the process.
                Net.ServicePointManager.ServerCertificateValidationCallback = _
                    New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ServerCertificateValidationCallback)
            Catch ex As Exception
                'Do nothing here.  RegisterCertCallback called when user does not have needed permissions.
                'Do not want error to propagate.
            End Try

        Catch exOuter

            LogUtil.LogOutputGeneric("Instantiating SessionEntry client:" & sStep & "; " & exOuter.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Any policy error rejects the certificate, including a name mismatch, an unavailable
    ''' certificate or a chain error.
    ''' </summary>
    Private Shared Function ServerCertificateValidationCallback( _
        ByVal sender As Object, _
        ByVal cert As X509Certificate, _
        ByVal chain As X509Chain, _
        ByVal sslPolicyErrors As SslPolicyErrors) _
        As Boolean

        'Only accept certificates that validate without any errors
        Return sslPolicyErrors = SslPolicyErrors.None

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#Region "Low Level Utility Routines"

    ''' <summary>
    ''' The global and per-pair sections each have their own Try, so a failure in one does not stop
    ''' the other. Their messages are appended with no separator.
    ''' </summary>
    Private Sub ReadSystemConfigEntries(ByRef sErrors As String)

        'Get global and instance level/app level settings from the SystemSettings.config file

        Dim sStep As String = ""

        sErrors = ""

        Try

            'Compose the path to the config file
            Dim sConfigPathErrors As String = String.Empty
            Dim sSystemSettingsFilePath As String = Common.GetConfigFilePath(sConfigPathErrors) & Path.DirectorySeparatorChar & "SystemSettings.config"
            sStep = "Loading XML from " & sSystemSettingsFilePath

            'Instantiate XMLDoc
            Dim oXmlDoc As New XmlDocument

            Dim sInstanceName As String
            Dim sAppName As String

            sInstanceName = String.Empty
            sAppName = String.Empty

            oXmlDoc.PreserveWhitespace = False                  'Squeeze out extra whitespace
            oXmlDoc.Load(sSystemSettingsFilePath)               'Load the XML file

            'Read global settings
            Try

                sStep = "Finding Internal node in XML doc"

                'Get the node list that matches the name "Internal"
                'XmlNodeList
                Dim oXNL As XmlNodeList
                ' GetElementsByTagName searches the whole document and is case-sensitive. Only the
                ' first "Internal" element is read.
                oXNL = oXmlDoc.GetElementsByTagName("Internal")
                ' This exception only ends the global section; the Instances section is still
                ' read.
                If oXNL.Count = 0 Then Throw New Exception("XML doc not in the expected format")

                'Get first "Internal" node from the node list
                Dim oInternalNode As XmlNode
                oInternalNode = oXNL(0)

                sStep = "Reading settings from Internal node in XML doc"

                'Read the globals settings
                For iIdx As Integer = 0 To oInternalNode.ChildNodes.Count - 1
                    'Get the app node
                    Dim oNode As XmlNode
                    oNode = oInternalNode.ChildNodes(iIdx)

                    'Check to see if it is an element. It will be an element node if there are child nodes
                    '  in the XML doc; the last node in the list of children will not be an element.
                    '  If it is an element, read the setting values
                    If oNode.NodeType = XmlNodeType.Element Then
                        ' Child names are compared case-insensitively, so element names in any
                        ' case are accepted.
                        If oNode.Name.Trim.ToUpper = "PauseMillsAfterSessionQFile".ToUpper Then
                            ' A value that is not an integer throws and ends the global section.
                            ' Settings after it keep their defaults.
                            miSessionArbitPauseMills = Convert.ToInt32(oNode.InnerText.Trim)
                        ElseIf oNode.Name.Trim.ToUpper = "PauseMillsBetweenSessionChecks".ToUpper Then
                            miInitSessionCheckMills = Convert.ToInt32(oNode.InnerText.Trim)
                        End If
                    End If
                Next

            Catch ex As Exception
                'Record problem, then keep going
                sErrors &= sStep & ex.Message
            End Try


            'Read app-specific (instance/app) settings
            Try

                sStep = "Finding Instances node in XML doc"

                'Get the node list that matches the name "Instances"
                Dim oXNL As XmlNodeList
                ' Only the first "Instances" element is read. Its element children name the
                ' instances, and their element children name the apps.
                oXNL = oXmlDoc.GetElementsByTagName("Instances")
                If oXNL.Count = 0 Then Throw New Exception("XML doc not in the expected format")

                sStep = "Reading settings for all of the instance/app combinations"

                'Get first "Instances" node from the node list
                Dim oXNLInstances As XmlNode
                oXNLInstances = oXNL(0)

                'Read the settings for all of the instance/app combinations
                'Each of these represents an app node
                Dim iNumOuterNodes As Integer = oXNLInstances.ChildNodes.Count - 1
                For iIdx As Integer = 0 To iNumOuterNodes
                    'Get the instance node
                    Dim oOuterNode As XmlNode
                    oOuterNode = oXNLInstances.ChildNodes(iIdx)
                    If oOuterNode.NodeType = XmlNodeType.Element Then
                        ' The instance and app names are taken from element names, so they must be
                        ' valid XML names.
                        sInstanceName = oOuterNode.Name
                        Dim iNumInnerNodes As Integer = oOuterNode.ChildNodes.Count - 1
                        For iInIdx = 0 To iNumInnerNodes
                            Dim oInnerNode As XmlNode
                            oInnerNode = oOuterNode.ChildNodes(iInIdx)
                            If oInnerNode.NodeType = XmlNodeType.Element Then
                                ' The defaults below apply only to pairs present in the file.
                                ' Pairs not listed get no entry at all.
                                sAppName = oInnerNode.Name
                                'Create a new settings structure
                                Dim oThisAppSettings As New AppSettingsStruct

                                'Set any defaults

                                'This is used to set the upper bound on how long a thread in
                                '  SessionEntry will wait for a session; a consumer should only be able
                                '  to wait this long
                                oThisAppSettings.MaxSecondsWaitInitSession = 60

                                'This is used to set an upper bound of how remote processes an Instance/App
                                '  will have on a particular machine at once; 10 is a pretty decent number
                                '  if we imagine the entire pool being created on a single box
                                oThisAppSettings.MaxRemoteProcesses = 10
                                oThisAppSettings.ClientLogLevel = 1 'This is the FATAL level

                                For iInnerIDX = 0 To oInnerNode.ChildNodes.Count - 1
                                    Dim oIDXNode As XmlNode
                                    oIDXNode = oInnerNode.ChildNodes(iInnerIDX)
                                    If oIDXNode.NodeType = XmlNodeType.Element Then
                                        If oIDXNode.Name.ToUpper.Trim = "MaxSecondsWaitInitSession".ToUpper Then
                                            oThisAppSettings.MaxSecondsWaitInitSession = Convert.ToInt32(oIDXNode.InnerText.Trim)
                                        ElseIf oIDXNode.Name.ToUpper.Trim = "TargetNumRemoteProcesses".ToUpper Then
                                            oThisAppSettings.MaxRemoteProcesses = Convert.ToInt32(oIDXNode.InnerText.Trim)
                                        ElseIf oIDXNode.Name.ToUpper.Trim = "ClientLogLevel".ToUpper Then
                                            oThisAppSettings.ClientLogLevel = Convert.ToInt32(oIDXNode.InnerText.Trim)
                                        ElseIf oIDXNode.Name.ToUpper.Trim = "ServerDesktopInteract".ToUpper Then
                                            ' Only a true value changes the setting, so a missing
                                            ' or false value leaves AllowDsktpInteract False.
                                            If Common.StringIsBooleanTrue(oIDXNode.InnerText.Trim) Then
                                                oThisAppSettings.AllowDsktpInteract = True
                                            End If
                                        End If
                                    End If
                                Next
                                ' Hashtable.Add throws on a key already present. A duplicate pair,
                                ' including one that differs only in case, ends the section, and
                                ' later pairs are not loaded.
                                moAppSettingsHT.Add(sInstanceName.ToUpper & "|" & sAppName.ToUpper, oThisAppSettings)
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                'Record problem, then keep going
                sErrors &= sStep & ex.Message
            End Try

        Catch ex As Exception
            ' This replaces, rather than appends to, any section errors, for example when the file
            ' cannot be loaded.
            sErrors = sStep & "; " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The token name is kept in msSessionQueueFileName, an instance field, so one SessionEntry
    ''' should run only one obtain at a time. Returns False only if setup fails or all ten create
    ''' attempts fail; sErrors is not set here.
    ''' </summary>
    Private Function CreateSessionQueueFile(ByVal sInstanceName As String, _
                                            ByVal sAppName As String, _
                                            ByRef sErrors As String) As Boolean
        'This routine establishes a lock on a session obtain for this instance
        '  and application by creating a file in the session queue file

        'Returns TRUE if successful

        Dim bSuccessful As Boolean
        Dim sStep As String = ""
        Dim exOuter As Exception

        Try

            Dim exInner As Exception
            Dim sNewSessionQFilePath As String
            Dim sNameOnlyWithoutExt As String
            Dim iTokenVar As Integer 'Beginning value will be 999 and decrease from there

            Dim iTryTokenFileNumCtr As Integer 'Simple counter for number of attempts at creating the token file

            ' Example name: a 14-character UTC time, "_1", PID 1234 padded to "01234", thread 56
            ' padded to "00056", then the retry suffix, giving "<time>_10123400056999". The
            ' leading "1" keeps CLng/CStr in UpdateSessionQueueFile from dropping the padding
            ' zeros.
            sStep = "Constructing file name for session queue file"

            'NameOnlyWithoutExt is the *base* of the file name for the TOKEN file we create in the session queue file. It has the format
            '  CurrentDate_1CurrentPIDCurrentThreadID with leading zeros up to 5 characters for the PID and the thread ID
            sNameOnlyWithoutExt = Common.DateTime1ToString(Now.ToUniversalTime) & "_1" & _
                                  Common.PrefixWithZeroes(Process.GetCurrentProcess.Id, 5) & _
                                  Common.PrefixWithZeroes(Thread.CurrentThread.ManagedThreadId, 5)

            'Build the path to the directory that will be home to the session q file
            sNewSessionQFilePath = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                                                         "ServerState" & Path.DirectorySeparatorChar & _
                                                         sAppName & Path.DirectorySeparatorChar

            Dim sNewSessionQFileSpec As String  'Variable for holding the token path/filespec that we are
            '                          trying to use

            Dim sSessionQDirPath As String
            sSessionQDirPath = sNewSessionQFilePath & "sessionq"

            sStep = "Creating " & sSessionQDirPath & " if it does not already exist"
            'Under the server state dir we ensure that there is a sessionq subdir 
            If Not Directory.Exists(sSessionQDirPath) Then
                Try
                    Directory.CreateDirectory(sSessionQDirPath)
                Catch exInnerInner As Exception
                    'Log the error, then keep going: this is most likely because another process already
                    '  beat us to it. Later steps will confirm directory/file existence anyway. In any event
                    '  we want the client to be able to get its place in line even if it dies
                    moClientLogUtil.LogOutput(4, _
                                              4, _
                                              sInstanceName, _
                                              sAppName, _
                                              String.Empty, _
                                              "CreateSessionQueueFile:" & sStep & " (another session may have already created the directory); " & _
                                              exInnerInner.Message)
                End Try
            End If

            'Reset the variable used to create a unique file name
            iTokenVar = 999

            'For looping 10 times on file creation attempts
            For iTryTokenFileNumCtr = 0 To 9
                Try

                    sStep = "Attempting to create the session queue file"

                    'Construct the full token name. This is the file in the session queue that represents
                    '  our token for this attempt at obtaining a session on the client side
                    sNewSessionQFileSpec = sNameOnlyWithoutExt & CStr(iTokenVar)
                    ' Each retry after an exception moves the suffix down by one: 999 for the
                    ' first try, 990 for the tenth. A lower suffix sorts ahead of a higher one
                    ' within the same second.
                    iTokenVar -= 1

                    ' The file's content is never read; only its name carries the time and the
                    ' place in line.
                    Dim oToken As FileStream = File.Create(sNewSessionQFilePath & "sessionq" & Path.DirectorySeparatorChar & sNewSessionQFileSpec & ".txt")

                    ' The stream is closed at once so the file is not held open while we wait in
                    ' line.
                    oToken.Dispose()
                    'If we get this far, then the file was created successfully
                    msSessionQueueFileName = sNewSessionQFileSpec
                    bSuccessful = True

                    Exit For

                Catch exInner
                    moClientLogUtil.LogOutput(4, _
                                              4, _
                                              sInstanceName, _
                                              sAppName, _
                                              String.Empty, _
                                              "CreateSessionQueueFile:" & sStep & " (another session may have already created a file with the same name); " & _
                                              exInner.Message)
                End Try
            Next

        Catch exOuter

            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      String.Empty, _
                                      "CreateSessionQueueFile:" & sStep & "; " & _
                                      exOuter.Message)


        End Try

        Return bSuccessful

    End Function

    ''' <summary>
    ''' Moves this client's token one place earlier by renaming it to the next lower number. It must
    ''' be called only after CreateSessionQueueFile has set msSessionQueueFileName.
    ''' </summary>
    Private Function UpdateSessionQueueFile(ByVal sInstanceName As String, _
                                            ByVal sAppName As String, _
                                            ByRef sErrors As String) As Boolean
        'Checks to see if it should update its place in the session queue, and
        '  if it does updates the place by one

        'Returns TRUE if successful

        Dim bSuccessful As Boolean

        Dim sStep As String = ""
        Dim exOuter As Exception

        Try

            'SessionQFileNameParts will be a_b where a is the date/time and b is an integer built from the PID, thread ID and token
            '  This string arry is used to store these 2 parts to enable trivially strightforward decrementing of b
            Dim sSessionQFileNameParts() As String

            Dim sNewSessionQFileSpec As String

            Dim iTryCtr As Integer

            sStep = "Determining location of session queue directory"

            'Build the path to the directory that will be home to the session q file
            Dim sNewSessionQFilePath As String = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                                                 "ServerState" & Path.DirectorySeparatorChar & _
                                                 sAppName & Path.DirectorySeparatorChar

            sStep = "Parsing the existing session queue file name"

            'Split our current session queue file name into 2 parts (date/time and the integer token)
            sSessionQFileNameParts = msSessionQueueFileName.Split(CChar("_"))

            ' Names must hold exactly one "_"; otherwise nothing is renamed and False is returned.
            ' Example: "<time>_10123400056999" becomes "<time>_10123400056998". The number keeps
            ' 14 digits, so it still sorts as text against names with the same time.
            If sSessionQFileNameParts.Length = 2 Then

                'This decrements our place in line by 1
                Dim lPosInLine As Long = CLng(sSessionQFileNameParts(1)) - 1

                For iTryCtr = 0 To 4

                    sStep = "Creating the new session queue file and deleting the old file"

                    Try

                        'Full file name including the decrement to our place in line
                        sNewSessionQFileSpec = sSessionQFileNameParts(0) & "_" & CStr(lPosInLine)
                        ' The new token is created before the old one is deleted, so at no moment
                        ' does this client have no file in the queue. A failed delete leaves two
                        ' tokens, and the lower, newer one sorts first.
                        Dim oToken As FileStream = File.Create(sNewSessionQFilePath & "sessionq" & Path.DirectorySeparatorChar & sNewSessionQFileSpec & ".txt")
                        oToken.Dispose()

                        Try
                            File.Delete(sNewSessionQFilePath & "sessionq" & Path.DirectorySeparatorChar & msSessionQueueFileName & ".txt")
                        Catch exInnner As Exception
                            moClientLogUtil.LogOutput(4, _
                                                      4, _
                                                      sInstanceName, _
                                                      sAppName, _
                                                      String.Empty, _
                                                      "UpdateSessionQueueFile: error deleting the existing session queue file; " & _
                                                      exInnner.Message)
                        End Try

                        msSessionQueueFileName = sNewSessionQFileSpec

                        bSuccessful = True

                        Exit For

                    Catch ex As Exception
                        moClientLogUtil.LogOutput(4, _
                                                  4, _
                                                  sInstanceName, _
                                                  sAppName, _
                                                  String.Empty, _
                                                  "UpdateSessionQueueFile: " & sStep & "; " & _
                                                  ex.Message)
                        ' After a failed create the next attempt uses the next lower number. At
                        ' most five names are tried, and msSessionQueueFileName changes only after
                        ' a create succeeds.
                        lPosInLine -= 1
                    End Try

                Next

            End If


        Catch exOuter
            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      String.Empty, _
                                      "UpdateSessionQueueFile: " & sStep & "; " & _
                                      exOuter.Message)
        End Try

        Return bSuccessful

    End Function

    ''' <summary>
    ''' Returns the token name that sorts first, or an empty string. Callers compare the result with
    ''' msSessionQueueFileName.
    ''' </summary>
    Private Function GetOldestSessionQueueFile(ByVal sInstanceName As String, _
                                               ByVal sAppName As String) As String
        'Returns the name of the oldest file in the sessionq directory for this instance/app

        Dim sStep As String = ""

        Dim sTokenName As String = String.Empty

        Try

            Dim sNewSessionQFilePath As String = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                                             "ServerState" & Path.DirectorySeparatorChar & _
                                             sAppName & Path.DirectorySeparatorChar

            Dim sNewSessionQDirPath As String = sNewSessionQFilePath & "sessionq"
            'Check that the sessionq subdir exists
            sStep = "Checking for existence of " & sNewSessionQDirPath & " directory"
            If Directory.Exists(sNewSessionQDirPath) Then

                Dim sFileList() As String
                sStep = "Getting directory listing of " & sNewSessionQDirPath & " directory"
                sFileList = Directory.GetFiles(sNewSessionQDirPath)

                'ArrayList to hold the contents of sFileList
                Dim alClientsInLine As New ArrayList

                Dim sOneFileSpec As String 'Used to get each element in sfileENtries
                Dim sOneFileNameOnly As String 'Used to store the file name only (date/pid token)

                Dim sOneFileParts() As String

                'Add valid items to the arraylist
                For Each sOneFileSpec In sFileList
                    'Get just the file name
                    sStep = "Parsing file name: " & sOneFileSpec
                    sOneFileNameOnly = Common.ParseTokenFileName(sOneFileSpec)
                    'Get the date/time part (index 0) of the file name
                    sOneFileParts = sOneFileNameOnly.Split(CChar("_"))

                    'Check to see that we have 2 items (date_incrtr)
                    '  Also check that date/time portion of first element can be converted
                    '  to a DateTime
                    If sOneFileParts.Length = 2 Then
                        ' Only names with exactly one "_", a 14-character first part and a first
                        ' part that converts to a date after Date.MinValue count as tokens. Any
                        ' other file in the directory is ignored.
                        If sOneFileParts(0).Length = 14 Then
                            If Common.String1ToDateTime(sOneFileParts(0)) > Date.MinValue Then
                                alClientsInLine.Add(sOneFileNameOnly)
                            End If
                        End If
                    End If

                Next

                ' An empty list is logged as an error and returns an empty string, which the
                ' caller at 919 treats as "we are first".
                If alClientsInLine.Count > 0 Then
                    Dim sArrayAllFiles() As String
                    sStep = "Converting file names list to string array"
                    ' After sorting, tokens from the same second are ordered by the number after
                    ' "_", lowest first. That is why updates decrement rather than increment.
                    sArrayAllFiles = CType(alClientsInLine.ToArray(Type.GetType("System.String")), String())
                    'Sort it
                    Array.Sort(sArrayAllFiles)

                    'Get the first one (should be the oldest one)
                    sTokenName = sArrayAllFiles(0)

                Else
                    moClientLogUtil.LogOutput(1, _
                                              4, _
                                              sInstanceName, _
                                              sAppName, _
                                              String.Empty, _
                                              "GetOldestSessionQueueFile: expecting at least one file in the session queue directory, but none are present")

                End If

            End If

        Catch ex As Exception

                moClientLogUtil.LogOutput(1, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          String.Empty, _
                                        "GetOldestSessionQueueFile: " & sStep & "; " & _
                                        ex.Message)

        End Try

        'Return token name
        GetOldestSessionQueueFile = sTokenName

    End Function

    ''' <summary>
    ''' Fills the ByRef list with the PIDs of running servers that have an AC status file, and
    ''' counts servers with an AC or NAC file.
    ''' </summary>
    Private Function ExistingServerAcceptingConnections(ByVal sInstanceName As String, _
                                                        ByVal sAppName As String, _
                                                        ByRef oAppACProcessesRunningAL As ArrayList, _
                                                        ByRef iTotalACAndNAC As Integer) As Boolean
        'Determines if at least one valid remote process (that is accepting connections) exists
        '  in the instance-specific temp dir for the app specified. This routine will also list
        '  the remote processes (by ID) that are starting or running

        Dim sStep As String = ""
        Dim oAppProcessList As Process
        Dim bRetVal As Boolean
        Dim exOuter As Exception

        Try
            Dim oProcessList() As System.Diagnostics.Process
            Dim sTargetProcessName As String = String.Empty
            Dim sAppStatusDirSpec As String

            sAppStatusDirSpec = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                                "ServerState" & Path.DirectorySeparatorChar & _
                                sAppName & Path.DirectorySeparatorChar

            ' The caller's list is reused and cleared, so it never carries PIDs over from an
            ' earlier pass.
            If oAppACProcessesRunningAL Is Nothing Then
                oAppACProcessesRunningAL = New ArrayList
            Else
                oAppACProcessesRunningAL.Clear()
            End If

            iTotalACAndNAC = 0 'Will be number of starting and running processes

            ' GetProcessesByName takes the name without ".exe". This must match the executable
            ' launched at 1143, or started servers are never found.
            sTargetProcessName = "CTRServer" & sInstanceName

            sStep = "Getting list of " & sTargetProcessName & " processes"

            'Get a listing of the server processes for this instance
            oProcessList = Common.GetProcessesByName(sTargetProcessName)

            sStep = "Comparing process list and file list to determine processes that are accepting connections"

            Dim iFileNum As Integer
            ' The "nac" directory is listed only when "ac" exists. If "ac" exists but "nac" does
            ' not, GetFiles throws. The AC results already gathered stay in the ByRef outputs and
            ' the error is logged.
            If Directory.Exists(sAppStatusDirSpec & "ac") Then

                Dim sAllFileNames() As String
                sAllFileNames = Directory.GetFiles(sAppStatusDirSpec & "ac")
                For iFileNum = 0 To sAllFileNames.Length - 1
                    'Get file listing
                    Dim sOneFileSpec As String = sAllFileNames(iFileNum)

                    'Get the PID portion of the file
                    Dim oIDX As Integer
                    For oIDX = 0 To oProcessList.Length - 1
                        oAppProcessList = oProcessList(oIDX)
                        ' A status file counts only if its name equals the decimal PID of a
                        ' running server process for this instance. Files left by processes that
                        ' have exited are ignored.
                        If Common.ParseTokenFileName(sOneFileSpec) = CStr(oAppProcessList.Id) Then
                            'Add it to the list of available processes
                            oAppACProcessesRunningAL.Add(oAppProcessList.Id)
                            iTotalACAndNAC += 1
                            ' True means at least one matching AC or NAC file. The AC list can
                            ' still be empty, so callers must not read True as "a server is
                            ' accepting connections".
                            bRetVal = True
                        End If
                    Next
                Next

                sStep = "Comparing process list and file list to determine processes that are not accepting connections"

                'Check to see if there are any process IDs for starting/stopped processes (i.e. not accepting connections)
                sAllFileNames = Directory.GetFiles(sAppStatusDirSpec & "nac")
                For iFileNum = 0 To sAllFileNames.Length - 1

                    Dim sNACFileSpec As String = sAllFileNames(iFileNum)

                    'This just adds to the total number of AC and NAC if there is an associated PID for a NAC 
                    Dim oIDX As Integer
                    For oIDX = 0 To oProcessList.Length - 1
                        oAppProcessList = oProcessList(oIDX)
                        If Common.ParseTokenFileName(sNACFileSpec) = CStr(oAppProcessList.Id) Then
                            iTotalACAndNAC += 1
                            bRetVal = True
                        End If
                    Next

                Next
            End If

        Catch exOuter
            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      String.Empty, _
                                      "ExistingServerAcceptingConnections: " & sStep & "; " & _
                                      exOuter.Message)

        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Rebuilds the channel from the session id and asks that server to resume the session. The
    ''' ByRef proxy is set even when the resume fails.
    ''' </summary>
    Private Function ResumeSession(ByVal sSessionID As String, _
                                   ByRef oHostWorker As CTSHost.HostWorker) As Boolean
        'Takes the session id and uses it to connect and potentially resume
        '  an existing session

        Dim sStep As String = ""
        Dim sIpcChannelNameFromID() As String
        Dim bSuccessful As Boolean
        Dim sChannelName As String
        Dim exOuter As Exception

        Try

            sStep = "Constructing ipc channel name from session id elements"
            If sSessionID IsNot Nothing Then
                sIpcChannelNameFromID = sSessionID.Split(CChar("+"))

                ' A session id must split on "+" into exactly five parts, and parts 1-3 form the
                ' IPC channel name. Instance or app names that contain "+" make the count differ,
                ' and the id is ignored.
                If sIpcChannelNameFromID.Length() = 5 Then
                    sChannelName = sIpcChannelNameFromID(1) & "+" & sIpcChannelNameFromID(2) & "+" & sIpcChannelNameFromID(3)

                    ' Activator.GetObject only builds a proxy and does not contact the server. An
                    ' unreachable server shows up as an exception from the ResumeSession call,
                    ' which is logged and returns False.
                    sStep = "Connecting to remote object and attempting to resume session"

                    oHostWorker = CType(Activator.GetObject(moHostWorkerType, "ipc://" & sChannelName & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)

                    If oHostWorker IsNot Nothing Then
                        bSuccessful = oHostWorker.ResumeSession(sSessionID)
                    End If

                End If
            End If

        Catch exOuter
            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      String.Empty, _
                                      String.Empty, _
                                      sSessionID, _
                                      "ResumeSession: " & sStep & "; " & _
                                      exOuter.Message)
        End Try

        Return bSuccessful

    End Function

#End Region

#Region "Core Session Management"

    ''' <summary>
    ''' Every failure is caught and logged, so a call made only for cleanup cannot throw.
    ''' </summary>
    Public Sub ReleaseSession(ByVal sSessionID As String)

        'Releases the session specified by calling a method on the remote object.
        '  This call NEVER throws an Exception, even if it cannot release
        '  the session. If there is a problem with releasing the session, it will be logged.

        Dim sStep As String = ""
        Dim sIpcChannelNameFromID() As String
        Dim sChannelName As String
        Dim oHostWorker As CTSHost.HostWorker
        Dim exOuter As Exception

        Try

            sStep = "Constructing ipc channel name from session id elements"
            If sSessionID IsNot Nothing Then
                sIpcChannelNameFromID = sSessionID.Split(CChar("+"))

                ' A malformed or null id is skipped without a log entry.
                If sIpcChannelNameFromID.Length() = 5 Then
                    sChannelName = sIpcChannelNameFromID(1) & "+" & sIpcChannelNameFromID(2) & "+" & sIpcChannelNameFromID(3)

                    sStep = "Connecting to remote object and attempting to release session"

                    oHostWorker = CType(Activator.GetObject(moHostWorkerType, "ipc://" & sChannelName & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)
                    If oHostWorker IsNot Nothing Then
                        oHostWorker.ReleaseSession(sSessionID)
                    End If

                End If
            End If

        Catch exOuter
            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      String.Empty, _
                                      String.Empty, _
                                      sSessionID, _
                                      "ReleaseSession: " & sStep & "; " & _
                                      exOuter.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The caller must give an instance/app pair present in SystemSettings.config; see 888. On
    ''' return oHostWorker is the proxy of the server that granted the session.
    ''' </summary>
    Private Function ObtainSessionInternal(ByRef sSessionID As String, _
                                           ByVal sInstanceName As String, _
                                           ByVal sAppName As String, _
                                           ByRef iSessionRejCode As Integer, _
                                           ByRef oHostWorker As CTSHost.HostWorker) As Boolean
        'Obtains a session if possible

        'This routine has four parts. The first part is dropping a file into
        '  session queue to get a place in line. The second part is checking
        '  to see if an existing remote process is available (and obtaining the
        '  session on that remote process if it is). The third part is
        '  starting a remote server process if necessary. The fourth part is
        '  waiting for one of the servers to come online and then obtaining a 
        '  session from it.

        Dim bSuccessful As Boolean
        Dim sStep As String = ""

        Dim dtTimeWhenWaitGivenUp As Date
        Dim iRemotePID As Integer
        Dim iAttemptsAtClientDeadCheck As Integer

        Dim exOuter As Exception

        Try

            Dim iNumAppNACAndAC As Integer 'Number of remote processes that are either AC or NAC
            Dim bNewServerObtained As Boolean 'True if DsktpInteract successfully starts a server on this machine
            Dim bNewServerStartLatestAttempt As Boolean 'True if we have already tried to start a server directly
            Dim iMaxRemoteProcesses As Integer  'Limit on how many remote processes this instance/app can create on this client machine
            Dim bCreateNewServer As Boolean 'True if we should create a new server in this attempt

            'This is the max number of seconds that a client should wait when attempting to obtain this session
            '  Config is done via the settings.config file
            Dim iMaxSecondsWaitInitSession As Integer

            Dim sIpcChannelName As String = String.Empty
            Dim sErrors As String = String.Empty
            Dim sSessionQueueDirPath As String
            Dim sCurrentFirstInLineTokenName As String = String.Empty
            Dim sLastFirstInLineTokenName As String = String.Empty

            'Used to decide when to delete a client dead queue file
            Dim iMaxRetryCtr As Integer = 3 'Do max of 3 passes (each one 3/4 sec) through the wait loop w/o moving up before deleting file

            Dim bFirstInLineForObtainingSession As Boolean 'True if we are first in line and at least one remote process exists that is accepting connections (but we haven't yet obtained a session)

            Dim oThisAppSettings As AppSettingsStruct

            'Process IDs of the remote processes that are accepting connections
            Dim alNACRemoteProcessIDs As New ArrayList

            ' Replaced by a remoting proxy at 1092 when a helper process exists.
            Dim oDsktpInteract As New CTDsktpInteract.DsktpWorker

            'Initialize session rejection code
            iSessionRejCode = 10006

            sStep = "Evaluating config settings for this instance/application"

            'Get configurable settings first
            oThisAppSettings = CType(moAppSettingsHT.Item(sInstanceName.ToUpper & "|" & sAppName.ToUpper), AppSettingsStruct)
            ' If the instance/app pair has no entry in the settings table, converting Nothing
            ' gives a zeroed structure. The wait limit is then 0, the deadline is now, neither
            ' loop runs and the call fails with the timeout message. The process limit is also 0,
            ' so no server is started.
            iMaxSecondsWaitInitSession = oThisAppSettings.MaxSecondsWaitInitSession
            iMaxRemoteProcesses = oThisAppSettings.MaxRemoteProcesses

            'By default, build path to ServerState for this instance/app
            'Build the path to the directory that will be home to the session q file
            sSessionQueueDirPath = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                                   "ServerState" & Path.DirectorySeparatorChar & _
                                    sAppName & Path.DirectorySeparatorChar

            ' The deadline is computed once, in UTC so clock changes for daylight saving do not
            ' move it. Both wait loops share it, so queueing plus server startup together take at
            ' most MaxSecondsWaitInitSession seconds (60 by default).
            dtTimeWhenWaitGivenUp = DateAdd(DateInterval.Second, iMaxSecondsWaitInitSession, Now.ToUniversalTime)

            sStep = "Dropping a file to get a place in line for getting a session"
            'This will place a file in the session queue directory
            If Not CreateSessionQueueFile(sInstanceName, _
                                          sAppName, _
                                          sErrors) Then
                Throw New Exception(sErrors)
            End If

            'Give the file a chance to get into the sessionq dir
            Thread.Sleep(miSessionArbitPauseMills)

            'The process of starting remote object is only allowed to continue if the client
            '  is first in line OR if the time from when the thread was instantiated is
            '  longer than the tolerance for creating a remote object.
            While Now.ToUniversalTime < dtTimeWhenWaitGivenUp

                sStep = "Determining which file is first in line"

                sCurrentFirstInLineTokenName = GetOldestSessionQueueFile(sInstanceName, sAppName)

                ' An empty result means the directory is missing, holds no valid token or could
                ' not be read. The client then treats itself as first in line, so an unreadable
                ' queue does not block the obtain until the deadline.
                If sCurrentFirstInLineTokenName = String.Empty Then
                    sCurrentFirstInLineTokenName = msSessionQueueFileName
                End If

                If sCurrentFirstInLineTokenName = msSessionQueueFileName Then 'This means we are first in line...
                    bFirstInLineForObtainingSession = True
                    Exit While
                Else
                    ' Only a head token that stays the same across consecutive passes counts
                    ' toward the dead-client check. A new head is first recorded at 969 with the
                    ' count at zero, so deletion takes one recording pass plus iMaxRetryCtr
                    ' counting passes.
                    If sCurrentFirstInLineTokenName = sLastFirstInLineTokenName Then
                        'If the queue file that is first in line hasn't changed after iMaxRetryCtr attempts to get a session,
                        '  then consider this client dead and delete the file

                        'First, send a query to find out if there is an existing
                        '  remote object. If there is, then just continue
                        'If not, then assume this client is dead and delete the file
                        iNumAppNACAndAC = 0
                        ' The list is refilled here, so the count at 942 reflects this pass only.
                        If ExistingServerAcceptingConnections(sInstanceName, sAppName, alNACRemoteProcessIDs, iNumAppNACAndAC) Then
                            'If the server is accepting connections, we are just waiting for a turn to obtain a session
                            iAttemptsAtClientDeadCheck += 1
                        Else
                            'If there is not a process accepting connections, then check
                            '  to see if we are below the max allowed remote processes
                            If alNACRemoteProcessIDs.Count < iMaxRemoteProcesses Then
                                iAttemptsAtClientDeadCheck += 1
                            Else
                                'If are are above the max allowed remote processes, then
                                '  do not count this as attempts after client dead
                                iAttemptsAtClientDeadCheck = 0
                            End If
                        End If
                        ' Worked example with the defaults: one pass records the head and three
                        ' passes raise the count to 3, so four passes of 750 ms, about 3 seconds,
                        ' go by before the head's file is deleted. Resetting the count at 946
                        ' delays deletion while the process limit is reached.
                        If iAttemptsAtClientDeadCheck >= iMaxRetryCtr Then
                            moClientLogUtil.LogOutput(4, _
                                                      4, _
                                                      sInstanceName, _
                                                      sAppName, _
                                                      sSessionID, _
                                                      "ObtainSessionInternal: deleting the session queue file from a client that appears to have abandoned it")
                            Try
                                File.Delete(sSessionQueueDirPath & "sessionq" & Path.DirectorySeparatorChar & sCurrentFirstInLineTokenName & ".txt")
                            Catch exInner As Exception
                                moClientLogUtil.LogOutput(4, _
                                                          4, _
                                                          sInstanceName, _
                                                          sAppName, _
                                                          sSessionID, _
                                                          "ObtainSessionInternal: " & sStep & "; " & _
                                                          exInner.Message)
                            End Try
                        End If
                    Else
                        ' A new head token restarts the dead-client count, so each client at the
                        ' head gets a full set of passes before deletion.
                        sLastFirstInLineTokenName = sCurrentFirstInLineTokenName
                        iAttemptsAtClientDeadCheck = 0
                    End If
                End If

                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "ObtainSessionInternal: still not first in line to obtain a session, so waiting")

                Thread.Sleep(miInitSessionCheckMills)

            End While

            ' Getting here without being first in line means the deadline passed during the queue
            ' wait. Our token file is not deleted on this path; another waiter's dead-client check
            ' at 957 can remove it.
            If bFirstInLineForObtainingSession = False Then
                Throw New Exception("Timeout expired while waiting for session")
            End If


            'By this point, we are first in line and ready to get a session either from an existing
            '  remote process or a remote process that was started for us
            While Now.ToUniversalTime < dtTimeWhenWaitGivenUp

                iNumAppNACAndAC = 0
                'iNumAppNACAndAC will reflect the number of AC and NAC processes at the moment that we make the call
                If ExistingServerAcceptingConnections(sInstanceName, sAppName, alNACRemoteProcessIDs, iNumAppNACAndAC) Then

                    ' The list holds the AC PIDs found by the call just above, in directory
                    ' listing order. The first server that grants a session ends the loop.
                    For Each iRemotePID In alNACRemoteProcessIDs

                        ' Each PID has its own Try, so a server that fails or has exited is logged
                        ' and the next PID in the list is tried.
                        Try

                            ' The channel name is PID+Instance+App. This is the same form
                            ' ResumeSession and ReleaseSession rebuild from parts 1-3 of a session
                            ' id.
                            sStep = "Getting reference to remote object via server remoting channel"
                            moClientLogUtil.LogOutput(4, _
                                                      4, _
                                                      sInstanceName, _
                                                      sAppName, _
                                                      sSessionID, _
                                                      "ObtainSessionInternal: " & sStep)

                            'Assume that the remote IPC channel that will be used will be
                            '  RemotePID+InstanceName+Application
                            sIpcChannelName = iRemotePID & "+" & sInstanceName & "+" & sAppName

                            'Note that when we create this objloc, we always create it with a "/" on the END
                            '  i.e. RemoteObjLoc/. This is how it is done when it is created by the server.
                            '  It IS important that the "/" be in the RemoteObjLoc. If the
                            '  "/" is not present, then an exception will be thrown by
                            '  GetObject().
                            oHostWorker = CType(Activator.GetObject(moHostWorkerType, "ipc://" & sIpcChannelName & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)

                            If oHostWorker IsNot Nothing Then

                                sStep = "Calling ObtainSession on the remote object"
                                moClientLogUtil.LogOutput(4, _
                                                          4, _
                                                          sInstanceName, _
                                                          sAppName, _
                                                          sSessionID, _
                                                          "ObtainSessionInternal: " & sStep)

                                ' sSessionID and iSessionRejCode are passed ByRef to the remote
                                ' call, so on return they hold whatever the server set.
                                If oHostWorker.ObtainSession(sSessionID, _
                                                             iSessionRejCode) Then
                                    bSuccessful = True

                                    Try

                                        ' The token is removed as soon as a session is granted, so
                                        ' waiting clients can move up before this call returns.
                                        sStep = "Deleting session queue file since we have obtained a session"
                                        'Delete the session queue file
                                        File.Delete(sSessionQueueDirPath & "sessionq" & Path.DirectorySeparatorChar & msSessionQueueFileName & ".txt")
                                    Catch ex As Exception
                                        moClientLogUtil.LogOutput(4, _
                                                                  4, _
                                                                  sInstanceName, _
                                                                  sAppName, _
                                                                  sSessionID, _
                                                                  "ObtainSessionInternal: " & sStep & "; " & _
                                                                  ex.Message)
                                    End Try

                                    'Exit the for loop and then exit the while loop
                                    Exit For

                                End If
                            End If

                        Catch exInner As Exception
                            moClientLogUtil.LogOutput(4, _
                                                      4, _
                                                      sInstanceName, _
                                                      sAppName, _
                                                      sSessionID, _
                                                      "ObtainSessionInternal: " & sStep & "; " & _
                                                      exInner.Message)
                        End Try
                    Next

                    If bSuccessful Then
                        'Exit the While...loop if we have obtained a session
                        Exit While
                    End If

                End If

                ' A new server is considered only when no existing server gave a session and the
                ' AC plus NAC count from this pass is below the configured limit. Starting servers
                ' counted as NAC keep this from launching more than the limit.
                If bSuccessful = False And _
                   iNumAppNACAndAC < iMaxRemoteProcesses And _
                   bNewServerStartLatestAttempt = False Then

                    sStep = "Determining if desktop access should be allowed"
                    CheckInstanceAppAllowsDsktpAccess(sInstanceName, sAppName, bCreateNewServer, sErrors)

                    If bCreateNewServer Then

                        'We want to see if an DsktpInteract process exists that can create a new server
                        Try

                            sStep = "Confirming that DsktpInteract process is running"
                            Dim atDsktpIAProcesses() As Process 'Array to store existing desktop interact processes
                            atDsktpIAProcesses = Common.GetProcessesByName("CTDsktpInteract")

                            'Only support a max of one DsktpInteract process right now
                            If atDsktpIAProcesses.Length > 0 Then
                                ' Only the first CTDsktpInteract process found is used. Its
                                ' endpoint name is "CTDsktpInteract" followed by its PID.
                                oDsktpInteract = CType(Activator.GetObject(moDsktpWorkerType, "ipc://CTDsktpInteract" & CStr(atDsktpIAProcesses(0).Id) & "/CTREMOTEOBJLOC"), CTDsktpInteract.DsktpWorker)
                                ' Zeroed before the call so that a nonzero PID afterwards shows
                                ' the helper started a server.
                                iRemotePID = 0
                                If Not oDsktpInteract.StartNewServer(sInstanceName, sAppName, iRemotePID, sErrors) Then
                                    moClientLogUtil.LogOutput(4, _
                                                              4, _
                                                              sInstanceName, _
                                                              sAppName, _
                                                              sSessionID, _
                                                              "ObtainSessionInternal: unable to start new server via DsktpInteract" & sErrors)
                                End If

                                ' A failed StartNewServer is logged but does not stop this check,
                                ' so any PID the helper set is still used.
                                If iRemotePID <> 0 Then
                                    'We will want the RemoteID from DsktpInteract if we could create the server
                                    sIpcChannelName = iRemotePID & "+" & sInstanceName & "+" & sAppName
                                    bNewServerObtained = True
                                End If

                            End If

                        Catch exInner As Exception
                            moClientLogUtil.LogOutput(4, _
                                                      4, _
                                                      sInstanceName, _
                                                      sAppName, _
                                                      sSessionID, _
                                                      "ObtainSessionInternal: " & sStep & "; " & _
                                                      exInner.Message)
                        End Try

                    End If

                    ' Reached when desktop interaction is not allowed for the pair, when no helper
                    ' process runs, or when the helper gave no PID.
                    If bNewServerObtained = False Then
                        'If we cannot start a server from the DsktpInteract process, then launch one directly

                        sStep = "Starting a new server because any existing servers are not accepting connections and we are below the allowed number of servers"
                        moClientLogUtil.LogOutput(4, _
                                                  4, _
                                                  sInstanceName, _
                                                  sAppName, _
                                                  sSessionID, _
                                                  "ObtainSessionInternal: " & sStep)

                        ' This flag is never reset within a call, so a direct launch happens at
                        ' most once per obtain. A start through the desktop helper does not set
                        ' it, so later passes may ask the helper again while the count stays under
                        ' the limit.
                        bNewServerStartLatestAttempt = True

                        Dim newProcStartInfo As New ProcessStartInfo
                        Dim bShowServerConsole As Boolean

                        'Check to see if the server should run with a visible window
                        bShowServerConsole = Common.GetShowServerConsoleFlag(sErrors)

                        sErrors = String.Empty
                        ' The executable name is built per instance, so each instance needs its
                        ' own CTRServer<Instance>.exe in the Bin directory.
                        newProcStartInfo.FileName = msExePath & "CTRServer" & sInstanceName & ".exe"

                        'Specify that the server should be launched with a window if
                        '  bShowServerConsole is True
                        newProcStartInfo.CreateNoWindow = Not bShowServerConsole
                        ' CreateNoWindow takes effect only when UseShellExecute is False.
                        newProcStartInfo.UseShellExecute = False
                        ' The server gets input of its own, not the client's console.
                        newProcStartInfo.RedirectStandardInput = True
                        ' The app name is passed as the sole command-line argument, so an app name
                        ' containing spaces reaches the server as several arguments.
                        newProcStartInfo.Arguments = sAppName

                        'Start the server process
                        Dim StartedProcess As Process = Process.Start(newProcStartInfo)
                        sIpcChannelName = iRemotePID & "+" & sInstanceName & "+" & sAppName

                    End If

                End If

                ' Each pass while first in line renames our token to a lower number. Other waiters
                ' see the head name change, which resets their dead-client count at 969-970. So a
                ' client that is still waiting is never deleted as abandoned, and the lower number
                ' keeps it at the head.
                UpdateSessionQueueFile(sInstanceName, _
                                       sAppName, _
                                       sErrors)

                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "ObtainSessionInternal: First in line for a session, but still cannot obtain one, so waiting")
                Thread.Sleep(miInitSessionCheckMills)

            End While

            If bSuccessful Then

                ' Only success sets the code to 0. A failure keeps 10006 unless a server's
                ' ObtainSession wrote another value.
                iSessionRejCode = 0

                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "ObtainSessionInternal: Succeeded in obtaining session")

                Try
                    ' File.Delete raises no error when the file no longer exists, so this second
                    ' delete is a no-op after the one at 1037.
                    sStep = "Obtained a session, so deleting our session queue file"
                    'Delete the session queue file

                    File.Delete(sSessionQueueDirPath & "sessionq" & Path.DirectorySeparatorChar & msSessionQueueFileName & ".txt")
                Catch ex As Exception
                    moClientLogUtil.LogOutput(4, _
                                              4, _
                                              sInstanceName, _
                                              sAppName, _
                                              sSessionID, _
                                              "ObtainSessionInternal: " & sStep & "; " & _
                                              ex.Message)
                End Try


            Else

                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "ObtainSessionInternal: Not able to obtain a session")

            End If

        Catch exOuter

            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      sSessionID, _
                                      "ObtainSessionInternal: " & sStep & "; " & _
                                      exOuter.Message)

        End Try

        Return bSuccessful

    End Function

    Public Overloads Function JSObtainSession(ByVal sInstanceName As String, _
                                               ByVal sAppName As String) As LanviTra.JSSessionReturnStruct

        Dim oReturnStruct As New LanviTra.JSSessionReturnStruct

        Try
            'Attempt to obtain a session
            oReturnStruct.SessionID = String.Empty
            ' These starting values are what the caller receives if anything below throws.
            oReturnStruct.RejectCode = 10001
            oReturnStruct.ReturnValue = False

            ' The structure's fields are passed ByRef, so ObtainSession fills SessionID and
            ' RejectCode in place.
            oReturnStruct.ReturnValue = ObtainSession(oReturnStruct.SessionID, _
                                                       sInstanceName, _
                                                       sAppName, _
                                                       oReturnStruct.RejectCode)
        Catch
        End Try

        Return oReturnStruct

    End Function

    Public Overloads Function ObtainSession(ByRef sSessionID As String, _
                                            ByVal sInstanceName As String, _
                                            ByVal sAppName As String, _
                                            ByRef iSessionRejCode As Integer) As Boolean
        'Returns True if we can obtain a session
        'sSessionID will contain the session ID
        'iSessionRejCode will contain a reason code just in case the call fails

        Dim bSuccessful As Boolean
        Dim sStep As String = ""

        Dim exOuter As Exception

        Try

            ' The local instance is replaced by ObtainSessionInternal when a server grants a
            ' session. Only the session id leaves this method; later calls reconnect through it.
            Dim oHostWorker As New CTSHost.HostWorker

            bSuccessful = _
                ObtainSessionInternal(sSessionID, _
                                      sInstanceName, _
                                      sAppName, _
                                      iSessionRejCode, _
                                      oHostWorker)

        Catch exOuter
            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      sSessionID, _
                                      "ObtainSession: " & _
                                      exOuter.Message)
        End Try

        Return bSuccessful

    End Function

    Public Overloads Function JSBasicRoutineCall1(ByVal sSessionID As String, _
                                   ByVal sInstanceName As String, _
                                   ByVal sAppName As String, _
                                   ByVal sRoutine As String, _
                                   ByVal oInputAL As ArrayList, _
                                   ByVal oReqOriginAL As ArrayList) As LanviTra.JSBasicCall1RetStruct

        Dim oReturnStruct As New LanviTra.JSBasicCall1RetStruct

        Try

            'Initialize required fields of return struct
            oReturnStruct.OutputAL = New ArrayList
            oReturnStruct.ErrorAL = New ArrayList
            oReturnStruct.WarningAL = New ArrayList

            'Return value is used to indicate whether or not the call was made to a routine. It
            '  does NOT indicate whether or not BIT ended the transaction successfully.
            oReturnStruct.ReturnValue = False

            ' The three lists are created above so the ByRef call always has non-null lists to
            ' fill.
            oReturnStruct.ReturnValue = BasicRoutineCall1(sSessionID, _
                                                           sInstanceName, _
                                                           sAppName, _
                                                           sRoutine, _
                                                           oInputAL, _
                                                           oReqOriginAL, _
                                                           oReturnStruct.OutputAL, _
                                                           oReturnStruct.ErrorAL, _
                                                           oReturnStruct.WarningAL)

        Catch

        End Try

        Return oReturnStruct

    End Function

    ''' <summary>
    ''' sInstanceName and sAppName are needed only when the session id is blank; a five-part id
    ''' supplies them.
    ''' </summary>
    Public Overloads Function BasicRoutineCall1(ByVal sSessionID As String, _
                                   ByVal sInstanceName As String, _
                                   ByVal sAppName As String, _
                                   ByVal sRoutine As String, _
                                   ByVal oInputAL As ArrayList, _
                                   ByVal oReqOriginAL As ArrayList, _
                                   ByRef oOutputAL As ArrayList, _
                                   ByRef oErrorsAL As ArrayList, _
                                   ByRef oWarningsAL As ArrayList) As Boolean
        'Make a synchronous call to a specific routine in a specific remote server
        '  process in a project.

        'Returns TRUE if a call is made to a routine in a remote server process.THIS DOES NOT INDICATE ANYTHING
        '  ABOUT WHETHER OR NOT THE ROUTINE SUCCESSFULLY EXECUTED IN BIT!
        'Returns FALSE if no call is made (always caused by inappropriate input on the call)

        Dim bCallMade As Boolean
        'Used to store status messages when calling a remote process
        Dim sStep As String = ""

        Dim exOuter As Exception

        Try

            Dim bSingleCallSession As Boolean 'True if we did not have a session going in; keeps us from doing relissession
            Dim sTemp As String 'For arbitrary temporary uses

            Dim iSessionRejCode As Integer 'This will capture the reason code from a rejected session

            'Check for obvious exception conditions
            sStep = "Checking incoming method call parameters"

            sTemp = "" 'Used to hold things like file names 

            If oErrorsAL Is Nothing Then oErrorsAL = New ArrayList
            If sRoutine Is Nothing Then sRoutine = ""
            If sRoutine.Length = 0 Then
                'We need a routine to call
                oErrorsAL.Add(CStr(13001))
                oErrorsAL.Add("No routine to call specified")
                Return False
            End If

            'Assure non-null strings so Length property does not crash
            If sSessionID Is Nothing Then sSessionID = ""
            If sAppName Is Nothing Then sAppName = ""
            If sInstanceName Is Nothing Then sInstanceName = ""
            If oInputAL Is Nothing Then oInputAL = New ArrayList
            If oReqOriginAL Is Nothing Then oReqOriginAL = New ArrayList
            If oOutputAL Is Nothing Then oOutputAL = New ArrayList
            If oErrorsAL Is Nothing Then oErrorsAL = New ArrayList
            If oWarningsAL Is Nothing Then oWarningsAL = New ArrayList
            If oOutputAL.Count > 0 Then oOutputAL.Clear()
            If oErrorsAL.Count > 0 Then oErrorsAL.Clear()
            If oWarningsAL.Count > 0 Then oWarningsAL.Clear()

            'The Single-Call operation has a blank SessionID. This is the only
            '  case where the SessionID will be blank when calling this routine
            If sSessionID.Length = 0 Then
                ' A blank id makes this a single-call use: obtain a session, make the call, then
                ' release the session at 1492.
                bSingleCallSession = True
            Else
                Dim sSessIDChunks() As String
                sSessIDChunks = sSessionID.Split(CChar("+"))
                ' Example: "x+1234+INST+APP+y" sets the instance to INST and the app to APP,
                ' overriding the names passed in. Ids with another part count keep the passed
                ' names.
                If sSessIDChunks.Length = 5 Then
                    sInstanceName = sSessIDChunks(2)
                    sAppName = sSessIDChunks(3)
                End If
            End If

            If sAppName.Length = 0 Then
                'We need an app name
                oErrorsAL.Add(CStr(13002))
                oErrorsAL.Add("Cannot identify app for routine call; session id received was " & sSessionID)
                Return False
            End If

            If sInstanceName.Length = 0 Then
                'We need an instance name
                oErrorsAL.Add(CStr(13003))
                oErrorsAL.Add("Cannot identify instance for routine call; session id received was " & sSessionID)
                Return False
            End If

            Dim hwHostWorker As New CTSHost.HostWorker

            'If we have a single call session (i.e. no session id passed in), we need to try to
            '  obtain a session and then make our call on that session. To keep from slopiness,
            '  we should not call HostWorker.RelisinstInteractionSession in a single call scenario; rather
            '  the session should be released immediately
            If bSingleCallSession Then
                sStep = "This is a single-call session, so attempting to obtain a session"
                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "BasicRoutineCall1: " & sStep)

                ' The rejection code from the obtain is reported as the first error entry, as a
                ' string.
                If Not ObtainSessionInternal(sSessionID, _
                                             sInstanceName, _
                                             sAppName, _
                                             iSessionRejCode, _
                                             hwHostWorker) Then
                    'If we can't get a session, then record the error and exit immediately
                    oErrorsAL.Add(CStr(iSessionRejCode))
                    oErrorsAL.Add("Unable to obtain session")
                    Return False

                End If
            Else

                'If we are NOT trying to first obtain a session, we are attempting to
                '  resume an existing session and make a call on that session

                sStep = "Attempting to resume an existing session in order to make the call on the remote object"
                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "BasicRoutineCall1: " & sStep)

                'We took a session already, so we have all the info needed to
                '  change the state of the basic executive
                If Not ResumeSession(sSessionID, _
                                     hwHostWorker) Then
                    'If we can't resume a session, then record the error and exit immediately
                    oErrorsAL.Add(CStr(12005))
                    oErrorsAL.Add("Unable to resume session")
                    Return False

                End If

            End If

            sStep = "Calling BasicRoutineCall1 on the remote object"
            moClientLogUtil.LogOutput(4, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      sSessionID, _
                                      "BasicRoutineCall1: " & sStep)

            ' Set just before the remote call, so only an exception from the call itself adds
            ' 12004 and its message to the errors. Earlier failures are only logged. The value
            ' returned is the remote routine's own Boolean result.
            bCallMade = True

            'Call the executive routine. When this call returns, we will
            '  either have a FALSE meaning that there was a problem with the
            '  transaction being committed or a TRUE meaning that the transaction
            '  was committed successfully.
            Try
                BasicRoutineCall1 = _
                                hwHostWorker.BasicRoutineCall1(sSessionID, _
                                                               sRoutine, _
                                                               oInputAL, _
                                                               oReqOriginAL, _
                                                               oOutputAL, _
                                                               oErrorsAL, _
                                                               oWarningsAL)
            Catch exCall As Exception
                If bSingleCallSession Then ReleaseSession(sSessionID)
                Throw
            End Try

            If bSingleCallSession Then
                sStep = "This is a single-call session, so attempting to release the session since we are done with the remote call"
                moClientLogUtil.LogOutput(4, _
                                          4, _
                                          sInstanceName, _
                                          sAppName, _
                                          sSessionID, _
                                          "BasicRoutineCall1: " & sStep)

                Try
                    ReleaseSession(sSessionID)
                Catch exInner As Exception
                    oWarningsAL.Add(LanviTra.Constants.ObtainSessionRejectReason.ErrReleasingSession)
                    oWarningsAL.Add(exInner.Message)
                End Try
            End If

        Catch exOuter
            If bCallMade = True Then
                oErrorsAL.Add(CStr(12004))
                oErrorsAL.Add(exOuter.Message)
            End If

            moClientLogUtil.LogOutput(1, _
                                      4, _
                                      sInstanceName, _
                                      sAppName, _
                                      sSessionID, _
                                      "BasicRoutineCall1: " & sStep & "; " & _
                                      exOuter.Message)

        End Try

        Return BasicRoutineCall1
    End Function

    ''' <summary>
    ''' Reads only the cached settings, so a change to the file takes effect only in a new
    ''' SessionEntry.
    ''' </summary>
    Private Function CheckInstanceAppAllowsDsktpAccess(ByVal sInstance As String, _
                                    ByVal sApp As String, _
                                    ByRef bAllowsAccess As Boolean, _
                                    ByRef sErrors As String) As Boolean
        'This checks app settings and determines if the instance/app is allowed to
        '  interact directly with the desktop

        Try

            'Settings are keyed by the upper-case instance and app names
            Dim oInstanceApp As String = UCase(sInstance) & "|" & UCase(sApp)

            ' Looked up with the same upper-case "INSTANCE|APP" key that ReadSystemConfigEntries
            ' stores.
            If moAppSettingsHT.ContainsKey(oInstanceApp) Then
                Dim oThisAppSettings As AppSettingsStruct

                oThisAppSettings = CType(moAppSettingsHT.Item(oInstanceApp), AppSettingsStruct)
                ' bAllowsAccess is only ever set to True here. A missing pair or a False setting
                ' leaves the caller's value unchanged.
                If oThisAppSettings.AllowDsktpInteract Then
                    bAllowsAccess = True
                End If
            End If

            ' True means the lookup ran; whether access is allowed comes back in bAllowsAccess.
            CheckInstanceAppAllowsDsktpAccess = True

        Catch ex As Exception

            sErrors = ex.Message

        End Try


    End Function
#End Region

End Class
