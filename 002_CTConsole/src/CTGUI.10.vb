' Drives two tabs of the console form: an event-driven configuration tab that reads and writes six
' event routine choices in ManageEvents.config, and an Author Assemblies tab that manages source
' file entries in AuthorRoutines.config together with their source, binary and reference data on
' disk. Loading walks the XML down to one matching element, fills combo boxes, list views and text
' boxes from it, and saving writes control values back into the same elements before saving the
' document. Handlers on the Author tab share several flags. mbARNoOpChangeInProg makes
' cbARSourceFile_SelectedIndexChanged ignore changes the code makes itself, mbARTabChanged marks
' unsaved edits, and mbARSourceIndex remembers the last accepted selection so it can be restored.
' The add-source dialog and this form exchange results through moARAddSourceFileReturnStruct,
' which is read back in the dialog's FormClosed handler.
Option Strict On
Option Explicit On
Imports LanviTra
Imports CTCSUtils
Imports System.IO
Imports System.Xml

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region " Private Declarations "

    'Different global locations in the file system that we must be aware of

    'Tab-specific change detectors

    'Multi-use flags

    'Previous source file index

    'Reference file filter

    'Column sort direction

    'Form objects.  These must be declared #after# all other forms in the project have
    '    been declared, or the 'designer' will get confused.

    '    ********* [ Event-Driven Configuration Tab Events ] *********

#End Region

#Region " Private Methods '' Event-Driven Config "

    ''' <summary>
    ''' Walks from the first Instances element to the child element named sInstanceName, then to its
    ''' child named sAppName, and collects the trimmed text of six event elements. It then refills
    ''' the six event combo boxes and preselects each stored routine. If the instance or app element
    ''' is not found, the combo boxes are left exactly as they were. Any exception is reported in a
    ''' message box and not rethrown.
    ''' </summary>
    Private Sub EventsTabLoadAppSettingsFromXML(ByVal sInstanceName As String, ByVal sAppName As String)

        ' sMsg is updated before each step, so the error message names the step that failed, such
        ' as the load or the instance lookup.
        Dim sMsg As String = String.Empty
        Try
            'Load the supplied config file
            Dim sConfigFile As String = msConfigPath & "ManageEvents.config"
            sMsg = "Loading XML from " & sConfigFile
            Dim xmlConfigDoc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the file are not fetched
            ' while loading.
            xmlConfigDoc.XmlResolver = Nothing
            ' Whitespace is dropped here because this document is only read. The save path loads
            ' with PreserveWhitespace True so the file keeps its layout when rewritten.
            xmlConfigDoc.PreserveWhitespace = False
            xmlConfigDoc.Load(sConfigFile)

            'Find the instances node
            Dim xmlInstaces As XmlNodeList
            Dim xmlInstance As XmlNode
            sMsg = "Finding Instances node in XML doc"
            xmlInstaces = xmlConfigDoc.GetElementsByTagName("Instances")
            ' Only the first Instances element is searched (see the index 0 below), so any later
            ' Instances elements are ignored.
            If xmlInstaces.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            'Look for the specified/selected instance node, then the specified/selected
            '   application within it, then the specified/selected routine within that.
            Dim i, j As Integer
            Dim xmlInstanceNodes, xmlAppNodes As XmlNodeList
            Dim xmlAppNode, xmlSettingNode As XmlNode
            sMsg = "Reading instance/app combinations"
            xmlInstance = xmlInstaces(0)
            xmlInstanceNodes = xmlInstance.ChildNodes
            For i = 0 To xmlInstanceNodes.Count - 1
                xmlAppNode = xmlInstanceNodes.Item(i)
                ' Non-element children such as comments are skipped so that only named elements
                ' are compared.
                If xmlAppNode.NodeType = XmlNodeType.Element Then
                    ' Names are compared upper-cased, so an argument "inst1" matches an element
                    ' written as <Inst1>.
                    If xmlAppNode.Name.ToUpper = sInstanceName.ToUpper Then
                        xmlAppNodes = xmlAppNode.ChildNodes
                        For j = 0 To xmlAppNodes.Count - 1
                            xmlSettingNode = xmlAppNodes.Item(j)
                            If xmlSettingNode.NodeType = XmlNodeType.Element Then
                                If xmlSettingNode.Name.ToUpper = sAppName.ToUpper Then
                                    'Now settingnode equals the specified config application node.  Retrieve
                                    '   existing config settings.
                                    Dim sOnServerStart As String = String.Empty
                                    Dim sOnServerEnd As String = String.Empty
                                    Dim sOnSessionStart As String = String.Empty
                                    Dim sOnSessionEnd As String = String.Empty
                                    Dim sBeforeInvokeRoutine As String = String.Empty
                                    Dim sAfterInvokeRoutine As String = String.Empty
                                    sMsg = "Obtaining existing routine settings"
                                    Dim xmlEventNodes As XmlNodeList = xmlSettingNode.ChildNodes
                                    Dim xmlEventNode As XmlNode
                                    Dim k As Integer
                                    ' Each event element is matched by its trimmed, upper-cased
                                    ' name. If an event element appears twice, the later one
                                    ' overwrites the earlier value. A missing element leaves its
                                    ' variable at its initial value.
                                    For k = 0 To xmlEventNodes.Count - 1
                                        xmlEventNode = xmlEventNodes.Item(k)
                                        If xmlEventNode.NodeType = XmlNodeType.Element Then
                                            If xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnServerStart".ToUpper Then
                                                sOnServerStart = xmlEventNode.InnerText.Trim
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnServerEnd".ToUpper Then
                                                sOnServerEnd = xmlEventNode.InnerText.Trim
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnSessionStart".ToUpper Then
                                                sOnSessionStart = xmlEventNode.InnerText.Trim
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnSessionEnd".ToUpper Then
                                                sOnSessionEnd = xmlEventNode.InnerText.Trim
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "BeforeClientInvoke".ToUpper Then
                                                sBeforeInvokeRoutine = xmlEventNode.InnerText.Trim
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "AfterClientInvoke".ToUpper Then
                                                sAfterInvokeRoutine = xmlEventNode.InnerText.Trim
                                            End If
                                        End If
                                    Next


                                    'Now we have existing (if any) settings.  Repopulate the drop-down lists with
                                    '    either the existing choices (if loaded settings are still valid),
                                    '    or with new choices.
                                    sMsg = "Re-populating drop-downs"
                                    ' One routine list fills both server-event combos. nIdx counts
                                    ' positions while adding, and nSelIdx keeps the position whose
                                    ' name matches the stored value. Example: list {"A","B","C"}
                                    ' with stored "b" gives nSelIdx 1; stored "X" gives -1, which
                                    ' leaves the combo with no selection.
                                    Dim aIBasicServerOp1Routines As ArrayList = _
                                        GetRoutinesHavingInterface("IBasicServerOp1")
                                    ' The combo is cleared first so items from a previous
                                    ' instance/app do not accumulate.
                                    cbEventsOnServerStart.Items.Clear()
                                    Dim nIdx, nSelIdx As Integer
                                    Dim sRoutineName As String
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicServerOp1Routines
                                        cbEventsOnServerStart.Items.Add(sRoutineName)
                                        ' Because the loop does not stop at a match, if two
                                        ' routine names differ only in case, the later one is
                                        ' selected.
                                        If sRoutineName.ToUpper = sOnServerStart.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsOnServerStart.SelectedIndex = nSelIdx
                                    cbEventsOnServerEnd.Items.Clear()
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicServerOp1Routines
                                        cbEventsOnServerEnd.Items.Add(sRoutineName)
                                        If sRoutineName.ToUpper = sOnServerEnd.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsOnServerEnd.SelectedIndex = nSelIdx

                                    ' Same fill-and-select pattern as above, for the two
                                    ' session-event combos, using the list for "IBasicSessionOp1".
                                    Dim aIBasicSessionOp1Routines As ArrayList = _
                                        GetRoutinesHavingInterface("IBasicSessionOp1")
                                    cbEventsOnSessionStart.Items.Clear()
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicSessionOp1Routines
                                        cbEventsOnSessionStart.Items.Add(sRoutineName)
                                        If sRoutineName.ToUpper = sOnSessionStart.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsOnSessionStart.SelectedIndex = nSelIdx
                                    cbEventsOnSessionEnd.Items.Clear()
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicSessionOp1Routines
                                        cbEventsOnSessionEnd.Items.Add(sRoutineName)
                                        If sRoutineName.ToUpper = sOnSessionEnd.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsOnSessionEnd.SelectedIndex = nSelIdx

                                    ' Same pattern for the before/after client invoke combos,
                                    ' using the list for "IBasicRoutineRun1".
                                    Dim aIBasicRoutineRun1Routines As ArrayList = _
                                        GetRoutinesHavingInterface("IBasicRoutineRun1")
                                    cbEventsBeforeInvoke.Items.Clear()
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicRoutineRun1Routines
                                        cbEventsBeforeInvoke.Items.Add(sRoutineName)
                                        If sRoutineName.ToUpper = sBeforeInvokeRoutine.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsBeforeInvoke.SelectedIndex = nSelIdx
                                    cbEventsAfterInvoke.Items.Clear()
                                    nSelIdx = -1
                                    nIdx = 0
                                    For Each sRoutineName In aIBasicRoutineRun1Routines
                                        cbEventsAfterInvoke.Items.Add(sRoutineName)
                                        If sRoutineName.ToUpper = sAfterInvokeRoutine.ToUpper Then nSelIdx = nIdx
                                        nIdx += 1
                                    Next
                                    cbEventsAfterInvoke.SelectedIndex = nSelIdx
                                    ' Stops after the first app element that matches, so a
                                    ' duplicated app element is never read.
                                    Exit For
                                End If

                            End If
                        Next
                        ' Leaves the instance loop after the first matching instance element, even
                        ' when no app element inside it matched.
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Error loading config settings; " & sMsg & "; " & ex.Message)
        End Try
        ' Runs after both success and a reported error, so the tab is marked unchanged once a load
        ' has been attempted.
        mbEventsTabChanged = False

    End Sub

    ''' <summary>
    ''' This writes the six event choices back into ManageEvents.config for one instance/app. It
    ''' returns True only when the save completed.
    ''' </summary>
    Private Function EventsTabSaveChanges(ByVal sInstanceName As String, _
                                            ByVal sAppName As String) As Boolean
        ' Set up front so that every path ending in the Catch returns False.
        EventsTabSaveChanges = False

        Dim sMsg As String = String.Empty
        Try
            'Load the supplied config file
            Dim sConfigFile As String = msConfigPath & "ManageEvents.config"
            sMsg = "Loading XML from " & sConfigFile
            Dim xmlConfigDoc As New XmlDocument
            xmlConfigDoc.XmlResolver = Nothing
            ' Whitespace is kept because the whole document is saved back, so indentation and
            ' blank lines in the file survive the rewrite.
            xmlConfigDoc.PreserveWhitespace = True
            xmlConfigDoc.Load(sConfigFile)

            'Find the instances node
            Dim xmlInstaces As XmlNodeList
            Dim xmlInstance As XmlNode
            sMsg = "Finding Instances node in XML doc"
            xmlInstaces = xmlConfigDoc.GetElementsByTagName("Instances")
            If xmlInstaces.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            'Look for the specified/selected instance node, then the specified/selected
            '   application within it, then the specified/selected routine within that.
            Dim i, j As Integer
            Dim xmlInstanceNodes, xmlAppNodes As XmlNodeList
            Dim xmlAppNode, xmlSettingNode As XmlNode
            sMsg = "Reading instance/app combinations"
            xmlInstance = xmlInstaces(0)
            xmlInstanceNodes = xmlInstance.ChildNodes
            For i = 0 To xmlInstanceNodes.Count - 1
                xmlAppNode = xmlInstanceNodes.Item(i)
                If xmlAppNode.NodeType = XmlNodeType.Element Then
                    If xmlAppNode.Name.ToUpper = sInstanceName.ToUpper Then
                        xmlAppNodes = xmlAppNode.ChildNodes
                        For j = 0 To xmlAppNodes.Count - 1
                            xmlSettingNode = xmlAppNodes.Item(j)
                            If xmlSettingNode.NodeType = XmlNodeType.Element Then
                                ' Same instance/app lookup as the load method: case-insensitive,
                                ' first match only, and limited to the first Instances element.
                                If xmlSettingNode.Name.ToUpper = sAppName.ToUpper Then
                                    'Now obtain the items from the chosen routines
                                    '   within this app.
                                    Dim xmlEventNodeCollection As XmlNodeList
                                    Dim xmlEventNode As XmlNode
                                    Dim k As Integer
                                    xmlEventNodeCollection = xmlSettingNode.ChildNodes
                                    For k = 0 To xmlEventNodeCollection.Count - 1
                                        xmlEventNode = xmlEventNodeCollection.Item(k)
                                        ' Only event elements that already exist are updated. If
                                        ' an event element is missing, none is created, so that
                                        ' setting stays absent from the file.
                                        If xmlEventNode.NodeType = XmlNodeType.Element Then
                                            If xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnServerStart".ToUpper Then
                                                ' A combo with no selection (SelectedIndex -1)
                                                ' writes empty text, which clears that event's
                                                ' routine. Otherwise the combo's displayed Text is
                                                ' stored.
                                                If cbEventsOnServerStart.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsOnServerStart.Text
                                                End If
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnServerEnd".ToUpper Then
                                                If cbEventsOnServerEnd.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsOnServerEnd.Text
                                                End If
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnSessionStart".ToUpper Then
                                                If cbEventsOnSessionStart.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsOnSessionStart.Text
                                                End If
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "OnSessionEnd".ToUpper Then
                                                If cbEventsOnSessionEnd.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsOnSessionEnd.Text
                                                End If
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "BeforeClientInvoke".ToUpper Then
                                                If cbEventsBeforeInvoke.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsBeforeInvoke.Text
                                                End If
                                            ElseIf xmlEventNode.Name.ToUpper.Trim = _
                                                  "AfterClientInvoke".ToUpper Then
                                                If cbEventsAfterInvoke.SelectedIndex = -1 Then
                                                    xmlEventNode.InnerText = String.Empty
                                                Else
                                                    xmlEventNode.InnerText = cbEventsAfterInvoke.Text
                                                End If
                                            End If
                                        End If
                                    Next
                                    Exit For
                                End If
                            End If
                        Next
                        Exit For
                    End If
                End If
            Next
            ' The document is saved even when no matching instance/app was found. In that case its
            ' contents are unchanged and the function still returns True.
            xmlConfigDoc.Save(sConfigFile)
            EventsTabSaveChanges = True
            ' Cleared only after a successful save. On failure the flag keeps its current value,
            ' so the tab still counts as changed.
            mbEventsTabChanged = False
        Catch ex As Exception
            MessageBox.Show("Error saving changes; " & sMsg & "; " & ex.Message)
        End Try
    End Function

#End Region

    '********* [ Author Assemblies Tab Events ] *********


#Region " Private Properties '' Author Assemblies "

    ''' <summary>
    ''' Friend access lets other classes in the assembly read and replace the return data through
    ''' this property. The same field is filled in before the add-source dialog opens and read back
    ''' when that dialog closes.
    ''' </summary>
    Friend Property ARAddSourceReturn() As Utils.AddSourceFileReturnStruct
        Get
            Return moARAddSourceFileReturnStruct
        End Get
        Set(ByVal Value As Utils.AddSourceFileReturnStruct)
            moARAddSourceFileReturnStruct = Value
        End Set
    End Property

#End Region

#Region " Private Methods '' Author Assemblies "

    ''' <summary>
    ''' Handles a new source file choice. Selections of -1, and changes made while
    ''' mbARNoOpChangeInProg is set, are ignored. With no pending edits it loads the new entry
    ''' directly. With pending edits it asks Yes/No/Cancel, and Cancel or a failed save put the
    ''' previous selection back. When mbARNoPromptSave is set while edits are pending, no branch
    ''' sets bProceed, so the new entry is not loaded and mbARSourceIndex keeps its old value.
    ''' </summary>
    Private Sub cbARSourceFile_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbARSourceFile.SelectedIndexChanged

        'If the drop-down is being reset, then ignore the change event
        If cbARSourceFile.SelectedIndex > -1 And Not mbARNoOpChangeInProg Then
            Dim bProceed As Boolean
            Dim sMsg As String = String.Empty
            If Not mbARTabChanged Then
                'Nothing has changed, so process normally
                bProceed = True
            Else
                'We have existing changes.  If we want to ignore them, then
                '    just go into the new source and make the new settings;
                '    otherwise, prompt to save existing changes.
                If Not mbARNoPromptSave Then
                    'If we are, then prompt to save existing changes.
                    Dim r As DialogResult = MessageBox.Show("Save Changes?", "", _
                        MessageBoxButtons.YesNoCancel, _
                        MessageBoxIcon.Question, _
                        MessageBoxDefaultButton.Button1)
                    ' Setting SelectedIndex from code raises this same event again. The no-op flag
                    ' is set around the assignment so that nested call returns at once instead of
                    ' prompting a second time.
                    If r = DialogResult.Cancel Then
                        'User decides not to lose changes; we process the change by
                        '   canceling it -> reset the changed dropdown to the 
                        '   previous selection.
                        mbARNoOpChangeInProg = True
                        cbARSourceFile.SelectedIndex = mbARSourceIndex
                        bProceed = False
                        mbARNoOpChangeInProg = False
                    ElseIf r = DialogResult.No Then
                        'User doesn't want to save existing changes, so ignore the
                        '   change request (currently-selected settings in drop-downs 
                        '   will be overriden after the normal processing of this event.
                        mbARNoSetDataChangedFlag = True
                        mbARTabChanged = False
                        bProceed = True
                    ElseIf r = DialogResult.Yes Then
                        'User wants to save existing changes, so
                        '   we save the existing selection's changes, then take the granted
                        '   change request (newly selected settings in dropdowns will be
                        '   inserted after the normal processing of this event).
                        Dim sExistingSource As String = String.Empty
                        ' mbARSourceIndex is -1 when no entry was accepted before, so there is
                        ' nothing to name for the save. The exception thrown here is not caught
                        ' inside this handler.
                        If mbARSourceIndex > -1 Then
                            sExistingSource = cbARSourceFile.Items(mbARSourceIndex).ToString
                        Else
                            Throw New Exception("Cannot identify source file entry to save")
                        End If
                        ' If the save fails, the selection is restored exactly as for Cancel,
                        ' again under the no-op flag.
                        If ARSaveSourceFileChanges(sExistingSource) = False Then
                            mbARNoOpChangeInProg = True
                            cbARSourceFile.SelectedIndex = mbARSourceIndex
                            bProceed = False
                            mbARNoOpChangeInProg = False
                        Else
                            mbARNoSetDataChangedFlag = True
                            ' From here the Yes path loads the new entry the same way as No, with
                            ' the data-changed flag held on during the load.
                            bProceed = True ' ... however it turned out
                        End If
                    End If
                End If
            End If

            ' The new index is recorded first so a later Cancel can return to it. Events are
            ' suppressed, and the binary name, references and source text are cleared before
            ' loading, so nothing from the previous entry remains if the new entry lacks those
            ' nodes.
            If bProceed Then
                mbARSourceIndex = cbARSourceFile.SelectedIndex
                mbARNoOpChangeInProg = True
                txtARBinaryFile.Text = String.Empty
                lvARReferences.Items.Clear()
                txtARSourceText.Text = String.Empty
                ARLoadSourceDetailsFromXML(cbARSourceFile.Text)
                mbARNoOpChangeInProg = False
                ' Both one-shot flags are cleared after each accepted change, so they apply to
                ' only one selection.
                mbARNoPromptSave = False
                mbARNoSetDataChangedFlag = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds, under the first SourceEntries element, the child element whose name equals the source
    ''' file name (case-insensitive). It fills the binary file box from its BinaryFile child and the
    ''' reference list from its References/Reference children. It then loads the file text. Because
    ''' the file name is used as an element name, each entry's tag is the file name itself.
    ''' </summary>
    Private Sub ARLoadSourceDetailsFromXML(ByVal sSourceFile As String)
        Dim sMsg As String = String.Empty
        Try
            'Load the supplied config file
            Dim sConfigFile As String = msConfigPath & "AuthorRoutines.config"
            sMsg = "Loading XML from " & sConfigFile
            Dim xmlConfigDoc As New XmlDocument
            xmlConfigDoc.XmlResolver = Nothing
            xmlConfigDoc.PreserveWhitespace = True
            xmlConfigDoc.Load(sConfigFile)

            'Find the appname node
            Dim xmlSourceEntries As XmlNodeList
            Dim xmlSourceEntry As XmlNode
            sMsg = "Finding SourceEntries node in XML doc"
            xmlSourceEntries = xmlConfigDoc.GetElementsByTagName("SourceEntries")
            If xmlSourceEntries.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            'Look for an entry with a name = to the source file name
            xmlSourceEntry = xmlSourceEntries(0)
            Dim xmlSourceEntryNodes As XmlNodeList
            Dim xmlSourceEntryNode As XmlNode
            sMsg = "Looking for existing source file entries"
            xmlSourceEntryNodes = xmlSourceEntry.ChildNodes
            Dim k, j As Integer
            For k = 0 To xmlSourceEntryNodes.Count - 1
                xmlSourceEntryNode = xmlSourceEntryNodes.Item(k)
                If xmlSourceEntryNode.NodeType = XmlNodeType.Element Then
                    If xmlSourceEntryNode.Name.ToUpper = sSourceFile.ToUpper Then
                        'Obtain the binary file name
                        Dim xmlBinaryFileNode As XmlNode
                        sMsg = "Looking for name of binary file"
                        ' A relative XPath that takes the BinaryFile child of this entry. If it is
                        ' missing, an exception is thrown, so the references are not listed and
                        ' the file contents are not loaded.
                        xmlBinaryFileNode = xmlSourceEntryNode.SelectSingleNode("BinaryFile")
                        If xmlBinaryFileNode Is Nothing Then Throw New Exception( _
                            "XML doc not in the expected format")
                        txtARBinaryFile.Text = xmlBinaryFileNode.InnerText.Trim

                        'Obtin the references
                        Dim xmlReferencesNode As XmlNode
                        Dim xmlReferenceNode As XmlNode
                        Dim xmlReferenceCollection As XmlNodeList
                        sMsg = "Looking for references for the selected source entry"
                        xmlReferencesNode = xmlSourceEntryNode.SelectSingleNode("References")
                        If xmlReferencesNode Is Nothing Then Throw New Exception( _
                            "XML doc not in the expected format")
                        ' SelectNodes returns only Reference children of References, so the
                        ' node-type check below is only a guard.
                        xmlReferenceCollection = xmlReferencesNode.SelectNodes("Reference")
                        For j = 0 To xmlReferenceCollection.Count - 1
                            xmlReferenceNode = xmlReferenceCollection.Item(j)
                            If xmlReferenceNode.NodeType = XmlNodeType.Element Then
                                ' The item is built with one empty cell, and that cell is then
                                ' overwritten with the reference text. That text is not trimmed,
                                ' unlike the binary name.
                                Dim mlLVI As ListViewItem = New ListViewItem(New String() {""})
                                mlLVI.SubItems(0).Text = xmlReferenceNode.InnerText
                                lvARReferences.Items.Add(mlLVI)
                            End If
                        Next
                        Exit For
                    End If
                End If
            Next

            ' Runs after the search loop whether or not a matching entry was found, so the text
            ' box is loaded (or an empty file created) even for a name with no config entry.
            ARLoadSourceFileContents(sSourceFile)

        Catch ex As Exception
            MessageBox.Show("Error loading details for selected source file entry: " & sMsg & "; " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the source file from msDevSourcePath into the text box, or creates an empty file there
    ''' when none exists. The existence check uses the combo's text while the read and create use
    ''' sSourceFile, which every caller passes as cbARSourceFile.Text. When a file is created, the
    ''' text box is not changed, so after a Revert it keeps its previous text.
    ''' </summary>
    Private Sub ARLoadSourceFileContents(ByVal sSourceFile As String)
        Dim sMsg As String = String.Empty
        Dim sr As StreamReader = Nothing
        Dim bCreated As Boolean
        Try

            'Check for the existence of the source file.  If found, then
            '   load it.  If not found, create a new one.
            sMsg = "Looking for source file corresponding to source file name"
            If File.Exists(msDevSourcePath & cbARSourceFile.Text) Then
                sMsg = "Reading specified source file contents"
                sr = New StreamReader(msDevSourcePath & sSourceFile)
                ' bCreated marks the reader as open, so the Catch closes it only if the error
                ' happened between opening and closing. It is reset after the normal close so the
                ' reader is not closed twice.
                bCreated = True
                txtARSourceText.Text = sr.ReadToEnd
                sr.Close()
                sr.Dispose()
                bCreated = False
            Else
                'Create an empty file
                sMsg = "Specified source file does not exist, so creating an empty file"
                ' File.Create returns an open stream. It is disposed at once to release the handle
                ' and leave a zero-length file.
                Dim fsNew As FileStream = File.Create(msDevSourcePath & sSourceFile)
                fsNew.Dispose()
            End If

        Catch ex As Exception
            MessageBox.Show("Error loading source file contents: " & sMsg & "; " & ex.Message)

            'If an error occurs and we've opened the file, close it.
            If bCreated And Not sr Is Nothing Then
                sr.Close()
                sr.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a reference to the selected source entry. The browse dialog starts in the folder chosen
    ''' in cbARBrowseFrom, if any, and is filtered by msRefFileFilter. The list view gets a new row
    ''' only when ARAddRefToRoutine returns True. bREtVal stays False when the dialog is cancelled.
    ''' </summary>
    Private Sub btnARAddRef_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARAddRef.Click
        If cbARSourceFile.SelectedIndex = -1 Then
            MessageBox.Show("Please select a source file to which to add the reference.")
            Exit Sub
        End If

        Dim dlgBrowse As New OpenFileDialog
        Dim bREtVal As Boolean
        If cbARBrowseFrom.SelectedIndex > -1 Then
            dlgBrowse.InitialDirectory = cbARBrowseFrom.Text
        End If
        dlgBrowse.Filter = msRefFileFilter
        If dlgBrowse.ShowDialog() = DialogResult.OK Then
            bREtVal = ARAddRefToRoutine(cbARSourceFile.Text, dlgBrowse.FileName)
        End If
        dlgBrowse.Dispose()
        If bREtVal Then
            Dim mlLVI As ListViewItem = New ListViewItem(New String() {""})
            mlLVI.SubItems(0).Text = dlgBrowse.FileName
            lvARReferences.Items.Add(mlLVI)
            ' Scrolls the list so the row just appended at the end is in view.
            lvARReferences.EnsureVisible(lvARReferences.Items.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Only the first selected row is deleted. It is removed from the list only after
    ''' ARDeleteReference reports success, which keeps the list in step with what that call stored.
    ''' </summary>
    Private Sub btnARDeleteRef_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARDeleteRef.Click
        If lvARReferences.SelectedIndices.Count = 0 Or cbARSourceFile.SelectedIndex = -1 Then
            MessageBox.Show("Please select a reference to delete.")
            Exit Sub
        End If

        Dim r As DialogResult = MessageBox.Show("Delete Reference?", "", _
            MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button1)
        If r = DialogResult.Yes Then
            If ARDeleteReference(cbARSourceFile.Text, _
                lvARReferences.Items(lvARReferences.SelectedIndices(0)).SubItems(0).Text) Then
                lvARReferences.Items.RemoveAt(lvARReferences.SelectedIndices(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts the reference list by the clicked column. Items are copied into an ArrayList, the list
    ''' view is emptied, the copy is sorted with the current direction flag, and the items are added
    ''' back. The flag is then flipped, so the next click reverses the order. With zero or one item
    ''' nothing happens and the direction is not flipped. Every column shares the one direction
    ''' flag.
    ''' </summary>
    Private Sub lvARReferences_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvARReferences.ColumnClick
        If lvARReferences.Items.Count > 1 Then
            Dim mlLVI As ListViewItem
            Dim mAL As ArrayList = New ArrayList
            For Each mlLVI In lvARReferences.Items
                mAL.Add(mlLVI)
            Next
            lvARReferences.Items.Clear()
            mAL.Sort(New ListViewItemStringComparer(e.Column, mbARLastSortDescending))
            For Each mlLVI In mAL
                lvARReferences.Items.Add(mlLVI)
            Next
            mbARLastSortDescending = Not mbARLastSortDescending
        End If
    End Sub

    ''' <summary>
    ''' Opens the add-source dialog. It proceeds at once when there are no pending edits or no entry
    ''' is selected. When edits are pending on a selected entry, only a No answer lets it proceed.
    ''' </summary>
    Private Sub btnARNewSourceFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARNewSourceFile.Click
        Dim bProceed As Boolean
        If Not mbARTabChanged Or cbARSourceFile.SelectedIndex = -1 Then
            bProceed = True
        ElseIf mbARTabChanged And cbARSourceFile.SelectedIndex > -1 Then
            'We have existing changes.  Prompt to save existing changes.
            Dim r As DialogResult = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.YesNoCancel, _
                MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
            If r = DialogResult.No Then
                bProceed = True
            ElseIf r = DialogResult.Yes Then
            End If
        End If

        If bProceed Then
            ' A new return struct is created for each dialog so values from an earlier run, such
            ' as SourceFileName and SaveProcessed, cannot be read by the FormClosed handler. The
            ' dialog receives this form and the three working directories.
            moARAddSourceFileReturnStruct = New Utils.AddSourceFileReturnStruct
            moARAddSourceFileReturnStruct.SourceDirectory = msDevSourcePath
            moARAddSourceFileReturnStruct.BinaryDirectory = msDevBinPath
            moARAddSourceFileReturnStruct.TemplateDirectory = msDevTemplatePath
            moARAddSourceFile = New ARAddSourceFile(Me)
            ' The modal dialog's FormClosed event is handled below, which refreshes the combo with
            ' any new entry.
            moARAddSourceFile.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' After the add-source dialog closes, and only if it returned a non-empty SourceFileName with
    ''' SaveProcessed set, rebuilds the source combo with the new name included and sorted, then
    ''' selects that name.
    ''' </summary>
    Private Sub moARAddSourceFile_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moARAddSourceFile.FormClosed
        Dim sNewControlFile As String = String.Empty
        Try
            ' The read is wrapped in a Try, and any error leaves sNewControlFile empty so the
            ' refresh below is skipped.
            sNewControlFile = moARAddSourceFileReturnStruct.SourceFileName
        Catch ex As Exception
            'Ignore errors here; this value probably doesn't yet exist if the user opted
            '    to not create new source entry entries.
        End Try

        If Not sNewControlFile Is Nothing AndAlso _
                sNewControlFile.Length > 0 AndAlso _
                moARAddSourceFileReturnStruct.SaveProcessed Then
            'Possible reselection, in any case reload config data from XML, then
            '   ensure the most recently added item shows up selected.  Since the
            '   form changed event still hasn't been completely resolved at this time,
            '   we must do manual event handling.

            'First get existing items and add the new one, then
            '   sort the collection of '.  Next, clear out the drop-down 
            '   selection entries, then repopulate the drop-down with the sorted
            '   entries, while taking note of the index for the newly-added
            '   project name.  When done, set the index of the drop-down
            '   to the newly-added entry and reload the app settings.  Resort:
            Dim colDDEntries As New ArrayList
            For Each sDDEntry As String In cbARSourceFile.Items
                colDDEntries.Add(sDDEntry)
            Next
            colDDEntries.Add(sNewControlFile)
            ' The existing names plus the new one are sorted together with SimpleStringComparer
            ' before the combo is refilled.
            colDDEntries.Sort(New SimpleStringComparer(False))

            Dim i, nSelIdx As Integer
            ' Events are suppressed while the combo is cleared and refilled, then enabled again
            ' before SelectedIndex is set. That final assignment therefore runs the selection
            ' handler, including its save prompt if edits are pending, and loads the new entry.
            mbARNoOpChangeInProg = True
            cbARSourceFile.Items.Clear()
            For Each sDDEntry As String In colDDEntries
                cbARSourceFile.Items.Add(sDDEntry)
                ' Matching is exact and case-sensitive. i and nSelIdx both start at 0, so if the
                ' new name were not found, index 0 would be selected. Example: if the new name
                ' sorts to third place, nSelIdx becomes 2.
                If sNewControlFile = sDDEntry Then nSelIdx = i
                i += 1
            Next
            mbARNoOpChangeInProg = False
            cbARSourceFile.SelectedIndex = nSelIdx
        End If
        ' The dialog is disposed here, once its results have been read.
        moARAddSourceFile.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes the selected entry. The binary file (named in txtARBinaryFile) and the source file
    ''' are deleted if they exist, then the entry's node is removed from AuthorRoutines.config. If
    ''' the node removal fails, the handler exits with the files already deleted and the combo
    ''' unchanged.
    ''' </summary>
    Private Sub btnARDeleteSourceFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARDeleteSourceFile.Click
        If cbARSourceFile.SelectedIndex = -1 Then
            MessageBox.Show("Please select a source file to delete.")
            Exit Sub
        End If

        Dim r As DialogResult = MessageBox.Show("Delete this source file and binary file?", "", _
                MessageBoxButtons.YesNo, _
                MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
        If r = DialogResult.Yes Then
            Dim sMsg As String = String.Empty
            Try
                'Delete the binary file
                sMsg = "Deleting binary file"
                If File.Exists(msDevBinPath & txtARBinaryFile.Text) Then _
                        File.Delete(msDevBinPath & txtARBinaryFile.Text)

                'Delete the source file
                sMsg = "Deleting source file"
                If File.Exists(msDevSourcePath & cbARSourceFile.Text) Then _
                        File.Delete(msDevSourcePath & cbARSourceFile.Text)

                'Remove the source file name node from the configuration file
                sMsg = "Removing source file entry from config file"
                Dim sRetVal As String = String.Empty
                If Not Utils.RemoveSourceNameNode("AuthorRoutines.config", cbARSourceFile.Text, sRetVal) Then
                    MessageBox.Show("Error removing source name node from config file: " & sRetVal)
                    Exit Sub
                End If

                'Remove the source file entry from the drop-down and reset the index.
                sMsg = "Removing source entry from drop-down"
                ' mbARTabChanged and mbARSourceIndex are reset before the new SelectedIndex is
                ' set. The selection handler then loads the next entry without a save prompt, and
                ' no stale index remains to restore.
                cbARSourceFile.Items.RemoveAt(cbARSourceFile.SelectedIndex)
                mbARTabChanged = False
                mbARSourceIndex = -1
                ' With no items left, -1 is set, and the selection handler ignores that value.
                ' Otherwise the first remaining entry is selected and loaded.
                If cbARSourceFile.Items.Count = 0 Then
                    cbARSourceFile.SelectedIndex = -1
                Else
                    cbARSourceFile.SelectedIndex = 0
                End If

                'Notify the user that removal is complete and spell out remaining tasks
                '    required (if any)
                MessageBox.Show("Delete operation complete.  Please use the Manage Routines tab to unregister the routine, if appropriate.  The binary file must be manually removed from " & _
                    msRootDataDirectory & "Inst1" & System.IO.Path.DirectorySeparatorChar & _
                    "Routines and/or " & msRootDataDirectory & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines.")

            Catch ex As Exception
                MessageBox.Show(sMsg & "; " & ex.Message)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reloads the source text from disk after confirmation, discarding unsaved edits in the text
    ''' box. The binary name, the references and mbARTabChanged are not touched here.
    ''' </summary>
    Private Sub btnARRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARRevert.Click
        Dim r As DialogResult = MessageBox.Show("Revert source file contents back to last saved state?", "", _
            MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button1)
        If r = DialogResult.Yes Then
            ARLoadSourceFileContents(cbARSourceFile.Text)
        End If
    End Sub

    ''' <summary>
    ''' Saves the selected entry after confirmation. The completion message appears only when
    ''' ARSaveSourceFileChanges returns True.
    ''' </summary>
    Private Sub btnARSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARSave.Click
        Dim r As DialogResult = MessageBox.Show("Save changes?", "", _
            MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button1)
        If r = DialogResult.Yes Then
            If ARSaveSourceFileChanges(cbARSourceFile.Text) Then
                MessageBox.Show("Save complete.")
            End If
        End If
    End Sub

#End Region

End Class
