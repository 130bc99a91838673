Imports System.Windows.Forms
Imports System.Xml
Imports CTConsole

''' <summary>
''' Answers the modal dialogs a window opens, in turn: each step gets the next dialog and acts on
''' it; a dialog with no step left gets its OK. Seen holds each dialog's title and texts.
''' </summary>
Friend Class DialogScript
    Implements IDisposable
    ''' <summary>
    ''' A WinForms timer, so Tick runs on the UI thread whenever messages are pumped, either by a
    ''' modal dialog's own loop or by a test's DoEvents; every 100 ms it looks for new dialogs.
    ''' </summary>
    Private ReadOnly moTimer As New Timer With {.Interval = 100}
    ''' <summary>
    ''' Each form is acted on at most once, so a dialog still open on a later tick is not answered a
    ''' second time.
    ''' </summary>
    Private ReadOnly moHandled As New HashSet(Of Form)
    ''' <summary>
    ''' Each entry is the form's title, then the texts of all its controls, then any message box
    ''' text; tests search these entries, and PressUntil stops once one contains its marker.
    ''' </summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>Actions to run once no message box is open any more (a dialog's next move after one).</summary>
    Public Shared ReadOnly Later As New Queue(Of Action)

    Public Sub New(ByVal oMain As Form, ByVal ParamArray oSteps() As Action(Of Form))
        ' Steps are taken in the order dialogs appear, one step per dialog.
        Dim oQueue As New Queue(Of Action(Of Form))(oSteps)
        ' Forms already open, including any left by earlier tests, are marked as handled so the
        ' script never answers them.
        moHandled.UnionWith(Application.OpenForms.Cast(Of Form))
        AddHandler moTimer.Tick, Sub()
                                     ' At most one Later action runs per tick, and only while no
                                     ' message box is open. Later is shared, so an action left
                                     ' over by one script runs under the next one.
                                     If Later.Count > 0 AndAlso Not Application.OpenForms.Cast(Of Form).Any(Function(f) f.GetType.Name = "MessageBoxForm") Then Later.Dequeue()()
                                     For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList
                                         ' A form that is not yet visible is skipped without being
                                         ' marked, so it is picked up on a later tick once it
                                         ' shows.
                                         If oForm Is oMain OrElse moHandled.Contains(oForm) OrElse Not oForm.Visible Then Continue For
                                         moHandled.Add(oForm)
                                         ' The dialog is recorded before it is acted on, so it
                                         ' appears in Seen even when its step throws.
                                         Seen.Add(oForm.Text & ": " & String.Join(" ", AllControls(oForm).Select(Function(c) c.Text)) & MessageText(oForm))
                                         ' With no steps left, a dialog gets OK; Click closes it
                                         ' instead if it has no OK button.
                                         If oQueue.Count > 0 Then oQueue.Dequeue()(oForm) Else Click(oForm, "OK")
                                     Next
                                 End Sub
        moTimer.Start()
    End Sub

    ''' <summary>The text of a message box, which Mono's MessageBoxForm draws itself.</summary>
    Private Shared Function MessageText(ByVal oForm As Form) As String
        ' Reads a non-public field by reflection; on any form type without that field GetField
        ' gives Nothing, and the text is empty.
        Dim oField = oForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(oField Is Nothing, String.Empty, CStr(oField.GetValue(oForm)))
    End Function

    Private Shared Function AllControls(ByVal oParent As Control) As IEnumerable(Of Control)
        ' Depth-first: each control comes first, followed by all of its descendants.
        Return oParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>Clicks once the timer's tick is over, so a dialog the click opens is met by the next tick.</summary>
    Public Shared Sub Click(ByVal oForm As Form, ByVal sButton As String)
        ' Matching ignores case and mnemonic ampersands, so a button whose text is "&Yes" matches
        ' "Yes".
        Dim oButton As Button = AllControls(oForm).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "").Equals(sButton, StringComparison.OrdinalIgnoreCase))
        ' A dialog without that button is closed, so a wrong script fails its test instead of hanging it.
        oForm.BeginInvoke(If(oButton Is Nothing, New Action(AddressOf oForm.Close), New Action(AddressOf oButton.PerformClick)))
    End Sub

    ''' <summary>The open dialog of a type, for a step that goes back to it.</summary>
    Public Shared Function OpenDialog(Of T As Form)() As T
        ' First throws if no dialog of that type is open.
        Return Application.OpenForms.OfType(Of T).First
    End Function

    ''' <summary>A step that fills the named text boxes (name, text, name, text, ...) and clicks a button.</summary>
    Public Shared Function Fill(ByVal sButton As String, ByVal ParamArray sNamesAndTexts() As String) As Action(Of Form)
        Return Sub(oForm)
                   For i As Integer = 0 To sNamesAndTexts.Length - 1 Step 2
                       ' Names and texts alternate, so an odd count throws; Find searches nested
                       ' containers, and a missing name throws inside the step.
                       oForm.Controls.Find(sNamesAndTexts(i), True)(0).Text = sNamesAndTexts(i + 1)
                   Next
                   Click(oForm, sButton)
               End Sub
    End Function

    Public Shared Function Answer(ByVal sButton As String) As Action(Of Form)
        ' The step only clicks; it does not look at the dialog's contents.
        Return Sub(oForm) Click(oForm, sButton)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the polling; Seen stays readable afterwards, and PressUntil returns it.
        moTimer.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit runs the tests of one collection one at a time, which these tests need because they share
''' config files and the WindowsTools state on disk.
''' </summary>
<Collection("Host")>
Public Class ConsoleTests
    Implements IDisposable
    Private ReadOnly moInstall As HostInstall
    Private ReadOnly moForm As CTGUI

    Public Sub New(ByVal oInstall As HostInstall)
        moInstall = oInstall
        ' xUnit builds a new instance for each test, so each test starts with a fresh main window.
        moForm = New CTGUI
        moForm.Show()
        ' Lets the window's load handlers run before a test reads its controls.
        Application.DoEvents()
    End Sub

    Private Function Find(Of T As Control)(ByVal sName As String) As T
        ' The first match anywhere in the window; a missing name or the wrong control type throws.
        Return CType(moForm.Controls.Find(sName, True)(0), T)
    End Function

    Private Function Config(ByVal sName As String) As XmlDocument
        Dim oDoc As New XmlDocument
        ' Reads the file from disk on each call, so asserts see what the console actually saved.
        oDoc.Load(Path.Combine(moInstall.Data, "Config", sName & ".config"))
        Return oDoc
    End Function

    ''' <summary>
    ''' Clicks a button (on its tab), answering the dialogs it opens with the steps given; with sUntil,
    ''' goes on until a dialog saying that has come (a test run ends with one).
    ''' </summary>
    Private Function Press(ByVal sButton As String, ByVal ParamArray oSteps() As Action(Of Form)) As List(Of String)
        ' With no marker, PressUntil returns as soon as the click and the dialogs it opens are
        ' done.
        Return PressUntil(sButton, Nothing, oSteps)
    End Function

    Private Function PressUntil(ByVal sButton As String, ByVal sUntil As String, ByVal ParamArray oSteps() As Action(Of Form)) As List(Of String)
        Using oScript As New DialogScript(moForm, oSteps)
            Dim oButton As Button = Find(Of Button)(sButton)
            Dim oTab As Control = oButton
            ' Climbs from the button to its TabPage; a button that is not on a tab would climb to
            ' Nothing and throw.
            While Not TypeOf oTab Is TabPage
                oTab = oTab.Parent
            End While
            ' Selects the button's tab first, as a user would have to.
            CType(oTab.Parent, TabControl).SelectedTab = CType(oTab, TabPage)
            ' PerformClick runs the handler synchronously, and each modal dialog it opens pumps
            ' messages, so the script's timer answers those dialogs before this call returns.
            oButton.PerformClick()
            Dim dUntil As Date = Date.Now.AddSeconds(60)
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop While sUntil IsNot Nothing AndAlso Not oScript.Seen.Any(Function(x) x.Contains(sUntil)) AndAlso Date.Now < dUntil
            ' Returned from inside Using: the timer is disposed, but the list remains valid.
            Return oScript.Seen
        End Using
    End Function

    <Fact>
    Public Sub SystemSettingsAreEditedSavedAndReverted()
        Assert.Equal("App1", Find(Of ComboBox)("cbSysSetApp").Text)
        Assert.Equal(60D, Find(Of NumericUpDown)("nmSysSetSessTimeout").Value)
        Find(Of NumericUpDown)("nmSysSetSessTimeout").Value = 90
        ' Two dialogs are expected from Save; both get OK.
        Press("btnSysSetSave", DialogScript.Answer("OK"), DialogScript.Answer("OK"))
        ' The value goes to MaxSecondsWaitInitSession of Inst1/App1 in SystemSettings.config.
        Assert.Equal("90", Config("SystemSettings").SelectSingleNode("//Instances/Inst1/App1/MaxSecondsWaitInitSession").InnerText)
        Find(Of NumericUpDown)("nmSysSetSessTimeout").Value = 95
        ' Revert reloads the saved 90, so the unsaved 95 is dropped.
        Press("btnSysSetRevert", DialogScript.Answer("OK"))
        Assert.Equal(90D, Find(Of NumericUpDown)("nmSysSetSessTimeout").Value)
    End Sub

    <Fact>
    Public Sub AppsAreAddedToAndDeletedFromTheFourConfigs()
        ' The first name, "My App", is refused: the third step closes the refusal and queues a
        ' retry with App2 on the still-open Add App dialog. The retry runs once the message box is
        ' gone, and the last step answers the Yes that follows it.
        Press("btnSysSetAddApp", DialogScript.Fill("Save", "txtApp", "My App"), DialogScript.Answer("Yes"),
                          Sub(oRefusal)
                              DialogScript.Click(oRefusal, "OK")
                              DialogScript.Later.Enqueue(Sub() DialogScript.Fill("Save", "txtApp", "App2")(DialogScript.OpenDialog(Of SysSetAddApp)))
                          End Sub, DialogScript.Answer("Yes"))
        ' Only App1 and App2 sit under Inst1, so the refused name was never written.
        Assert.Equal({"App1", "App2"}, Config("SystemSettings").SelectNodes("//Instances/Inst1/*").Cast(Of XmlNode).Select(Function(n) n.Name))
        ' The new app is added to each of the four configs.
        For Each sConfig In {"SystemSettings", "ManageEvents", "LogicSettings", "ServerSettings"}
            Assert.NotNull(Config(sConfig).SelectSingleNode("//Instances/Inst1/App2"))
        Next
        Find(Of ComboBox)("cbSysSetApp").SelectedItem = "App2"
        ' Deleting App2 removes it from all four configs again.
        Press("btnSysSetDeleteApp", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        For Each sConfig In {"SystemSettings", "ManageEvents", "LogicSettings", "ServerSettings"}
            Assert.Null(Config(sConfig).SelectSingleNode("//Instances/Inst1/App2"))
        Next
    End Sub
    ''' <summary>Adds a setting by its dialog, gives it a value and saves it, on the Server or Logic Settings tab.</summary>
    Private Sub AddAndSetSetting(ByVal sTab As String, ByVal sName As String, ByVal sValue As String)
        ' The steps answer the Add Setting dialog, then a Yes prompt, then an OK message.
        Press("btn" & sTab & "AddSetting", DialogScript.Fill("Save", "txtSetting", sName), DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        Find(Of ComboBox)("cb" & sTab & "Setting").SelectedItem = sName
        Find(Of TextBox)("txt" & sTab & "Value").Text = sValue
        ' Save is answered by two OK dialogs.
        Press("btn" & sTab & "Save", DialogScript.Answer("OK"), DialogScript.Answer("OK"))
    End Sub

    ''' <summary>What a fresh window shows for a setting of Inst1/App1.</summary>
    Private Shared Function ReloadedValue(ByVal sTab As String, ByVal sName As String) As String
        ' A new window reads the configs from disk, so the value it shows proves that the earlier
        ' one saved it.
        Using oForm As New CTGUI
            oForm.Show()
            Application.DoEvents()
            ' Selecting the setting fires the combo's handler at once, which loads the value into
            ' the text box.
            CType(oForm.Controls.Find("cb" & sTab & "Setting", True)(0), ComboBox).SelectedItem = sName
            Return oForm.Controls.Find("txt" & sTab & "Value", True)(0).Text
        End Using
    End Function

    ''' <summary>
    ''' Deletes the first of two settings while its value is edited: the edit goes with it, and no
    ''' prompt offers to save it; the second setting is shown, then deleted too.
    ''' </summary>
    Private Sub DeleteEditedSetting(ByVal sTab As String, ByVal sName As String, ByVal sNext As String, ByVal sNextValue As String)
        ' The second setting is added first, so a setting is still left to show once the first one
        ' is deleted.
        AddAndSetSetting(sTab, sNext, sNextValue)
        Find(Of ComboBox)("cb" & sTab & "Setting").SelectedItem = sName
        Find(Of TextBox)("txt" & sTab & "Value").Text = "edited"
        ' No "Save Changes?" dialog may appear among those that the delete brought up.
        Assert.DoesNotContain(Press("btn" & sTab & "DeleteSetting", DialogScript.Answer("Yes"), DialogScript.Answer("OK")), Function(s) s.Contains("Save Changes?"))
        ' After the delete the tab shows the other setting's value, not the "edited" text.
        Assert.Equal(sNextValue, Find(Of TextBox)("txt" & sTab & "Value").Text)
        Press("btn" & sTab & "DeleteSetting", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
    End Sub

    ''' <summary>Picks the app again while the tab's config file is unreadable; gives the dialogs that came.</summary>
    Private Function PickAppWithBrokenConfig(ByVal sTab As String, ByVal sConfig As String) As List(Of String)
        ' The original text is kept so that Finally can restore it even when the test fails,
        ' leaving a valid file for later tests.
        Dim sFile As String = Path.Combine(moInstall.Data, "Config", sConfig & ".config"), sKept As String = File.ReadAllText(sFile)
        Dim oApp As ComboBox = Find(Of ComboBox)("cb" & sTab & "App")
        File.WriteAllText(sFile, "<broken")
        Try
            Using oScript As New DialogScript(moForm)
                ' Going to -1 and back to 0 makes SelectedIndexChanged fire even though index 0
                ' was already selected, so the settings are read from the broken file; the script
                ' answers the error with OK.
                oApp.SelectedIndex = -1
                oApp.SelectedIndex = 0
                ' The list is taken before Dispose and before Finally restores the file.
                Return oScript.Seen
            End Using
        Finally
            File.WriteAllText(sFile, sKept)
        End Try
    End Function

    <Fact>
    Public Sub ServerSettingsAreKeptEncrypted()
        AddAndSetSetting("ServerSet", "DbPassword", "s3cret!")
        Dim sFile As String = File.ReadAllText(Path.Combine(moInstall.Data, "Config", "ServerSettings.config"))
        Assert.Contains("DbPassword", sFile)
        ' The file holds the setting's name but not its plain value.
        Assert.DoesNotContain("s3cret!", sFile)
        ' A fresh window still shows the plain value.
        Assert.Equal("s3cret!", ReloadedValue("ServerSet", "DbPassword"))
        DeleteEditedSetting("ServerSet", "DbPassword", "DbUser", "sa")
        ' Once deleted, even the name is gone from the file.
        Assert.DoesNotContain("DbPassword", File.ReadAllText(Path.Combine(moInstall.Data, "Config", "ServerSettings.config")))
        Assert.Contains(PickAppWithBrokenConfig("ServerSet", "ServerSettings"), Function(s) s.Contains("Error selecting settings from ServerSettings.config"))
    End Sub

    <Fact>
    Public Sub LogicSettingsAreKeptPlain()
        AddAndSetSetting("LogicSet", "Colour", "blue")
        ' Logic settings are stored in plain text under Inst1/App1 in LogicSettings.config.
        Assert.Equal("blue", Config("LogicSettings").SelectSingleNode("//Instances/Inst1/App1/Colour").InnerText.Trim)
        Assert.Equal("blue", ReloadedValue("LogicSet", "Colour"))
        DeleteEditedSetting("LogicSet", "Colour", "Shade", "dark")
        Assert.Null(Config("LogicSettings").SelectSingleNode("//Instances/Inst1/App1/Colour"))
        Assert.Contains(PickAppWithBrokenConfig("LogicSet", "LogicSettings"), Function(s) s.Contains("Error selecting settings from LogicSettings.config"))
    End Sub

    <Fact>
    Public Sub LogFileCleanupRemovesTheLogFoldersPastRetention()
        Dim sLog As String = Path.Combine(moInstall.Data, "Inst1", "ServerState", "App1", "Log")
        ' Log folders are named by UTC date as yyyyMMdd; one folder is 30 days old and one is
        ' today's.
        Dim sOld As String = Path.Combine(sLog, Date.UtcNow.AddDays(-30).ToString("yyyyMMdd")), sToday As String = Path.Combine(sLog, Date.UtcNow.ToString("yyyyMMdd"))
        Directory.CreateDirectory(sOld)
        Directory.CreateDirectory(sToday)
        Using oScript As New DialogScript(moForm)
            MenuItem("LogFileCleanupToolStripMenuItem").PerformClick()
            ' Single requires exactly one dialog, whose text lists the old folder after
            ' "Removed:".
            Assert.Contains("Removed:" & vbCrLf & sOld, oScript.Seen.Single)
        End Using
        ' Only the folder past retention is removed.
        Assert.False(Directory.Exists(sOld))
        Assert.True(Directory.Exists(sToday))
    End Sub

    <Fact>
    Public Sub MenusOpenAndCloseTheDialogs()
        For Each sItem In {"AboutToolStripMenuItem", "SetRunAsToolStripMenuItem", "AddUserToGroupsToolStripMenuItem", "AddKeyContPermissionsToolStripMenuItem", "EnterUnlockCodeToolStripMenuItem"}
            Dim oShown As Form = Nothing
            ' The single step records the dialog and closes it via BeginInvoke, so the close runs
            ' after the tick.
            Using oScript As New DialogScript(moForm, Sub(oDialog)
                                                          oShown = oDialog
                                                          oDialog.BeginInvoke(New Action(AddressOf oDialog.Close))
                                                      End Sub)
                MenuItem(sItem).PerformClick()
                ' Each menu item opens exactly one dialog.
                Assert.Single(oScript.Seen)
            End Using
            ' A closed modal dialog is only hidden: the FormClosed handler disposes of it.
            Assert.True(oShown.IsDisposed, sItem)
        Next
        MenuItem("ExitToolStripMenuItem").PerformClick()
        ' Exit disposes the main window, so this test ends with the window closed.
        Assert.True(moForm.IsDisposed)
    End Sub
    ''' <summary>Runs a test from the Test Routines tab and waits for its output to end.</summary>
    Private Function RunTest(ByVal sInstance As String, ByVal sRoutine As String, ByVal sEntryPoint As String, ByVal iThreads As Integer, ByVal iCalls As Integer) As String
        Find(Of ComboBox)("cbTRInstance").SelectedItem = sInstance
        Find(Of ComboBox)("cbTRApp").SelectedItem = "App1"
        Find(Of ComboBox)("cbTRRoutine").SelectedItem = sRoutine
        Find(Of ComboBox)("cbTREntryPoint").SelectedItem = sEntryPoint
        Find(Of NumericUpDown)("nmTRNumThreads").Value = iThreads
        ' An iCalls of 0 means single-call mode: the box is ticked, and the calls field gets 1.
        Find(Of NumericUpDown)("nmTRNumCallsPerSession").Value = Math.Max(iCalls, 1)
        Find(Of CheckBox)("chkTRSingleCall").Checked = (iCalls = 0)
        Find(Of TextBox)("txtTROutput").Text = String.Empty
        ' Waits for the "Test Complete" dialog, or for 60 s.
        PressUntil("btnTRStartTest", "Test Complete")
        Return Find(Of TextBox)("txtTROutput").Text
    End Function

    <Fact>
    Public Sub TestRoutinesRunThroughSessionEntryAndTheCOMServers()
        Dim sOutput As String = RunTest("Inst1", "HELLOWORLD", ".NET", 2, 3)
        ' 2 threads × 3 calls each = 6 successful calls in the output.
        Assert.Equal(6, Text.RegularExpressions.Regex.Matches(sOutput, "to BasicRoutineCall1 returns True").Count)
        Assert.Contains("Hello", sOutput)
        Dim sResults As String = Path.Combine(moInstall.Data, "Development", "TestResults")
        ' Result files are named by 14 digits, an underscore, digits and .txt, and one of them
        ' holds the output.
        Assert.Contains(Directory.GetFiles(sResults), Function(f) Text.RegularExpressions.Regex.IsMatch(Path.GetFileName(f), "^\d{14}_\d+\.txt$") AndAlso File.ReadAllText(f).Contains("Hello"))
        ' One thread in single-call mode.
        Assert.Contains("returns True", RunTest("Inst1", "HELLOWORLD", ".NET", 1, 0))
        Find(Of NumericUpDown)("nmTRNumThreads").Value = 0
        ' Zero threads is refused with a message, and no run starts.
        Assert.Contains(Press("btnTRStartTest"), Function(x) x.Contains("Please enter a number of threads/sessions."))
        For Each sInstance In {"Inst1", "Inst2"}
            ' The out-of-process COM entry point is run against both instances.
            Assert.Contains("World", RunTest(sInstance, "HELLOWORLD", "Out Of Proc COM", 1, 2))
        Next
        ' Points the console at the JavaHome of the WindowsTools stub build, whose bin/java.exe
        ' runs JavaTestClient.
        Find(Of TextBox)("txtTRJavaHomeDir").Text = Path.Combine(moInstall.Root, "stubs", "WindowsTools", "bin", "Release", "net48", "JavaHome")
        ' Result files are named by the second: the Java run gets a file of its own a second later.
        Threading.Thread.Sleep(1100)
        Find(Of ComboBox)("cbTREntryPoint").SelectedItem = "Java"
        ' Files that already exist are excluded, so only the Java run's file is read.
        Dim oEarlier As String() = Directory.GetFiles(sResults)
        ' The Java run goes on in another process after the click returns, so the loop polls for
        ' up to 300 × 100 ms = 30 s.
        Press("btnTRStartTest")
        ' The last run's settings stand: one thread, a session of two calls.
        Dim sJavaResult As String = String.Empty
        For i As Integer = 1 To 300
            sJavaResult = String.Concat(Directory.GetFiles(sResults).Except(oEarlier).Select(Function(f) File.ReadAllText(f)))
            ' The second call's outputs are the last lines the run writes for this one-thread,
            ' two-call session.
            If sJavaResult.Contains("CALL 2 output array values:") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The pattern follows JavaTestClient's format: a header line per call, then the outputs
        ' indented by a tab.
        Assert.Matches("THREAD 1, CALL 2 to BasicRoutineCall1 returns True\r\nTHREAD 1, CALL 2 output array values:\r\n\tHello\r\n\tWorld", sJavaResult)
    End Sub

    <Fact>
    Public Sub ServerStatusListsShutsDownAndTerminatesServers()
        ' Runs twice, first stopping by shutdown and then by terminate.
        For Each sStop In {"btnServerStatInitShutdown", "btnServerStatTerminate"}
            ' PIDs taken before the start, so the new server is the one not in this list; it is
            ' polled for up to 10 s.
            Dim oBefore As List(Of Integer) = moInstall.ServerPids("Inst1")
            Press("btnServerStatStartServer", DialogScript.Answer("OK"))
            Dim iPid As Integer
            For i As Integer = 1 To 100
                iPid = moInstall.ServerPids("Inst1").Except(oBefore).FirstOrDefault
                If iPid <> 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' Switching to Inst2 and back runs the instance handler again, which refreshes the
            ' list so it includes the new server.
            Find(Of ComboBox)("cbServerStatInstance").SelectedItem = "Inst2"
            Find(Of ComboBox)("cbServerStatInstance").SelectedItem = "Inst1"
            Find(Of ComboBox)("cbServerStatApp").SelectedItem = "App1"
            ' Column 1 holds the PID; First throws if the new server is not listed.
            Dim oRow As ListViewItem = Find(Of ListView)("lvServerStatProcesses").Items.Cast(Of ListViewItem).First(Function(r) r.SubItems(1).Text = CStr(iPid))
            Assert.Equal("CTRServerInst1.exe", oRow.SubItems(0).Text)
            Assert.Equal("ac", oRow.SubItems(2).Text)
            oRow.Selected = True
            ' Yes confirms the stop, and OK closes the report.
            Press(sStop, DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
            ' Waits up to 30 s for the server to exit; the button name labels a failure.
            Assert.True(Process.GetProcessById(iPid).WaitForExit(30000), sStop)
        Next
    End Sub

    <Fact>
    Public Sub RoutinesAreRegisteredLinkedToEventsAndDeleted()
        Dim oRoutines As ListView = Find(Of ListView)("lvMRExistingRoutines")
        Dim oNames = oRoutines.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToList
        ' The routines are listed in ordinal order.
        Assert.Equal(oNames.OrderBy(Function(n) n, StringComparer.Ordinal), oNames)
        Assert.Contains("HELLOWORLD", oNames)
        Dim cbFile = Find(Of ComboBox)("cbMRFileName"), cbClass = Find(Of ComboBox)("cbMRClassName"), cbInterface = Find(Of ComboBox)("cbMRInterface")
        cbFile.SelectedItem = "TickerOnNewReq.dll"
        If cbClass.Items.Count > 0 Then cbClass.SelectedIndex = 0
        ' Once TickerOnNewReq.dll is picked, no interface is offered for it.
        Assert.Empty(cbInterface.Items)
        cbFile.SelectedItem = "HelloWorld.dll"
        ' The class is matched case-insensitively, and Single requires exactly one such entry.
        cbClass.SelectedItem = cbClass.Items.Cast(Of String).Single(Function(c) c.ToUpper = "HELLOWORLD")
        cbInterface.SelectedItem = "IBasicRoutineRun1"
        Find(Of TextBox)("txtMRNewRoutineName").Text = "HELLO2"
        Press("btnMRSaveRoutine", DialogScript.Answer("OK"))
        ' The new routine's entry in ManageRoutines.config records the DLL it comes from.
        Assert.Equal("HelloWorld.dll", Config("ManageRoutines").SelectSingleNode("//Routines/HELLO2/File").InnerText)
        Find(Of ComboBox)("cbEventsInstance").SelectedItem = "Inst2"
        ' Inst2 already has POOLSETUP linked to OnServerStart.
        Assert.Equal("POOLSETUP", Find(Of ComboBox)("cbEventsOnServerStart").Text)
        Find(Of ComboBox)("cbEventsInstance").SelectedItem = "Inst1"
        Find(Of ComboBox)("cbEventsApp").SelectedItem = "App1"
        ' Inst1's App1 has no events saved: no combo keeps Inst2's routine names.
        Assert.All({"OnServerStart", "OnServerEnd", "OnSessionStart", "OnSessionEnd", "BeforeInvoke", "AfterInvoke"}, Sub(e) Assert.Equal("", Find(Of ComboBox)("cbEvents" & e).Text))
        Dim cbBefore = Find(Of ComboBox)("cbEventsBeforeInvoke")
        ' HELLO2 is not offered for OnServerStart, although BeforeInvoke offers it just below.
        Assert.DoesNotContain("HELLO2", Find(Of ComboBox)("cbEventsOnServerStart").Items.Cast(Of String))
        cbBefore.SelectedItem = cbBefore.Items.Cast(Of String).Single(Function(c) c = "HELLO2")
        Press("btnEventsSave", DialogScript.Answer("OK"), DialogScript.Answer("OK"))
        ' The BeforeInvoke combo is saved as the BeforeClientInvoke element.
        Assert.Equal("HELLO2", Config("ManageEvents").SelectSingleNode("//Instances/Inst1/App1/BeforeClientInvoke").InnerText)
        oRoutines.Items.Cast(Of ListViewItem).Single(Function(r) r.Text = "HELLO2").Selected = True
        Press("btnMRDeleteRoutine", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        Assert.Null(Config("ManageRoutines").SelectSingleNode("//Routines/HELLO2"))
        ' Deleting the routine clears its event link, leaving the element empty rather than
        ' removing it.
        Assert.Equal("", Config("ManageEvents").SelectSingleNode("//Instances/Inst1/App1/BeforeClientInvoke").InnerText)
    End Sub

    <Fact>
    Public Sub SourcesAreMadeFromTemplatesSavedCompiledAndDeleted()
        Dim sSource As String = Path.Combine(moInstall.Data, "Development", "Source", "MyRoutine.txt")
        Press("btnARNewSourceFile", Sub(oDialog)
                                        CType(oDialog.Controls.Find("cbTemplate", True)(0), ComboBox).SelectedItem = "BasicRoutineRun1.txt"
                                        ' Source and binary names are both MyRoutine; the template
                                        ' is BasicRoutineRun1.txt.
                                        DialogScript.Fill("Save", "txtSource", "MyRoutine", "txtBinary", "MyRoutine")(oDialog)
                                    End Sub, DialogScript.Answer("Yes"))
        ' The template's class declaration now carries the new name.
        Assert.Contains("public class MyRoutine implements IBasicRoutineRun1", File.ReadAllText(sSource))
        Assert.NotNull(Config("AuthorRoutines").SelectSingleNode("//SourceEntries/MyRoutine.txt"))
        Find(Of ComboBox)("cbARSourceFile").SelectedItem = "MyRoutine.txt"
        ' Text is appended in the editor, and Save writes it to the file.
        Find(Of TextBox)("txtARSourceText").Text &= "// edited" & vbCrLf
        Press("btnARSave", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        Assert.Contains("// edited", File.ReadAllText(sSource))
        ' Add Ref: the shipped filter is one the file dialog takes; the DLL picked becomes a reference of the source.
        Dim sRef As String = Path.Combine(moInstall.Home, "Bin", "HelloWorld.dll")
        Press("btnARAddRef", Sub(oDialog)
                                 ' The first empty ComboBox in the file dialog takes the path, and
                                 ' Open accepts it.
                                 AllOf(oDialog).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.Text.Length = 0).Text = sRef
                                 DialogScript.Click(oDialog, "Open")
                             End Sub)
        Assert.Contains(sRef, Find(Of ListView)("lvARReferences").Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        Dim oSeen = Press("btnARSaveAndCompile", DialogScript.Answer("Yes"))
        ' Compiling reports that the JScript .NET compiler is missing, and the test accepts that.
        Assert.Contains(oSeen, Function(x) x.Contains("JScript .NET compiler is not available"))
        Press("btnARDeleteSourceFile", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        Assert.False(File.Exists(sSource))
        ' Deleting the source removes both the file and its config entry.
        Assert.Null(Config("AuthorRoutines").SelectSingleNode("//SourceEntries/MyRoutine.txt"))
    End Sub

    <Fact>
    Public Sub RoutinesArePublishedAndSyncedWithThePeer()
        Press("btnPubRtPublishNew", Sub(oDialog)
                                        CType(oDialog.Controls.Find("cbAddRtPubRoutine", True)(0), ComboBox).SelectedItem = "SEARCHFILECONTENTS"
                                        DialogScript.Click(oDialog, "Save")
                                    End Sub, DialogScript.Answer("Yes"))
        Dim oPublished As XmlNode = Config("PublishRoutines").SelectSingleNode("//Routines/SEARCHFILECONTENTS")
        ' A newly published routine is saved with Status 1 and Privacy priv.
        Assert.Equal("1", oPublished("Status").InnerText)
        Assert.Equal("priv", oPublished("Privacy").InnerText)
        Assert.Contains("SEARCHFILECONTENTS", Find(Of ListView)("lvPubRtPublishedRoutines").Items.Cast(Of ListViewItem).Select(Function(r) r.Text))
        Press("btnPubRtSync", DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        ' Sync writes the private routines to routines/priv.xml in the peer folder, the old one
        ' and the new one alike.
        Dim sSynced As String = File.ReadAllText(Path.Combine(moInstall.PeerFolder, "routines", "priv.xml"))
        Assert.Contains("HELLOWORLD", sSynced)
        Assert.Contains("SEARCHFILECONTENTS", sSynced)
    End Sub

    <Fact>
    Public Sub HomeWebSettingsAreSavedEncryptedVerifiedAndTheServiceRestarted()
        For Each sField In {"OrgCode|org9", "MachineCode|machine9", "UName|webuser", "Pwd|webpwd", "PIN|1357"}
            ' Each entry is "name|value"; the name completes the text box's name after txtMngHW.
            Find(Of TextBox)("txtMngHW" & sField.Split("|"c)(0)).Text = sField.Split("|"c)(1)
        Next
        Find(Of TextBox)("txtMngHWPIN2").Text = "0000"
        ' The two PINs differ, so the save is refused and no restart is reported.
        Dim oRefused = Press("btnMngHWSave", DialogScript.Answer("OK"), DialogScript.Answer("OK"))
        Assert.DoesNotContain(oRefused, Function(x) x.Contains("restarted"))
        Find(Of TextBox)("txtMngHWPIN2").Text = "1357"
        ' The steps answer OK, then a Yes to restart, then OK.
        Dim oSeen = Press("btnMngHWSave", DialogScript.Answer("OK"), DialogScript.Answer("Yes"), DialogScript.Answer("OK"))
        Assert.Contains(oSeen, Function(x) x.Contains("Restart complete"))
        ' The restart goes through net start in the WindowsTools stub, which records the service
        ' as started.
        Assert.Contains("service" & vbTab & LanviTra.Constants.MSGPEERSERVICENAME & vbTab & "started", File.ReadAllLines(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "WindowsTools.state")))
        Dim sFile As String = File.ReadAllText(Path.Combine(moInstall.Data, "Config", "MsgPeerSecureSettings.config"))
        ' The user name does not appear in plain text in the file.
        Assert.DoesNotContain("webuser", sFile)
        Using oReloaded As New CTGUI
            oReloaded.Show()
            Application.DoEvents()
            ' A fresh window decrypts the file and shows the saved machine code.
            Assert.Equal("machine9", oReloaded.Controls.Find("txtMngHWMachineCode", True)(0).Text)
        End Using
        Dim oVerified = Press("btnMngHWVerify")
        Assert.Contains(oVerified, Function(x) x.Contains("successfully verified"))
        ' Verifying leaves a PEM public key in the peer folder's verify subfolder.
        Assert.StartsWith("-----BEGIN PUBLIC KEY-----", File.ReadAllText(Path.Combine(moInstall.PeerFolder, "verify", "publickey.pem")))
        ' Leave the worker's settings as the fixture made them.
        Dim sErr As String = String.Empty
        ' Restores the fixture's values so that later tests and the worker read the same settings;
        ' sErr is not checked.
        LanviTra.FileCryptUtil.SetEncryptedMsgPeerSettings(Path.Combine(moInstall.Data, "Config", "MsgPeerSecureSettings.config"), _
            New LanviTra.Common.MsgPeerSecureSettingsStruct With {.OrgCode = "org1", .MachineCode = "machine1", .UserName = "user", .Password = "pwd", .PIN = HostInstall.PIN}, sErr)
    End Sub

    <Fact>
    Public Sub SignupIsValidatedAndPostedAndLinksOpenInTheBrowser()
        Dim oFields As New Dictionary(Of String, String) From {{"FName", "Ann"}, {"LName", "Lee"}, {"Addr1", "1 Main St"}, {"City", "Springfield"}, {"State", "IL"},
            {"Postal", "62701"}, {"Phone", "555-0100"}, {"Email", "ann@example.com"}, {"Email2", "ann@example.com"}, {"Password", "pw1"}, {"Password2", "pw1"}, {"SecQuest", "Pet?"}, {"SecAnswer", "Rex"}}
        For Each oField In oFields
            ' SecQuest is a combo box and every other field is a text box; City is left empty for
            ' the first submit.
            moForm.Controls.Find(If(oField.Key = "SecQuest", "cb", "txt") & "ReqHW" & oField.Key, True)(0).Text = If(oField.Key = "City", "", oField.Value)
        Next
        ' The empty City is reported, and nothing is posted.
        Assert.Contains(Press("btnReqHWSubmit"), Function(x) x.Contains("Please fill in City"))
        Find(Of TextBox)("txtReqHWCity").Text = "Springfield"
        Assert.Contains(Press("btnReqHWSubmit"), Function(x) x.Contains("Signup sent: Thank you"))
        ' Exactly one signup file lands in the peer folder, and it carries the City.
        Assert.Contains("<City>Springfield</City>", File.ReadAllText(Directory.GetFiles(Path.Combine(moInstall.PeerFolder, "signup")).Single))
        Dim oLink As LinkLabel = Find(Of LinkLabel)("lblReqHWOverview")
        ' Calls the protected OnLinkClicked by reflection to raise LinkClicked, passing no link.
        GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oLink, {New LinkLabelLinkClickedEventArgs(Nothing)})
        Dim sBrowsed As String = Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "browsed.log")
        ' Opening a link is logged to browsed.log under SystemRoot.
        Assert.True(HostInstall.WaitForFile(sBrowsed))
        Assert.Contains("/index.php", File.ReadAllText(sBrowsed))
        ' Help/User Guide and Help/Submit Support Request open their addresses of CTGlobal.config.
        MenuItem("UserGuideToolStripMenuItem").PerformClick()
        MenuItem("SubmitSupportRequestToolStripMenuItem").PerformClick()
        ' Polls for up to 10 s until both addresses have been logged.
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.ReadAllText(sBrowsed).Contains("/userguide.php") AndAlso File.ReadAllText(sBrowsed).Contains("/supportrequest.php"), 10000))
    End Sub

    Private Shared Function AllOf(ByVal oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllOf(c)))
    End Function

    Private Function MenuItem(ByVal sName As String) As ToolStripMenuItem
        ' Only the second level of the main menu is searched; a name not found there throws.
        Return moForm.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)).First(Function(i) i.Name = sName)
    End Function

    ''' <summary>Fills a dialog's text boxes, ticks its check boxes and clicks the named button; the dialog closes once no message box is left.</summary>
    Private Shared Function Operate(ByVal sButton As String, ByVal ParamArray sNamesAndTexts() As String) As Action(Of Form)
        Return Sub(oDialog)
                   For i As Integer = 0 To sNamesAndTexts.Length - 1 Step 2
                       Dim oControl As Control = oDialog.Controls.Find(sNamesAndTexts(i), True)(0)
                       ' A check box is ticked whatever text goes with it; any other control gets
                       ' the text.
                       If TypeOf oControl Is CheckBox Then CType(oControl, CheckBox).Checked = True Else oControl.Text = sNamesAndTexts(i + 1)
                   Next
                   Dim oButton As Button = CType(oDialog.Controls.Find(sButton, True)(0), Button)
                   ' The click is deferred so that any message box it opens is met by a later
                   ' tick.
                   oDialog.BeginInvoke(New Action(AddressOf oButton.PerformClick))
                   ' Closing is queued in Later so the dialog closes only once no message box is
                   ' open.
                   DialogScript.Later.Enqueue(Sub() oDialog.Close())
               End Sub
    End Function

    Private Function Menu(ByVal sItem As String, ByVal ParamArray oSteps() As Action(Of Form)) As List(Of String)
        Using oScript As New DialogScript(moForm, oSteps)
            ' The item's PerformClick returns after the modal dialog it opens is closed; DoEvents
            ' then lets the script see any remaining dialogs.
            moForm.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)).First(Function(i) i.Name = sItem).PerformClick()
            Application.DoEvents()
            Return oScript.Seen
        End Using
    End Function

    <Fact>
    Public Sub AdministrationDialogsWorkThroughTheWindowsTools()
        Dim sErr As String = String.Empty
        ' The Yes answers the prompt that follows the dialog; the run-as user is then read back
        ' for both 1 and 2.
        Menu("SetRunAsToolStripMenuItem", Operate("btnSetUser", "txtUser", "svcuser", "txtPassword", "pw", "txtPassword2", "pw"), DialogScript.Answer("Yes"))
        Assert.EndsWith("\svcuser", LanviTra.Common.GetRunAsUser(1, sErr))
        Assert.EndsWith("\svcuser", LanviTra.Common.GetRunAsUser(2, sErr))
        ' The "" after chkActors is only a placeholder, since Operate ticks check boxes.
        Menu("AddUserToGroupsToolStripMenuItem", Operate("btnAddUser", "txtUser", "alice", "txtDomain", "HOST", "chkActors", ""))
        Dim oMembers As ArrayList = Nothing
        Assert.True(LanviTra.Common.GetLocalGroupMembers("CTSIPC_Actors", oMembers, sErr), sErr)
        Assert.Contains("HOST\alice", oMembers.Cast(Of String))
        Menu("AddKeyContPermissionsToolStripMenuItem", Operate("btnAddPermissions", "txtUser", "bob"))
        ' The key container permission shows up as a keyaccess line of the stub's state file.
        Assert.Contains(File.ReadAllLines(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "WindowsTools.state")), Function(l) l.StartsWith("keyaccess" & vbTab & "CTSIPCKeyContainer1" & vbTab) AndAlso l.EndsWith("bob"))
        Dim sEnviron As String = Path.Combine(moInstall.Home, "Bin", "environ.bin")
        Dim oBefore As Byte() = File.ReadAllBytes(sEnviron)
        ' A wrong code is refused: no acceptance message appears.
        Dim oSeen = Menu("EnterUnlockCodeToolStripMenuItem", Operate("btnValidate", "txtCode", "WRONG-CODE"), DialogScript.Answer("OK"))
        Assert.DoesNotContain(oSeen, Function(x) x.Contains("Unlock code accepted"))
        ' environ.bin is left byte for byte unchanged.
        Assert.Equal(oBefore, File.ReadAllBytes(sEnviron))
    End Sub

    <Fact>
    Public Sub TestCasesAndTheirParametersAreEditedAndReordered()
        Press("btnTRNewTestCase", DialogScript.Fill("Save", "txtTestCase", "Case2"), DialogScript.Answer("Yes"))
        ' The new test case becomes the selected one.
        Assert.Equal("Case2", Find(Of ComboBox)("cbTRTestCases").Text)
        Dim oParams As ListView = Find(Of ListView)("lvTRParams")
        For Each sValue In {"first", "second"}
            Press("btnTRNewParam")
            Find(Of TextBox)("txtTRParamText").Text = sValue
            ' Each new parameter gets its text and is saved, in order.
            Press("btnTRSaveParam", DialogScript.Answer("OK"))
        Next
        Dim sCase As String = Path.Combine(moInstall.Data, "Development", "TestCases", "Case2.xml")
        Dim ParamsInFile = Function()
                               Dim oDoc As New XmlDocument
                               oDoc.Load(sCase)
                               Return oDoc.SelectNodes("//Configuration/InputParams/*").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList
                           End Function
        ' A new test case starts with one default parameter, and the two new ones follow it.
        Assert.Equal({"Change this input parameter", "first", "second"}, ParamsInFile())
        oParams.Items(2).Selected = True
        ' Invokes the protected OnClick of the move-up picture box by reflection, with "second"
        ' selected.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(Of PictureBox)("pbTRMoveUp"), {EventArgs.Empty})
        ' Moving up swaps the selected parameter with the one before it in the file.
        Assert.Equal({"Change this input parameter", "second", "first"}, ParamsInFile())
        Press("btnTRDeleteTestCase", DialogScript.Answer("Yes"))
        ' Deleting the test case removes its XML file.
        Assert.False(File.Exists(sCase))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each test disposes of its own main window.
        moForm.Dispose()
    End Sub
End Class
