Imports LanviTra
Imports System.IO
Imports System.Threading
Imports CTSHost
Imports CyleRia
Imports System.Xml
Imports System.Security.Cryptography

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region " Test Routine Tab Code "

    Private Sub pbTRPageUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbTRPageUp.Click

        ' VB "And" evaluates every operand. SelectedIndices(0) is read only in the nested If,
        ' after Count > 0 has been checked.
        If cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 And lvTRParams.Items.Count > 1 Then
            If lvTRParams.SelectedIndices(0) > 0 Then
                Dim sError As String = String.Empty
                ' pbTRPageUp moves the parameter to the top of the list, not one step up.
                TRRepositionParam(Utils.MovePositionEnum.First, sError)
                If sError.Length > 0 Then
                    MessageBox.Show("Error repositioning parameter: " & sError)
                End If
            End If
        End If

    End Sub

    Private Sub pbTRMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbTRMoveDown.Click

        If cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 And lvTRParams.Items.Count > 1 Then
            If lvTRParams.SelectedIndices(0) < lvTRParams.Items.Count - 1 Then
                Dim sError As String = String.Empty
                TRRepositionParam(Utils.MovePositionEnum.DownOne, sError)
                If sError.Length > 0 Then
                    MessageBox.Show("Error repositioning parameter: " & sError)
                End If
            End If
        End If

    End Sub

    Private Sub pbTRPageDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbTRPageDown.Click

        If cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 And lvTRParams.Items.Count > 1 Then
            If lvTRParams.SelectedIndices(0) < lvTRParams.Items.Count - 1 Then
                Dim sError As String = String.Empty
                ' Moves the parameter to the bottom of the list.
                TRRepositionParam(Utils.MovePositionEnum.Last, sError)
                If sError.Length > 0 Then
                    MessageBox.Show("Error repositioning parameter: " & sError)
                End If
            End If
        End If

    End Sub

    Private Sub lvTRParams_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvTRParams.SelectedIndexChanged

        ' mbTRNoOpChangeInProg is True while this form changes the selection itself. Checking it
        ' keeps the handler from running again on those changes.
        If lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 And Not mbTRNoOpChangeInProg Then
            Dim iSelectedIndex As Integer
            Dim bLoadValue As Boolean

            If Not mbTRTabChanged Then
                bLoadValue = True
            ElseIf mbTRSuppressParamSavePrompt Then

                'setting item.selected = false may re-trigger this event
                mbTRSuppressParamSavePrompt = True
                'don't save the changes because the param being "moved on 
                'from" will be set by this function to have a selected 
                'index of -1 (selected index has to change for this event 
                'to even fire in the first place!)
                mbTRNoOpChangeInProg = True

                ' Deselecting each item raises this event again. That nested call returns at once
                ' because mbTRNoOpChangeInProg is True.
                For Each oItem As ListViewItem In lvTRParams.Items
                    If oItem.Selected Then
                        oItem.Selected = False
                    End If
                Next

                ' The Cancel branch below resets mbTRSuppressParamSavePrompt once the selection is
                ' restored. If the flag is still set here, the selection is put back on
                ' mbTRInputParamIndex without prompting, then the flag is cleared.
                lvTRParams.Items(mbTRInputParamIndex).Selected = True
                mbTRNoOpChangeInProg = False
                mbTRSuppressParamSavePrompt = False

                ' got here?  Must have hit cancel button
            Else
                Dim vResponse As DialogResult

                vResponse = System.Windows.Forms.MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                If vResponse = DialogResult.No Then
                    bLoadValue = True
                ElseIf vResponse = DialogResult.Yes Then
                    ' Saves to the parameter being left (mbTRInputParamIndex), not the new
                    ' selection. If the save fails, bLoadValue stays False and the text box keeps
                    ' the unsaved text.
                    If TRSaveParamValue(cbTRTestCases.Text, mbTRInputParamIndex) Then
                        bLoadValue = True
                    End If
                ElseIf vResponse = DialogResult.Cancel Then

                    'setting item.selected = false may retrigger this event
                    mbTRSuppressParamSavePrompt = True
                    'don't save the changes because the param being "moved on 
                    'from" will be set by this function to have a selected 
                    'index of -1 (selected index has to change for this event 
                    'to even fire in the first place!)
                    mbTRNoOpChangeInProg = True

                    For Each oItem As ListViewItem In lvTRParams.Items
                        If oItem.Selected Then
                            oItem.Selected = False
                        End If
                    Next

                    lvTRParams.Items(mbTRInputParamIndex).Selected = True
                    mbTRNoOpChangeInProg = False
                    mbTRSuppressParamSavePrompt = False
                End If
            End If

            If bLoadValue Then
                iSelectedIndex = lvTRParams.SelectedIndices(0)
                Dim sError As String = String.Empty
                Dim sVal As String = Utils.GetTestCaseParamVal(cbTRTestCases.Text, iSelectedIndex, sError)
                If sError.Length > 0 Then
                    MessageBox.Show("Error obtaining value of input parameter: " & sError)
                Else
                    If sVal Is Nothing Then
                        sVal = String.Empty
                    End If
                    ' Setting Text fires TextChanged, which sets mbTRTabChanged to True because
                    ' mbTRNoOpChangeInProg is False here. The flag has to be cleared after the
                    ' assignment, or a freshly loaded value would count as an unsaved edit.
                    txtTRParamText.Text = sVal
                    mbTRTabChanged = False
                End If
                mbTRInputParamIndex = lvTRParams.SelectedIndices(0)

            End If
        End If
    End Sub

    Private Sub btnTRRevertParam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTRRevertParam.Click

        If lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 Then
            Dim ovResp As DialogResult = System.Windows.Forms.MessageBox.Show("Discard changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If ovResp = DialogResult.Yes Then
                TRRevertParamValue()
            End If
        End If

    End Sub

    Private Sub txtTRParamText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTRParamText.TextChanged

        If Not mbTRNoOpChangeInProg And cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 Then
            mbTRTabChanged = True
        End If

    End Sub

    Private Sub btnTRSaveParam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTRSaveParam.Click

        If lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 Then
            Dim ovResp As DialogResult = System.Windows.Forms.MessageBox.Show("Save changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If ovResp = DialogResult.OK Then
                Call TRSaveParamValue(cbTRTestCases.Text, lvTRParams.SelectedIndices(0))
            End If
        End If

    End Sub

    ''' <summary>
    ''' When checked, the calls-per-session check at start is skipped and 0 is passed as the number
    ''' of calls.
    ''' </summary>
    Private Sub chkTRSingleCall_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTRSingleCall.CheckedChanged

        If chkTRSingleCall.Checked Then
            nmTRNumCallsPerSession.Enabled = False
            nmTRNumCallsPerSession.ReadOnly = True
        Else
            nmTRNumCallsPerSession.Enabled = True
            nmTRNumCallsPerSession.ReadOnly = False
        End If

    End Sub

    Private Sub btnTRStartTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTRStartTest.Click

        ' throw up a dialog to save changes if there are any
        Dim bValidated As Boolean

        ' Cancel leaves bValidated False, so no test starts. A failed save on Yes does the same.
        If Not mbTRTabChanged Or cbTRTestCases.SelectedIndex = -1 Then
            bValidated = True
        ElseIf mbTRTabChanged And cbTRTestCases.SelectedIndex > -1 Then

            Dim vResp As DialogResult = System.Windows.Forms.MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If vResp = DialogResult.No Then
                ' On No, the edits are discarded and the test runs with the stored values.
                TRRevertParamValue()
                bValidated = True
            ElseIf vResp = DialogResult.Yes Then
                If lvTRParams.SelectedIndices.Count > 0 AndAlso TRSaveParamValue(cbTRTestCases.Text, lvTRParams.SelectedIndices(0)) Then
                    bValidated = True
                End If
            End If
        End If

        If bValidated Then
            If cbTRTestCases.SelectedIndex = -1 Then
                MessageBox.Show("Please select a test case.")
            ElseIf cbTRApp.SelectedIndex = -1 Then
                MessageBox.Show("Please select an application.")
            ElseIf cbTRRoutine.SelectedIndex = -1 Then
                MessageBox.Show("Please select a routine.")
            ElseIf nmTRNumThreads.Value < 1 Then
                MessageBox.Show("Please enter a number of threads/sessions.")
            ElseIf Not chkTRSingleCall.Checked And nmTRNumCallsPerSession.Value < 1 Then
                MessageBox.Show("Please enter a number of calls per session or check the single call checkbox.")
            ElseIf cbTREntryPoint.Text = "Java" And txtTRJavaHomeDir.Text.Trim().Length = 0 Then
                MessageBox.Show("Please specify a java home directory.")
            Else

                Dim sLoc As String = String.Empty

                Try

                    txtTROutput.Text = String.Empty

                    ' sLoc names the step in progress, so the error message in the Catch says
                    ' where the run failed.
                    sLoc = "Getting list of input parameters"
                    Dim oParamsList As ArrayList = New ArrayList()

                    ' note here which parameter we're talking about - the first field in the subitem
                    ' of the list view is that same as the input parameter name in the config file
                    ' (not to be confused with the key property which is a random GUID assigned when
                    ' reading the config file in) - this would effectively be the same as if you were
                    ' running from the config file or from this programmatic front end - the programatic
                    ' front always sends values associated with input parameters that exist in the config
                    ' file - please see page "5.4.1.1" of the CT Dev Guide for more information about that
                    For Each oItem As ListViewItem In lvTRParams.Items
                        ' Each entry is the list item's text. TRReloadInputParamsList loaded it
                        ' from the element's InnerText, and TRSaveParamValue overwrites it with
                        ' the saved value.
                        oParamsList.Add(oItem.SubItems(0).Text)
                    Next

                    sLoc = "Getting number of threads/sessions"
                    Dim iNumThreads As Integer = nmTRNumThreads.Value

                    Dim iNumCallsPerSession As Integer = 0

                    ' skip verifying entries in that numeric up down control if the single call
                    ' checkbox is checked
                    If Not chkTRSingleCall.Checked Then
                        sLoc = "Getting number of calls"
                        iNumCallsPerSession = nmTRNumCallsPerSession.Value
                    End If

                    TRRunTest(oParamsList, cbTRInstance.Text, cbTRApp.Text, cbTRRoutine.Text, iNumThreads, iNumCallsPerSession, chkTRSingleCall.Checked, cbTREntryPoint.Text, txtTRJavaHomeDir.Text.Trim(), txtTRJavaCmdLineArgs.Text.Trim())

                Catch ex As Exception
                    MessageBox.Show("Error trying to run test: " & sLoc & "; " & ex.Message)
                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Called from the test threads. Invoke runs the update on the UI thread, which owns
    ''' txtTROutput.
    ''' </summary>
    Private Sub moTRUtil_MessageOut(ByVal sMessage As String) Handles moTRUtil.MessageOut

        txtTROutput.Invoke(New Action(Of String)(AddressOf TRUpdateTestOutput), sMessage)

    End Sub

    ''' <summary>
    ''' Completion is marshalled the same way. TRCompleteTest closes the results writer, so it must
    ''' run after the last output message.
    ''' </summary>
    Private Sub moTRUtil_TestComplete() Handles moTRUtil.TestComplete

        btnTRStartTest.Invoke(New EventHandler(AddressOf TRCompleteTest))

    End Sub

    ''' <summary>
    ''' Returns True only when both the save and the read-back succeed. Only then are the list item
    ''' and mbTRTabChanged updated.
    ''' </summary>
    Private Function TRSaveParamValue(ByVal sTestCaseName As String, ByVal iParamIndex As Integer) As Boolean

        Try
            If lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 Then
                Dim sError As String = String.Empty

                If Not Utils.SaveTestCaseParamVal(sTestCaseName, iParamIndex, txtTRParamText.Text, sError) Then
                    MessageBox.Show(sError)
                Else
                    ' load the value from the config file to avoid showing "invalid text" messages 
                    ' when a valid val went into the obj disp field, but was massaged by the config 
                    ' file class - this brings up to date values from the file too in case the file 
                    ' was modified outside the GUI
                    sError = String.Empty
                    ' The value is read back after saving because the stored value can differ from
                    ' the text typed in.
                    Dim sVal As String = Utils.GetTestCaseParamVal(sTestCaseName, iParamIndex, sError)

                    If sError.Length > 0 Then
                        MessageBox.Show("Error obtaining value of input parameter: " & sError)
                    Else
                        If sVal Is Nothing Then
                            sVal = String.Empty
                        End If
                        ' The value read back from the file is written into the list item, so the
                        ' item shows what was stored rather than what was typed.
                        lvTRParams.Items(iParamIndex).SubItems(0).Text = sVal
                        mbTRTabChanged = False
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error saving parameter value: " & ex.Message)
        End Try
        Return False

    End Function

    Private Function TRRevertParamValue() As Boolean

        Try
            If lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 Then
                Dim iSelectedParamIndex As Integer = lvTRParams.SelectedIndices(0)
                Dim sError As String = String.Empty
                Dim sVal As String = Utils.GetTestCaseParamVal(cbTRTestCases.Text, iSelectedParamIndex, sError)
                If sError.Length > 0 Then
                    MessageBox.Show("Error obtaining value of input parameter: " & sError)
                Else
                    If sVal Is Nothing Then
                        sVal = String.Empty
                    End If
                    ' As in the selection handler, the assignment raises TextChanged, so the flag
                    ' is cleared only after it.
                    txtTRParamText.Text = sVal
                    mbTRTabChanged = False
                    Return True
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error reverting parameter value: " & ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' sErrors is set only when an exception is thrown. Failures reported by Utils show their own
    ''' message box and leave sErrors empty. Cancel at the prompt moves nothing and also leaves it
    ''' empty.
    ''' </summary>
    Private Sub TRRepositionParam(ByVal iPositionChange As Utils.MovePositionEnum, ByRef sErrors As String)

        Try
            Dim bProceed As Boolean

            If mbTRTabChanged Then
                Dim ovResp As DialogResult = System.Windows.Forms.MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                If ovResp = DialogResult.No Then
                    TRRevertParamValue()
                    bProceed = True
                ElseIf ovResp = DialogResult.Yes Then
                    If TRSaveParamValue(cbTRTestCases.Text, lvTRParams.SelectedIndices(0)) Then
                        bProceed = True
                    End If
                End If
            Else
                bProceed = True
            End If

            If bProceed Then
                Dim iSelectedIndex As Integer
                Dim sError As String = String.Empty

                ' get the selected index before the reorder then reposition selection to
                ' the new selected index later
                iSelectedIndex = lvTRParams.SelectedIndices(0)

                If Not Utils.RepositionTestCaseParamNode(cbTRTestCases.Text, iSelectedIndex, iPositionChange, sError) Then
                    MessageBox.Show(sError)
                Else
                    TRReloadInputParamsList()

                    ' when selecting the new item, the index changed event will fire which will
                    ' sometimes lead to a messagebox asking to save changes - that logic needs
                    ' to be able to tell that this selected index changed from here so specifically
                    ' suppress the prompts and automatically say no in this special case

                    If lvTRParams.SelectedIndices.Count > 0 Then
                        lvTRParams.Items(lvTRParams.SelectedIndices(0)).Selected = False
                    End If

                    ' Example: DownOne from index 3 selects 4, and DownOne from the last item
                    ' stays on the last. UpOne from 0 stays on 0.
                    If iPositionChange = Utils.MovePositionEnum.UpOne Then
                        Dim i As Integer = iSelectedIndex
                        If i > 0 Then
                            ' After a successful save or revert mbTRTabChanged is False. So the
                            ' SelectedIndexChanged raised by this selection loads the value
                            ' without a save prompt.
                            lvTRParams.Items(i - 1).Selected = True
                            lvTRParams.EnsureVisible(i - 1)
                            mbTRInputParamIndex = i - 1
                        Else
                            lvTRParams.Items(0).Selected = True
                            lvTRParams.EnsureVisible(0)
                            mbTRInputParamIndex = 0
                        End If
                    ElseIf iPositionChange = Utils.MovePositionEnum.First Then
                        lvTRParams.Items(0).Selected = True
                        lvTRParams.EnsureVisible(0)
                        mbTRInputParamIndex = 0
                    ElseIf iPositionChange = Utils.MovePositionEnum.DownOne Then
                        Dim i As Integer = iSelectedIndex
                        If i < lvTRParams.Items.Count - 1 Then
                            lvTRParams.Items(i + 1).Selected = True
                            lvTRParams.EnsureVisible(i + 1)
                            mbTRInputParamIndex = i + 1
                        Else
                            lvTRParams.Items(lvTRParams.Items.Count - 1).Selected = True
                            lvTRParams.EnsureVisible(lvTRParams.Items.Count - 1)
                            mbTRInputParamIndex = lvTRParams.Items.Count - 1
                        End If
                    ElseIf iPositionChange = Utils.MovePositionEnum.Last Then
                        lvTRParams.Items(lvTRParams.Items.Count - 1).Selected = True
                        lvTRParams.EnsureVisible(lvTRParams.Items.Count - 1)
                        mbTRInputParamIndex = lvTRParams.Items.Count - 1
                    End If

                    lvTRParams.Focus()

                End If
            End If
        Catch ex As Exception
            sErrors = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Example path: msRootDataDirectory &amp; "Development\TestCases\" &amp; name &amp; ".xml". If
    ''' the file or node is missing, the list stays empty, because it is cleared before loading.
    ''' </summary>
    Private Sub TRReloadInputParamsList()

        Dim sLoc As String = String.Empty

        Try
            If cbTRTestCases.SelectedIndex > -1 Then

                lvTRParams.Items.Clear()

                ' Load the details from the Config file
                Dim oXMLDoc As New XmlDocument()
                ' Setting XmlResolver to Nothing stops external DTDs and entities from being
                ' fetched while the document loads.
                oXMLDoc.XmlResolver = Nothing
                Dim oParamNode As XmlNode
                Dim oChildNodes As XmlNodeList
                Dim iInputCounter As Integer
                Dim oParamList As ListViewItem

                Dim sXmlPath As String = msRootDataDirectory & "Development" & System.IO.Path.DirectorySeparatorChar & "TestCases" & System.IO.Path.DirectorySeparatorChar & cbTRTestCases.Text & ".xml"
                sLoc = "Loading XML from " & sXmlPath
                oXMLDoc.Load(sXmlPath)

                sLoc = ("Finding 'InputParams' XML node")
                ' If there is no InputParams node this returns Nothing and the next line throws.
                ' The Catch then reports this step.
                oParamNode = oXMLDoc.SelectSingleNode("//Configuration/InputParams")
                oChildNodes = oParamNode.ChildNodes()

                ' Add the List of input parameters to the list view control
                sLoc = ("Loading input params from XML file into ListView")
                Dim iCount As Integer = oChildNodes.Count
                While iInputCounter < iCount
                    ' Only element children are listed, so comments or whitespace between
                    ' parameters do not add items.
                    If oChildNodes(iInputCounter).NodeType = XmlNodeType.Element Then

                        oParamList = New ListViewItem(New String() {""})

                        oParamList.SubItems(0).Text = oChildNodes(iInputCounter).InnerText
                        lvTRParams.Items.Add(oParamList)
                    End If
                    iInputCounter += 1
                End While

            End If
        Catch ex As Exception
            MessageBox.Show("Error reloading list of input parameters: " & sLoc & "; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Test cases and Java settings are filled first. Selecting a routine and a test case then
    ''' raises the change events that fill the remaining fields.
    ''' </summary>
    Private Sub TRInitFormFields()

        TRFillTestCaseDropDown()
        TRSetJavaConfigSettings()

        ' -------------------------------------------------------------------------------------
        ' ------- The following will trigger entire cascade to properly load the GUI ----------
        ' -------------------------------------------------------------------------------------

        TRFillRoutineDropDown()

        If cbTRTestCases.Items.Count > 0 Then
            cbTRTestCases.SelectedIndex = 0
            ' triggers to filling of everything through the train of events: 
            ' fill test cases then select one -> fill apps -> select app -> 
            ' fill routines -> select routine -> fill instances -> select instance -> 
            ' fill entry points -> select entry point -> load an input param 
        End If

    End Sub

    Private Sub TRFillRoutineDropDown()

        Try
            cbTRRoutine.Items.Clear()

            ' Only routines returned for the interface name "IBasicRoutineRun1" are offered.
            Dim oRoutinesList As ArrayList = GetRoutinesHavingInterface("IBasicRoutineRun1")
            If oRoutinesList IsNot Nothing AndAlso oRoutinesList.Count > 0 Then

                Dim sRoutine As String = String.Empty
                For Each sRoutine In oRoutinesList
                    cbTRRoutine.Items.Add(sRoutine)
                Next

                ' this sets off a cascade of events that auto-fill the form fields to get
                ' it ready for use
                cbTRRoutine.SelectedIndex = 0

            End If

        Catch ex As Exception
            MessageBox.Show("Error obtaining list of registered routines: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Example with root R: -Djava.library.path="RBin" -cp ".;%CLASSPATH%;RBin\CTJObjects.jar".
    ''' %CLASSPATH% stays unexpanded in the string, and an exception leaves the result empty.
    ''' </summary>
    Private Function TRGetDefaultJavaCmdLineArgs() As String

        Dim sJavaCmdLine As String = String.Empty

        Try
            sJavaCmdLine = "-Djava.library.path=" & """" & msRootDirectory & "Bin"" -cp " & """" &
            "." & ";%CLASSPATH%;" & msRootDirectory & "Bin" & Path.DirectorySeparatorChar & "CTJObjects.jar" & """"
        Catch ex As Exception
        End Try

        Return sJavaCmdLine

    End Function

    Private Sub TRSetJavaConfigSettings()

        Dim sLoc As String = String.Empty

        Try
            Dim sXmlPath As String = msConfigPath & "TestRoutines.config"
            sLoc = "Loading XML from " & sXmlPath
            Dim oXMLDoc As New XmlDocument()
            ' Whitespace is preserved the same way as in TRSaveJavaConfigSettings, which writes
            ' this file back.
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.Load(sXmlPath)

            Dim oChildNodes As XmlNodeList
            Dim oJavaNode As XmlNode


            sLoc = "Finding JavaHomeDir node in XML doc"
            oChildNodes = oXMLDoc.GetElementsByTagName("JavaHomeDir")
            ' Both elements are required, and the first match anywhere in the document is used.
            If oChildNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            Else
                oJavaNode = oChildNodes(0)
                ' A blank JavaHomeDir leaves the text box as it was.
                If oJavaNode.InnerText.Trim().Length > 0 Then
                    txtTRJavaHomeDir.Text = oJavaNode.InnerText.Trim()
                End If
            End If

            sLoc = "Finding JavaCmdLine node in XML doc"
            oChildNodes = oXMLDoc.GetElementsByTagName("JavaCmdLine")
            If oChildNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            Else
                oJavaNode = oChildNodes(0)
                If oJavaNode.InnerText.Trim().Length > 0 Then
                    txtTRJavaCmdLineArgs.Text = oJavaNode.InnerText.Trim()
                Else
                    ' A blank JavaCmdLine falls back to the built default, so a blank value saved
                    ' earlier is replaced by the default on the next load.
                    txtTRJavaCmdLineArgs.Text = TRGetDefaultJavaCmdLineArgs()
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error reading Java settings from config file: " & sLoc & "; " & ex.Message)
        End Try

    End Sub

    Private Sub TRSaveJavaConfigSettings()

        Dim sLoc As String = String.Empty

        Try
            Dim sXmlPath As String = msConfigPath & "TestRoutines.config"
            sLoc = "Loading XML from " & sXmlPath
            Dim oXMLDoc As New XmlDocument()
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.Load(sXmlPath)

            Dim oChildNodes As XmlNodeList
            Dim oJavaNode As XmlNode


            sLoc = "Finding JavaHomeDir node in XML doc"
            oChildNodes = oXMLDoc.GetElementsByTagName("JavaHomeDir")
            If oChildNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            Else
                oJavaNode = oChildNodes(0)
                ' Written trimmed and possibly blank; no validation happens here.
                oJavaNode.InnerText = txtTRJavaHomeDir.Text.Trim()
            End If

            sLoc = "Finding JavaCmdLine node in XML doc"
            oChildNodes = oXMLDoc.GetElementsByTagName("JavaCmdLine")
            If oChildNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            Else
                oJavaNode = oChildNodes(0)
                oJavaNode.InnerText = txtTRJavaCmdLineArgs.Text.Trim()
            End If

            sLoc = "Saving XML file " & sXmlPath
            oXMLDoc.Save(sXmlPath)

        Catch ex As Exception
            MessageBox.Show("Error reading Java settings from config file: " & sLoc & "; " & ex.Message)
        End Try

    End Sub

    Private Sub TRFillTestCaseDropDown()

        Dim sLoc As String = String.Empty
        Dim sErrMsg As String = String.Empty

        Try
            cbTRTestCases.Items.Clear()

            sLoc = "Getting list of test case names from config file"
            Dim oArrTests As ArrayList = Utils.GetTestCaseNamesFromConfig(sErrMsg)
            ' An error string or a Nothing list leaves the drop-down empty without a message box.
            If sErrMsg.Length = 0 AndAlso oArrTests IsNot Nothing Then
                sLoc = "Loading drop-down list with test case names"
                For Each sTestName As String In oArrTests
                    cbTRTestCases.Items.Add(sTestName)
                Next
            End If

        Catch ex As Exception
            MessageBox.Show("Error filling Test Cases drop-down: " & sLoc & "; " & ex.Message)
        End Try

    End Sub

    Private Sub TRUpdateTestOutput(ByVal sMessage As String)
        Try
            ' Each message is flushed at once, so the results file is complete up to the last
            ' message even if the run stops early.
            moTestResultStreamWriter.WriteLine(sMessage)
            moTestResultStreamWriter.Flush()

            If mbTRWriteOutputToConsole Then
                txtTROutput.Text = txtTROutput.Text & Chr(13) & Chr(10) & sMessage
                txtTROutput.Select(txtTROutput.Text.Length, 0)
                txtTROutput.ScrollToCaret()
            End If

            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            ' Output can still arrive after the writer has been closed. That error is recognised
            ' by its message text and left out of the text box.
            If Not ex.Message.StartsWith("Cannot write to a closed TextWriter") Then
                ' quiet this message - it only happens when a thread is running a test routine
                ' after the main form is closed (exiting the client prior to a test run completing) - 
                ' harmless but loud - this consideration does not apply to the test results output 
                ' stream since that is not closed until the object is disposed of (typically anyway)
                txtTROutput.Text = txtTROutput.Text & Chr(13) & Chr(10) & ex.Message
            End If
        End Try
    End Sub

    Private Sub TRCompleteTest(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Output arriving after this point fails to write and is handled quietly in
        ' TRUpdateTestOutput.
        moTestResultStreamWriter.Close()
        moTestResultStreamWriter.Dispose()

        btnTRStartTest.Enabled = True
        Me.Cursor = System.Windows.Forms.Cursors.Default

        MessageBox.Show("Test Complete")

    End Sub

#End Region

End Class
