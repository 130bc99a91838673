Imports System.Xml

''' <summary>
''' An install by layout.sh (the programs into a temporary folder, then CTUtils -i, which lays the
''' data tree out anew) from the Release build, CTSIPC_HOME pointing at it. Inst1 keeps the shipped settings; Inst2's App1 runs the test routines of
''' HostRoutines on its events and drops sessions idle for 4 seconds. Servers left running are
''' ended at the close.
''' </summary>
Public Class HostInstall
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own home folder under the temporary path, named by a fresh GUID in the
    ''' compact "N" form, so separate runs never share program files.
    ''' </summary>
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "ctsipc-host-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The data tree lives under the machine-wide common application data folder rather than under
    ''' Home. The constructor deletes it before layout, so CTUtils -i lays it out from nothing.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Obvezo")
    Public ReadOnly InstallOutput As String
    ''' <summary>
    ''' The nearest ancestor of the test's base directory that holds layout.sh. The paths to the
    ''' stubs and to the web service source start from here.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' Hosts started by StartWebService, all killed in Dispose.
    ''' </summary>
    Private ReadOnly moWebHosts As New List(Of Process)
    Public ReadOnly PeerFolder As String = Path.Combine(Home, "peer")
    Public Const PIN As String = "2468"
    ''' <summary>
    ''' Started once by the constructor. moMsgWorker, by contrast, starts only on demand.
    ''' </summary>
    Private ReadOnly moPeer As Process
    Private moMsgWorker As Process

    ''' <summary>
    ''' The order matters. The config files and Inst2's Routines folder exist only after layout.sh
    ''' has run, and the environment variables must be set before any child process starts so that
    ''' each child inherits them.
    ''' </summary>
    Public Sub New()
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(sRoot, "layout.sh"))
            ' Trimming the trailing slash makes GetDirectoryName drop one whole folder. For
            ' example, "/a/b/bin/" becomes "/a/b", not "/a/b/bin".
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd("/"c))
        End While
        Root = sRoot
        If Directory.Exists(Data) Then Directory.Delete(Data, True)
        Dim oLayout As Process = Process.Start(New ProcessStartInfo("bash", String.Join(" ", {Path.Combine(sRoot, "layout.sh"), Home})) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading standard output to the end before WaitForExit keeps the child from blocking on a
        ' full pipe.
        InstallOutput = oLayout.StandardOutput.ReadToEnd()
        oLayout.WaitForExit()
        ' A nonzero exit fails the fixture's construction, so the tests that share it fail.
        Assert.Equal(0, oLayout.ExitCode)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostRoutines.dll"), Path.Combine(Data, "Inst2", "Routines", "HostRoutines.dll"))
        ' Each "Class|Interface" entry adds an element named by the upper-cased class. For
        ' example, "PoolSetup|IBasicServerOp1" gives POOLSETUP with File HostRoutines.dll, Class
        ' HostRoutines.PoolSetup and Interface IBasicServerOp1. The event bindings below refer to
        ' routines by these upper-case names.
        EditConfig("ManageRoutines", Sub(oDoc)
                                         For Each sClass In {"PoolSetup|IBasicServerOp1", "SessionMarker|IBasicSessionOp1", "Probe|IBasicRoutineRun1"}
                                             Dim oRoutine = oDoc.DocumentElement("Routines").AppendChild(oDoc.CreateElement(sClass.Split("|"c)(0).ToUpper))
                                             oRoutine.AppendChild(oDoc.CreateElement("File")).InnerText = "HostRoutines.dll"
                                             oRoutine.AppendChild(oDoc.CreateElement("Class")).InnerText = "HostRoutines." & sClass.Split("|"c)(0)
                                             oRoutine.AppendChild(oDoc.CreateElement("Interface")).InnerText = sClass.Split("|"c)(1)
                                         Next
                                     End Sub)
        EditConfig("ManageEvents", Sub(oDoc)
                                       ' The element indexers return Nothing for a missing child,
                                       ' so these assignments need the shipped file to already
                                       ' hold these four elements under Inst2/App1.
                                       Dim oApp = oDoc.SelectSingleNode("//Instances/Inst2/App1")
                                       oApp("OnServerStart").InnerText = "POOLSETUP"
                                       oApp("OnSessionStart").InnerText = "SESSIONMARKER"
                                       oApp("BeforeClientInvoke").InnerText = "HELLOWORLD"
                                       oApp("AfterClientInvoke").InnerText = "HELLOWORLD"
                                   End Sub)
        EditConfig("LogicSettings", Sub(oDoc) oDoc.SelectSingleNode("//Instances/Inst2/App1").AppendChild(oDoc.CreateElement("Greeting")).InnerText = "hi")
        EditConfig("SystemSettings", Sub(oDoc) oDoc.SelectSingleNode("//Instances/Inst2/App1/SessionIdleThresh").InnerText = "4")
        ' These are set on the test process itself, so the peer, the web hosts and the message
        ' worker started later all see them.
        Environment.SetEnvironmentVariable("CTSIPC_HOME", Home)
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(Root, "stubs", "WindowsTools", "bin", "Release", "net48", "SystemRoot"))
        Dim iPeerPort As Integer = WebSvcTests.FreePort()
        moPeer = StartMono(Path.Combine(sRoot, "stubs", "MsgPeerSite", "bin", "Release", "net48", "MsgPeerSite.exe"), PeerFolder, CStr(iPeerPort))
        Dim sGlobal As String = Path.Combine(Home, "Bin", "CTGlobal.config")
        File.WriteAllText(sGlobal, File.ReadAllText(sGlobal).Replace("127.0.0.1:8090", "127.0.0.1:" & iPeerPort))
        ' The browser stub folder goes first on the colon-separated PATH, so it is found ahead of
        ' any program of the same name.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "Browser") & ":" & Environment.GetEnvironmentVariable("PATH"))
        EditConfig("MsgPeerSettings", Sub(oDoc)
                                          oDoc.SelectSingleNode("//BaseURL").InnerText = "http://127.0.0.1:" & iPeerPort
                                          oDoc.SelectSingleNode("//UploadChunkSize").InnerText = "100"
                                      End Sub)
        Dim sErrors As String = String.Empty
        ' The call reports success as a Boolean and fills sErrors, which becomes the assertion
        ' message when it fails.
        Assert.True(LanviTra.FileCryptUtil.SetEncryptedMsgPeerSettings(Path.Combine(Data, "Config", "MsgPeerSecureSettings.config"), _
            New LanviTra.Common.MsgPeerSecureSettingsStruct With {.OrgCode = "org1", .MachineCode = "machine1", .UserName = "user", .Password = "pwd", .PIN = PIN}, sErrors), sErrors)
    End Sub

    ''' <summary>
    ''' Loads Data/Config/&lt;sName&gt;.config, applies the edit in memory and writes the whole
    ''' document back. The file must already exist.
    ''' </summary>
    Friend Sub EditConfig(ByVal sName As String, ByVal oEdit As Action(Of XmlDocument))
        Dim sPath As String = Path.Combine(Data, "Config", sName & ".config")
        Dim oDoc As New XmlDocument
        oDoc.Load(sPath)
        oEdit(oDoc)
        oDoc.Save(sPath)
    End Sub

    ''' <summary>The process ids of the running servers of an instance's App1 (their ac markers).</summary>
    Public Function ServerPids(ByVal sInstance As String) As List(Of Integer)
        Dim sDir As String = Path.Combine(Data, sInstance, "ServerState", "App1", "ac")
        If Not Directory.Exists(sDir) Then Return New List(Of Integer)
        ' A server that was killed leaves its marker behind.
        Return Directory.GetFiles(sDir).Select(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).Where(Function(iPid) Directory.Exists("/proc/" & iPid)).ToList
    End Function

    ''' <summary>
    ''' Serves a copy of the web service (009_CTWebSvc/src) through CTWebSvcHost on the port, its
    ''' three ...ViaCOM keys set to bViaCOM, and gives back the service's URL once it answers.
    ''' </summary>
    Public Function StartWebService(ByVal iPort As Integer, ByVal bViaCOM As Boolean) As String
        Dim sSource As String = Path.Combine(Root, "009_CTWebSvc", "src")
        Dim sDir As String = Path.Combine(Home, "web" & iPort)
        Directory.CreateDirectory(Path.Combine(sDir, "bin"))
        For Each sFile In Directory.GetFiles(Path.Combine(sSource, "bin"))
            File.Copy(sFile, Path.Combine(sDir, "bin", Path.GetFileName(sFile)))
        Next
        File.Copy(Path.Combine(sSource, "CTWebSvc.asmx"), Path.Combine(sDir, "CTWebSvc.asmx"))
        ' Every value="false" in web.config is replaced. With bViaCOM True each becomes
        ' value="true"; with False the text is unchanged.
        File.WriteAllText(Path.Combine(sDir, "web.config"), File.ReadAllText(Path.Combine(sSource, "web.config")).Replace("value=""false""", "value=""" & bViaCOM.ToString.ToLower & """"))
        ' The host is recorded before it answers, so Dispose kills it even when the wait below
        ' fails.
        moWebHosts.Add(StartMono(Path.Combine(sDir, "bin", "CTWebSvcHost.exe"), sDir, CStr(iPort)))
        Dim sURL As String = "http://127.0.0.1:" & iPort & "/CTWebSvc.asmx"
        ' The method sleeps 500 ms only after a WebException. A reply whose WSDL lacks
        ' WSJSObtainSession is retried at once, so the 60 tries last at least about 30 seconds
        ' only when the connection keeps failing.
        For i As Integer = 1 To 60
            Try
                Using oClient As New Net.WebClient
                    If oClient.DownloadString(sURL & "?WSDL").Contains("WSJSObtainSession") Then Return sURL
                End Using
            Catch ex As Net.WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Throw New Exception("The web service did not answer at " & sURL)
    End Function

    ''' <summary>
    ''' The message worker (Bin/CTMsgWorker.exe) of this install, started once; it talks to the
    ''' peer stand-in started with the install.
    ''' </summary>
    Public Function StartMsgWorker() As Process
        ' A worker that has exited is replaced by a new one on the next call.
        If moMsgWorker Is Nothing OrElse moMsgWorker.HasExited Then
            ' A log folder far past LocalFileRetentionDays, for the purge at start.
            Directory.CreateDirectory(Path.Combine(Data, "msgpeerlog", "20200101"))
            ' The worker gets no arguments and runs in the test process's current directory.
            moMsgWorker = StartMono(Path.Combine(Home, "Bin", "CTMsgWorker.exe"))
        End If
        Return moMsgWorker
    End Function

    ''' <summary>A program under Mono whose output is read and dropped, so it holds none of the runner's.</summary>
    Friend Shared Function StartMono(ByVal ParamArray sArgs() As String) As Process
        ' Both streams are redirected and read asynchronously with no handlers, so their pipes
        ' never fill and nothing reaches the runner's output.
        Dim oProcess As Process = Process.Start(New ProcessStartInfo("mono", String.Join(" ", sArgs)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        oProcess.BeginOutputReadLine()
        oProcess.BeginErrorReadLine()
        Return oProcess
    End Function

    ''' <summary>Waits up to a minute for a file to appear.</summary>
    Public Shared Function WaitForFile(ByVal sPath As String) As Boolean
        ' 300 checks, 200 ms apart, give the one-minute limit.
        For i As Integer = 1 To 300
            If File.Exists(sPath) Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' moMsgWorker is still Nothing when StartMsgWorker was never called, hence the null check.
        For Each oProcess In moWebHosts.Concat({moPeer, moMsgWorker})
            If oProcess IsNot Nothing AndAlso Not oProcess.HasExited Then oProcess.Kill()
        Next
        For Each sInstance In {"Inst1", "Inst2"}
            ' Every marker folder is treated as holding process ids. GetProcessById throws for an
            ' id with no running process, and such failures are swallowed, so stale markers are
            ' harmless here.
            For Each sMarker In {"ac", "nac", "dtr"}
                Dim sDir As String = Path.Combine(Data, sInstance, "ServerState", "App1", sMarker)
                If Not Directory.Exists(sDir) Then Continue For
                For Each sFile In Directory.GetFiles(sDir)
                    Try
                        Process.GetProcessById(CInt(Path.GetFileNameWithoutExtension(sFile))).Kill()
                    Catch ex As Exception
                    End Try
                Next
            Next
        Next
    End Sub
End Class

''' <summary>
''' Test classes marked with the "Host" collection share a single HostInstall. xUnit builds it
''' before the first of them runs and disposes it after the last.
''' </summary>
<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostInstall)
End Class
