' Handles the logic-settings tab and part of the manage-routines tab of the CTGUI form. Three
' cascading combo boxes pick an instance, an app within that instance, and a setting within that
' app. Picking one refills the next list and selects its index 0, which re-enters the next
' handler, until the setting's text from LogicSettings.config is loaded into txtLogicSetValue.
' Shared form flags coordinate this chain: mbLogicSetTabChanged marks an unsaved edit,
' mbLogicSetNoOpChangeInProg silences handlers while the code itself changes a selection, and
' mbLogicSetNoPromptSave lets later handlers in the chain skip a prompt the user already answered.
' Saves walk the same Instances, instance, app and setting element path, then rewrite the file;
' the routine handlers sort, refresh and delete registrations and reload the routine file list
' behind the same save-prompt pattern.
Imports CTCS = CTCSUtils
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports LanviTra.GlobalStructuresAndEnums
Imports LanviTra.GlobalConstants
Imports LanviTra
Imports CyleRia
Imports CTSHost
Imports System.Web

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    REM ----------------------------------
    REM Private vars
    REM ----------------------------------

    REM general

    REM system setting

    REM logic setting

    REM manage routines

    REM controls

    Private Sub cbLogicSetInstance_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLogicSetInstance.SelectedIndexChanged

        ' bRet decides whether the app and setting lists are rebuilt below. Every branch that lets
        ' the change go ahead sets it to True, while Cancel and a failed save set it to False.
        Dim bRet As Boolean
        Dim sCurrentAction As String
        Dim oDialogAns As DialogResult
        Dim sInstChangeInstanceName As String
        Dim oAppListStr As ArrayList
        Dim sAppName As String
        Dim sBadAppStr As String

        REM handle if nothing changed

        If cbLogicSetInstance.SelectedIndex > -1 And Not mbLogicSetNoOpChangeInProg Then

            REM ----------------------------------------------------------------
            REM determine if we should do normal instance change logic
            REM ----------------------------------------------------------------
            sCurrentAction = String.Empty
            ' With no unsaved edit, the new instance is taken at once. With an edit, the user is
            ' asked only when both an app and a setting are selected, because the save needs all
            ' three names.
            If Not mbLogicSetTabChanged Then
                bRet = True
            Else
                REM determine if changes to save
                If cbLogicSetApp.SelectedIndex > -1 And cbLogicSetSetting.SelectedIndex > -1 And Not mbLogicSetNoOpChangeInProg Then
                    ' Yes saves under the previously shown instance and then proceeds, No discards
                    ' the edit and proceeds, and Cancel puts the old selection back and stops.
                    oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If oDialogAns = DialogResult.Cancel Then
                        ' The no-op flag is set before the index is reset. The
                        ' SelectedIndexChanged that the reset raises then fails the outer check
                        ' and does nothing, so there is no second prompt and no list reload. The
                        ' flag is cleared straight after.
                        mbLogicSetNoOpChangeInProg = True
                        ' mbLogicSetInstanceIndex holds the index of the instance whose data is on
                        ' screen. It is only updated once a change is accepted, so it still points
                        ' at the old instance here.
                        cbLogicSetInstance.SelectedIndex = mbLogicSetInstanceIndex
                        bRet = False
                        mbLogicSetNoOpChangeInProg = False
                    ElseIf oDialogAns = DialogResult.No Then
                        ' These flags are read by the app and setting handlers, which fire in a
                        ' chain when this handler selects index 0 below. They let those handlers
                        ' skip a second prompt, and they are cleared again once the lists have
                        ' been refilled.
                        mbLogicSetNoPromptSave = True
                        mbLogicSetNoSetDataChangedFlag = True
                        mbLogicSetTabChanged = False
                        bRet = True
                    ElseIf oDialogAns = DialogResult.Yes Then
                        REM save and allow
                        sInstChangeInstanceName = String.Empty
                        ' The edit belongs to the instance that was shown before this change, so
                        ' its name comes from the remembered index. The combo's current selection
                        ' is already the one the user just picked.
                        If mbLogicSetInstanceIndex > -1 Then
                            sInstChangeInstanceName = cbLogicSetInstance.Items(mbLogicSetInstanceIndex).ToString
                        Else
                            Throw New Exception("Cannot identify instance to save")
                        End If
                        ' A False return puts the old selection back, the same as Cancel, so the
                        ' user stays on the unsaved value. LogicSetSaveChanges has already shown
                        ' the reason in a message box.
                        bRet = LogicSetSaveChanges(sInstChangeInstanceName, cbLogicSetApp.Text, cbLogicSetSetting.Text)
                        If Not bRet Then
                            mbLogicSetNoOpChangeInProg = True
                            cbLogicSetInstance.SelectedIndex = mbLogicSetInstanceIndex
                            bRet = False
                            mbLogicSetNoOpChangeInProg = False
                        Else
                            mbLogicSetNoPromptSave = True
                            mbLogicSetNoSetDataChangedFlag = True
                            bRet = True
                        End If

                    End If

                Else
                    REM if no changes
                    bRet = True
                End If
            End If

            REM ----------------------------------------------------------------
            REM if conditions met fill related combobox and 
            REM ----------------------------------------------------------------
            If bRet Then
                ' Record the accepted index so that a later Cancel or save on this tab can return
                ' to, or name, this instance.
                mbLogicSetInstanceIndex = cbLogicSetInstance.SelectedIndex

                REM clear out existing items
                cbLogicSetApp.Items.Clear()
                ' Both dependent lists are emptied so that no app or setting from the old instance
                ' stays selectable while the new list loads.
                cbLogicSetSetting.Items.Clear()

                Try
                    REM ----------------------------------------------------------------
                    REM get list of apps
                    REM ----------------------------------------------------------------
                    sBadAppStr = String.Empty
                    oAppListStr = New ArrayList
                    sCurrentAction = "Getting list of applications for instance " & cbLogicSetInstance.Text
                    ' The app names come from SystemSettings.config for the chosen instance. A
                    ' non-empty sBadAppStr reports a problem and is thrown, so the Catch below
                    ' shows it together with sCurrentAction.
                    oAppListStr = Utils.GetAppNamesFromConfig("SystemSettings.config", cbLogicSetInstance.Text, sBadAppStr)
                    If sBadAppStr.Length > 0 Then
                        Throw New Exception(sBadAppStr)
                    End If

                    REM if zero applications, we return nothing
                    If oAppListStr.Count > 0 Then
                        REM sort list and then add items, finally selecting the first
                        REM one in the list
                        oAppListStr.Sort(New SimpleStringComparer(False))

                        ' Selecting index 0 below raises cbLogicSetApp_SelectedIndexChanged. That
                        ' handler fills the setting list and selects its first entry in turn, so a
                        ' single instance pick ends with the first setting's value loaded.
                        For Each sAppName In oAppListStr
                            cbLogicSetApp.Items.Add(sAppName)
                        Next

                        cbLogicSetApp.SelectedIndex = 0

                    Else
                        ' With no apps, the visible texts are blanked so that nothing from the
                        ' previous instance is left in view.
                        cbLogicSetApp.Text = String.Empty
                        cbLogicSetSetting.Text = String.Empty
                        txtLogicSetValue.Text = String.Empty
                    End If

                    REM reset flags
                    mbLogicSetNoPromptSave = False
                    ' These flags are cleared only after the chained handlers have run, so the
                    ' next change made by the user prompts normally again.
                    mbLogicSetNoSetDataChangedFlag = False

                Catch ex As Exception
                    ' Errors are shown rather than rethrown. The lists may be left partly filled,
                    ' with whatever was added before the failure.
                    MessageBox.Show("Error selecting settings from LogicSettings.config; " & sCurrentAction & "; " & ex.Message)
                End Try
            End If

        End If
    End Sub
    ''' <summary>
    ''' Second link of the chain. It repeats the instance handler's save prompt for the app list,
    ''' then fills cbLogicSetSetting with the chosen app's settings from LogicSettings.config and
    ''' selects the first one, which triggers the setting handler.
    ''' </summary>
    Private Sub cbLogicSetApp_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLogicSetApp.SelectedIndexChanged
        Dim bRet As Boolean
        Dim sCurrentAction As String
        Dim oDialogAns As DialogResult
        Dim sAppChangeAppName As String
        Dim sBadSettingStr As String
        Dim oSettingListStr As ArrayList
        Dim sSettingName As String

        REM handle if nothing changed
        If cbLogicSetApp.SelectedIndex > -1 Then

            sCurrentAction = String.Empty
            sBadSettingStr = String.Empty
            ' While mbLogicSetNoOpChangeInProg is set, for example during a revert of the app
            ' combo, bRet keeps its default False. Nothing is then prompted or reloaded.
            If (cbLogicSetApp.SelectedIndex > -1) And (Not mbLogicSetNoOpChangeInProg) Then

                REM ----------------------------------------------------------------
                REM determine if we should do normal instance change logic
                REM ----------------------------------------------------------------
                If Not mbLogicSetTabChanged Then
                    bRet = True
                Else

                    REM if changes, and not third party app settings, determine if 
                    REM changes to save
                    If mbLogicSetNoPromptSave Then
                        ' bypass
                    Else
                        ' Unlike the instance handler, this prompt is skipped when
                        ' mbLogicSetNoPromptSave was set earlier in the chain, because the user
                        ' has already answered for the instance change.
                        oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If oDialogAns = DialogResult.Cancel Then
                            mbLogicSetNoOpChangeInProg = True
                            ' Cancel restores the previously accepted app under the no-op flag, so
                            ' the re-entrant call raised by this assignment does nothing.
                            cbLogicSetApp.SelectedIndex = mbLogicSetAppIndex
                            bRet = False
                            mbLogicSetNoOpChangeInProg = False
                        ElseIf oDialogAns = DialogResult.No Then
                            mbLogicSetNoSetDataChangedFlag = True
                            mbLogicSetTabChanged = False
                            bRet = True
                        ElseIf oDialogAns = DialogResult.Yes Then
                            REM save and allow
                            sAppChangeAppName = String.Empty
                            If mbLogicSetAppIndex > -1 Then
                                ' The save targets the app that was shown before this change,
                                ' taken from the remembered index, together with the current
                                ' instance and the setting text.
                                sAppChangeAppName = cbLogicSetApp.Items(mbLogicSetAppIndex).ToString
                            Else
                                Throw New Exception("Cannot identify app to save")
                            End If
                            bRet = LogicSetSaveChanges(cbLogicSetInstance.Text, sAppChangeAppName, cbLogicSetSetting.Text)
                            ' A failed save reverts the app selection in the same way as Cancel,
                            ' keeping the unsaved value on screen.
                            If Not bRet Then
                                mbLogicSetNoOpChangeInProg = True
                                cbLogicSetApp.SelectedIndex = mbLogicSetAppIndex
                                bRet = False
                                mbLogicSetNoOpChangeInProg = False
                            Else
                                mbLogicSetNoSetDataChangedFlag = True
                                bRet = True
                            End If

                        End If
                    End If

                End If
            End If

            REM ----------------------------------------------------------------
            REM if conditions met fill related combobox and 
            REM ----------------------------------------------------------------
            If bRet Then
                ' Remember the accepted app so that a later Cancel or a failed save can restore
                ' it.
                mbLogicSetAppIndex = cbLogicSetApp.SelectedIndex

                REM clear out existing items
                cbLogicSetSetting.Items.Clear()

                Try
                    REM ----------------------------------------------------------------
                    REM get list of settings
                    REM ----------------------------------------------------------------
                    oSettingListStr = New ArrayList
                    sCurrentAction = "Getting list of settings for app " & cbLogicSetApp.Text
                    ' The setting names are read from LogicSettings.config under this instance and
                    ' app. A non-empty sBadSettingStr is thrown into the Catch below.
                    oSettingListStr = Utils.GetSettingNamesFromConfig("LogicSettings.config", _
                                                    cbLogicSetInstance.Text, cbLogicSetApp.Text, sBadSettingStr)
                    If sBadSettingStr.Length > 0 Then
                        Throw New Exception(sBadSettingStr)
                    End If

                    REM if zero settings, we return nothing
                    If oSettingListStr.Count > 0 Then
                        REM sort list and then add items, finally selecting the first
                        REM one in the list
                        oSettingListStr.Sort(New SimpleStringComparer(False))

                        For Each sSettingName In oSettingListStr
                            cbLogicSetSetting.Items.Add(sSettingName)
                        Next

                        ' Selecting the first setting raises
                        ' cbLogicSetSetting_SelectedIndexChanged, which loads that setting's
                        ' stored value into txtLogicSetValue.
                        cbLogicSetSetting.SelectedIndex = 0
                    Else
                        ' With no settings, the value box is blanked because no handler will load
                        ' a value.
                        cbLogicSetSetting.Text = String.Empty
                        txtLogicSetValue.Text = String.Empty
                    End If


                    REM reset flags
                    mbLogicSetNoPromptSave = False
                    ' Clearing the flags here ends the instance-to-app chain, so the next
                    ' user-driven change prompts again.
                    mbLogicSetNoSetDataChangedFlag = False
                Catch ex As Exception
                    MessageBox.Show("Error selecting settings from LogicSettings.config; " & sCurrentAction & "; " & ex.Message)
                End Try

            End If
        End If


    End Sub
    ''' <summary>
    ''' Last link of the chain. It enables the value box only while a setting is selected and, after
    ''' the same save prompt, loads the newly selected setting's stored value.
    ''' </summary>
    Private Sub cbLogicSetSetting_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLogicSetSetting.SelectedIndexChanged

        Dim bRet As Boolean
        Dim oDialogAns As DialogResult
        Dim sCurrentSetting As String
        Dim sSettingChangeSettingName As String

        ' SelectedIndex is -1 when nothing is selected. Editing is then disabled, so no value can
        ' be typed without a setting to save it under.
        If cbLogicSetSetting.SelectedIndex = -1 Then
            txtLogicSetValue.Enabled = False
        Else
            txtLogicSetValue.Enabled = True

            If cbLogicSetSetting.SelectedIndex > -1 And Not mbLogicSetNoOpChangeInProg Then

                REM ----------------------------------------------------------------
                REM determine if we should save any previous changes
                REM ----------------------------------------------------------------
                sCurrentSetting = String.Empty
                If Not mbLogicSetTabChanged Then
                    bRet = True
                Else
                    REM if changes, determine if changes to save

                    REM handle automatic don't prompt save
                    If mbLogicSetNoPromptSave Then
                        ' bypass
                    Else
                        ' This prompt is skipped when an earlier handler in the chain already
                        ' asked and set mbLogicSetNoPromptSave.
                        oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If oDialogAns = DialogResult.Cancel Then
                            mbLogicSetNoOpChangeInProg = True
                            ' Cancel restores the previous setting under the no-op flag, so the
                            ' nested event raised by this assignment returns without loading.
                            cbLogicSetSetting.SelectedIndex = mbLogicSetSettingIndex
                            bRet = False
                            mbLogicSetNoOpChangeInProg = False
                        ElseIf oDialogAns = DialogResult.No Then
                            mbLogicSetNoSetDataChangedFlag = True
                            mbLogicSetTabChanged = False
                            bRet = True
                        ElseIf oDialogAns = DialogResult.Yes Then
                            REM save and allow
                            sSettingChangeSettingName = String.Empty
                            If mbLogicSetSettingIndex > -1 Then
                                ' The edit belongs to the setting shown before this change, so its
                                ' name comes from the remembered index rather than the new
                                ' selection.
                                sSettingChangeSettingName = cbLogicSetSetting.Items(mbLogicSetSettingIndex).ToString
                            Else
                                Throw New Exception("Cannot identify setting to save")
                            End If
                            bRet = LogicSetSaveChanges(cbLogicSetInstance.Text, cbLogicSetApp.Text, sSettingChangeSettingName)
                            If Not bRet Then
                                mbLogicSetNoOpChangeInProg = True
                                cbLogicSetSetting.SelectedIndex = mbLogicSetSettingIndex
                                bRet = False
                                mbLogicSetNoOpChangeInProg = False
                            Else
                                mbLogicSetNoSetDataChangedFlag = True
                                bRet = True
                            End If

                        End If
                    End If
                End If

                REM ----------------------------------------------------------------
                REM if conditions met load app settings
                REM ----------------------------------------------------------------
                If bRet Then

                    ' The no-op flag is held while the value is written into txtLogicSetValue, so
                    ' the TextChanged that the write raises does not mark the tab as edited. The
                    ' loader also clears mbLogicSetTabChanged at its end.
                    mbLogicSetSettingIndex = cbLogicSetSetting.SelectedIndex
                    mbLogicSetNoOpChangeInProg = True
                    LogicSetLoadAppSettingsFromXML(cbLogicSetInstance.Text, cbLogicSetApp.Text, cbLogicSetSetting.Text)
                    mbLogicSetNoOpChangeInProg = False
                    ' Clearing the prompt flags here ends the instance or app chain that led to
                    ' this load.
                    mbLogicSetNoPromptSave = False
                    mbLogicSetNoSetDataChangedFlag = False

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Discards an edit by re-reading the selected setting from the file after an OK/Cancel
    ''' confirmation.
    ''' </summary>
    Private Sub btnLogicSetRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogicSetRevert.Click

        Dim oDialogAns As DialogResult

        If cbLogicSetSetting.SelectedIndex > -1 Then
            oDialogAns = MessageBox.Show("Revert to last saved state?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDialogAns = DialogResult.OK Then
                ' The loader writes the value and then clears mbLogicSetTabChanged itself, so the
                ' TextChanged raised by the write does not leave the tab marked as edited.
                LogicSetLoadAppSettingsFromXML(cbLogicSetInstance.Text, cbLogicSetApp.Text, cbLogicSetSetting.Text)
                mbLogicSetTabChanged = False
            End If
        Else
            MessageBox.Show("Please select a setting")
        End If

    End Sub
    ''' <summary>
    ''' Saves the current value under the selected instance, app and setting. 'Save Complete'
    ''' appears only when LogicSetSaveChanges returns True, which also clears the edit flag;
    ''' failures show their own message inside that function.
    ''' </summary>
    Private Sub btnLogicSetSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogicSetSave.Click
        Dim oDialogAns As DialogResult

        If cbLogicSetSetting.SelectedIndex > -1 Then
            oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDialogAns = DialogResult.OK Then
                If LogicSetSaveChanges(cbLogicSetInstance.Text, cbLogicSetApp.Text, cbLogicSetSetting.Text) Then
                    MessageBox.Show("Save Complete")
                End If
            End If
        Else
            MessageBox.Show("Please select a setting")
        End If

    End Sub
    ''' <summary>
    ''' Marks the tab as edited only for changes that happen while a setting is selected and the
    ''' no-op flag is clear. Values written by the code under that flag leave mbLogicSetTabChanged
    ''' alone.
    ''' </summary>
    Private Sub txtLogicSetValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLogicSetValue.TextChanged

        If Not mbLogicSetNoOpChangeInProg And cbLogicSetSetting.SelectedIndex > -1 Then
            mbLogicSetTabChanged = True
        End If


    End Sub
    ''' <summary>
    ''' Offers to save or discard a pending edit, then opens the LogicSetAddSetting dialog for the
    ''' current instance and app.
    ''' </summary>
    Private Sub btnLogicSetAddSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogicSetAddSetting.Click

        Dim oDialogAns As DialogResult
        Dim bRet As Boolean

        REM ----------------------------------------------------------------
        REM determine if we should save any previous changes
        REM ----------------------------------------------------------------
        If (Not mbLogicSetTabChanged) Or (cbLogicSetApp.SelectedIndex = -1) Then
            ' No pending edit, or no app selected, means there is nothing to save first, so the
            ' dialog may open straight away.
            bRet = True
        Else

            REM if changes, determine if changes to save
            If mbLogicSetTabChanged And cbLogicSetSetting.SelectedIndex > -1 Then
                ' The prompt needs a selected setting. When none is selected, when the user picks
                ' Cancel, or when the save fails, bRet keeps its default False and the dialog is
                ' not opened.
                oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                If oDialogAns = DialogResult.No Then
                    ' No reloads the stored value, which discards the edit and, through the
                    ' loader, clears mbLogicSetTabChanged.
                    LogicSetLoadAppSettingsFromXML(cbLogicSetInstance.Text, cbLogicSetApp.Text, _
                                            cbLogicSetSetting.Text)
                    bRet = True

                ElseIf oDialogAns = DialogResult.Yes Then
                    REM save
                    If LogicSetSaveChanges(cbLogicSetInstance.Text, cbLogicSetApp.Text, cbLogicSetSetting.Text) Then
                        bRet = True
                    End If
                End If

            End If

        End If

        REM ----------------------------------------------------------------
        REM if conditions met launch settings setup form
        REM ----------------------------------------------------------------
        If bRet Then
            ' The return struct is a form field pre-filled with the instance and app.
            ' moLogicSetAddSetting_FormClosed reads Setting and SaveProcessed back from it after
            ' the dialog closes.
            moLogicSetAddSettingReturnStruct = New Utils.AddSettingReturnStruct
            moLogicSetAddSettingReturnStruct.InstanceName = cbLogicSetInstance.Text
            moLogicSetAddSettingReturnStruct.AppName = cbLogicSetApp.Text
            moLogicSetAddSetting = New LogicSetAddSetting(Me)
            ' ShowDialog blocks until the dialog closes. The dialog's FormClosed event is handled
            ' by moLogicSetAddSetting_FormClosed, which adds the new name to the list.
            moLogicSetAddSetting.ShowDialog()
        End If

    End Sub
    ''' <summary>
    ''' Removes the selected setting node from LogicSettings.config after a Yes/No confirmation,
    ''' then drops that setting from the combo list.
    ''' </summary>
    Private Sub btnLogicSetDeleteSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogicSetDeleteSetting.Click

        Dim oDialogAns As DialogResult
        Dim sBadStr As String

        REM if none selected
        If cbLogicSetSetting.SelectedIndex = -1 Then
            MessageBox.Show("Please select a setting to delete")
        Else
            oDialogAns = MessageBox.Show("Are you sure you want to delete this setting?", "", _
                                             MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If oDialogAns = DialogResult.Yes Then

                sBadStr = String.Empty
                ' On failure, the list and selection are left unchanged and sBadStr explains why.
                If Not Utils.RemoveSettingNameNode("LogicSettings.config", cbLogicSetInstance.Text, _
                                                    cbLogicSetApp.Text, cbLogicSetSetting.Text, sBadStr) Then
                    MessageBox.Show("Error completing delete operation: " & sBadStr)
                Else
                    ' Removing the selected item and then picking index 0 re-enters the
                    ' setting handler, which loads the first remaining setting's value. An
                    ' unsaved edit belonged to the deleted setting, so there is nothing to save.
                    mbLogicSetTabChanged = False
                    cbLogicSetSetting.Items.RemoveAt(cbLogicSetSetting.SelectedIndex)
                    REM note: this will trigger updates to the app settings controls
                    If cbLogicSetSetting.Items.Count > 0 Then
                        cbLogicSetSetting.SelectedIndex = 0
                    Else
                        ' When no setting remains, the texts are blanked because no handler will
                        ' load a replacement value.
                        cbLogicSetSetting.Text = String.Empty
                        txtLogicSetValue.Text = String.Empty
                    End If

                End If


            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs whenever the add dialog closes, whether the user saved or not. Only a non-empty Setting
    ''' together with SaveProcessed adds the new name, rebuilds the sorted list and selects the new
    ''' entry.
    ''' </summary>
    Private Sub moLogicSetAddSetting_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moLogicSetAddSetting.FormClosed

        Dim sReturnSettingName As String
        Dim bAddNewAppSetItem As Boolean
        Dim iCounter As Integer
        Dim iCapturedIndex As Integer
        Dim oTempList As ArrayList
        Dim sTempListItem As String
        Dim bResetSettingData As Boolean

        REM set select index
        REM capture new setting name
        sReturnSettingName = String.Empty
        Try
            ' Any exception while reading the struct leaves the name empty, so the list is not
            ' touched.
            sReturnSettingName = moLogicSetAddSettingReturnStruct.Setting
        Catch ex As Exception

        End Try

        bResetSettingData = False
        bAddNewAppSetItem = False
        If sReturnSettingName IsNot Nothing AndAlso sReturnSettingName.Length > 0 _
        AndAlso moLogicSetAddSettingReturnStruct.SaveProcessed Then

            REM ----------------------------------------------------------------
            REM grab existing list of settings and add the new one
            REM ----------------------------------------------------------------
            oTempList = New ArrayList()
            ' The list is rebuilt from the existing items plus the new name so that the new entry
            ' lands in sorted position. For example, with existing A and C and new B, if the
            ' comparer orders them A, B, C, the new setting gets index 1.
            For Each sTempListItem In cbLogicSetSetting.Items
                oTempList.Add(sTempListItem)
            Next
            oTempList.Add(sReturnSettingName)

            REM sort the full list
            oTempList.Sort(New SimpleStringComparer(False))

            REM suppress combobox SelectedIndexChanged event tasks
            REM while re-populating
            mbLogicSetNoOpChangeInProg = True
            ' The Clear and the Adds run under the no-op flag, so the setting handler neither
            ' prompts nor loads for the selection changes they cause.
            cbLogicSetSetting.Items.Clear()

            REM re-populate combobox and capture index of new setting
            For Each sTempListItem In oTempList
                cbLogicSetSetting.Items.Add(sTempListItem)
                If sTempListItem = sReturnSettingName Then
                    ' iCounter and iCapturedIndex start at 0 as VB locals. If the new name appears
                    ' more than once in the list, the index of the last match is kept.
                    iCapturedIndex = iCounter
                End If
                iCounter = iCounter + 1
            Next
            ' The flag is cleared before the new index is selected, so the setting handler runs
            ' normally and loads the new setting's value.
            mbLogicSetNoOpChangeInProg = False

            REM select new setting
            cbLogicSetSetting.SelectedIndex = iCapturedIndex

        End If
        ' The dialog is disposed on each close, and each Add click creates a new one.
        moLogicSetAddSetting.Dispose()

    End Sub
    ''' <summary>
    ''' Walks LogicSettings.config from the Instances element through an instance element, an app
    ''' element and a setting element, and puts the setting's inner text into txtLogicSetValue. Only
    ''' the first Instances element is used, and only the first matching instance and app are
    ''' searched. If nothing matches, the text box keeps its old value. Errors go to a message box,
    ''' and mbLogicSetTabChanged is cleared in every case.
    ''' </summary>
    Private Sub LogicSetLoadAppSettingsFromXML(ByVal sInstanceName As String, ByVal sAppName As String, ByVal sSettingName As String)
        REM loads the UI with the app settings for the current instance/app combination

        Dim sCurrentAction As String
        ' The counters are method-level locals that start at 0. Each loop runs at most once per
        ' call, because a match exits the loop enclosing it.
        Dim iInstanceCounter As Integer
        Dim iInstanceMax As Integer
        Dim iSettingCounter As Integer
        Dim oXmlNodeL1 As System.Xml.XmlNode
        Dim oXmlNodeListL1 As System.Xml.XmlNodeList
        Dim oXmlNodeL2 As System.Xml.XmlNode
        Dim oXmlNodeListL2 As System.Xml.XmlNodeList
        Dim oXmlNodeL3 As System.Xml.XmlNode
        Dim oXmlNodeListL3 As System.Xml.XmlNodeList
        Dim oXmlNodeL4 As System.Xml.XmlNode

        sCurrentAction = String.Empty
        Try

            REM ----------------------------------------------------------------
            REM load app settings xml file
            REM ----------------------------------------------------------------
            Dim sConfigFilePath As String = msConfigPath & "LogicSettings.config"
            Dim oXmlDoc As System.Xml.XmlDocument
            sCurrentAction = "Loading XML from " & sConfigFilePath
            oXmlDoc = New XmlDocument()
            ' Whitespace nodes are dropped because this document is only read. The element-type
            ' checks below skip any other child nodes, such as comments.
            oXmlDoc.PreserveWhitespace = False
            oXmlDoc.Load(sConfigFilePath)

            REM ----------------------------------------------------------------
            REM find Instances node
            REM ----------------------------------------------------------------
            Dim oXmlNodeListInstances As System.Xml.XmlNodeList
            sCurrentAction = "Finding Instances node in XML doc"
            ' GetElementsByTagName searches the whole document, and only its first result is used
            ' as the parent of the instance elements.
            oXmlNodeListInstances = oXmlDoc.GetElementsByTagName("Instances")
            If (oXmlNodeListInstances.Count = 0) Then
                Throw New Exception("XML doc not in the expected format")
            End If

            REM ----------------------------------------------------------------
            REM find the app
            REM ----------------------------------------------------------------
            sCurrentAction = "Reading instance/app combinations"

            REM get parent (L1) node and child (L2) list
            oXmlNodeL1 = oXmlNodeListInstances(0)
            oXmlNodeListL1 = oXmlNodeL1.ChildNodes
            iInstanceMax = oXmlNodeListL1.Count

            REM layer 0 - find instance
            Do While iInstanceCounter < iInstanceMax
                REM get level 1 node
                oXmlNodeL2 = oXmlNodeListL1(iInstanceCounter)

                REM only process element nodes
                If oXmlNodeL2.NodeType = XmlNodeType.Element Then

                    REM see if we have a match
                    If oXmlNodeL2.Name.ToUpper = sInstanceName.ToUpper Then
                        REM get child (L3) list
                        oXmlNodeListL2 = oXmlNodeL2.ChildNodes
                        REM layer 1 - find app
                        Dim iCounter As Integer = 0
                        Do While iCounter < oXmlNodeListL2.Count

                            REM get level 2 node
                            oXmlNodeL3 = oXmlNodeListL2(iCounter)

                            REM only process element nodes
                            If oXmlNodeL3.NodeType = XmlNodeType.Element Then

                                REM see if we have a match
                                If oXmlNodeL3.Name.ToUpper = sAppName.ToUpper Then
                                    REM get child (L4) list
                                    oXmlNodeListL3 = oXmlNodeL3.ChildNodes
                                    REM layer 2 - cycle through setting
                                    Do While iSettingCounter < oXmlNodeListL3.Count
                                        REM get level 3 node
                                        oXmlNodeL4 = oXmlNodeListL3(iSettingCounter)

                                        REM only process element nodes
                                        If oXmlNodeL4.NodeType = XmlNodeType.Element Then

                                            REM see if we have a match
                                            If oXmlNodeL4.Name.ToUpper = sSettingName.ToUpper Then
                                                ' The first matching setting supplies the value, and
                                                ' the search stops there.
                                                txtLogicSetValue.Text = oXmlNodeL4.InnerText
                                                Exit Do
                                            End If
                                        End If
                                        iSettingCounter = iSettingCounter + 1
                                    Loop

                                    REM special case, if we had match note that we want to exit
                                    Exit Do

                                End If
                            End If
                            ' This is reached only for non-element or non-matching apps. A
                            ' matching app exits this loop after its settings have been scanned,
                            ' whether or not a setting matched.
                            iCounter = iCounter + 1
                        Loop

                        REM special case, if we had match note that we want to exit
                        Exit Do

                    End If

                End If

                REM on to next one
                iInstanceCounter = iInstanceCounter + 1
            Loop

        Catch ex As Exception
            ' The message includes sCurrentAction, which names the step that failed: loading the
            ' file, finding Instances, or reading the combinations.
            MessageBox.Show("Error loading config settings; " & sCurrentAction & "; " & ex.Message)
        End Try

        REM reset tab changed flags
        mbLogicSetTabChanged = False

    End Sub
    ''' <summary>
    ''' Pre-save check called at the start of LogicSetSaveChanges. A False result is reported with
    ''' sBadStr and stops the save before the file is opened.
    ''' </summary>
    Private Function LogicSetValidateForSave() As Boolean

        Dim bRet As Boolean
        Dim sBadStr As String

        bRet = True
        sBadStr = String.Empty

        REM any changes here should reflect in SystemSettingDirectorySettingSaveChanges
        REM as well

        If Not bRet Then
            MessageBox.Show(sBadStr)
        End If

        LogicSetValidateForSave = bRet
    End Function
    ''' <summary>
    ''' Writes txtLogicSetValue.Text into the setting element found by the same case-insensitive
    ''' Instances, instance, app and setting path as the loader, then saves the file. Returns True
    ''' only when the node was found and the save ran. A missing node shows 'not found' and writes
    ''' nothing, and an exception is shown with the failing step; both return False.
    ''' </summary>
    Private Function LogicSetSaveChanges(ByVal sInstanceName As String, ByVal sAppName As String, ByVal sSettingName As String) As Boolean

        Dim bRet As Boolean
        Dim sCurrentAction As String
        Dim bNodeFound As Boolean
        Dim iInstanceCounter As Integer
        Dim iAppCounter As Integer
        Dim iInstanceMax As Integer
        Dim iSettingCounter As Integer
        Dim oXmlNodeL1 As System.Xml.XmlNode
        Dim oXmlNodeListL1 As System.Xml.XmlNodeList
        Dim oXmlNodeL2 As System.Xml.XmlNode
        Dim oXmlNodeListL2 As System.Xml.XmlNodeList
        Dim oXmlNodeL3 As System.Xml.XmlNode
        Dim oXmlNodeListL3 As System.Xml.XmlNodeList
        Dim oXmlNodeL4 As System.Xml.XmlNode
        Dim sConfigFilePath As String
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim oXmlNodeListInstances As System.Xml.XmlNodeList

        bRet = False
        sCurrentAction = String.Empty
        If LogicSetValidateForSave() Then

            Try

                REM ----------------------------------------------------------------
                REM load app settings xml file
                REM ----------------------------------------------------------------
                sConfigFilePath = msConfigPath & "LogicSettings.config"
                sCurrentAction = "Loading XML from " & sConfigFilePath
                oXmlDoc = New XmlDocument()
                ' Whitespace is preserved because this document is written back, which keeps the
                ' file's existing layout when Save rewrites it.
                oXmlDoc.PreserveWhitespace = True
                oXmlDoc.Load(sConfigFilePath)

                REM ----------------------------------------------------------------
                REM find Instances node
                REM ----------------------------------------------------------------
                sCurrentAction = "Finding Instances node in XML doc"
                oXmlNodeListInstances = oXmlDoc.GetElementsByTagName("Instances")
                If (oXmlNodeListInstances.Count = 0) Then
                    Throw New Exception("XML doc not in the expected format")
                End If

                REM ----------------------------------------------------------------
                REM find the setting
                REM ----------------------------------------------------------------
                sCurrentAction = "Reading instance/app combinations"

                REM get parent (L1) node and child (L2) list
                oXmlNodeL1 = oXmlNodeListInstances(0)
                oXmlNodeListL1 = oXmlNodeL1.ChildNodes
                iInstanceMax = oXmlNodeListL1.Count

                REM layer 0 - find instance
                Do While iInstanceCounter < iInstanceMax
                    REM get level 1 node
                    oXmlNodeL2 = oXmlNodeListL1(iInstanceCounter)

                    REM only process element nodes
                    If oXmlNodeL2.NodeType = XmlNodeType.Element Then

                        REM see if we have a match
                        If oXmlNodeL2.Name.ToUpper = sInstanceName.ToUpper Then
                            REM get child (L3) list
                            oXmlNodeListL2 = oXmlNodeL2.ChildNodes
                            REM layer 1 - find app
                            Do While iAppCounter < oXmlNodeListL2.Count
                                REM get level 2 node
                                oXmlNodeL3 = oXmlNodeListL2(iAppCounter)

                                REM only process element nodes
                                If oXmlNodeL3.NodeType = XmlNodeType.Element Then

                                    REM see if we have a match
                                    If oXmlNodeL3.Name.ToUpper = sAppName.ToUpper Then
                                        REM get child (L4) list
                                        oXmlNodeListL3 = oXmlNodeL3.ChildNodes
                                        REM layer 2 - cycle through setting
                                        Do While iSettingCounter < oXmlNodeListL3.Count
                                            REM get level 3 node
                                            oXmlNodeL4 = oXmlNodeListL3(iSettingCounter)

                                            REM only process element nodes
                                            If oXmlNodeL4.NodeType = XmlNodeType.Element Then

                                                REM see if we have a match
                                                If oXmlNodeL4.Name.ToUpper = sSettingName.ToUpper Then
                                                    REM save it
                                                    oXmlNodeL4.InnerText = txtLogicSetValue.Text
                                                    ' bNodeFound is what allows the save below. A
                                                    ' missing instance, app or setting all leave it
                                                    ' False, so the file is not rewritten.
                                                    bNodeFound = True
                                                    Exit Do
                                                End If
                                            End If
                                            iSettingCounter = iSettingCounter + 1
                                        Loop

                                        REM special case, if we had match note that we want to exit
                                        Exit Do

                                    End If
                                End If
                                ' This is reached only for non-element or non-matching apps. A
                                ' matching app leaves the loop through the Exit Do after its
                                ' settings have been scanned.
                                iAppCounter = iAppCounter + 1
                            Loop

                            REM special case, if we had match note that we want to exit
                            Exit Do

                        End If

                    End If

                    REM on to next one
                    iInstanceCounter = iInstanceCounter + 1
                Loop


                If bNodeFound Then
                    ' The whole file is rewritten. On success the edit flag is cleared, so the
                    ' next selection change does not prompt.
                    oXmlDoc.Save(sConfigFilePath)
                    bRet = True
                    mbLogicSetTabChanged = False
                Else
                    MessageBox.Show("Setting " & sSettingName & " not found")
                End If

            Catch ex As Exception
                MessageBox.Show("Error saving changes; " & sCurrentAction & "; " & ex.Message)
            End Try
        End If

        LogicSetSaveChanges = bRet

    End Function
    ''' <summary>
    ''' A column click re-sorts the existing routines view by the clicked column index. This only
    ''' happens when the view has items.
    ''' </summary>
    Private Sub lvMRExistingRoutines_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvMRExistingRoutines.ColumnClick

        REM sort based on which column was selected
        If lvMRExistingRoutines.Items.Count > 0 Then
            MRPopulateGrid(False, e.Column, False)
        End If

    End Sub
    Private Sub btnMRRefreshList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMRRefreshList.Click
        ' Refresh rebuilds the list and reuses the remembered sort column, miMRTabSortColumn.
        MRPopulateGrid(True, miMRTabSortColumn, True)
    End Sub
    Private Sub btnMRDeleteRoutine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMRDeleteRoutine.Click

        Dim sBadStr As String
        Dim sItemKey As String
        Dim oAns As DialogResult

        REM make sure they got something selected
        If lvMRExistingRoutines.SelectedIndices.Count = 0 Then
            ' Nothing is selected, so the handler stops before asking for confirmation.
            MessageBox.Show("Please select a routine to delete.")
            Exit Sub
        End If

        REM grab the routine name
        sBadStr = String.Empty
        ' The routine's key is the text of the first column of the first selected row.
        sItemKey = lvMRExistingRoutines.Items(lvMRExistingRoutines.SelectedIndices(0)).SubItems(0).Text

        REM Confirm deletion
        oAns = MessageBox.Show("Deleting the routine registration record will also disassociate the routine from any events.  Proceed with deletion?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                               MessageBoxDefaultButton.Button1)
        If oAns = Windows.Forms.DialogResult.Yes Then

            REM do unlink of events
            If Not UnlinkRoutineFromEvents(sItemKey) Then
                ' Unlinking runs first. If it fails, the handler stops here before the
                ' registration in ManageRoutines.config is touched.
                Exit Sub
            End If

            REM delete from ManageRoutines.config
            If Not Utils.RemoveRoutineNameNode("ManageRoutines.config", sItemKey, sBadStr) Then
                ' A failed removal leaves the list view as it was, and sBadStr gives the reason.
                MessageBox.Show("Error deleting routine registration: " & sBadStr)
                Exit Sub
            End If

            REM if we get here, assume we have deleted so refresh list view
            MRPopulateGrid(True, miMRTabSortColumn, True)
        End If

    End Sub
    ''' <summary>
    ''' Reloads the routine file list into cbMRFileName after offering to save a pending new-routine
    ''' registration. It uses the same Cancel, No and Yes handling as the logic-settings combos, but
    ''' with the MR flags.
    ''' </summary>
    Private Sub btnMRRefreshFileList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMRRefreshFileList.Click

        Dim bProceed As Boolean
        Dim sCurrentAction As String
        Dim oDialogAns As DialogResult
        Dim sRoutineRegFilename As String
        Dim oRoutinesFileList As ArrayList
        Dim sRoutineFile As String

        sCurrentAction = String.Empty
        Try
            If Not mbMRTabChanged Then
                bProceed = True
            Else

                REM if changes, determine if changes to save
                If cbMRFileName.SelectedIndex > -1 And cbMRClassName.SelectedIndex > -1 _
                And cbMRInterface.SelectedIndex > -1 And (txtMRNewRoutineName.Text.Trim.Length > 0) _
                And Not mbMRNoOpChangeInProg Then
                    ' The prompt appears only when the file, class and interface are all selected
                    ' and the routine name is not blank, because the save needs each of them.
                    oDialogAns = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If oDialogAns = DialogResult.Cancel Then
                        mbMRNoOpChangeInProg = True
                        ' Cancel restores the remembered file under the no-op flag and leaves the
                        ' list as it is.
                        cbMRFileName.SelectedIndex = mbMRRoutineFileIndex
                        bProceed = False
                        mbMRNoOpChangeInProg = False
                    ElseIf oDialogAns = DialogResult.No Then
                        mbMRNoPromptSave = True
                        mbMRNoSetDataChangedFlag = True
                        mbMRTabChanged = False
                        bProceed = True
                    ElseIf oDialogAns = DialogResult.Yes Then
                        REM save
                        sCurrentAction = "Saving routine registration record"
                        sRoutineRegFilename = String.Empty
                        If mbMRRoutineFileIndex > -1 Then
                            ' The registration is saved under the file remembered before the
                            ' change, with the trimmed routine name.
                            sRoutineRegFilename = cbMRFileName.Items(mbMRRoutineFileIndex).ToString
                        Else
                            ' This exception goes to the outer Catch, which shows it together with
                            ' sCurrentAction.
                            Throw New Exception("Cannot identify file name for save")
                        End If
                        bProceed = MRSaveNewRoutineRegistration(sRoutineRegFilename, cbMRClassName.Text, _
                                                                   cbMRInterface.Text, txtMRNewRoutineName.Text.Trim)
                        ' A failed save reverts the file selection in the same way as Cancel.
                        If Not bProceed Then
                            mbMRNoOpChangeInProg = True
                            cbMRFileName.SelectedIndex = mbMRRoutineFileIndex
                            bProceed = False
                            mbMRNoOpChangeInProg = False
                        Else
                            mbMRNoPromptSave = True
                            mbMRNoSetDataChangedFlag = True
                            bProceed = True
                        End If

                    End If
                Else
                    REM if no changes
                    bProceed = True
                End If
            End If

            REM if all checks pass, load the list of file names for applying routine to ComboBox
            If bProceed Then
                Try
                    sCurrentAction = "Getting list of routine files"

                    REM reset list
                    cbMRFileName.Items.Clear()

                    REM get list of routine files
                    oRoutinesFileList = MRGetRoutineFiles()

                    ' A Nothing result leaves the list empty and mbMRRoutineFileIndex unchanged.
                    If oRoutinesFileList IsNot Nothing Then
                        REM add to files combobox
                        For Each sRoutineFile In oRoutinesFileList
                            cbMRFileName.Items.Add(sRoutineFile)
                        Next

                        REM select first item if there is one
                        If oRoutinesFileList.Count > 0 Then
                            ' Both the selection and the remembered index are set, so a later
                            ' Cancel can restore this file.
                            cbMRFileName.SelectedIndex = 0
                            mbMRRoutineFileIndex = 0
                        Else
                            cbMRFileName.SelectedIndex = -1
                            mbMRRoutineFileIndex = -1
                        End If

                    End If

                    REM reset flags
                    mbMRNoPromptSave = False
                    ' Clearing the flags lets the next user-driven change prompt again.
                    mbMRNoSetDataChangedFlag = False

                Catch ex As Exception
                    ' This inner Catch reports list-loading errors. Errors from the save prompt
                    ' above reach the outer Catch instead.
                    MessageBox.Show("Error retrieving list of files: " & sCurrentAction & "; " & ex.Message)
                End Try
            End If

        Catch ex As Exception
            MessageBox.Show(sCurrentAction & "; " & ex.Message)
        End Try

    End Sub
End Class
