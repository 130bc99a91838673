Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Variables"

    ''' <summary>
    ''' The add dialog writes its result here. InstanceName is filled in before the dialog opens.
    ''' </summary>
    Friend Property SysSetAddAppReturn() As Utils.SysSetAddAppReturnStruct
        Get
            Return moSysSetAddAppReturnStruct
        End Get
        Set(ByVal Value As Utils.SysSetAddAppReturnStruct)
            moSysSetAddAppReturnStruct = Value
        End Set
    End Property
#End Region

#Region "User Rights"
    '********************************************************************************************
    'Procedure:		CheckCurrentUserRights
    'Description:	Determines whether the logged in user is a member of the local
    '                 administrators group or of the local CT admins group
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByRef sErrors as String - receives error info if a check fails
    'Returns:		True if the user has the rights
    'Assumes:		[none]
    '********************************************************************************************
    Private Function CheckCurrentUserRights(ByRef sErrors As String) As Boolean
        Dim sMsg As String = String.Empty
        Dim bHasRights As Boolean

        Try
            Dim bGotGroupName As Boolean
            Dim oPrincipal As System.Security.Principal.WindowsPrincipal
            Dim sMachineName As String
            Dim sAdminsGroup As String
            Dim sCTAdminsGroup As String
            Dim sInnerError As String = String.Empty

            sMachineName = String.Empty
            sAdminsGroup = String.Empty
            sCTAdminsGroup = String.Empty

            sMsg = "Establishing identity of logged in user"
            oPrincipal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())

            sMsg = "Getting name of local administrators group"
            bGotGroupName = CTCSUtils.AcctHelper.GetAdminsGrpName(sMachineName, sAdminsGroup, sInnerError)

            If bGotGroupName Then
                sMsg = "Checking if the current user is a member of the local administrators group"
                ' Role names take the form MACHINE\Group, with the machine name as returned by
                ' GetAdminsGrpName. DirectorySeparatorChar is a backslash on Windows.
                If oPrincipal.IsInRole(sMachineName.ToUpper & System.IO.Path.DirectorySeparatorChar & sAdminsGroup) Then
                    bHasRights = True
                End If
            End If

            If Not bHasRights Then
                sMsg = "Getting CT Admins group name from registry"
                ' Reached when the group name could not be read or the user is not in the local
                ' administrators group.
                sCTAdminsGroup = LanviTra.Common.GetCTSIPCAdminsGroup(sInnerError)

                sMsg = "Checking if the current user is a member of the local CTSIPC_Admins group"
                ' Here the machine part comes from Dns.GetHostName rather than from the name
                ' GetAdminsGrpName returned.
                If oPrincipal.IsInRole(System.Net.Dns.GetHostName.ToUpper & System.IO.Path.DirectorySeparatorChar & sCTAdminsGroup) Then
                    bHasRights = True
                End If
            End If
        Catch oEx As Exception
            ' Only an exception writes sErrors, prefixed with the step held in sMsg. The function
            ' still returns bHasRights, which is False unless a check already succeeded.
            sErrors = sMsg & "; " & oEx.Message
        End Try

        Return bHasRights
    End Function
#End Region

#Region "GUI Event Handlers for 'System Settings' Tab"
    '********************************************************************************************
    'Procedure:		cbSysSetInstance_SelectedIndexChanged
    'Description:	Populates cbSysSetApp combobox with the set of applications in the selected
    '                 Instance and loads the entries for the top app
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sender as Object
    '                 ByVal e as System.EventArgs
    'Returns:		[none]
    'Assumes:		(1) When called by the GUI, the instance change meets all conditions in 
    '                 determination of readiness made by the If statement
    '********************************************************************************************
    Private Sub cbSysSetInstance_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSysSetInstance.SelectedIndexChanged

        Dim bOKToProceed As Boolean
        Dim sMsg As String
        Dim oResult As DialogResult
        Dim sOldInstName As String
        Dim oAppNames As ArrayList
        Dim sError As String
        Dim sAppName As String

        ' An unchanged index is ignored, which also covers the Cancel and failed-save reverts
        ' below.
        If (cbSysSetInstance.SelectedIndex > -1) And Not mbSysSetNoOpChangeInProg And _
            Not (cbSysSetInstance.SelectedIndex = mbSysSetInstanceIndex) Then
            sMsg = String.Empty

            'If no values changed in the fields grouped together on the tab,
            ' don't ask to save
            If Not mbSysSetTabChanged Then
                bOKToProceed = True

                'If changed values are present and
                ' ==>  the app selected is valid, prompt user to save
                ' ==>  the app selected is not valid, don't ask to save
            ElseIf cbSysSetApp.SelectedIndex > -1 Then
                oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, _
                    MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                'If user clicked Cancel, revert back to old selection
                If oResult = Windows.Forms.DialogResult.Cancel Then
                    mbSysSetNoOpChangeInProg = True
                    ' Restoring the index raises this handler again. The flag makes that nested
                    ' call skip, and the unchanged-index check above would skip it too.
                    cbSysSetInstance.SelectedIndex = mbSysSetInstanceIndex
                    bOKToProceed = False
                    mbSysSetNoOpChangeInProg = False

                    'If user clicked No, throw away the changes
                ElseIf oResult = Windows.Forms.DialogResult.No Then
                    ' The edits are not saved; the load later in this handler overwrites them. The
                    ' cleared flag stops the app handler from asking again.
                    mbSysSetNoPromptSave = True
                    mbSysSetNoSetDataChangedFlag = True
                    mbSysSetTabChanged = False
                    bOKToProceed = True

                    'If user clicked Yes, save the changes
                ElseIf oResult = Windows.Forms.DialogResult.Yes Then
                    sOldInstName = String.Empty

                    If mbSysSetInstanceIndex > -1 Then
                        sOldInstName = cbSysSetInstance.Items(mbSysSetInstanceIndex).ToString
                    Else
                        ' This is not inside the Try below, so the exception leaves the handler
                        ' rather than appearing in its error message box.
                        Throw New Exception("Cannot identify instance to save")
                    End If

                    ' The instance combo already shows the newly chosen instance, so the save uses
                    ' the previous instance name. cbSysSetApp has not been repopulated yet, so its
                    ' Text still names the app being edited.
                    If Not SysSetSaveChanges(sOldInstName, cbSysSetApp.Text) Then
                        mbSysSetNoOpChangeInProg = True
                        cbSysSetInstance.SelectedIndex = mbSysSetInstanceIndex
                        bOKToProceed = False
                        mbSysSetNoOpChangeInProg = False
                    Else
                        'Prevents the save prompt from firing again for the app
                        mbSysSetNoPromptSave = True
                        mbSysSetNoSetDataChangedFlag = True
                        bOKToProceed = True
                    End If 'Save was successful
                End If 'Copy cases

            Else
                'If no changes were made, just let the user do what they'd like
                bOKToProceed = True
            End If 'Pre-instance change save

            If bOKToProceed Then
                mbSysSetInstanceIndex = cbSysSetInstance.SelectedIndex
                cbSysSetApp.Items.Clear()

                'Pull together the list of applications for the instance and first 
                ' app's details
                Try
                    sError = String.Empty
                    oAppNames = New ArrayList()
                    sMsg = "Getting list of applications for instance " & _
                        cbSysSetInstance.Text
                    oAppNames = Utils.GetAppNamesFromConfig("SystemSettings.config", _
                        cbSysSetInstance.Text, sError)

                    ' The helper reports failure through sError, which is thrown so the catch
                    ' shows it along with the step in sMsg.
                    If sError.Length > 0 Then Throw New Exception(sError)

                    ' Uses the same comparer as moSysSetAddApp_FormClosed, so both places order
                    ' apps alike.
                    If oAppNames.Count > 0 Then
                        'Sort the application names and add them to the control
                        oAppNames.Sort(New SimpleStringComparer(False))

                        For Each sAppName In oAppNames
                            cbSysSetApp.Items.Add(sAppName)
                        Next
                        ' Setting the index raises cbSysSetApp_SelectedIndexChanged.
                        ' mbSysSetNoPromptSave, or an already cleared mbSysSetTabChanged, keeps
                        ' that handler from asking to save a second time.
                        cbSysSetApp.SelectedIndex = 0
                    Else
                        ' An instance with no apps leaves the combo empty and the fields zeroed.
                        cbSysSetApp.Text = String.Empty
                        SysSetEmptyFieldVals()
                    End If

                    'Display the instance settings
                    SysSetLoadAppSettingsFromXML(cbSysSetInstance.Text, cbSysSetApp.Text)

                    ' The load above runs whether or not the app handler loaded anything. With no
                    ' apps, the empty name matches no element, so the zeroed fields stay and the
                    ' changed flag is cleared. The flags are reset only after that load so the
                    ' next user-driven app change prompts normally.
                    mbSysSetNoPromptSave = False
                    mbSysSetNoSetDataChangedFlag = False
                Catch oEx As Exception
                    MessageBox.Show("Error selecting applications from SystemSettings.config" & _
                        "; " & sMsg & "; " & oEx.Message)
                End Try
            End If 'Instance change is OK to process
        End If 'Exception conditions for instance change
    End Sub


    '********************************************************************************************
    'Procedure:		cbSysSetApp_SelectedIndexChanged
    'Description:	Loads the available settings for the selected application
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sender as Object
    '                 ByVal e as System.EventArgs
    'Returns:		[none]
    'Assumes:		(1) When called by the GUI, the app is OK to process since it only gets called 
    '                 in response to a selection action
    '********************************************************************************************
    Private Sub cbSysSetApp_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSysSetApp.SelectedIndexChanged
        Dim bOKToProceed As Boolean

        'If there are no valid changes to make, disable the fields
        If cbSysSetApp.SelectedIndex = -1 Then
            ' -1 occurs after the list is cleared or the selected app is deleted.
            nmSysSetSessTimeout.Enabled = False
            nmSysSetRemoteProcCount.Enabled = False
            cbSysSetCliLogLev.Enabled = False
            cbSysSetServLogLev.Enabled = False
        Else
            nmSysSetSessTimeout.Enabled = True
            nmSysSetRemoteProcCount.Enabled = True
            cbSysSetCliLogLev.Enabled = True
            cbSysSetServLogLev.Enabled = True

            If cbSysSetApp.SelectedIndex > -1 And Not mbSysSetNoOpChangeInProg Then
                Dim sMsg As String = String.Empty
                Dim oResult As DialogResult

                'If all fields on this tab are the same as default, don't bother saving
                ' even if an entry is in progress
                If Not mbSysSetTabChanged Then
                    bOKToProceed = True
                Else
                    'Of course, if nonstandard values are present and either
                    ' ==>  the app selected is valid and the user wasn't asked to save
                    '      already, prompt the user to save the changes
                    ' ==>  the app selected is not valid, don't ask
                    '
                    'This pattern is used to handle a case where the user was asked to 
                    ' save changes to the instance, did so, then had cbSysSetInstance_SelectedIndexChanged 
                    ' set mbSysSetNoPromptSave to prevent this duplicate save prompt
                    If Not mbSysSetNoPromptSave Then
                        oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, _
                            MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                        'If user clicked Cancel, revert back to old selection
                        If oResult = Windows.Forms.DialogResult.Cancel Then
                            mbSysSetNoOpChangeInProg = True
                            ' Restoring the index raises this handler again. With
                            ' mbSysSetNoOpChangeInProg set, the nested call neither prompts nor
                            ' reloads.
                            cbSysSetApp.SelectedIndex = mbSysSetAppIndex
                            bOKToProceed = False
                            mbSysSetNoOpChangeInProg = False

                            'If user clicked No, throw away the changes
                        ElseIf oResult = Windows.Forms.DialogResult.No Then
                            mbSysSetNoSetDataChangedFlag = True
                            mbSysSetTabChanged = False
                            bOKToProceed = True

                        ElseIf oResult = Windows.Forms.DialogResult.Yes Then
                            ' cbSysSetApp already shows the newly chosen app while the fields
                            ' still hold the previous app's values, so those values are saved
                            ' under the previous app's name.
                            Dim sOldAppName As String = String.Empty

                            If mbSysSetAppIndex > -1 Then
                                sOldAppName = cbSysSetApp.Items(mbSysSetAppIndex).ToString
                            Else
                                Throw New Exception("Cannot identify app to save")
                            End If

                            'Save the changes for the app
                            If Not SysSetSaveChanges(cbSysSetInstance.Text, sOldAppName) Then
                                mbSysSetNoOpChangeInProg = True
                                cbSysSetApp.SelectedIndex = mbSysSetAppIndex
                                bOKToProceed = False
                                mbSysSetNoOpChangeInProg = False
                            Else
                                'Prevents the changed flag from being set again
                                mbSysSetNoSetDataChangedFlag = True
                                bOKToProceed = True
                            End If
                        End If 'Save case
                    End If 'Not mbSysSetNoPromptSave
                End If 'Pre-app change save
            End If 'Exception conditions for app change

            ' bOKToProceed stays False when the change is programmatic (mbSysSetNoOpChangeInProg).
            ' It also stays False when changes are pending but mbSysSetNoPromptSave suppressed the
            ' prompt. mbSysSetAppIndex and the fields are then left as they are.
            If bOKToProceed Then
                mbSysSetAppIndex = cbSysSetApp.SelectedIndex
                'Display the app details without doing any more querying
                SysSetLoadAppSettingsFromXML(cbSysSetInstance.Text, cbSysSetApp.Text)

                mbSysSetNoPromptSave = False
                mbSysSetNoSetDataChangedFlag = False
            End If
        End If
    End Sub


    '********************************************************************************************
    'Procedure:		btnSysSetRevert_Click
    'Description:	Reverts back to the settings last saved to memory
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sender as Object
    '                 ByVal e as System.EventArgs
    'Returns:		[none]
    'Assumes:		(1) Double-checks with user before making the change
    '********************************************************************************************
    Private Sub btnSysSetRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSysSetRevert.Click
        ' Reloading both restores the stored values and clears mbSysSetTabChanged.
        If cbSysSetApp.SelectedIndex > -1 Then
            Dim oResult As DialogResult = MessageBox.Show("Revert to last saved state?", "", _
                MessageBoxButtons.OKCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)

            'If they clicked OK, reload the saved values
            If oResult = Windows.Forms.DialogResult.OK Then
                SysSetLoadAppSettingsFromXML(cbSysSetInstance.Text, cbSysSetApp.Text)
            End If
        Else
            MessageBox.Show("Please select an application")
        End If
    End Sub


    '********************************************************************************************
    'Procedure:		btnSysSetSave_Click
    'Description:	Stores current settings to XML file
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sender as Object
    '                 ByVal e as System.EventArgs
    'Returns:		[none]
    'Assumes:		(1) Double-checks with user before making the change
    '********************************************************************************************
    Private Sub btnSysSetSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSysSetSave.Click
        If cbSysSetApp.SelectedIndex > -1 Then
            Dim oResult As DialogResult = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.OKCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)

            'If they clicked OK, save the values
            If oResult = Windows.Forms.DialogResult.OK Then
                ' SysSetSaveChanges reports its own failures, so only success is announced here.
                If SysSetSaveChanges(cbSysSetInstance.Text, cbSysSetApp.Text) Then
                    MessageBox.Show("Save Complete")
                End If
            End If
        Else
            MessageBox.Show("Please select an application")
        End If
    End Sub


    '********************************************************************************************
    'Procedure:		SysSet<Control>_Change Handlers
    'Description:	Sets the mbSysSetTabChanged flag indicating a change has been made
    '                 somewhere on the tab.  
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sender as System.Object
    '                 ByVal e as System.EventArgs
    'Returns:		[none]
    'Assumes:		[none]
    '********************************************************************************************

    Private Sub nmSysSetSessTimeout_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetSessTimeout.ValueChanged
        ' Programmatic loads also raise this handler; SysSetLoadAppSettingsFromXML clears the flag
        ' afterwards. Nothing is flagged while no app is selected.
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetRemoteProcCount_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetRemoteProcCount.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub cbSysSetCliLogLev_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSysSetCliLogLev.SelectedIndexChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub cbSysSetServLogLev_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSysSetServLogLev.SelectedIndexChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetServerIdleThresh_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetServerIdleThresh.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetServerCallCountThresh_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetServerCallCountThresh.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetServerRunTimeThresh_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetServerRunTimeThresh.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetServerMaxConcurrSessions_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetServerMaxConcurrSessions.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetSessionIdleThresh_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetSessionIdleThresh.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub nmSysSetServerLogRetention_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nmSysSetServerLogRetention.ValueChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub

    Private Sub chkSysSetServerDesktop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSysSetServerDesktop.CheckedChanged
        If Not mbSysSetNoOpChangeInProg And cbSysSetApp.SelectedIndex > -1 Then mbSysSetTabChanged = True
    End Sub


    '********************************************************************************************
    'Procedure:    btnSysSetAddApp_Click
    'Description:  Manages the process of adding a new application by first saving the 
    '                settings for the "last selected" app (if the user wants to...) and then
    '                launching the add application dialog box.
    '--------------------------------------------------------------------------------------------
    'Inputs:  	    sender - Button widget that initiated the event
    '               e - Click event parameters
    'Returns:  	    Nothing
    '--------------------------------------------------------------------------------------------
    'Assumes:	    (n/a)
    '********************************************************************************************
    Private Sub btnSysSetAddApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSysSetAddApp.Click
        Dim bOKToLaunch As Boolean

        'Skip to launch if user hasn't changed anything, or there's no last selected app
        ' (not sure how we'd get here, but better to be safe than sorry)
        If Not mbSysSetTabChanged Or cbSysSetApp.SelectedIndex = -1 Then
            bOKToLaunch = True

            'Save values for last app, if user wants to (handle losing data if they 
            ' decide they don't).  If
            ' SysSetSaveChanges fails, it will show its own error message and prompt to 
            ' confirm.  In theory, User confirmation could result in saving 
            ' partial changes for the app (CTG times out, network goes down, etc.).
            ' While that ought to be "undone", the rollback isn't perfect.
        ElseIf mbSysSetTabChanged And cbSysSetApp.SelectedIndex > -1 Then
            Dim oResult As DialogResult = MessageBox.Show("Save Changes?", "", _
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, _
                MessageBoxDefaultButton.Button1)

            ' No reloads the stored values, discarding the edits and clearing mbSysSetTabChanged
            ' before the dialog opens. Cancel leaves bOKToLaunch False, so nothing is launched and
            ' the edits remain.
            If oResult = Windows.Forms.DialogResult.No Then
                SysSetLoadAppSettingsFromXML(cbSysSetInstance.Text, cbSysSetApp.Text)
                bOKToLaunch = True
            ElseIf oResult = Windows.Forms.DialogResult.Yes Then
                'Don't bother caring what the user said if we had to quit the setsavechanges
                ' method because it failed
                If SysSetSaveChanges(cbSysSetInstance.Text, cbSysSetApp.Text) Then
                    bOKToLaunch = True
                End If
            End If
        End If

        If bOKToLaunch Then
            ' Cleared before each launch so that a previous add's AppName and SaveProcessed are
            ' not read as this dialog's result in moSysSetAddApp_FormClosed.
            moSysSetAddAppReturnStruct = Nothing
            moSysSetAddAppReturnStruct.InstanceName = cbSysSetInstance.Text

            moSysSetAddApp = New SysSetAddApp(Me)
            ' The dialog is modal. The follow-up work runs in moSysSetAddApp_FormClosed, whichever
            ' way the dialog is closed.
            moSysSetAddApp.ShowDialog()
        End If
    End Sub


    '********************************************************************************************
    'Procedure:    btnSysSetDeleteApp_Click
    'Description:  Manages the process of deleting an existing app
    '--------------------------------------------------------------------------------------------
    'Inputs:  	    sender - Button widget that initiated the event
    '               e - Click event parameters
    'Returns:  	    Nothing
    '--------------------------------------------------------------------------------------------
    'Assumes:	    (1) Because of the complexity around saving changes to the CTG settings
    '                 in XML, any situation in which the app listing in the app combo
    '                 might change must result in a full repopulation of the combobox.
    '********************************************************************************************
    Private Sub btnSysSetDeleteApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSysSetDeleteApp.Click
        Dim oResult As DialogResult
        Dim bWasError As Boolean

        If cbSysSetApp.SelectedIndex = -1 Then
            MessageBox.Show("Please select an application to delete")
        Else
            oResult = MessageBox.Show("Are you sure you want to delete this application?", "", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oResult = Windows.Forms.DialogResult.Yes Then
                Dim sError As String = String.Empty
                Dim oFilesToProcess As New ArrayList()
                Dim sEachFile As String

                oFilesToProcess.Add("ManageEvents.config")
                oFilesToProcess.Add("LogicSettings.config")
                oFilesToProcess.Add("ServerSettings.config")
                oFilesToProcess.Add("SystemSettings.config")

                ' Files are processed in the order added, with SystemSettings.config, the source
                ' of this tab's app list, last. The loop stops at the first failure, and nodes
                ' already removed from earlier files are not restored.
                For Each sEachFile In oFilesToProcess
                    If Not Utils.RemoveAppNameNode(sEachFile, cbSysSetInstance.Text, _
                            cbSysSetApp.Text, sError) Then
                        MessageBox.Show("Error completing delete operation in " & sEachFile & _
                            ": " & sError)
                        bWasError = True
                        Exit For
                    End If
                Next

                If Not bWasError Then
                    'Remove the element from the combobox
                    cbSysSetApp.Items.RemoveAt(cbSysSetApp.SelectedIndex)
                    mbSysSetTabChanged = False

                    ' RemoveAt leaves no app selected. Choosing index 0 then loads the first
                    ' remaining app.
                    If cbSysSetApp.Items.Count > 0 Then
                        'Show the next logical entry in the app listing, unless there 
                        ' are no more apps listed.  This change automatically fires
                        ' SelectedIndexChanged event for cbSysSetApp
                        cbSysSetApp.SelectedIndex = 0
                    Else
                        'Set the combobox to the empty string so that the SelectedIndexChanged
                        ' event handler logic doesn't try save the values for the last
                        ' valid app to the XML file, as the app has been deleted
                        cbSysSetApp.Text = String.Empty

                        'Clear all values in the Sess Settings group
                        SysSetEmptyFieldVals()
                    End If

                    MessageBox.Show("Delete operation complete.  Please toggle the Instance " & _
                        "selection on the other forms in order to see the updated list of " & _
                        "applications.")
                End If 'Did delete without an error into each of the applicable config files
            End If  'User selected <yes>
        End If 'App is selected
    End Sub


    '********************************************************************************************
    'Procedure:        moSysSetAddApp_FormClosed
    'Description:      Finishes up the add operation by setting the preference to the added
    '                   application
    '--------------------------------------------------------------------------------------------
    'Inputs:  	        sender - Form control that initiated the event
    '                   e - Forms event parameters
    'Returns:  	        Nothing
    '--------------------------------------------------------------------------------------------
    'Assumes:		        (1) AddApp form popuates SysSetAddAppReturn structure
    '********************************************************************************************
    Private Sub moSysSetAddApp_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moSysSetAddApp.FormClosed
        Dim sAppName As String = String.Empty
        Dim nIndex As Integer
        Dim nAddedAppIndex As Integer
        Dim oAppList As ArrayList
        Dim sEachElement As String

        'Bomb-proof access to SysSetAddAppReturn - should the dialog get closed in a 
        ' non-standard way (e.g. via the Windows X button or Alt-F4), we still want to 
        ' avoid errors.  The fact that the property doesn't exist probably indicates
        ' that the add operation failed.  However, if that's not the case, something
        ' might have been added via the command prompt, etc.  In any event, it might
        ' then be added later via the GUI
        Try
            sAppName = moSysSetAddAppReturnStruct.AppName
        Catch oEx As Exception
            'Do nothing
        End Try

        ' Both a non-empty name and SaveProcessed are required. Otherwise the combo is left
        ' untouched.
        If sAppName IsNot Nothing AndAlso sAppName.Length > 0 AndAlso _
            moSysSetAddAppReturnStruct.SaveProcessed Then

            'Because the apps are sorted in the combo, just driving to add the new app to 
            ' the end for resorting will still remove the original selection and replace 
            ' it with the spot where the new app ends up being recorded...
            oAppList = New ArrayList()

            For Each sEachElement In cbSysSetApp.Items
                oAppList.Add(sEachElement)
            Next

            'Add, sort then rebuild the combo
            oAppList.Add(sAppName)
            oAppList.Sort(New SimpleStringComparer(False))
            ' Clearing and refilling the combo raises cbSysSetApp_SelectedIndexChanged. This flag
            ' keeps those calls from prompting or loading.
            mbSysSetNoOpChangeInProg = True
            cbSysSetApp.Items.Clear()

            ' Existing A and C plus a new B sort to A, B, C, so index 1 is selected. If the name
            ' was already listed, it appears twice and the later position is selected.
            For Each sEachElement In oAppList
                cbSysSetApp.Items.Add(sEachElement)
                'Set the NEW app as the default for the sys settings tab since 
                ' it makes sense for the user to want to finish editing the config
                If sEachElement = sAppName Then nAddedAppIndex = nIndex
                nIndex += 1
            Next
            mbSysSetNoOpChangeInProg = False

            ' Clear left SelectedIndex at -1, so this always raises
            ' cbSysSetApp_SelectedIndexChanged with mbSysSetNoOpChangeInProg off. That handler
            ' records mbSysSetAppIndex and loads the new app's settings.
            cbSysSetApp.SelectedIndex = nAddedAppIndex

            'Inform the user about the need to refresh if a change was made in 
            ' order to see the new application pop up in other tab comboboxes...
            MessageBox.Show("Add operation complete.  Please toggle the Instance " & _
                "selection on the other forms in order to see the updated list of " & _
                "applications.")
        End If

        ' Each add creates a new dialog, so the closed one is disposed here.
        moSysSetAddApp.Dispose()
    End Sub



    '********************************************************************************************
    'Procedure:		SysSetEmptyFieldVals
    'Description:	Zeroes out all fields in group box
    '--------------------------------------------------------------------------------------------
    'Inputs:		[none]
    'Returns:		[none]
    'Assumes:		[none]	
    '********************************************************************************************
    Private Sub SysSetEmptyFieldVals()
        ' Called only when cbSysSetApp has no selection, so the change handlers raised here do not
        ' mark the tab changed. Each log-level combo must hold at least one item.
        Me.nmSysSetSessTimeout.Value = 0
        Me.nmSysSetRemoteProcCount.Value = 0
        Me.cbSysSetCliLogLev.SelectedIndex = 0
        Me.cbSysSetServLogLev.SelectedIndex = 0

        Me.nmSysSetServerIdleThresh.Value = 0
        Me.nmSysSetServerCallCountThresh.Value = 0
        Me.nmSysSetServerRunTimeThresh.Value = 0
        Me.nmSysSetServerMaxConcurrSessions.Value = 0
        Me.nmSysSetSessionIdleThresh.Value = 0
        Me.nmSysSetServerLogRetention.Value = 0
    End Sub


    '********************************************************************************************
    'Procedure:		SysSetLoadAppSettingsFromXML
    'Description:	Reads the XML to bring the application settings back into the GUI
    '--------------------------------------------------------------------------------------------
    'Inputs:		ByVal sInstanceName as String
    '                 ByVal sAppName as String
    'Returns:		[none]
    'Assumes:		(1) XML doc SysSet is in the proper format
    '********************************************************************************************
    Private Sub SysSetLoadAppSettingsFromXML(ByVal sInstanceName As String, ByVal sAppName As String)
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim oList1 As System.Xml.XmlNodeList
        Dim oList2 As System.Xml.XmlNodeList
        Dim oNode1 As System.Xml.XmlNode
        Dim oNode2 As System.Xml.XmlNode
        Dim i As Integer
        Dim j As Integer
        Dim iNumElements As Integer
        Dim iNumElements2 As Integer
        Dim sMsg As String = String.Empty

        ' Assigning the controls below raises their change handlers, which set mbSysSetTabChanged
        ' while an app is selected. The flag is cleared after this Try, even when the load failed
        ' or found no match.
        Try
            Dim sFn As String
            ' msConfigPath is prefixed directly, so it must end with a directory separator.
            sFn = msConfigPath & "SystemSettings.config"
            sMsg = "Loading XML from " & sFn
            oXmlDoc = New System.Xml.XmlDocument
            ' With no resolver, DTDs or entities referenced from the file are not fetched while
            ' loading.
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.PreserveWhitespace = False
            oXmlDoc.Load(sFn)

            sMsg = "Finding Instances node in XML doc"
            oList1 = oXmlDoc.GetElementsByTagName("Instances")
            ' GetElementsByTagName searches the whole document; only the first Instances element
            ' is read.
            If oList1.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            sMsg = "Reading instance/app combinations"
            oNode1 = oList1(0)
            oList2 = oNode1.ChildNodes
            iNumElements = oList2.Count
            ' i and j start at 0 from their declarations. Names are compared upper-cased, so an
            ' instance "Prod" matches an element named PROD, and only the first matching instance
            ' element is used. If no instance or app matches, the controls keep what they showed
            ' before and no error is shown.
            While i < iNumElements
                oNode1 = oList2(i)
                ' Child nodes can include comments and other non-element nodes, so only elements
                ' are compared.
                If oNode1.NodeType = System.Xml.XmlNodeType.Element AndAlso _
                    oNode1.Name.ToUpper = sInstanceName.ToUpper Then
                    oList2 = oNode1.ChildNodes

                    'We have a match on the instance name, check 
                    ' the app names
                    For i = 0 To oList2.Count - 1
                        oNode2 = oList2(i)

                        If oNode2.NodeType = System.Xml.XmlNodeType.Element AndAlso _
                            oNode2.Name.ToUpper = sAppName.ToUpper Then

                            sMsg = "Defaulting initial control values"
                            ' An element missing from the app node leaves these defaults in place.
                            nmSysSetSessTimeout.Value = 0
                            nmSysSetRemoteProcCount.Value = 0
                            cbSysSetCliLogLev.SelectedIndex = 0
                            cbSysSetServLogLev.SelectedIndex = 0

                            nmSysSetServerIdleThresh.Value = 0
                            nmSysSetServerCallCountThresh.Value = 0
                            nmSysSetServerRunTimeThresh.Value = 0
                            nmSysSetServerMaxConcurrSessions.Value = 0
                            nmSysSetSessionIdleThresh.Value = 0
                            nmSysSetServerLogRetention.Value = 0
                            chkSysSetServerDesktop.Checked = False

                            'We have a match, load the app settings
                            oList2 = oNode2.ChildNodes
                            iNumElements2 = oList2.Count
                            While j < iNumElements2
                                oNode2 = oList2(j)
                                If oNode2.NodeType = System.Xml.XmlNodeType.Element Then
                                    If (oNode2.Name.ToUpper.Trim = "MaxSecondsWaitInitSession".ToUpper) Then
                                        Try
                                            ' Convert.ToInt32 throws on non-numeric text or a
                                            ' value outside Int32. Setting Value throws when the
                                            ' number is outside the control's Minimum and Maximum.
                                            ' Both cases fall back to 0, which is taken to be
                                            ' within range.
                                            nmSysSetSessTimeout.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetSessTimeout.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "TargetNumRemoteProcesses".ToUpper) Then
                                        Try
                                            nmSysSetRemoteProcCount.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetRemoteProcCount.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "ClientLogLevel".ToUpper) Then
                                        Dim iTempNum As Int32 = 1

                                        ' Stored levels 1 to 4 map to indexes 0 to 3; for example,
                                        ' a stored 3 selects index 2. Values of 1 or less,
                                        ' including 0 and negatives, select index 0, and 4 or more
                                        ' select index 3. Missing or unparseable text counts as 1
                                        ' and so selects index 0.
                                        Try
                                            iTempNum = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            iTempNum = 1
                                        End Try

                                        '(index from 0 = Off to 3 = Verbose)
                                        If iTempNum <= 1 Then
                                            cbSysSetCliLogLev.SelectedIndex = 0
                                        ElseIf iTempNum >= 4 Then
                                            cbSysSetCliLogLev.SelectedIndex = 3
                                        Else
                                            cbSysSetCliLogLev.SelectedIndex = iTempNum - 1
                                        End If

                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerLogLevel".ToUpper) Then
                                        Dim iTempNum As Int32 = 1

                                        ' Same mapping as the client log level: a stored 2 selects
                                        ' index 1, and a stored 7 selects index 3.
                                        Try
                                            iTempNum = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            iTempNum = 1
                                        End Try

                                        '(index from 0 = Off to 3 = Verbose)
                                        If iTempNum <= 1 Then
                                            cbSysSetServLogLev.SelectedIndex = 0
                                        ElseIf iTempNum >= 4 Then
                                            cbSysSetServLogLev.SelectedIndex = 3
                                        Else
                                            cbSysSetServLogLev.SelectedIndex = iTempNum - 1
                                        End If

                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerIdleThresh".ToUpper) Then
                                        Try
                                            nmSysSetServerIdleThresh.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetServerIdleThresh.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerCallCountThresh".ToUpper) Then
                                        Try
                                            nmSysSetServerCallCountThresh.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetServerCallCountThresh.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerRunTimeThresh".ToUpper) Then
                                        Try
                                            nmSysSetServerRunTimeThresh.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetServerRunTimeThresh.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "MaxSessionsPerServer".ToUpper) Then
                                        Try
                                            nmSysSetServerMaxConcurrSessions.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetServerMaxConcurrSessions.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "SessionIdleThresh".ToUpper) Then
                                        Try
                                            nmSysSetSessionIdleThresh.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetSessionIdleThresh.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerLogRetention".ToUpper) Then
                                        Try
                                            nmSysSetServerLogRetention.Value = Convert.ToInt32(oNode2.InnerText.Trim)
                                        Catch oEx As Exception
                                            nmSysSetServerLogRetention.Value = 0
                                        End Try
                                    ElseIf (oNode2.Name.ToUpper.Trim = "ServerDesktopInteract".ToUpper) Then
                                        If (LanviTra.Common.StringIsBooleanTrue(oNode2.InnerText.Trim)) Then
                                            chkSysSetServerDesktop.Checked = True
                                        Else
                                            chkSysSetServerDesktop.Checked = False
                                        End If


                                    End If

                                End If
                                j += 1
                            End While
                            ' Exit While leaves the outer While over the instances, and this For
                            ' with it, so only the first app element matching sAppName is loaded.
                            Exit While
                        End If
                    Next
                    ' Reached when the instance matched but none of its apps did. The For above
                    ' reused i, and oList2 now holds the instance's children, so the outer loop
                    ' must not go on.
                    Exit While
                End If
                i += 1
            End While


        Catch oEx As Exception
            MessageBox.Show("Error loading config settings; " & sMsg & "; " & oEx.Message)
        End Try

        'The fields now match the XML, so clear the changed flag
        mbSysSetTabChanged = False
    End Sub


#End Region

End Class 'CTGUI
