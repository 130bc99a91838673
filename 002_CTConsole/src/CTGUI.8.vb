Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Collections.Generic

Imports FireStarter.FileDirectory
Imports FireStarter.Utilities
Imports FireStarter.Server

Imports CTConsole.CTConstants
Imports CTConsole.CTStringResources
Imports CTConsole.CTUtils
Imports CTConsole.CTTypes

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reacts to a new file choice. If the routine name was edited and class and interface are
    ''' chosen, it asks whether to save first. Cancel or a failed save restores the previous file,
    ''' No drops the edit, and Yes saves it against the previously selected file. When allowed to go
    ''' on, it records the new index and rebuilds the class list, which cascades into the interface
    ''' list.
    ''' </summary>
    Private Sub cbMRFileName_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbMRFileName.SelectedIndexChanged
        ' Populate list of class names
        Dim bContinue As Boolean
        Dim osError As String = String.Empty

        Try

            ' An index of -1 means nothing is chosen and is ignored. A change made while
            ' mbMRNoOpChangeInProg is set is also ignored, so resetting the selection below
            ' re-enters this handler harmlessly.
            If cbMRFileName.SelectedIndex > -1 And Not mbMRNoOpChangeInProg Then

                If Not mbMRTabChanged Then
                    ' No changes on tab pending save - continue
                    bContinue = True
                ElseIf cbMRClassName.SelectedIndex > -1 And cbMRInterface.SelectedIndex > -1 And txtMRNewRoutineName.Text.Trim.Length > 0 And Not mbMRNoOpChangeInProg Then
                    ' User has chosen class, file, and interface - prompt to save change 
                    Dim osResponse As DialogResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If osResponse = DialogResult.Cancel Then
                        ' The guard is raised before restoring the old index, because the
                        ' assignment fires this handler again and the flag makes that nested call
                        ' skip everything. bContinue stays False, so the lists keep their current
                        ' contents.
                        mbMRNoOpChangeInProg = True
                        cbMRFileName.SelectedIndex = mbMRRoutineFileIndex
                        bContinue = False
                        mbMRNoOpChangeInProg = False
                    ElseIf osResponse = DialogResult.No Then
                        ' Discarding the edit: mbMRTabChanged is cleared and mbMRNoPromptSave set,
                        ' so the class and interface handlers fired by the reload below don't
                        ' prompt a second time.
                        mbMRNoPromptSave = True
                        mbMRNoSetDataChangedFlag = True
                        mbMRTabChanged = False
                        bContinue = True
                    ElseIf osResponse = DialogResult.Yes Then
                        osError = "Saving routine registration record"
                        ' The combo already shows the new file, so the record is saved under the
                        ' file at the remembered index, which still matches the class, interface
                        ' and name on screen.
                        Dim osRoutineFile As String = String.Empty
                        If mbMRRoutineFileIndex > -1 Then
                            osRoutineFile = cbMRFileName.Items.Item(mbMRRoutineFileIndex).ToString
                        Else
                            ' A -1 remembered index means no earlier file was accepted, so there
                            ' is nothing to save against; the outer Catch reports this with the
                            ' save step in osError.
                            Throw New Exception("Cannot identify file name for save")
                        End If
                        ' A False result leaves the old selection in place exactly as Cancel does,
                        ' so the unsaved routine name stays visible.
                        If Not MRSaveNewRoutineRegistration(osRoutineFile, cbMRClassName.Text, cbMRInterface.Text, txtMRNewRoutineName.Text.Trim) Then
                            mbMRNoOpChangeInProg = True
                            cbMRFileName.SelectedIndex = mbMRRoutineFileIndex
                            bContinue = False
                            mbMRNoOpChangeInProg = False
                        Else
                            mbMRNoPromptSave = True
                            mbMRNoSetDataChangedFlag = True
                            bContinue = True
                        End If
                    End If
                Else
                    ' Insufficient data to save - just drop through
                    bContinue = True
                End If
            End If

            If bContinue Then
                ' Remember the accepted file so a later Cancel or failed save can return to it.
                mbMRRoutineFileIndex = cbMRFileName.SelectedIndex
                ' Both dependent lists are emptied so no class or interface from the previous file
                ' survives the change.
                cbMRClassName.Items.Clear()
                cbMRInterface.Items.Clear()
                Try

                    osError = "Getting list of eligible classes within the file"
                    ' A Nothing result is treated as an empty list.
                    Dim alTemp As ArrayList = MRGetRoutineClassTypes(cbMRFileName.Text)
                    If alTemp Is Nothing Then alTemp = New ArrayList

                    For Each sClass As String In alTemp
                        cbMRClassName.Items.Add(sClass)
                    Next
                    If cbMRClassName.Items.Count > 0 Then
                        ' Selecting the first class runs cbMRClassName_SelectedIndexChanged at
                        ' once, which fills the interface list before this handler continues.
                        cbMRClassName.SelectedIndex = 0
                    Else
                        ' No eligible classes: every downstream field is blanked so nothing from
                        ' the old file remains to be saved.
                        cbMRClassName.SelectedIndex = -1
                        cbMRClassName.Text = String.Empty
                        cbMRInterface.SelectedIndex = -1
                        cbMRInterface.Text = String.Empty
                        txtMRNewRoutineName.Text = String.Empty
                    End If
                    ' The flags are cleared only after the cascade triggered above has finished,
                    ' so the next user change prompts normally.
                    mbMRNoPromptSave = False
                    mbMRNoSetDataChangedFlag = False

                Catch oneError As Exception
                    ' Errors while rebuilding the lists are reported here with the step in
                    ' osError; the outer Catch covers the save prompt.
                    MessageBox.Show(osError & "; " & oneError.Message)
                End Try
            End If

        Catch anyError As Exception
            MessageBox.Show(osError & "; " & anyError.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern one level down: it confirms or drops a pending edit, then reloads the
    ''' interfaces for the chosen file and class. Unlike the file handler, it skips the prompt while
    ''' mbMRNoPromptSave is set, which is the state the file handler leaves after an answer of No or
    ''' a successful save.
    ''' </summary>
    Private Sub cbMRClassName_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbMRClassName.SelectedIndexChanged
        ' Populate the list of base interfaces
        Dim bContinue As Boolean
        Dim osError As String = String.Empty
        Try

            If cbMRClassName.SelectedIndex > -1 And Not mbMRNoOpChangeInProg Then

                If Not mbMRTabChanged Then
                    ' No changes on tab pending save - continue
                    bContinue = True
                ElseIf Not mbMRNoPromptSave Then

                    ' A prompt needs a file, an interface and a non-blank routine name; otherwise
                    ' the change simply goes through.
                    If cbMRFileName.SelectedIndex > -1 And cbMRInterface.SelectedIndex > -1 And txtMRNewRoutineName.Text.Trim.Length > 0 Then
                        ' User has chosen file, class, and interface - prompt to save change 
                        Dim osResponse As DialogResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If osResponse = DialogResult.Cancel Then
                            ' Same revert as in the file handler: the guard makes the re-raised
                            ' event for the restored class index do nothing.
                            mbMRNoOpChangeInProg = True
                            cbMRClassName.SelectedIndex = mbMRRoutineClassIndex
                            bContinue = False
                            mbMRNoOpChangeInProg = False
                        ElseIf osResponse = DialogResult.No Then
                            mbMRNoPromptSave = True
                            mbMRNoSetDataChangedFlag = True
                            mbMRTabChanged = False
                            bContinue = True
                        ElseIf osResponse = DialogResult.Yes Then
                            osError = "Saving routine registration record"
                            Dim osRoutineClass As String = String.Empty
                            If mbMRRoutineClassIndex > -1 Then
                                ' The class combo already shows the new class, so the save uses
                                ' the class at the remembered index together with the current file
                                ' text.
                                osRoutineClass = cbMRClassName.Items.Item(mbMRRoutineClassIndex).ToString
                            Else
                                Throw New Exception("Cannot identify class name for save")
                            End If
                            If Not MRSaveNewRoutineRegistration(cbMRFileName.Text, osRoutineClass, cbMRInterface.Text, txtMRNewRoutineName.Text.Trim) Then
                                mbMRNoOpChangeInProg = True
                                cbMRClassName.SelectedIndex = mbMRRoutineClassIndex
                                bContinue = False
                                mbMRNoOpChangeInProg = False
                            Else
                                mbMRNoPromptSave = True
                                mbMRNoSetDataChangedFlag = True
                                bContinue = True
                            End If
                        End If
                    Else
                        ' Insufficient data to save - just drop through
                        bContinue = True
                    End If
                End If
            End If

            If bContinue Then
                ' Remember the accepted class for a later revert.
                mbMRRoutineClassIndex = cbMRClassName.SelectedIndex
                cbMRInterface.Items.Clear()
                Try

                    osError = "Getting list of eligible interfaces within the class"
                    ' Interfaces eligible for the chosen file and class. Selecting the first one
                    ' runs the interface handler, which clears the routine name.
                    Dim osTypes As ArrayList = MRRoutineInterfacesForClass(cbMRFileName.Text, cbMRClassName.Text)
                    If osTypes.Count > 0 Then
                        For Each sTypeName As String In osTypes
                            cbMRInterface.Items.Add(sTypeName)
                        Next
                        cbMRInterface.SelectedIndex = 0 ' set to first interface in the list
                    Else
                        ' No interfaces: the interface and routine name are cleared, so the save
                        ' button's check for a chosen interface blocks an incomplete registration.
                        cbMRInterface.SelectedIndex = -1
                        cbMRInterface.Text = String.Empty
                        txtMRNewRoutineName.Text = String.Empty
                    End If
                    ' Reset only after the interface handler has run from the selection above.
                    mbMRNoPromptSave = False
                    mbMRNoSetDataChangedFlag = False

                Catch oneError As Exception
                    MessageBox.Show(osError & "; " & oneError.Message)
                End Try
            End If

        Catch anyError As Exception
            MessageBox.Show(osError & "; " & anyError.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Last link of the chain. After the same save prompt, accepting a new interface records its
    ''' index and empties the routine-name box, so a name typed for the old interface is not carried
    ''' to the new one.
    ''' </summary>
    Private Sub cbMRInterface_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbMRInterface.SelectedIndexChanged
        Dim bContinue As Boolean
        Dim osError As String = String.Empty
        Try

            If cbMRInterface.SelectedIndex > -1 And Not mbMRNoOpChangeInProg Then

                If Not mbMRTabChanged Then
                    ' No changes on tab pending save - continue
                    bContinue = True
                ElseIf Not mbMRNoPromptSave Then

                    ' A prompt needs a file, a class and a non-blank routine name; otherwise the
                    ' change simply goes through.
                    If cbMRFileName.SelectedIndex > -1 And cbMRClassName.SelectedIndex > -1 And txtMRNewRoutineName.Text.Trim.Length > 0 Then
                        ' User has chosen class, file, and interface - prompt to save change 
                        Dim osResponse As DialogResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If osResponse = DialogResult.Cancel Then
                            ' Raise the guard before restoring the previous interface so the
                            ' re-raised event is ignored.
                            mbMRNoOpChangeInProg = True
                            cbMRInterface.SelectedIndex = mbMRRoutineInterfaceIndex
                            bContinue = False
                            mbMRNoOpChangeInProg = False
                        ElseIf osResponse = DialogResult.No Then
                            mbMRNoPromptSave = True
                            mbMRNoSetDataChangedFlag = True
                            mbMRTabChanged = False
                            bContinue = True
                        ElseIf osResponse = DialogResult.Yes Then
                            osError = "Saving routine registration record"
                            Dim osRoutineInterface As String = String.Empty
                            If mbMRRoutineClassIndex > -1 Then
                                ' The combo already shows the new interface, so the save uses the
                                ' interface at the remembered index.
                                osRoutineInterface = cbMRInterface.Items.Item(mbMRRoutineInterfaceIndex).ToString
                            Else
                                Throw New Exception("Cannot identify class name for save")
                            End If
                            If Not MRSaveNewRoutineRegistration(cbMRFileName.Text, cbMRClassName.Text, osRoutineInterface, txtMRNewRoutineName.Text.Trim) Then
                                mbMRNoOpChangeInProg = True
                                cbMRInterface.SelectedIndex = mbMRRoutineInterfaceIndex
                                bContinue = False
                                mbMRNoOpChangeInProg = False
                            Else
                                mbMRNoPromptSave = True
                                mbMRNoSetDataChangedFlag = True
                                bContinue = True
                            End If
                        End If
                    Else
                        ' Insufficient data to save - just drop through
                        bContinue = True
                    End If
                End If
            End If

            If bContinue Then
                ' Record the accepted interface and reset the flags a cascade may have set.
                mbMRRoutineInterfaceIndex = cbMRInterface.SelectedIndex
                txtMRNewRoutineName.Text = String.Empty
                mbMRNoPromptSave = False
                mbMRNoSetDataChangedFlag = False
            End If

        Catch anyError As Exception
            MessageBox.Show(osError & "; " & anyError.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the tab as holding unsaved input, but only when an interface is chosen. Text set while
    ''' mbMRNoOpChangeInProg is on is not counted.
    ''' </summary>
    Private Sub txtMRNewRoutineName_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtMRNewRoutineName.TextChanged
        If Not mbMRNoOpChangeInProg And cbMRInterface.SelectedIndex > -1 Then
            mbMRTabChanged = True
        End If
    End Sub

    Private Sub btnMRSaveRoutine_Click(sender As System.Object, e As System.EventArgs) Handles btnMRSaveRoutine.Click
        ' An explicit save needs all four values. Its Boolean result is not acted on here.
        If cbMRFileName.SelectedIndex > -1 And cbMRClassName.SelectedIndex > -1 And cbMRInterface.SelectedIndex > -1 And txtMRNewRoutineName.Text.Trim.Length > 0 Then
            If MRSaveNewRoutineRegistration(cbMRFileName.Text, cbMRClassName.Text, cbMRInterface.Text, txtMRNewRoutineName.Text.Trim) Then
                ' No work...
            End If
        Else
            MessageBox.Show("Please provide a file name, class name, interface name, and routine name.")
        End If
    End Sub


    ''' <summary>
    ''' Refills the existing-routines ListView. With bAcquireData the rows are rebuilt from the
    ''' config files; otherwise the rows already shown are reused and only their order changes.
    ''' bMaintainSort keeps the current direction instead of applying the click-to-toggle rule.
    ''' </summary>
    Private Sub MRPopulateGrid(bAcquireData As Boolean, iColumn As Integer, bMaintainSort As Boolean)
        Dim osError As String = String.Empty
        Try

            ' Does not affect the current selected item in the combo boxes
            ' Queries the config files to read current routine and event information
            ' Clears
            Dim al As New ArrayList
            If bAcquireData Then
                osError = "Reading routine information from config files"
                al = MRGetExistingRoutines()
            Else
                osError = "Assembling list of routines from ListView control"
                ' The current items are collected before the control is cleared so they can be
                ' re-sorted and added back.
                For Each lvi As ListViewItem In lvMRExistingRoutines.Items
                    al.Add(lvi)
                Next
            End If
            osError = "Clearing contents of ListView control"
            ' A ListViewItem can belong to only one ListView, so the control must be emptied
            ' before the same items are added again. Adding them while still owned would throw.
            lvMRExistingRoutines.Items.Clear()
            If al.Count > 0 Then

                osError = "Determining sort direction"
                ' Example: with miMRTabSortColumn = 2, a call for column 2 flips the direction,
                ' and a call for column 3 makes 3 the sort column in ascending order.
                If Not bMaintainSort Then
                    ' If sorting by the same column then toggle sort order
                    If iColumn = miMRTabSortColumn Then
                        mbMRLastSortDescending = Not mbMRLastSortDescending
                    Else
                        miMRTabSortColumn = iColumn
                        mbMRLastSortDescending = False
                    End If
                End If

                osError = "Sorting list of routines"
                ' The comparer sorts on iColumn as passed, whether or not the direction was
                ' recomputed above.
                al.Sort(New ListViewItemStringComparer(iColumn, mbMRLastSortDescending))

                osError = "Re-populating ListView control"
                For Each lvi As ListViewItem In al
                    lvMRExistingRoutines.Items.Add(lvi)
                Next
            End If

        Catch anyError As Exception
            MessageBox.Show("Error populating routines grid: " & osError & "; " & anyError.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Builds one five-column row per routine: name, file, class, interface and an events flag.
    ''' Routines are the element children of the first Routines element in ManageRoutines.config,
    ''' and each element's own tag is the routine name.
    ''' </summary>
    Private Function MRGetExistingRoutines() As ArrayList
        Dim alReturn As New ArrayList
        Dim osError As String = String.Empty
        Try

            Dim iChildNode As Integer
            Dim iCountChildNodes As Integer
            Dim iItem As Integer
            Dim iCountItems As Integer

            Dim oRoutinesMainNode As Xml.XmlNode
            Dim oRoutinesDescendantNodes As Xml.XmlNodeList
            Dim oChildNode As Xml.XmlNode
            Dim oChildNodes As Xml.XmlNodeList
            Dim oRTN As System.Windows.Forms.ListViewItem
            Dim oDescendentNodes As Xml.XmlNodeList
            Dim oNode As Xml.XmlNode

            Dim osConfigFile As String
            osConfigFile = msConfigPath & "ManageRoutines.config"

            osError = "Loading XML from " & osConfigFile
            Dim oXML As New Xml.XmlDocument
            oXML.PreserveWhitespace = False
            ' Whitespace is dropped on load so indentation does not appear as extra child nodes.
            oXML.Load(osConfigFile)

            osError = "Finding Routines node in XML doc"
            oRoutinesDescendantNodes = oXML.GetElementsByTagName("Routines")
            ' Without a Routines element the method reports the format error and returns an empty
            ' list.
            If oRoutinesDescendantNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            ' Get routine event information
            osError = "Loading events information from " & msConfigPath & "ManageEvents.config"
            ' Event bindings are read before the routine loop, so an unreadable
            ' ManageEvents.config ends the method with an empty list. Each event element's text is
            ' trimmed and upper-cased so it can be matched against routine names without regard to
            ' case.
            Dim osEventDocument As New Xml.XmlDocument
            Dim osServerStartNodes As New ArrayList
            Dim osServerEndNodes As New ArrayList
            Dim osSessionStartNodes As New ArrayList
            Dim osSessionEndNodes As New ArrayList
            Dim osBeforeClientNodes As New ArrayList
            Dim osAfterClientNodes As New ArrayList
            osEventDocument.Load(msConfigPath & "ManageEvents.config")
            oDescendentNodes = osEventDocument.GetElementsByTagName("OnServerStart")
            For Each oNode In oDescendentNodes
                osServerStartNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next
            oDescendentNodes = osEventDocument.GetElementsByTagName("OnServerEnd")
            For Each oNode In oDescendentNodes
                osServerEndNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next
            oDescendentNodes = osEventDocument.GetElementsByTagName("OnSessionStart")
            For Each oNode In oDescendentNodes
                osSessionStartNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next
            oDescendentNodes = osEventDocument.GetElementsByTagName("OnSessionEnd")
            For Each oNode In oDescendentNodes
                osSessionEndNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next
            oDescendentNodes = osEventDocument.GetElementsByTagName("BeforeClientInvoke")
            For Each oNode In oDescendentNodes
                osBeforeClientNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next
            oDescendentNodes = osEventDocument.GetElementsByTagName("AfterClientInvoke")
            For Each oNode In oDescendentNodes
                osAfterClientNodes.Add(oNode.InnerText.Trim.ToUpper)
            Next

            osError = "Reading routine attributes"
            ' Only the first Routines element in the document is used.
            oRoutinesMainNode = oRoutinesDescendantNodes.Item(0) ' Will be the Routines node
            oChildNodes = oRoutinesMainNode.ChildNodes ' One node for each routine
            iCountItems = oChildNodes.Count

            For iItem = 0 To iCountItems - 1
                oChildNode = oChildNodes.Item(iItem)
                ' Comments and other non-element nodes are skipped.
                If oChildNode.NodeType = Xml.XmlNodeType.Element Then
                    ' Process information about a routine
                    oRTN = New System.Windows.Forms.ListViewItem(New String() {"", "", "", "", ""})

                    ' First item is the routine name
                    oRTN.SubItems(0).Text = oChildNode.Name
                    ' The events column defaults to no and is switched to yes below when a binding
                    ' is found.
                    oRTN.SubItems(4).Text = "no"

                    ' Child items are file name, class name, and interface name
                    oDescendentNodes = oChildNode.ChildNodes
                    For iChildNode = 0 To oDescendentNodes.Count - 1
                        oNode = oDescendentNodes.Item(iChildNode)
                        If oNode.NodeType = Xml.XmlNodeType.Element Then
                            If oNode.Name.ToUpper = "File".ToUpper Then
                                oRTN.SubItems(1).Text = oNode.InnerText.Trim
                            ElseIf oNode.Name.ToUpper = "Class".ToUpper Then
                                oRTN.SubItems(2).Text = oNode.InnerText.Trim
                            ElseIf oNode.Name.ToUpper = "Interface".ToUpper Then
                                oRTN.SubItems(3).Text = oNode.InnerText.Trim
                            End If
                        End If
                    Next

                    ' Check for events - if used then flag the routine 
                    ' as requiring the Events column to be flagged
                    If osServerStartNodes.Contains(oChildNode.Name.ToUpper) Then
                        ' Example: a routine element <MyRoutine> is flagged yes when any event
                        ' element holds the text " myroutine ", because the event text is trimmed
                        ' and both sides are upper-cased before comparing.
                        oRTN.SubItems(4).Text = "yes"
                    ElseIf osServerEndNodes.Contains(oChildNode.Name.ToUpper) Then
                        oRTN.SubItems(4).Text = "yes"
                    ElseIf osSessionStartNodes.Contains(oChildNode.Name.ToUpper) Then
                        oRTN.SubItems(4).Text = "yes"
                    ElseIf osSessionEndNodes.Contains(oChildNode.Name.ToUpper) Then
                        oRTN.SubItems(4).Text = "yes"
                    ElseIf osBeforeClientNodes.Contains(oChildNode.Name.ToUpper) Then
                        oRTN.SubItems(4).Text = "yes"
                    ElseIf osAfterClientNodes.Contains(oChildNode.Name.ToUpper) Then
                        oRTN.SubItems(4).Text = "yes"
                    End If

                    ' If a later step throws, the rows added so far are still returned after the
                    ' error message.
                    alReturn.Add(oRTN)
                End If
            Next

        Catch anyError As Exception
            MessageBox.Show("Error reading existing routines data: " & osError & "; " & anyError.Message)

        End Try
        Return alReturn
    End Function

    ''' <summary>
    ''' Loads with whitespace preserved so the saved file keeps its layout. Every element of the six
    ''' event types whose trimmed text matches sRoutine, ignoring case, has its text emptied, but
    ''' the element itself stays. The file is written only when something matched. Returns True on
    ''' success; after a reported error the function falls through and returns False.
    ''' </summary>
    Private Function UnlinkRoutineFromEvents(sRoutine As String) As Boolean
        Dim osError As String = String.Empty
        Try

            ' Opens the events config file, clears every event entry
            ' naming the routine and saves the config file.

            Dim osConfigFile As String = msConfigPath & "ManageEvents.config"

            osError = "Loading XML from " & osConfigFile
            Dim oXML As New Xml.XmlDocument
            oXML.PreserveWhitespace = True
            oXML.Load(osConfigFile)

            Dim alEventElements As New ArrayList
            alEventElements.Add("OnServerStart")
            alEventElements.Add("OnServerEnd")
            alEventElements.Add("OnSessionStart")
            alEventElements.Add("OnSessionEnd")
            alEventElements.Add("BeforeClientInvoke")
            alEventElements.Add("AfterClientInvoke")

            Dim iIndex As Integer
            Dim iItemid As Integer

            Dim bFileUpdated As Boolean
            Dim osEventNode As Xml.XmlNode
            Dim oEventNodeList As Xml.XmlNodeList
            Dim osEventName As String

            For Each osEventName In alEventElements
                osError = "Unlinking routine from " & osEventName & " event"
                oEventNodeList = oXML.GetElementsByTagName(osEventName)
                For iIndex = 0 To oEventNodeList.Count - 1
                    osEventNode = oEventNodeList.Item(iIndex)
                    If osEventNode.NodeType = Xml.XmlNodeType.Element Then
                        ' Several events may name the same routine; each matching one is cleared,
                        ' not just the first.
                        If osEventNode.InnerText.Trim.ToUpper = sRoutine.ToUpper Then
                            osEventNode.InnerText = String.Empty
                            bFileUpdated = True
                        End If
                    End If
                Next
            Next
            ' Nothing is written when no event named the routine, so the file is left untouched.
            If bFileUpdated Then
                osError = "Saving changes to the XML document"
                oXML.Save(osConfigFile)
            End If

            Return True

        Catch anyError As Exception
            MessageBox.Show("Error unlinking routine from events: " & osError & "; " & anyError.Message)

        End Try

    End Function

    ''' <summary>
    ''' Reads two comma-separated lists from ManageRoutines.config into the caller's lists, creating
    ''' them if Nothing: the allowed routine file extensions and the excluded assembly file names.
    ''' Entries are trimmed and upper-cased and blanks dropped, so " dll, ,EXE " gives DLL and EXE.
    ''' An empty extension list is an error, an empty exclusion list is not. Returns True on
    ''' success, or False after a reported error with the lists possibly part-filled.
    ''' </summary>
    Private Function MRGetRoutineFileTypes(ByRef oFileExtensionsAL As ArrayList, ByRef oExcludedFilesAL As ArrayList) As Boolean
        Dim osError As String = String.Empty
        Try
            Dim osConfigFile As String = msConfigPath & "ManageRoutines.config"

            osError = "Loading XML from " & osConfigFile
            Dim oXML As New Xml.XmlDocument
            Dim osTypes As Xml.XmlNodeList

            Dim osFileExtensions As String
            Dim osArrayExtensions() As String
            Dim osTempExcluded As String
            Dim osArrayExcluded() As String
            Dim osTemp As String

            osFileExtensions = String.Empty
            osTempExcluded = String.Empty
            osTemp = String.Empty
            oXML.PreserveWhitespace = False
            oXML.Load(osConfigFile)

            osError = "Finding RoutineFileExtensions node in XML doc"
            osTypes = oXML.GetElementsByTagName("RoutineFileExtensions")
            If osTypes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            osError = "Parsing contents of RoutineFileExtensions node"
            ' Only the first RoutineFileExtensions element is read.
            osFileExtensions = osTypes.Item(0).InnerText.Trim.ToUpper
            If oFileExtensionsAL Is Nothing Then oFileExtensionsAL = New ArrayList
            If osFileExtensions.Length > 0 Then
                osArrayExtensions = osFileExtensions.Split(",")
                For Each osTemp In osArrayExtensions
                    osTemp = osTemp.Trim
                    If osTemp.Length > 0 Then oFileExtensionsAL.Add(osTemp)
                Next
            End If
            ' This check also covers text made only of commas and spaces, which yields no entries.
            If oFileExtensionsAL.Count = 0 Then
                Throw New Exception("No file extensions specified in RoutineFileExtensions section of " & osConfigFile)
            End If

            osError = "Finding RoutineExcludedAssemblies node in XML doc"
            osTypes = oXML.GetElementsByTagName("RoutineExcludedAssemblies")
            If osTypes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            osError = "Parsing contents of RoutineExcludedAssemblies node"
            ' Exclusions are stored upper-cased so MRGetRoutineFiles can compare whole file names
            ' without regard to case.
            osTempExcluded = osTypes.Item(0).InnerText.Trim.ToUpper
            If oExcludedFilesAL Is Nothing Then oExcludedFilesAL = New ArrayList
            If osTempExcluded.Length > 0 Then
                osArrayExcluded = osTempExcluded.Split(",")
                For Each osTemp In osArrayExcluded
                    osTemp = osTemp.Trim
                    If osTemp.Length > 0 Then oExcludedFilesAL.Add(osTemp)
                Next
            End If
            Return True

        Catch anyError As Exception
            MessageBox.Show("Error reading routine config data: " & osError & "; " & anyError.Message)
        End Try
    End Function

    ''' <summary>
    ''' Parses RoutineExcludedClassTypes the same way as MRGetRoutineFileTypes parses its lists,
    ''' into the caller's list, creating it if Nothing. An empty list is accepted. Returns True on
    ''' success, or False after a reported error.
    ''' </summary>
    Private Function MRGetExcludedClassTypes(ByRef oExcludedClassesAL As ArrayList) As Boolean
        Dim osError As String = String.Empty
        Try

            Dim osConfigFile As String = msConfigPath & "ManageRoutines.config"

            osError = "Loading XML from " & osConfigFile
            Dim oXML As New Xml.XmlDocument
            Dim osTypes As Xml.XmlNodeList

            Dim osExcludedClasses As String
            Dim osArrayExcludedClasses() As String
            Dim osTemp As String

            osExcludedClasses = String.Empty
            osTemp = String.Empty
            oXML.PreserveWhitespace = False
            oXML.Load(osConfigFile)

            osError = "Finding RoutineExcludedClassTypes node in XML doc"
            osTypes = oXML.GetElementsByTagName("RoutineExcludedClassTypes")
            If osTypes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            osError = "Parsing contents of RoutineExcludedClassTypes node"
            ' The list is upper-cased here, so any comparison against it must upper-case the class
            ' name too.
            osExcludedClasses = osTypes.Item(0).InnerText.Trim.ToUpper
            If oExcludedClassesAL Is Nothing Then oExcludedClassesAL = New ArrayList
            If osExcludedClasses.Length > 0 Then
                osArrayExcludedClasses = osExcludedClasses.Split(",")
                For Each osTemp In osArrayExcludedClasses
                    osTemp = osTemp.Trim
                    If osTemp.Length > 0 Then oExcludedClassesAL.Add(osTemp)
                Next
            End If
            Return True

        Catch anyError As Exception
            MessageBox.Show("Error reading routine config data: " & osError & "; " & anyError.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the names of files in msDevBinPath whose extension is allowed and whose whole name is
    ''' not excluded, sorted. Example: a path ending in \Tools.dll becomes Tools.dll with extension
    ''' DLL, and is returned when DLL is allowed and TOOLS.DLL is not excluded. If the config lists
    ''' cannot be read, the result is empty.
    ''' </summary>
    Private Function MRGetRoutineFiles() As ArrayList
        Dim osError As String = String.Empty
        Dim osReturn As New ArrayList
        Try

            Dim oAllowedFileTypeAL As New ArrayList
            Dim oDisallowedFileAL As New ArrayList

            osError = "Reading routine config file"
            If MRGetRoutineFileTypes(oAllowedFileTypeAL, oDisallowedFileAL) Then

                osError = "Examining files in " & msDevBinPath & _
                    " to determine which appear to be valid routine files"

                Dim osRawFileName As String = String.Empty
                Dim osTrimmedFileName As String = String.Empty
                Dim iPosition As Integer
                Dim osExtension As String = String.Empty

                ' Only the top level of the directory is scanned; subfolders are not searched.
                For Each osRawFileName In IO.Directory.GetFiles(msDevBinPath)
                    ' The directory part is cut off after the last separator, so only the bare
                    ' file name is compared and returned.
                    iPosition = osRawFileName.LastIndexOf(IO.Path.DirectorySeparatorChar)
                    If iPosition > -1 Then
                        iPosition += 1
                        osTrimmedFileName = osRawFileName.Substring(iPosition, osRawFileName.Length - iPosition)
                    Else
                        osTrimmedFileName = osRawFileName
                    End If
                    iPosition = osTrimmedFileName.LastIndexOf(".")
                    ' A name with no dot, or with a dot only at position 0 such as ".hidden", is
                    ' skipped. A trailing dot yields an empty extension, which never matches
                    ' because blank entries are dropped when the list is read.
                    If iPosition > 0 And iPosition < osTrimmedFileName.Length Then
                        iPosition += 1
                        osExtension = osTrimmedFileName.Substring(iPosition, osTrimmedFileName.Length - iPosition).ToUpper
                        If oAllowedFileTypeAL.Contains(osExtension) Then
                            ' The excluded check is on the whole upper-cased name, extension
                            ' included, not on the name without its extension.
                            If Not oDisallowedFileAL.Contains(osTrimmedFileName.ToUpper) Then
                                osReturn.Add(osTrimmedFileName)
                            End If
                        End If
                    End If
                Next
            End If

            osError = "Sorting file list"
            ' SimpleStringComparer is built with False, and the sort runs only when there is
            ' something to sort.
            If osReturn.Count > 0 Then osReturn.Sort(New SimpleStringComparer(False))

        Catch anyError As Exception
            MessageBox.Show(osError & "; " & anyError.Message)

        End Try

        Return osReturn
    End Function

End Class
