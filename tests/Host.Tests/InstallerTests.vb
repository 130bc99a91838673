Imports LanviTra

<Collection("Host")>
Public Class InstallerTests
    Private ReadOnly moInstall As HostInstall

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
    End Sub

    ''' <summary>
    ''' Runs an executable under mono and returns its standard output. A given sHome is set as
    ''' CTSIPC_HOME for the child alone.
    ''' </summary>
    Private Shared Function Run(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sHome As String = Nothing) As String
        Dim oStart As New ProcessStartInfo("mono", sExe & " " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If sHome IsNot Nothing Then oStart.EnvironmentVariables("CTSIPC_HOME") = sHome
        Dim oProcess As Process = Process.Start(oStart)
        ' The output is read to its end before WaitForExit, so a child that fills the pipe cannot
        ' block waiting for it to be drained.
        Dim sOutput As String = oProcess.StandardOutput.ReadToEnd()
        oProcess.WaitForExit()
        Return sOutput
    End Function

    <Fact>
    Public Sub CustomInstallLaysOutTheDataTreeAndTheAccounts()
        ' InstallOutput is what the fixture captured from the install run; the custom actions must
        ' have reported completion.
        Assert.Contains("Custom Installation Actions Complete", moInstall.InstallOutput)
        Dim sErr As String = String.Empty
        ' The data root the library resolves must be the fixture's data folder.
        Assert.Equal(moInstall.Data, Common.GetRootDataDirectory(sErr))
        For Each sFolder In {"Development/Bin", "Development/Templates", "inq/req", "outq/resp", "Inst2/ServerState/App1/sessionq", "tickerlog"}
            Assert.True(Directory.Exists(Path.Combine(moInstall.Data, sFolder)), sFolder)
        Next
        For Each sFile In {"Config/SystemSettings.config", "Inst1/Routines/ExportPDF.dll", "Inst2/Routines/CTSHost.dll", "Development/Templates/BasicSessionOp1.txt", "Development/TestCases/Default.xml"}
            Assert.True(File.Exists(Path.Combine(moInstall.Data, sFile)), sFile)
        Next
        ' environ.bin goes under the home's Bin folder, not the data tree.
        Assert.True(File.Exists(Path.Combine(moInstall.Home, "Bin", "environ.bin")))
        Dim oTest As New Xml.XmlDocument
        oTest.Load(Path.Combine(moInstall.Data, "Config", "TestRoutines.config"))
        ' Backslashes become slashes before the comparison, so the Java command line matches
        ' whichever separator it was written with.
        Assert.Contains(Path.Combine(moInstall.Home, "Bin", "CTJObjects.jar"), oTest.SelectSingleNode("//Java/JavaCmdLine").InnerText.Replace("\", "/"))
        Dim oMembers As ArrayList = Nothing
        ' The client users group must exist and contain both the current user and the network
        ' service account.
        Assert.True(Common.GetLocalGroupMembers("CTSIPC_CliUsers", oMembers, sErr), sErr)
        Assert.Contains(Security.Principal.WindowsIdentity.GetCurrent().Name, oMembers.Cast(Of String))
        Assert.Contains("NT AUTHORITY\NETWORK SERVICE", oMembers.Cast(Of String))
    End Sub

    <Fact>
    Public Sub AnyOtherArgumentPrintsTheUsage()
        ' "-?" is not an install option, so the tool must print usage mentioning -i and run no
        ' custom installation.
        Dim sOutput As String = Run(Path.Combine(moInstall.Home, "Bin", "CTUtils.exe"), "-?")
        Assert.Contains("-i", sOutput)
        Assert.DoesNotContain("Custom Installation", sOutput)
    End Sub

    <Fact>
    Public Sub CTRegCOMGrantsTheDCOMPermissions()
        Dim sTool As String = Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32", "dcomperm.exe")
        Dim sState As String = Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "WindowsTools.state")
        ' Lines beginning "dcom" or "comserver" are dropped from the state file, so the run below
        ' must record its registration and grants afresh.
        File.WriteAllLines(sState, File.ReadAllLines(sState).Where(Function(l) Not l.StartsWith("dcom") AndAlso Not l.StartsWith("comserver")))
        ' Runs CTRegCOM as built in the source tree under the repository root, with the default
        ' home.
        Dim sOutput As String = Run(Path.Combine(moInstall.Root, "011_CTRegCOM", "src", "bin", "Release", "net48", "CTRegCOM.exe"), "")
        Assert.Contains("Setting initial access and launch permissions", sOutput)
        ' The state file must hold a tab-separated line marking the COM server as registered.
        Assert.Contains("comserver" & vbTab & "ctoutproccominst2" & vbTab & "registered", File.ReadAllLines(sState))
        ' Both permission lists for the class ID, -aa and -al, must permit CTSIPC_CliUsers and
        ' Administrators.
        For Each sList In {"-aa", "-al"}
            Dim sGranted As String = Run(sTool, sList & " {BD8E7C02-E2B3-430B-8AB8-88237BCBC731} list")
            Assert.Contains("CTSIPC_CliUsers permit", sGranted)
            Assert.Contains("Administrators permit", sGranted)
        Next
        ' A home without the COM servers: both registrations are reported, and the run goes on.
        sOutput = Run(Path.Combine(moInstall.Root, "011_CTRegCOM", "src", "bin", "Release", "net48", "CTRegCOM.exe"), "", Path.Combine(Path.GetTempPath(), "NoCTSIPCHome"))
        ' With a home that lacks the servers, the registration error is printed and the
        ' permissions step still runs.
        Assert.Contains("Error registering COM object CTOutProcCOMInst2.exe", sOutput)
        Assert.Contains("Setting initial access and launch permissions", sOutput)
    End Sub
End Class
