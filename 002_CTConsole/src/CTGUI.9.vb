' Handles two tabs of this form. The MR tab uses reflection to find which classes in an assembly
' under msDevBinPath implement one of the names from Utils.GetRoutineInterfaceNames. It then
' registers a chosen file, class and interface as a new element under the Routines node of
' ManageRoutines.config in msConfigPath. The Events tab walks an instance combo and an app combo,
' asking whether to save pending edits before either selection moves; it uses the shared flags and
' index fields mbEventsTabChanged, mbEventsNoPromptSave, mbEventsNoOpChangeInProg,
' mbEventsInstanceIndex and mbEventsAppIndex. MRGetRoutineClassTypes feeds
' MRClassesWithRoutineInterface, and MRSaveNewRoutineRegistration runs
' MRValidateNewRoutineRecordForSave before it writes.
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Text
Imports LanviTra.Common

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "MR Tab Methods"

    ''' <summary>
    ''' Keeps the type names that implement at least one routine interface, in input order. A type
    ''' that cannot be loaded or inspected is skipped silently by the per-type Catch. An outer
    ''' failure shows a message and returns whatever was gathered so far, so the caller gets a list
    ''' that may be partial or empty.
    ''' </summary>
    Private Function MRClassesWithRoutineInterface(ByVal sFileName As String, ByVal oTypesAL As ArrayList) As ArrayList
        Dim oFinalAL As New ArrayList
        Dim sProcessStep As String = String.Empty

        Try
            sProcessStep = "Getting list of routine interfaces"
            Dim sInterfacesAL As ArrayList = Utils.GetRoutineInterfaceNames()
            If sInterfacesAL Is Nothing Then
                Throw New Exception("Unable to determine list of valid interfaces")
            End If

            sProcessStep = "Loading assembly " & sFileName & " from " & msDevBinPath & " directory"
            ' The path is plain concatenation, so msDevBinPath must already end with a directory
            ' separator. LoadFrom failures land in the outer Catch, with sProcessStep naming the
            ' file.
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(msDevBinPath & sFileName)
            If oAssembly Is Nothing Then
                Throw New Exception("Unable to load assembly")
            End If

            For Each sType As String In oTypesAL
                sProcessStep = "Determining if type " & sType & " implements a routine interface"
                Try
                    ' throwOnError is True, so an unknown name throws into the per-type Catch and
                    ' that type is dropped. ignoreCase is True, so the name lookup ignores case.
                    Dim oThisType As Type = oAssembly.GetType(sType, True, True)
                    If Not oThisType Is Nothing Then
                        For Each sInterfaceName As String In sInterfacesAL
                            Try
                                ' GetInterface matches by interface name. Any exception it raises,
                                ' such as an ambiguous match, is treated here as "not implemented"
                                ' for that name only.
                                Dim oInterface As Type = oThisType.GetInterface(sInterfaceName)
                                If Not oInterface Is Nothing Then
                                    oFinalAL.Add(sType)
                                    ' Stopping at the first matching interface adds each type at
                                    ' most once, even if it implements several routine interfaces.
                                    Exit For
                                End If
                            Catch inner_err As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
            MessageBox.Show(sProcessStep & "; " & ex.Message)
        End Try
        Return oFinalAL
    End Function

    ''' <summary>
    ''' Returns the sorted names of classes in the file that are not excluded and implement a
    ''' routine interface. If MRGetExcludedClassTypes returns False, nothing is examined and an
    ''' empty list comes back with no message.
    ''' </summary>
    Private Function MRGetRoutineClassTypes(ByVal sFileName As String) As ArrayList
        Dim sProcessStep As String = String.Empty
        Dim sErrMsg As String = String.Empty
        Dim oFinalAL As New ArrayList

        Try
            Dim oExcludedTypesAL As New ArrayList

            sProcessStep = "Getting the list of classes for which we don't need to test for routine interfaces"
            If MRGetExcludedClassTypes(oExcludedTypesAL) Then
                If oExcludedTypesAL Is Nothing Then
                    oExcludedTypesAL = New ArrayList
                End If

                sProcessStep = "Obtaining list of types/classes in file"
                Dim oAL As ArrayList = GetTypesInAssembly(msDevBinPath & sFileName, sErrMsg)
                ' GetTypesInAssembly reports trouble through sErrMsg rather than by throwing, so a
                ' non-empty message is turned into an exception here.
                If sErrMsg.Length > 0 Then
                    Throw New Exception(sErrMsg)
                End If

                If Not oAL Is Nothing Then
                    sProcessStep = "Removing excluded class types from the list for comparison"
                    ' Walks backwards so that RemoveAt never shifts an item still to be visited.
                    ' With three items, removing index 2 leaves indexes 1 and 0 unchanged.
                    For i As Integer = oAL.Count - 1 To 0 Step -1
                        ' Only the candidate name is upper-cased, so exclusions match only if they
                        ' are stored upper-case. "MyNs.Foo" is looked up as "MYNS.FOO".
                        If oExcludedTypesAL.Contains(CType(oAL.Item(i), String).ToUpper) Then
                            oAL.RemoveAt(i)
                        End If
                    Next

                    sProcessStep = "Getting subset of classes that implement a routine interface"
                    oFinalAL = MRClassesWithRoutineInterface(sFileName, oAL)
                    If oFinalAL Is Nothing Then oFinalAL = New ArrayList
                    oFinalAL.Sort(New SimpleStringComparer(False))
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error obtaining classes/interfaces from file " & sFileName & "; " & sProcessStep & "; " & ex.Message)
        End Try

        Return oFinalAL
    End Function

    ''' <summary>
    ''' Returns a list holding at most one entry: the first name in GetRoutineInterfaceNames order
    ''' that the class implements. Unlike the bulk filter, a class that cannot be found raises a
    ''' message box here.
    ''' </summary>
    Private Function MRRoutineInterfacesForClass(ByVal sFileName As String, ByVal sType As String) As ArrayList
        Dim oFinalAL As New ArrayList
        Dim sProcessStep As String = String.Empty

        Try
            sProcessStep = "Getting list of routine interfaces"
            Dim sInterfacesAL As ArrayList = Utils.GetRoutineInterfaceNames()
            If sInterfacesAL Is Nothing Then
                Throw New Exception("Unable to determine list of valid interfaces")
            End If

            sProcessStep = "Loading assembly " & sFileName & " from " & msDevBinPath & " directory"
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(msDevBinPath & sFileName)
            If oAssembly Is Nothing Then
                Throw New Exception("Unable to load assembly")
            End If

            sProcessStep = "Loading class " & sType & " from file " & sFileName
            ' With throwOnError True, a missing class goes straight to the outer Catch, and the
            ' returned list stays empty.
            Dim oThisType As Type = oAssembly.GetType(sType, True, True)
            For Each sInterfaceName As String In sInterfacesAL
                Try
                    Dim oInterface As Type = oThisType.GetInterface(sInterfaceName)
                    If Not oInterface Is Nothing Then
                        oFinalAL.Add(sInterfaceName)
                        ' Leaving after the first match is what caps the result at one interface.
                        Exit For
                    End If
                Catch inner_err As Exception
                End Try
            Next

        Catch ex As Exception
            MessageBox.Show(sProcessStep & "; " & ex.Message)
        End Try
        Return oFinalAL
    End Function

    ''' <summary>
    ''' Returns True only when the name passes three checks in turn: allowed characters, not a
    ''' reserved tag, and not already a routine. Each failure shows its own message and falls
    ''' through to the final Return False.
    ''' </summary>
    Private Function MRValidateNewRoutineRecordForSave(ByVal sRoutineName As String) As Boolean
        Dim sProcessStep As String = String.Empty
        Dim bExistingRoutineMatch As Boolean

        Try
            ' The routine name later becomes an XML element name in MRSaveNewRoutineRegistration,
            ' so its characters are restricted before any file is touched.
            If Not StringIsAlphaNumericOrUBar(sRoutineName) Then
                MessageBox.Show("Routine name must only contain A-Z, 0-9, _")
                Return False
            End If

            Dim oReservedTags As ArrayList = Utils.GetReservedXMLTagNames()
            If oReservedTags Is Nothing Then oReservedTags = New ArrayList
            ' The reserved list is compared against the upper-cased name, so reserved tags must be
            ' held in upper case to match.
            If oReservedTags.Contains(sRoutineName.ToUpper) Then
                MessageBox.Show(sRoutineName & " is a reserved word within the config file.  Please enter a different name.")
                Return False
            End If

            'Return true only if the supplied name is not already present
            Dim sFullFileName As String = msConfigPath & "ManageRoutines.config"

            sProcessStep = "Loading XML from " & sFullFileName
            Dim oXMLDoc As New XmlDocument
            ' Clearing the resolver stops Load from fetching external resources such as DTDs
            ' referenced by the file.
            oXMLDoc.XmlResolver = Nothing
            ' This is a read-only check, so whitespace nodes are dropped; only element children
            ' are compared below.
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFullFileName)

            sProcessStep = "Finding Routines node in XML doc"
            Dim oRoutinesNL As XmlNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oRoutinesNL.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sProcessStep = "Reading routine attributes"
            Dim oRoutinesRoot As XmlNode = oRoutinesNL.Item(0)
            Dim oRoutineNL As XmlNodeList = oRoutinesRoot.ChildNodes
            Dim iNumNodes As Integer = oRoutineNL.Count
            ' Compares every element child of the first Routines node without regard to case, so
            ' "myroutine" collides with an existing "MyRoutine". Comments and text nodes are
            ' ignored, and the loop does not stop early.
            For i As Integer = 0 To iNumNodes - 1
                Dim oTempNode As XmlNode = oRoutineNL.Item(i)
                If oTempNode.NodeType = XmlNodeType.Element Then
                    If sRoutineName.ToUpper = oTempNode.Name.ToUpper Then
                        bExistingRoutineMatch = True
                    End If
                End If
            Next

            ' After the duplicate message, control drops to the closing Return False.
            If bExistingRoutineMatch Then
                MessageBox.Show("The entered routine name is already in use.  Please enter a different name.")
            Else
                Return True
            End If

        Catch ex As Exception
            MessageBox.Show("Error reading existing routines data: " & sProcessStep & "; " & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The blank-argument checks sit outside the Try, so they reach the caller as exceptions rather
    ''' than message boxes; Nothing is first turned into an empty string. Returns False when
    ''' validation fails or anything before the save throws, and True once the file has been
    ''' written.
    ''' </summary>
    Private Function MRSaveNewRoutineRegistration(ByVal sFileName As String, ByVal sClassName As String, ByVal sInterfaceName As String, ByVal sRoutineName As String) As Boolean
        Dim sProcessStep As String = String.Empty

        If sFileName Is Nothing Then sFileName = String.Empty
        If sFileName.Length = 0 Then
            Throw New Exception("File name cannot be blank.")
        End If

        If sClassName Is Nothing Then sClassName = String.Empty
        If sClassName.Length = 0 Then
            Throw New Exception("Class name cannot be blank.")
        End If

        If sInterfaceName Is Nothing Then sInterfaceName = String.Empty
        If sInterfaceName.Length = 0 Then
            Throw New Exception("Interface name cannot be blank.")
        End If

        If sRoutineName Is Nothing Then sRoutineName = String.Empty
        If sRoutineName.Length = 0 Then
            Throw New Exception("Routine name cannot be blank.")
        End If

        ' Validation loads the config file on its own, separately from the load below that this
        ' method edits and saves.
        If Not MRValidateNewRoutineRecordForSave(sRoutineName) Then Return False

        Try
            Dim sFullFileName As String = msConfigPath & "ManageRoutines.config"

            sProcessStep = "Loading XML from " & sFullFileName
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.XmlResolver = Nothing
            ' Whitespace is kept this time so the existing layout of the file survives the Save.
            oXMLDoc.PreserveWhitespace = True
            oXMLDoc.Load(sFullFileName)

            sProcessStep = "Finding Routines node in XML doc"
            Dim oRoutinesNL As XmlNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oRoutinesNL.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sProcessStep = "Reading instance/app combinations"
            Dim oAppsNode As XmlNode = oRoutinesNL.Item(0)

            sProcessStep = "Creating new XML node to be inserted into document"
            Dim sbXML As New StringBuilder
            ' For routine "ABC", file "X.dll", class "N.C" and interface "IR", this builds an ABC
            ' element holding File, Class and Interface children with those texts.
            sbXML.AppendLine("<" & sRoutineName & ">")
            sbXML.AppendLine("<File>" & sFileName & "</File>")
            sbXML.AppendLine("<Class>" & sClassName & "</Class>")
            sbXML.AppendLine("<Interface>" & sInterfaceName & "</Interface>")
            sbXML.AppendLine("</" & sRoutineName & ">")

            sProcessStep = "Parsing XML for new XML node"
            Dim oTempDoc As New XmlDocument
            oTempDoc.XmlResolver = Nothing
            ' The fragment is parsed in its own document. LoadXml throws if it is not well formed,
            ' and that lands in the Catch with this step named.
            oTempDoc.LoadXml(sbXML.ToString)

            sProcessStep = "Adding new XML node to document"
            ' ImportNode copies the element into oXMLDoc, because a node owned by another document
            ' cannot be appended directly. It becomes the last child of the first Routines
            ' element.
            oAppsNode.AppendChild(oXMLDoc.ImportNode(oTempDoc.DocumentElement, True))

            sProcessStep = "Saving changes to the XML document"
            oXMLDoc.Save(sFullFileName)

            'Update grid, and display new record.
            MRSaveNewRoutineRegistration = True
            ' The return value is already True at this point. A failure while refreshing the grid
            ' still reports the save as done, since the Catch does not reset it.
            sProcessStep = "Refreshing grid with new record"
            MRPopulateGrid(True, miMRTabSortColumn, True)
            Dim bFound As Boolean
            Dim iTempIndex As Integer
            For iTempIndex = 0 To lvMRExistingRoutines.Items.Count - 1
                ' The new row is found by the trimmed text of txtMRNewRoutineName rather than by
                ' sRoutineName, using an exact, case-sensitive comparison on the first column.
                If lvMRExistingRoutines.Items(iTempIndex).SubItems(0).Text = txtMRNewRoutineName.Text.Trim Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                lvMRExistingRoutines.Select()
                ' The list gets focus and scrolls to the row before selecting it, so the new
                ' registration is visible.
                lvMRExistingRoutines.EnsureVisible(iTempIndex)
                lvMRExistingRoutines.Items(iTempIndex).Selected = True
            End If
            ' The name box is cleared only on this success path, ready for the next entry.
            txtMRNewRoutineName.Text = String.Empty

        Catch ex As Exception
            MessageBox.Show("Error saving changes; " & sProcessStep & "; " & ex.Message)
        End Try
    End Function

#End Region

#Region "Events Tab Methods"

    ''' <summary>
    ''' mbEventsNoOpChangeInProg makes this handler ignore the event raised when it resets
    ''' SelectedIndex itself. mbEventsInstanceIndex holds the previous instance, which is used both
    ''' to revert and to name what gets saved.
    ''' </summary>
    Private Sub cbEventsInstance_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbEventsInstance.SelectedIndexChanged

        If cbEventsInstance.SelectedIndex > -1 And Not mbEventsNoOpChangeInProg Then
            Dim sProcessStep As String = String.Empty
            Dim bContinueChange As Boolean

            If Not mbEventsTabChanged Then
                'If change has not occured, let them change it at any time
                bContinueChange = True
            Else
                'Change occured; if app list is populated then prompt to save
                Dim iResult As DialogResult

                If cbEventsApp.SelectedIndex > -1 Then
                    iResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If iResult = Windows.Forms.DialogResult.Cancel Then
                        ' The flag is raised around the reset so that the event fired by setting
                        ' SelectedIndex does nothing, then lowered again.
                        mbEventsNoOpChangeInProg = True
                        cbEventsInstance.SelectedIndex = mbEventsInstanceIndex
                        bContinueChange = False
                        mbEventsNoOpChangeInProg = False

                    ElseIf iResult = Windows.Forms.DialogResult.No Then
                        ' Edits are discarded. mbEventsNoPromptSave stops the app handler, which
                        ' fires when the app list is refilled below, from asking a second time.
                        mbEventsNoPromptSave = True
                        mbEventsNoSetDataChangedFlag = True
                        mbEventsTabChanged = False
                        bContinueChange = True

                    ElseIf iResult = Windows.Forms.DialogResult.Yes Then
                        Dim sInstShortName As String = String.Empty

                        If mbEventsInstanceIndex > -1 Then
                            ' The combo already shows the new instance, so the instance to save
                            ' comes from the stored previous index. cbEventsApp.Text still names
                            ' the old app, because the list has not been refilled yet.
                            sInstShortName = cbEventsInstance.Items(mbEventsInstanceIndex).ToString
                        Else
                            ' This throw is outside the Try further down, so it leaves the event
                            ' handler unhandled here.
                            Throw New Exception("Cannot identify instance to save")
                        End If

                        ' If the save fails, the instance selection snaps back and the app list is
                        ' left as it was.
                        If Not EventsTabSaveChanges(sInstShortName, cbEventsApp.Text) Then
                            mbEventsNoOpChangeInProg = True
                            cbEventsInstance.SelectedIndex = mbEventsInstanceIndex
                            bContinueChange = False
                            mbEventsNoOpChangeInProg = False
                        Else
                            ' The save worked, so the refill below should not prompt again through
                            ' the app handler.
                            mbEventsNoPromptSave = True
                            mbEventsNoSetDataChangedFlag = True
                            bContinueChange = True
                        End If
                    End If
                Else
                    'No app populated means we changed the instance previously; in that case, go ahead
                    'with the instance change.
                    bContinueChange = True
                End If
            End If

            If bContinueChange Then
                ' The new selection becomes the baseline for the next revert or save.
                mbEventsInstanceIndex = cbEventsInstance.SelectedIndex
                cbEventsApp.Items.Clear()
                Try
                    Dim sTempErr As String = String.Empty
                    Dim alApps As New ArrayList
                    sProcessStep = "Getting list of applications for instance " & cbEventsInstance.Text
                    ' GetAppNamesFromConfig reports errors through sTempErr, which is rethrown so
                    ' the message names this step.
                    alApps = Utils.GetAppNamesFromConfig("SystemSettings.config", cbEventsInstance.Text, sTempErr)
                    If sTempErr.Length > 0 Then
                        Throw New Exception(sTempErr)
                    End If
                    If alApps.Count > 0 Then
                        alApps.Sort(New SimpleStringComparer(False))
                        For Each sApp As String In alApps
                            cbEventsApp.Items.Add(sApp)
                        Next
                        ' Setting index 0 raises cbEventsApp_SelectedIndexChanged, which may load
                        ' settings itself; the load below then runs as well.
                        cbEventsApp.SelectedIndex = 0
                    Else
                        ' With no apps for the instance, the app text and the event fields are
                        ' blanked before the load below.
                        cbEventsApp.Text = String.Empty
                        EventsTabEmptyFieldVals()
                    End If

                    EventsTabLoadAppSettingsFromXML(cbEventsInstance.Text, cbEventsApp.Text)
                    ' The suppression flags are cleared only after loading, so later edits prompt
                    ' as normal again.
                    mbEventsNoPromptSave = False
                    mbEventsNoSetDataChangedFlag = False

                Catch ex As Exception
                    MessageBox.Show("Error selecting applications from SystemSettings.config; " & sProcessStep & "; " & ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the instance handler for app changes. When mbEventsTabChanged is still set and
    ''' mbEventsNoPromptSave is True, no branch sets bContinueChange. This handler then neither
    ''' loads nor updates mbEventsAppIndex, and leaves that to the instance handler that raised the
    ''' change.
    ''' </summary>
    Private Sub cbEventsApp_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbEventsApp.SelectedIndexChanged
        If cbEventsApp.SelectedIndex > -1 Then
            If Not mbEventsNoOpChangeInProg Then
                Dim iResult As DialogResult
                Dim sProcessStep As String = String.Empty
                Dim bContinueChange As Boolean

                If Not mbEventsTabChanged Then
                    'If change has not occured, let them change it at any time
                    bContinueChange = True
                Else
                    'Change occured
                    If Not mbEventsNoPromptSave Then
                        iResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If iResult = Windows.Forms.DialogResult.Cancel Then
                            mbEventsNoOpChangeInProg = True
                            ' The reset fires this event again, and the raised flag makes that
                            ' inner call do nothing.
                            cbEventsApp.SelectedIndex = mbEventsAppIndex
                            bContinueChange = False
                            mbEventsNoOpChangeInProg = False

                        ElseIf iResult = Windows.Forms.DialogResult.No Then
                            mbEventsNoSetDataChangedFlag = True
                            mbEventsTabChanged = False
                            bContinueChange = True

                        ElseIf iResult = Windows.Forms.DialogResult.Yes Then
                            Dim sAppName As String = String.Empty

                            If mbEventsAppIndex > -1 Then
                                ' The combo already shows the new app, so the save targets the app
                                ' at the stored previous index.
                                sAppName = cbEventsApp.Items(mbEventsAppIndex).ToString
                            Else
                                ' There is no Try in this handler, so this exception escapes it.
                                Throw New Exception("Cannot identify app to save")
                            End If

                            If Not EventsTabSaveChanges(cbEventsInstance.Text, sAppName) Then
                                mbEventsNoOpChangeInProg = True
                                cbEventsApp.SelectedIndex = mbEventsAppIndex
                                bContinueChange = False
                                mbEventsNoOpChangeInProg = False
                            Else
                                mbEventsNoSetDataChangedFlag = True
                                bContinueChange = True
                            End If
                        End If
                    End If
                End If

                ' mbEventsAppIndex moves to the new app only when the change is accepted, so
                ' Cancel and a failed save revert to the last accepted app.
                If bContinueChange Then
                    'Populate settings from xml
                    mbEventsAppIndex = cbEventsApp.SelectedIndex
                    EventsTabLoadAppSettingsFromXML(cbEventsInstance.Text, cbEventsApp.Text)
                    mbEventsNoPromptSave = False
                    mbEventsNoSetDataChangedFlag = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverting reloads the current instance and app from the XML, which drops unsaved edits; it
    ''' needs an app to be selected.
    ''' </summary>
    Private Sub btnEventsRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEventsRevert.Click
        If cbEventsApp.SelectedIndex > -1 Then
            Dim oResult As DialogResult
            oResult = MessageBox.Show("Revert to last saved state?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oResult = Windows.Forms.DialogResult.OK Then
                EventsTabLoadAppSettingsFromXML(cbEventsInstance.Text, cbEventsApp.Text)
            End If
        Else
            MessageBox.Show("Please select an application")
        End If
    End Sub

    ''' <summary>
    ''' "Save Complete" appears only when EventsTabSaveChanges returns True; this handler adds no
    ''' message on False.
    ''' </summary>
    Private Sub btnEventsSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEventsSave.Click
        If cbEventsApp.SelectedIndex > -1 Then
            Dim oResult As DialogResult
            oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oResult = Windows.Forms.DialogResult.OK Then
                If EventsTabSaveChanges(cbEventsInstance.Text, cbEventsApp.Text) Then
                    MessageBox.Show("Save Complete")
                End If
            End If
        Else
            MessageBox.Show("Please select an application")
        End If
    End Sub

    ''' <summary>
    ''' Clears both the list items and the typed text of the six event combos. It is used when the
    ''' chosen instance has no apps.
    ''' </summary>
    Private Sub EventsTabEmptyFieldVals()
        cbEventsOnServerStart.Items.Clear()
        cbEventsOnServerStart.Text = String.Empty
        cbEventsOnServerEnd.Items.Clear()
        cbEventsOnServerEnd.Text = String.Empty
        cbEventsOnSessionStart.Items.Clear()
        cbEventsOnSessionStart.Text = String.Empty
        cbEventsOnSessionEnd.Items.Clear()
        cbEventsOnSessionEnd.Text = String.Empty
        cbEventsBeforeInvoke.Items.Clear()
        cbEventsBeforeInvoke.Text = String.Empty
        cbEventsAfterInvoke.Items.Clear()
        cbEventsAfterInvoke.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Collects the element names of routines whose Interface child matches sInterface, trimmed and
    ''' ignoring case. Routines without an Interface child are skipped. On error a message is shown
    ''' and the partial list is returned.
    ''' </summary>
    Private Function GetRoutinesHavingInterface(ByVal sInterface As String) As ArrayList
        Dim oFinalAL As New ArrayList
        Dim sProcessStep As String = String.Empty

        Try
            'Return an arraylist of the entires within ManageRoutines.config that implement the supplied interface
            Dim sFullFileName As String = msConfigPath & "ManageRoutines.config"
            sProcessStep = "Loading XML from " & sFullFileName
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.PreserveWhitespace = False
            oXMLDoc.Load(sFullFileName)

            sProcessStep = "Finding Routines node in XML doc"
            Dim oRoutinesNL As XmlNodeList = oXMLDoc.GetElementsByTagName("Routines")
            If oRoutinesNL.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If

            sProcessStep = "Finding routines implementing " & sInterface & " interface"
            Dim oRoutineRoot As XmlNode = oRoutinesNL.Item(0)
            Dim oRoutineNL As XmlNodeList = oRoutineRoot.ChildNodes
            Dim iNumNodes As Integer = oRoutineNL.Count
            For i As Integer = 0 To iNumNodes - 1
                Dim oTempNode As XmlNode = oRoutineNL.Item(i)
                If oTempNode.NodeType = XmlNodeType.Element Then
                    ' The relative XPath "Interface" looks only at direct children of the routine
                    ' element. A routine holding " IR " matches a request for "ir", because both
                    ' become "IR".
                    Dim oInterfaceNode As XmlNode = oTempNode.SelectSingleNode("Interface")
                    If Not oInterfaceNode Is Nothing Then
                        If oInterfaceNode.InnerText.Trim.ToUpper = sInterface.ToUpper Then
                            oFinalAL.Add(oTempNode.Name)
                        End If
                    End If
                End If
            Next

            ' Sorting is skipped when there are fewer than two names, since their order cannot
            ' change.
            If oFinalAL.Count > 1 Then
                oFinalAL.Sort(New SimpleStringComparer(False))
            End If

        Catch ex As Exception
            MessageBox.Show("Error getting routines implementing " & sInterface & " interface: " & sProcessStep & "; " & ex.Message)
        End Try

        Return oFinalAL
    End Function

#End Region

End Class
