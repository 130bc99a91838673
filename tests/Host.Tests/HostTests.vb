Imports CTSHost
Imports LanviTra

''' <summary>
''' Every test here takes the shared HostInstall fixture of the "Host" collection through its
''' constructor, and works against that install's home, data tree, peer folder and running servers.
''' </summary>
<Collection("Host")>
Public Class HostTests
    Private ReadOnly moInstall As HostInstall
    ''' <summary>
    ''' One SessionEntry serves every call made through CallRoutine; the desktop-interaction test
    ''' makes a separate one for its single call.
    ''' </summary>
    Private ReadOnly moEntry As New CyleRia.SessionEntry

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
    End Sub

    ''' <summary>
    ''' Calls BasicRoutineCall1 for application "App1" with the inputs wrapped in a new ArrayList
    ''' and an empty ArrayList as the fifth argument. Outputs and errors come back through the ByRef
    ''' lists; warnings are collected and dropped. The tests pass an empty session ID for a call
    ''' made outside any obtained session.
    ''' </summary>
    Private Function CallRoutine(ByVal sSessionID As String, ByVal sInstance As String, ByVal sRoutine As String, ByRef oOutputs As ArrayList, ByRef oErrors As ArrayList, ByVal ParamArray sInputs() As String) As Boolean
        Dim oWarnings As ArrayList = Nothing
        Return moEntry.BasicRoutineCall1(sSessionID, sInstance, "App1", sRoutine, New ArrayList(sInputs), New ArrayList, oOutputs, oErrors, oWarnings)
    End Function

    <Fact>
    Public Sub ASingleCallRunsTheRoutineInAServerItStarts()
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        ' No session is obtained here, so the call itself has to get a server running, which
        ' ServerPids for Inst1 must then show; the inputs "a" and "b" do not change the two
        ' outputs.
        Assert.True(CallRoutine("", "Inst1", "HELLOWORLD", oOutputs, oErrors, "a", "b"))
        Assert.Equal({"Hello", "World"}, oOutputs.Cast(Of String))
        Assert.Empty(oErrors)
        Assert.NotEmpty(moInstall.ServerPids("Inst1"))
    End Sub

    <Fact>
    Public Sub ASessionServesSeveralCallsUntilReleased()
        Dim sSessionID As String = String.Empty, iReject As Integer
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        Assert.True(moEntry.ObtainSession(sSessionID, "Inst1", "App1", iReject), "reject " & iReject)
        ' The ID is checked only for its shape: splitting on "+" must give exactly five fields.
        Assert.Equal(5, sSessionID.Split("+"c).Length)
        ' Three calls under one ID must each succeed, showing that the session carries over
        ' between calls.
        For i As Integer = 1 To 3
            Assert.True(CallRoutine(sSessionID, "Inst1", "HELLOWORLD", oOutputs, oErrors))
            Assert.Equal({"Hello", "World"}, oOutputs.Cast(Of String))
        Next
        moEntry.ReleaseSession(sSessionID)
        ' After release the same ID must be refused, and the error list must hold the
        ' ErrResumingSession code as text.
        Assert.False(CallRoutine(sSessionID, "Inst1", "HELLOWORLD", oOutputs, oErrors))
        Assert.Contains(CStr(Constants.RoutineExecutionErrors.ErrResumingSession), oErrors.Cast(Of String))
    End Sub

    <Fact>
    Public Sub SearchFileContentsListsTheMatchingFiles()
        ' Builds a known tree under the install home: one matching file in a subfolder and one
        ' non-matching file at the top.
        Dim sDir As String = Path.Combine(moInstall.Home, "search")
        Directory.CreateDirectory(Path.Combine(sDir, "sub"))
        File.WriteAllText(Path.Combine(sDir, "sub", "yes.txt"), "a Needle inside")
        File.WriteAllText(Path.Combine(sDir, "no.txt"), "nothing")
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        ' The term "needle" is lower case while the file holds "Needle", so the match must ignore
        ' case and descend into subfolders.
        Assert.True(CallRoutine("", "Inst1", "SEARCHFILECONTENTS", oOutputs, oErrors, sDir, "needle"))
        ' The whole result is output 0: one <l> element wrapping an <f> element per match with its
        ' full path, so no.txt must be absent.
        Assert.Equal("<l><f>" & Path.Combine(sDir, "sub", "yes.txt") & "</f></l>", oOutputs(0))
    End Sub

    <Fact>
    Public Sub ExportPDFReturnsThePdfOfADocument()
        ' A Word document (Word's ExportAsFixedFormat) and a workbook with a shared string, an inline string and a number (Excel's, optional arguments missing).
        For Each oDoc In {({"report.docx", "word/document.xml", "<w:document xmlns:w=""urn:w""><w:body><w:p><w:r><w:t>Quarterly report</w:t></w:r></w:p></w:body></w:document>"}, {"Quarterly report"}),
                          ({"sheet.xlsx", "xl/sharedStrings.xml", "<sst xmlns=""urn:s""><si><t>Revenue</t></si></sst>", _
                            "xl/worksheets/sheet1.xml", "<worksheet xmlns=""urn:s""><sheetData><row r=""1""><c r=""A1"" t=""s""><v>0</v></c><c r=""B1"" t=""inlineStr""><is><t>Net</t></is></c><c r=""C1""><v>4711</v></c></row></sheetData></worksheet>"}, {"Revenue", "Net", "4711"})}
            ' Item1 is the file name followed by pairs of zip entry name and entry XML; Item2
            ' lists the texts the PDF must contain.
            Dim sDoc As String = Path.Combine(moInstall.Home, oDoc.Item1(0))
            Using oZip = IO.Compression.ZipFile.Open(sDoc, IO.Compression.ZipArchiveMode.Create)
                ' Step 2 walks the pairs, with index i as the entry name and i + 1 as its content;
                ' for the workbook, i takes 1 and then 3.
                For i As Integer = 1 To oDoc.Item1.Length - 1 Step 2
                    Using oWriter As New StreamWriter(oZip.CreateEntry(oDoc.Item1(i)).Open())
                        oWriter.Write(oDoc.Item1(i + 1))
                    End Using
                Next
            End Using
            Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
            ' The joined error list is the failure message, so a refused export shows why.
            Assert.True(CallRoutine("", "Inst1", "EXPORTPDF", oOutputs, oErrors, sDoc), String.Join("; ", oErrors.Cast(Of String)))
            ' Output 0 must be only the file name with its extension changed to .pdf, such as
            ' sheet.pdf, not a full path.
            Dim sPdf As String = Path.ChangeExtension(oDoc.Item1(0), "pdf")
            Assert.Equal(sPdf, oOutputs(0))
            ' Output 1 carries the PDF as Base64; PdfPig opens the decoded bytes and every
            ' expected text must appear on page 1.
            Using oPdf = UglyToad.PdfPig.PdfDocument.Open(Convert.FromBase64String(CStr(oOutputs(1))))
                For Each sText In oDoc.Item2
                    Assert.Contains(sText, oPdf.GetPage(1).Text)
                Next
            End Using
            ' The PDF is handed back in the outputs and must not be left in the install home.
            Assert.False(File.Exists(Path.Combine(moInstall.Home, sPdf)))
        Next
    End Sub

    <Fact>
    Public Sub WithDesktopInteractionCTDsktpInteractStartsTheServer()
        ' Running Inst1 servers are killed so that the next call has to start a new one under the
        ' new setting.
        For Each iPid In moInstall.ServerPids("Inst1")
            Process.GetProcessById(iPid).Kill()
        Next
        Dim oDsktp As Process = HostInstall.StartMono(Path.Combine(moInstall.Home, "Bin", "CTDsktpInteract.exe"))
        Try
            ' The Finally block switches the setting back off so later tests find the default.
            moInstall.EditConfig("SystemSettings", Sub(oDoc) oDoc.SelectSingleNode("//Instances/Inst1/App1/ServerDesktopInteract").InnerText = "true")
            ' CTDsktpInteract shows it is serving by creating a temp-folder file named after its
            ' process ID.
            Assert.True(HostInstall.WaitForFile(Path.Combine(Path.GetTempPath(), "CTDsktpInteract" & oDsktp.Id)), "CTDsktpInteract does not serve")
            Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing, oWarnings As ArrayList = Nothing
            Assert.True(New CyleRia.SessionEntry().BasicRoutineCall1("", "Inst1", "App1", "HELLOWORLD", New ArrayList, New ArrayList, oOutputs, oErrors, oWarnings))
            ' The server's parent (the fourth field of /proc/<pid>/stat) is CTDsktpInteract.
            Dim oPids As List(Of Integer) = moInstall.ServerPids("Inst1")
            Assert.NotEmpty(oPids)
            ' Each listed server's parent PID, taken from index 3 of its stat line split on
            ' spaces, must equal CTDsktpInteract's ID.
            Assert.All(oPids, Sub(iPid) Assert.Equal(CStr(oDsktp.Id), File.ReadAllText("/proc/" & iPid & "/stat").Split(" "c)(3)))
        Finally
            moInstall.EditConfig("SystemSettings", Sub(oDoc) oDoc.SelectSingleNode("//Instances/Inst1/App1/ServerDesktopInteract").InnerText = "false")
            ' Killed after the setting is restored, on success and on failure alike.
            oDsktp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AnUnregisteredRoutineOrAppIsRefused()
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        Assert.False(CallRoutine("", "Inst1", "NOSUCHROUTINE", oOutputs, oErrors))
        ' An unknown routine fails with the generic UnspecifiedRoutineExecutionErr code in the
        ' error list.
        Assert.Contains(CStr(Constants.RoutineExecutionErrors.UnspecifiedRoutineExecutionErr), oErrors.Cast(Of String))
        Dim sSessionID As String = String.Empty, iReject As Integer
        ' An unknown application is refused already when obtaining the session, with the reason
        ' returned through iReject.
        Assert.False(moEntry.ObtainSession(sSessionID, "Inst1", "NoSuchApp", iReject))
        Assert.Equal(CInt(Constants.ObtainSessionRejectReason.AppInitFailOrTimeout), iReject)
    End Sub

    <Fact>
    Public Sub EventRoutinesAndServerServicesReachTheRoutine()
        Dim sSessionID As String = String.Empty, iReject As Integer
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        ' Inst2 is used here; its PROBE routine reports through its outputs what the event
        ' routines and server services gave it.
        Assert.True(moEntry.ObtainSession(sSessionID, "Inst2", "App1", iReject), "reject " & iReject)
        Assert.True(CallRoutine(sSessionID, "Inst2", "PROBE", oOutputs, oErrors))
        ' The comparison fixes both order and values, so a reordered or missing service result
        ' fails the test.
        Assert.Equal({"Hello", "World", "pool=pooled1", "started=yes", "greeting=hi", "set=TruecalmTruelow", "cleared=True", "mailed=True", "Hello", "World"}, oOutputs.Cast(Of String))
        moEntry.ReleaseSession(sSessionID)
        ' The routine's notification reaches the message peer's notify page.
        Dim sNotify As String = Path.Combine(moInstall.PeerFolder, "notify")
        ' Some file in the peer's notify folder must hold exactly this XML, with the session ID of
        ' the call in its body.
        Assert.Contains(Directory.GetFiles(sNotify).Select(Function(f) File.ReadAllText(f)), Function(s) s = "<Notify><Subj>probe</Subj><Body>sent by " & sSessionID & "</Body></Notify>")
    End Sub

    <Fact>
    Public Sub AnIdleSessionIsRemoved()
        Dim sSessionID As String = String.Empty, iReject As Integer
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        Assert.True(moEntry.ObtainSession(sSessionID, "Inst2", "App1", iReject), "reject " & iReject)
        ' The 12-second wait must outlast Inst2's idle-session limit as the install configures it;
        ' the session is then gone and resuming it fails.
        Threading.Thread.Sleep(12000)
        Assert.False(CallRoutine(sSessionID, "Inst2", "PROBE", oOutputs, oErrors))
        Assert.Contains(CStr(Constants.RoutineExecutionErrors.ErrResumingSession), oErrors.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ServerStatsAndShutdownOverIPC()
        Dim oOutputs As ArrayList = Nothing, oErrors As ArrayList = Nothing
        ' A first call makes sure a server is running and has a call count above zero.
        Assert.True(CallRoutine("", "Inst1", "HELLOWORLD", oOutputs, oErrors))
        Dim iPid As Integer = moInstall.ServerPids("Inst1").First
        Dim oWorker = CType(Activator.GetObject(GetType(HostWorker), "ipc://" & iPid & "+Inst1+App1/CTREMOTEOBJLOC"), HostWorker)
        Dim oStats As Common.ServerStatStruct = oWorker.GetServerStats()
        Assert.Equal("App1", oStats.Application)
        Assert.Equal(Constants.ServerState.AcceptingConnections, oStats.Status)
        Assert.True(oStats.CallCount > 0)
        ' A wrong token is refused; only the ServerShutDownToken from the global configuration
        ' starts the shutdown.
        Assert.False(oWorker.InitShutdown("wrong token"))
        Dim sErr As String = String.Empty
        Assert.True(oWorker.InitShutdown(Common.GetGlobalConfigSetting("ServerShutDownToken", sErr)))
        ' The process must then exit within 30 seconds.
        Assert.True(Process.GetProcessById(iPid).WaitForExit(30000))
    End Sub
End Class
