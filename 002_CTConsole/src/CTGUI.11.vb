' Backs two tabs of a Windows Forms console: one that edits, saves and compiles JScript routine
' source, and one that manages test cases and their input parameters. On the authoring side,
' source text is written to msDevSourcePath and compiled with the references listed in
' lvARReferences into msDevBinPath, and the output can then be copied to a runtime folder. Browse
' directories, reference lists and source names are kept in AuthorRoutines.config, which each
' helper reloads from disk and, when it edits it, saves back. The two tabs track unsaved edits in
' mbARTabChanged and mbTRTabChanged, and the NoOpChangeInProg flags stop selection and text
' handlers from reacting to changes the code makes itself.
Imports Microsoft.JScript
Imports System.CodeDom.Compiler
Imports System.IO
Imports LanviTra.Common
Imports CTCSUtils

Imports System.Xml
Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Saves the editor text over the selected source file, then compiles it in-process as a
    ''' JScript executable. Nothing is compiled if the user declines the save or the save fails.
    ''' sProcessing records the current step so a failure message names the step that failed.
    ''' </summary>
    Private Sub btnARSaveAndCompile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnARSaveAndCompile.Click
        If txtARSourceText.Text.Trim.Length = 0 Then
            MessageBox.Show("No code to compile")
            Exit Sub
        End If

        ' Button1 (Yes) is the default button, so pressing Enter confirms the save.
        Dim dConfirm As DialogResult
        dConfirm = MessageBox.Show("Save changes?", "", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
        If dConfirm <> Windows.Forms.DialogResult.Yes Then Exit Sub
        If ARSaveSourceFileChanges(cbARSourceFile.Text) = False Then Exit Sub

        'Replace the need to manually create a .net console app
        'And compile -- create the cmd and compile from here!
        Dim sProcessing As String = String.Empty
        ' Set only after the provider is built, so the Catch block disposes only a provider that
        ' actually exists.
        Dim bJustInst3JScriptProvider As Boolean = False
        Dim jsCodeProvider As JScriptCodeProvider = Nothing
        Try
            'Job 1... create a code provider for jscript
            sProcessing = "Instantiating compilation objects"
            jsCodeProvider = New JScriptCodeProvider
            bJustInst3JScriptProvider = True
            Dim iCodeCompiler As ICodeCompiler = jsCodeProvider.CreateCompiler
            Dim oParams As New CompilerParameters
            Dim i As Integer

            'Job 2... add in compilation references
            sProcessing = "Adding specified references in preparation for compilation"
            Dim oRefItem As ListViewItem
            ' The first column of each reference row holds an assembly name or path and is passed
            ' to the compiler unchanged.
            For Each oRefItem In lvARReferences.Items
                oParams.ReferencedAssemblies.Add(oRefItem.SubItems(0).Text)
            Next

            'Job 3... specify binary output file
            sProcessing = "Specifying output binary file"
            ' The output path is the dev bin folder joined directly to the file name, so
            ' msDevBinPath must already end in a separator.
            oParams.OutputAssembly = msDevBinPath & txtARBinaryFile.Text

            'Job 4... perform compilation
            sProcessing = "Performing compilation"
            ' The result is written to disk rather than kept in memory, because it is offered for
            ' copying afterwards.
            oParams.GenerateInMemory = False
            oParams.GenerateExecutable = True
            Dim oResults As CompilerResults
            oResults = iCodeCompiler.CompileAssemblyFromSource(oParams, txtARSourceText.Text)

            Dim sErrorMsg As String = String.Empty
            ' Builds a message from at most the first five compiler errors. For example, with 8
            ' errors, i stops at 5 and the other three are not shown. i also serves as the success
            ' test below: it stays 0 only when there were no errors.
            While (oResults.Errors.Count > i) And (i < 5)
                sErrorMsg &= "Error " & oResults.Errors(i).ErrorNumber & " (Line " & oResults.Errors(i).Line & ", Column " & oResults.Errors(i).Column & ")"
                sErrorMsg &= vbCrLf & oResults.Errors(i).ErrorText
                i += 1
            End While

            'Job 5... present results in a message box
            If i > 0 Then
                MessageBox.Show(sErrorMsg)
            Else
                ' The file name is compared case-sensitively, so only this exact spelling is
                ' copied to the Bin folder. Every other binary is offered for copying to Inst1's
                ' Routines folder.
                If txtARBinaryFile.Text = "TickerOnNewReq.dll" Then
                    'This one lives in Bin and not in the Routines
                    'subdirectory of the instance data directory
                    Dim sConfirmMsg As String
                    sConfirmMsg = "Save and compile successful." & vbCrLf & vbCrLf
                    sConfirmMsg &= "Copy " & msDevBinPath & txtARBinaryFile.Text
                    sConfirmMsg &= " to " & msRootDirectory & "Bin?"
                    dConfirm = MessageBox.Show(sConfirmMsg, "", _
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                            MessageBoxDefaultButton.Button1)

                    If dConfirm = Windows.Forms.DialogResult.Yes Then
                        Try
                            ' The third argument overwrites any existing copy. Only the compiled
                            ' file is copied, which is why the next message tells the user to copy
                            ' dependencies by hand.
                            File.Copy(msDevBinPath & txtARBinaryFile.Text, msRootDirectory & "Bin" & Path.DirectorySeparatorChar & txtARBinaryFile.Text, True)
                            MessageBox.Show("Any dependencies must be manually copied to " & msRootDirectory & "Bin")
                        Catch exCopy As Exception
                            MessageBox.Show(exCopy.Message)
                        End Try
                    End If

                Else
                    'Subdirectory of Inst1 instance by default
                    Dim sConfirmMsg As String
                    sConfirmMsg = "Save and compile successful." & vbCrLf
                    sConfirmMsg &= "Please use the Manage Routines tab to add or edit this routine registration." & vbCrLf & vbCrLf
                    sConfirmMsg &= "Copy " & msDevBinPath & txtARBinaryFile.Text
                    sConfirmMsg &= " to " & msRootDataDirectory & "Inst1" & Path.DirectorySeparatorChar & "Routines?"
                    dConfirm = MessageBox.Show(sConfirmMsg, "", _
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                            MessageBoxDefaultButton.Button1)

                    If dConfirm = Windows.Forms.DialogResult.Yes Then
                        Try
                            File.Copy(msDevBinPath & txtARBinaryFile.Text, msRootDataDirectory & "Inst1" & Path.DirectorySeparatorChar & "Routines" & Path.DirectorySeparatorChar & txtARBinaryFile.Text, True)
                            MessageBox.Show("Any dependencies must be manually copied to " & msRootDataDirectory & "Inst1" & Path.DirectorySeparatorChar & "Routines")
                        Catch exCopy As Exception
                            MessageBox.Show(exCopy.Message)
                        End Try
                    End If
                End If
            End If

            ' Disposal happens only on the normal path. If an exception is thrown earlier, the
            ' Catch block disposes the provider instead.
            jsCodeProvider.Dispose()

        Catch exMain As Exception
            MessageBox.Show(sProcessing & "; " & exMain.Message)
            ' And evaluates both sides, which is harmless here because Dispose runs only when the
            ' provider reference is set.
            If Not jsCodeProvider Is Nothing And bJustInst3JScriptProvider = True Then jsCodeProvider.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' KeyUp and MouseUp both refresh the caret line label, so it follows arrow keys and mouse
    ''' clicks, which do not raise TextChanged.
    ''' </summary>
    Private Sub txtARSourceText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtARSourceText.KeyUp
        lblARLineNumber.Text = "Line " & ARGetCurrentSourceLineNum()
    End Sub

    Private Sub txtARSourceText_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtARSourceText.MouseUp
        lblARLineNumber.Text = "Line " & ARGetCurrentSourceLineNum()
    End Sub

    ''' <summary>
    ''' Marks the tab as changed only for edits made while a source file is selected. Text loaded by
    ''' code while mbARNoOpChangeInProg is set does not count as a user edit.
    ''' </summary>
    Private Sub txtARSourceText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtARSourceText.TextChanged
        If mbARNoOpChangeInProg = False Then
            If cbARSourceFile.SelectedIndex > -1 Then
                mbARTabChanged = True
            End If
        End If
        lblARLineNumber.Text = "Line " & ARGetCurrentSourceLineNum()
    End Sub

    ''' <summary>
    ''' Overwrites the named file under msDevSourcePath with the whole editor text; False means
    ''' truncate rather than append. Returns True only when the write completes, and only then is
    ''' the changed flag cleared. On failure it shows the error and returns False, which stops the
    ''' compile in the caller.
    ''' </summary>
    Private Function ARSaveSourceFileChanges(ByVal sSourceFile As String) As Boolean
        Dim sProcessing As String = String.Empty
        Dim bFileOpen As Boolean
        Dim bSuccess As Boolean
        Dim sw As StreamWriter
        Try
            sw = New StreamWriter(msDevSourcePath & sSourceFile, False)
            bFileOpen = True
            sw.Write(txtARSourceText.Text)
            sw.Close()
            sw.Dispose()
            bFileOpen = False
            mbARTabChanged = False
            bSuccess = True
        Catch exMain As Exception
            MessageBox.Show("Error saving changes to source file: " & sProcessing & "; " & exMain.Message)
            ' bFileOpen is True here only if the writer was created and the exception came before
            ' the normal Close, so the stream is not closed twice.
            If bFileOpen = True And Not sw Is Nothing Then
                sw.Close()
                sw.Dispose()
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Always returns True; no checks are made on the source.
    ''' </summary>
    Private Function ARValidateSourceFileForSave() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the 'browse from' list in a fixed order: the .NET Framework home first, if it can
    ''' be found, then msDevBinPath, then each directory listed in the config. Also loads
    ''' msRefFileFilter from the config. An error stops the fill partway and keeps whatever entries
    ''' were already added.
    ''' </summary>
    Private Sub ARFillBrowseFromDropDown()
        Dim sProcessing As String = String.Empty
        Dim sNETModeError As String = String.Empty
        Try
            cbARBrowseFrom.Items.Clear()

            'First populate the .NET framework home directory in the first slot in the dropdown
            'This is sort of a 'special' case and cannot be globally set in the configs
            sProcessing = "Getting home directory for .NET Framework"
            msDotNetHomePath = GetDotNetHome(sNETModeError)
            ' GetDotNetHome may give Nothing. Turning that into an empty string lets the single
            ' length test below handle both cases.
            If msDotNetHomePath Is Nothing Then msDotNetHomePath = String.Empty
            If msDotNetHomePath.Length = 0 Then
                MessageBox.Show("WARNING: Unable to determine home directory for .NET Framework: " & sNETModeError)
            Else
                cbARBrowseFrom.Items.Add(msDotNetHomePath)
            End If
            sNETModeError = String.Empty
            cbARBrowseFrom.Items.Add(msDevBinPath)

            Dim sConfigFile As String = msConfigPath & "AuthorRoutines.config"
            sProcessing = "Loading XML from " & sConfigFile
            Dim xmlConfig As New XmlDocument
            xmlConfig.PreserveWhitespace = True
            ' With no XmlResolver, external DTDs and entities in the config are not fetched while
            ' it loads.
            xmlConfig.XmlResolver = Nothing
            xmlConfig.Load(sConfigFile)

            sProcessing = "Finding OtherReferenceDirectories node in XML doc"
            ' Only the first OtherReferenceDirectories element is used. A config without one is
            ' treated as malformed, and the filter below is then never read.
            Dim oNodeList As XmlNodeList = xmlConfig.GetElementsByTagName("OtherReferenceDirectories")
            If oNodeList.Count = 0 Then Throw New System.Exception("XML doc not in the expected format")

            Dim oNode As XmlNode = oNodeList.Item(0)
            If oNode.InnerText.Length > 0 Then
                sProcessing = "Parsing list of other reference directories"
                ' The value is a comma-separated list; items are trimmed and blanks dropped. For
                ' example, "C:\Libs, ,D:\Ref" adds two entries, "C:\Libs" and "D:\Ref".
                Dim sDirs() As String = oNode.InnerText.Split(","c)
                Dim sDir As String
                For Each sDir In sDirs
                    If sDir.Trim.Length > 0 Then cbARBrowseFrom.Items.Add(sDir.Trim)
                Next
            End If

            sProcessing = "Finding ReferenceFileFilter node in XML doc"
            oNodeList = xmlConfig.GetElementsByTagName("ReferenceFileFilter")
            If oNodeList.Count = 0 Then Throw New System.Exception("XML doc not in the expected format")

            oNode = oNodeList.Item(0)
            If oNode.InnerText.Length > 0 Then
                ' The filter is stored trimmed. An empty element clears any filter set by an
                ' earlier call.
                msRefFileFilter = oNode.InnerText.Trim
            Else
                msRefFileFilter = String.Empty
            End If

        Catch exMain As Exception
            MessageBox.Show("Error filling 'browse from' directory drop-down: " & sProcessing & "; " & exMain.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a Reference element to the References node of the SourceEntries child whose element
    ''' name matches sRoutine, ignoring case. The file is saved only when something was appended.
    ''' Returns True when the routine entry exists, including when the reference was already there.
    ''' Returns False, after showing a message, when the entry or its References node is missing or
    ''' the file cannot be loaded or saved.
    ''' </summary>
    Private Function ARAddRefToRoutine(ByVal sRoutine As String, ByVal sReference As String) As Boolean
        Dim bSuccess As Boolean
        Dim sProcessing As String = String.Empty
        Dim sProcUnit As String = String.Empty
        Dim bSourceEntryFound As Boolean
        Dim bReferenceAlreadyExists As Boolean
        Dim iRef As Integer
        Try
            Dim sConfigFile As String = msConfigPath & "AuthorRoutines.config"
            sProcessing = "Loading XML from " & sConfigFile
            Dim xmlConfig As New XmlDocument
            xmlConfig.PreserveWhitespace = True
            xmlConfig.XmlResolver = Nothing
            xmlConfig.Load(sConfigFile)

            sProcessing = "Finding SourceEntries node in XML doc"
            Dim oNodeList As XmlNodeList = xmlConfig.GetElementsByTagName("SourceEntries")
            If oNodeList.Count = 0 Then Throw New System.Exception("XML doc not in the expected format")

            ' Only the first SourceEntries element is searched. Its direct child elements are the
            ' routine entries, keyed by element name.
            Dim oSourceNode As XmlNode = oNodeList.Item(0)
            sProcessing = "Looking for existing references for the named routine source"
            Dim oSourceEntryNodeList As XmlNodeList = oSourceNode.ChildNodes
            Dim iSources As Integer = oSourceEntryNodeList.Count - 1
            Dim iSource As Integer

            Dim oChildNode, oReference, oSourceEntryNode As XmlNode
            Dim oReferenceNodeList As XmlNodeList
            For iSource = 0 To iSources
                oChildNode = oSourceEntryNodeList.Item(iSource)
                ' ChildNodes also holds whitespace and comment nodes, because whitespace is
                ' preserved, so only elements are compared.
                If oChildNode.NodeType = XmlNodeType.Element Then
                    'Found a named source route entry...
                    If oChildNode.Name.ToUpper = sRoutine.ToUpper Then
                        bSourceEntryFound = True
                        oSourceEntryNode = oChildNode.SelectSingleNode("References")
                        If oSourceEntryNode Is Nothing Then Throw New System.Exception("XML doc not in the expected format")

                        oReferenceNodeList = oSourceEntryNode.SelectNodes("Reference")
                        For iRef = 0 To oReferenceNodeList.Count - 1
                            oReference = oReferenceNodeList.Item(iRef)
                            If oReference.NodeType = XmlNodeType.Element Then
                                ' The duplicate test trims and upper-cases the stored text but
                                ' only upper-cases sReference. For example, a stored " lib.dll "
                                ' matches "LIB.DLL", but not "lib.dll " with a trailing space.
                                If oReference.InnerText.Trim.ToUpper = sReference.ToUpper Then
                                    bReferenceAlreadyExists = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' A duplicate leaves the loop without saving; bSourceEntryFound is already
                        ' True, so the call still reports success.
                        If bReferenceAlreadyExists = True Then Exit For

                        sProcessing = "Creating new XML node to be inserted into document"
                        Dim sNewXML As String = "<Reference></Reference>"
                        sProcessing = "Parsing XML for new XML node"
                        ' The new node is parsed in a separate document. It must be imported into
                        ' xmlConfig before it can be appended, because AppendChild rejects nodes
                        ' that belong to another XmlDocument.
                        Dim xmlNewChild As New XmlDocument
                        xmlNewChild.LoadXml(sNewXML)

                        sProcessing = "Setting new reference into XML node value"
                        Dim oNewChild As XmlNode
                        oNewChild = xmlNewChild.SelectSingleNode("Reference")
                        oNewChild.InnerText = sReference

                        sProcessing = "Adding new XML node to document"
                        oSourceEntryNode.AppendChild(xmlConfig.ImportNode(oNewChild, True))

                        sProcessing = "Saving changes to the XML document"
                        ' Save writes the whole document back over the config file. Whitespace was
                        ' preserved on load, so the existing layout survives apart from the new
                        ' node.
                        xmlConfig.Save(sConfigFile)

                        ' Only the first matching routine entry is updated.
                        Exit For
                    End If
                End If
            Next iSource

            If bSourceEntryFound = False Then
                Throw New System.Exception("Unable to find entry in config file for named source entry.")
            End If

            bSuccess = True

        Catch exMain As Exception
            MessageBox.Show("Error adding reference to routine: " & sProcessing & "; " & exMain.Message)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Removes the first Reference under the matching routine entry whose trimmed text equals
    ''' sReference, ignoring case, and saves the file. The routine lookup works as in
    ''' ARAddRefToRoutine. A reference that is not found leaves the file untouched but still returns
    ''' True. Only a missing routine entry, a malformed config or an I/O error returns False.
    ''' </summary>
    Private Function ARDeleteReference(ByVal sRoutine As String, ByVal sReference As String) As Boolean
        Dim bSuccess As Boolean
        Dim sProcessing As String = String.Empty
        Dim sProcUnit As String = String.Empty
        Dim bSourceEntryFound As Boolean
        Dim bReferenceFound As Boolean
        Dim iRef As Integer
        Try
            Dim sConfigFile As String = msConfigPath & "AuthorRoutines.config"
            sProcessing = "Loading XML from " & sConfigFile
            Dim xmlConfig As New XmlDocument
            xmlConfig.PreserveWhitespace = True
            xmlConfig.XmlResolver = Nothing
            xmlConfig.Load(sConfigFile)

            sProcessing = "Finding SourceEntries node in XML doc"
            Dim oNodeList As XmlNodeList = xmlConfig.GetElementsByTagName("SourceEntries")
            If oNodeList.Count = 0 Then Throw New System.Exception("XML doc not in the expected format")

            Dim oSourceNode As XmlNode = oNodeList.Item(0)
            sProcessing = "Looking for existing references for the named routine source"
            Dim oSourceEntryNodeList As XmlNodeList = oSourceNode.ChildNodes
            Dim iSources As Integer = oSourceEntryNodeList.Count - 1
            Dim iSource As Integer

            Dim oChildNode, oReference, oSourceEntryNode As XmlNode
            Dim oReferenceNodeList As XmlNodeList
            For iSource = 0 To iSources
                oChildNode = oSourceEntryNodeList.Item(iSource)
                If oChildNode.NodeType = XmlNodeType.Element Then
                    'Found a named source route entry...
                    If oChildNode.Name.ToUpper = sRoutine.ToUpper Then
                        bSourceEntryFound = True
                        oSourceEntryNode = oChildNode.SelectSingleNode("References")
                        If oSourceEntryNode Is Nothing Then Throw New System.Exception("XML doc not in the expected format")

                        oReferenceNodeList = oSourceEntryNode.SelectNodes("Reference")
                        For iRef = 0 To oReferenceNodeList.Count - 1
                            oReference = oReferenceNodeList.Item(iRef)
                            If oReference.NodeType = XmlNodeType.Element Then
                                If oReference.InnerText.Trim.ToUpper = sReference.ToUpper Then
                                    bReferenceFound = True
                                    ' The loop exits right after RemoveChild, so the node list is
                                    ' never read again after the document has changed.
                                    oSourceEntryNode.RemoveChild(oReference)
                                    Exit For
                                End If
                            End If
                        Next
                        ' Skips the save when nothing was removed; success is still reported,
                        ' because the routine entry was found.
                        If bReferenceFound = False Then Exit For

                        sProcessing = "Saving changes to the XML document"
                        xmlConfig.Save(sConfigFile)

                        Exit For
                    End If
                End If
            Next iSource

            If bSourceEntryFound = False Then
                Throw New System.Exception("Unable to find entry in config file for named source entry.")
            End If

            bSuccess = True

        Catch exMain As Exception
            MessageBox.Show("Error removing reference from routine: " & sProcessing & "; " & exMain.Message)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Lists the element names of the children of SourceEntries as the available source files, so
    ''' each entry's tag name doubles as the source file name that ARSaveSourceFileChanges joins to
    ''' msDevSourcePath.
    ''' </summary>
    Private Sub ARFillSourceFileDropDown()
        Dim sProcessing As String = String.Empty
        Try
            cbARSourceFile.Items.Clear()
            Dim sConfigFile As String = msConfigPath & "AuthorRoutines.config"
            sProcessing = "Loading XML from " & sConfigFile
            Dim xmlConfig As New XmlDocument
            Dim alSources As New ArrayList
            xmlConfig.PreserveWhitespace = True
            xmlConfig.XmlResolver = Nothing
            xmlConfig.Load(sConfigFile)

            sProcessing = "Finding SourceEntries node in XML doc"
            Dim oNodeList As XmlNodeList = xmlConfig.GetElementsByTagName("SourceEntries")
            If oNodeList.Count = 0 Then Throw New System.Exception("XML doc not in the expected format")

            Dim oNode As XmlNode = oNodeList.Item(0)
            sProcessing = "Looking for existing source file entries"
            Dim oSourceEntryNodeList As XmlNodeList = oNode.ChildNodes
            Dim iSources As Integer = oSourceEntryNodeList.Count - 1
            Dim iSource As Integer
            Dim oChildNode As XmlNode
            For iSource = 0 To iSources
                oChildNode = oSourceEntryNodeList.Item(iSource)
                If oChildNode.NodeType = XmlNodeType.Element Then
                    'Found a named source route entry...
                    alSources.Add(oChildNode.Name)
                End If
            Next iSource

            ' The names are sorted with SimpleStringComparer(False) before display; a single name
            ' needs no sort.
            If alSources.Count > 1 Then
                sProcessing = "Sorting list of source file names"
                alSources.Sort(New SimpleStringComparer(False))
            End If

            sProcessing = "Loading drop-down list with source file names"
            Dim sFile As String
            For Each sFile In alSources
                cbARSourceFile.Items.Add(sFile)
            Next

        Catch exMain As Exception
            MessageBox.Show("Error filling 'browse from' directory drop-down: " & sProcessing & "; " & exMain.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the 1-based line that holds the caret. Sending EM_LINEFROMCHAR with -1 asks the text
    ''' box for the line of the current selection start, which is 0-based, hence the +1. For
    ''' example, a caret on the third line gives 2 + 1 = 3. If the message call throws, the function
    ''' returns without a value, so it yields 0.
    ''' </summary>
    Private Function ARGetCurrentSourceLineNum() As Integer
        Dim iLineNum As Integer
        Try
            Dim iLines As Integer = SendMessageLong(txtARSourceText.Handle, EM_GETLINECOUNT, 0, 0)
            iLineNum = SendMessageLong(txtARSourceText.Handle, EM_LINEFROMCHAR, -1, 0) + 1
            Return iLineNum
        Catch exMain As Exception
            'do nothing
        End Try
    End Function

#Region "Test Routines -- begin region"
    ''' <summary>
    ''' Holds the struct that the test-case dialog's close handler reads for TestCaseName and
    ''' SaveProcessed. Being Friend, it can be read or replaced from elsewhere in the assembly.
    ''' </summary>
    Friend Property TRAddTestCaseReturnStruct() As Utils.TRAddTestCaseReturnStruct
        Get
            Return moTRAddTestCaseReturnStruct
        End Get
        Set(ByVal Value As Utils.TRAddTestCaseReturnStruct)
            moTRAddTestCaseReturnStruct = Value
        End Set
    End Property

    ''' <summary>
    ''' Guards switching test cases while a parameter edit is unsaved. By the time this runs, the
    ''' combo already shows the new selection, so mbTRTestCaseIndex still holds the previous one.
    ''' Code-made selection changes exit early through mbTRNoOpChangeInProg.
    ''' </summary>
    Private Sub cbTRTestCases_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbTRTestCases.SelectedIndexChanged
        If cbTRTestCases.SelectedIndex < 0 Then Exit Sub
        If mbTRNoOpChangeInProg Then Exit Sub
        Dim bAllowChange As Boolean
        If mbTRTabChanged = True And lvTRParams.SelectedIndices.Count > 0 And cbTRTestCases.SelectedIndex > -1 Then
            Dim dConfirm As DialogResult
            dConfirm = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
            If dConfirm = DialogResult.No Then
                bAllowChange = True
            ElseIf dConfirm = DialogResult.Yes Then
                ' The save goes to the test case being left, not the newly selected one, because
                ' Text and SelectedIndex already point at the new item.
                Dim sTestCaseName As String = cbTRTestCases.Items(mbTRTestCaseIndex)
                ' If the save fails, bAllowChange stays False, so the parameter list is not
                ' reloaded for the new selection.
                If TRSaveParamValue(sTestCaseName, lvTRParams.SelectedIndices.Item(0)) Then bAllowChange = True
            ElseIf dConfirm = DialogResult.Cancel Then
                ' Cancel puts the old index back. The flag makes the event raised by that
                ' assignment return at once instead of prompting again.
                mbTRNoOpChangeInProg = True
                cbTRTestCases.SelectedIndex = mbTRTestCaseIndex
                mbTRNoOpChangeInProg = False
            End If

        Else
            bAllowChange = True
        End If

        If bAllowChange = True Then
            TRReloadInputParamsList()
            txtTRParamText.Text = String.Empty
            mbTRTabChanged = False
            ' Records the new selection as the 'previous' index for the next change. Clearing the
            ' parameter index means no parameter is being edited.
            mbTRTestCaseIndex = cbTRTestCases.SelectedIndex
            mbTRInputParamIndex = -1
            txtTRParamText.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Refills the application list for the chosen instance from SystemSettings.config. The helper
    ''' reports failure through sError rather than by throwing, so a non-empty sError is raised here
    ''' to reach the common message.
    ''' </summary>
    Private Sub cbTRInstance_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbTRInstance.SelectedIndexChanged
        If cbTRInstance.SelectedIndex = -1 Then Exit Sub
        Dim sProcessing As String = String.Empty
        cbTRApp.Items.Clear()
        Try
            Dim sError As String = String.Empty
            Dim alAppNames As New ArrayList
            Dim sAppName As String
            sProcessing = "Getting list of applications for instance " & cbTRInstance.Text
            alAppNames = Utils.GetAppNamesFromConfig("SystemSettings.config", cbTRInstance.Text, sError)
            If sError.Length > 0 Then Throw New System.Exception(sError)
            If alAppNames.Count > 0 Then
                alAppNames.Sort(New SimpleStringComparer(False))
                For Each sAppName In alAppNames
                    cbTRApp.Items.Add(sAppName)
                Next
                ' The first application in sorted order is selected automatically. With no
                ' applications, the combo text is cleared instead.
                cbTRApp.SelectedIndex = 0
            Else
                cbTRApp.Text = String.Empty
            End If

        Catch exMain As Exception
            MessageBox.Show("Error selecting applications from TestRoutines.config; " & sProcessing & "; " & exMain.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the add-test-case dialog, first resolving any unsaved parameter edit. No reverts it,
    ''' Yes saves it, and Cancel leaves bProceed False so the dialog does not open. With nothing
    ''' pending, or no test case selected, it opens straight away.
    ''' </summary>
    Private Sub btnTRNewTestCase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTRNewTestCase.Click
        Dim bProceed As Boolean
        If mbTRTabChanged = False Or cbTRTestCases.SelectedIndex = -1 Then
            bProceed = True

        ElseIf mbTRTabChanged = True And cbTRTestCases.SelectedIndex > -1 Then
            Dim dConfirm As DialogResult
            dConfirm = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
            If dConfirm = DialogResult.No Then
                TRRevertParamValue()
                bProceed = True

            ElseIf dConfirm = DialogResult.Yes Then
                If TRSaveParamValue(cbTRTestCases.Text, lvTRParams.SelectedIndices.Item(0)) Then bProceed = True
            End If
        End If

        If bProceed = True Then
            ' A fresh return struct is created before the dialog opens, so the close handler
            ' cannot act on a name left over from an earlier dialog.
            moTRAddTestCaseReturnStruct = New Utils.TRAddTestCaseReturnStruct
            moTRAddTestCase = New TRAddTestCase(Me)
            ' ShowDialog is modal, so the FormClosed handler below runs before this call returns.
            moTRAddTestCase.ShowDialog()
        End If
    End Sub


    ''' <summary>
    ''' Deletes the selected test case after confirmation, then refreshes the list.
    ''' RemoveTestCaseNode reports errors through sProcessing, so a non-empty value is shown but the
    ''' refresh still runs.
    ''' </summary>
    Private Sub btnTRDeleteTestCase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTRDeleteTestCase.Click
        If cbTRTestCases.SelectedIndex < 0 Then Exit Sub
        Dim dConfirm As DialogResult = MessageBox.Show("Delete this test case?", "", _
            MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button1)
        If dConfirm <> DialogResult.Yes Then Exit Sub

        Dim sProcessing As String = String.Empty
        Dim sTestCaseName As String = cbTRTestCases.Text
        Dim bReselectComplete As Boolean
        Dim i As Integer
        Utils.RemoveTestCaseNode(cbTRTestCases.Text, sProcessing)
        If sProcessing.Length > 0 Then MessageBox.Show(sProcessing)
        TRFillTestCaseDropDown()

        ' Looks for the deleted name again, ignoring case. It stays selected only if it is still
        ' listed, as when removal failed; otherwise the first remaining test case is selected.
        While i < cbTRTestCases.Items.Count
            If CType(cbTRTestCases.Items.Item(i), String).ToUpper = sTestCaseName.ToUpper Then
                cbTRTestCases.SelectedIndex = i
                bReselectComplete = True
                Exit While
            End If
            i += 1
        End While
        If bReselectComplete = False And cbTRTestCases.Items.Count > 0 Then cbTRTestCases.SelectedIndex = 0
        mbTRInputParamIndex = -1
        txtTRParamText.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Runs when the add-test-case dialog closes. It inserts the new name into the combo only when
    ''' the struct reports a non-empty name and SaveProcessed is True. The dialog is disposed either
    ''' way.
    ''' </summary>
    Private Sub moTRAddTestCase_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moTRAddTestCase.FormClosed
        Dim sTestCaseName As String = String.Empty
        Try
            ' Reading the name is wrapped so that any exception leaves sTestCaseName empty and the
            ' update below is skipped.
            sTestCaseName = moTRAddTestCaseReturnStruct.TestCaseName
        Catch
            'Do nothing
        End Try
        If sTestCaseName IsNot Nothing AndAlso sTestCaseName.Length > 0 AndAlso moTRAddTestCaseReturnStruct.SaveProcessed = True Then

            Dim alTestCases As New ArrayList
            For Each item As String In cbTRTestCases.Items
                alTestCases.Add(item)
            Next
            alTestCases.Add(sTestCaseName)
            ' The combo is rebuilt as a sorted list. For example, existing B and D plus new C give
            ' B, C, D, and iSelect becomes 1. The name comparison is exact and case-sensitive, and
            ' if a name appears twice the later index wins.
            alTestCases.Sort(New SimpleStringComparer(False))

            Dim iSelect As Integer
            Dim i As Integer
            ' The flag keeps the selection handler quiet while the items are cleared and re-added.
            mbTRNoOpChangeInProg = True
            cbTRTestCases.Items.Clear()
            For Each item As String In alTestCases
                cbTRTestCases.Items.Add(item)
                If item = sTestCaseName Then iSelect = i
                i += 1
            Next
            mbTRNoOpChangeInProg = False
            ' The selection is set after the flag is cleared, so the selection handler runs and
            ' loads the new case's parameters.
            cbTRTestCases.SelectedIndex = iSelect
            mbTRInputParamIndex = -1
            txtTRParamText.Text = String.Empty
        End If
        moTRAddTestCase.Dispose()
    End Sub

    Private Sub pbTRRefreshRoutines_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbTRRefreshRoutines.Click
        TRFillRoutineDropDown()
    End Sub

    ''' <summary>
    ''' Adds a placeholder input parameter to the selected test case, after the same save, revert or
    ''' cancel prompt used for new test cases. The new parameter is then selected, scrolled into
    ''' view and focused, so the user can edit it straight away.
    ''' </summary>
    Private Sub btnTRNewParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTRNewParam.Click
        Dim bProceed As Boolean
        Dim sError As String = String.Empty
        If mbTRTabChanged = False Or cbTRTestCases.SelectedIndex = -1 Then
            bProceed = True
        ElseIf mbTRTabChanged = True And cbTRTestCases.SelectedIndex > -1 Then
            Dim dConfirm As DialogResult
            dConfirm = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
            If dConfirm = DialogResult.No Then
                TRRevertParamValue()
                bProceed = True
            ElseIf dConfirm = DialogResult.Yes Then
                If TRSaveParamValue(cbTRTestCases.Text, lvTRParams.SelectedIndices.Item(0)) Then bProceed = True
            End If
        End If
        If bProceed = True Then
            ' The helper returns False and fills sError on failure; the list is reloaded only on
            ' success.
            If Not Utils.AddNewTestCaseParamNode(cbTRTestCases.Text, "Change this input parameter", sError) Then
                MessageBox.Show(sError)
            Else
                TRReloadInputParamsList()
                If lvTRParams.SelectedIndices.Count > 0 Then lvTRParams.Items(lvTRParams.SelectedIndices.Item(0)).Selected = False
                ' The new parameter is taken to be the last list item, because the reload reads
                ' the parameters in stored order and the helper adds the new node to the test
                ' case.
                lvTRParams.Items(lvTRParams.Items.Count - 1).Selected = True
                mbTRInputParamIndex = (lvTRParams.Items.Count - 1)
                lvTRParams.EnsureVisible(lvTRParams.Items.Count - 1)
                lvTRParams.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected parameter by its list position, so the list and the stored parameter
    ''' order must match. Afterwards the first parameter is selected, or the text box is cleared
    ''' when none are left.
    ''' </summary>
    Private Sub btnTRDeleteParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTRDeleteParam.Click
        If cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 Then
            Dim dConfirm As DialogResult
            dConfirm = MessageBox.Show("Delete this input parameter?", "", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)
            If dConfirm = DialogResult.Yes Then
                Dim iSelectedParamIndex As Integer = lvTRParams.SelectedIndices.Item(0)
                Dim sProcessing As String = String.Empty
                If Not Utils.RemoveTestCaseParamNode(cbTRTestCases.Text, iSelectedParamIndex, sProcessing) Then
                    MessageBox.Show(sProcessing)
                Else
                    TRReloadInputParamsList()

                    'Select another parameter or blank
                    If lvTRParams.Items.Count > 0 Then
                        If lvTRParams.SelectedIndices.Count > 0 Then lvTRParams.Items(lvTRParams.SelectedIndices.Item(0)).Selected = False
                        lvTRParams.Items(0).Selected = True
                        mbTRInputParamIndex = 0

                    Else
                        mbTRInputParamIndex = -1
                        txtTRParamText.Text = String.Empty

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected parameter up one place. It needs more than one parameter and a selection
    ''' that is not already first, so index 0 never asks the helper to move above the top.
    ''' </summary>
    Private Sub pbTRMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbTRMoveUp.Click
        If cbTRTestCases.SelectedIndex > -1 And lvTRParams.SelectedIndices.Count > 0 And _
            lvTRParams.Items.Count > 1 Then

            If lvTRParams.SelectedIndices.Item(0) > 0 Then
                Dim sError As String = String.Empty
                TRRepositionParam(Utils.MovePositionEnum.UpOne, sError)
                If sError.Length > 0 Then MessageBox.Show("Error repositioning parameter: " & sError)
            End If
        End If
    End Sub

#End Region


End Class
