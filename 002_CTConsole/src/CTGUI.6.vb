' Backs two settings tabs of the console form. The System Settings tab checks its numeric and
' drop-down controls, then writes them into the matching instance/app element of
' SystemSettings.config, and it can create a desktop-interaction scheduled job. The Server
' Settings tab chains three combos (instance, then app, then setting), and each selection refills
' the next, down to the setting's decrypted value in the text box. Before a selection moves off
' unsaved text, the handlers ask whether to save. They coordinate through shared flags:
' mbServerSetTabChanged marks unsaved edits, mbServerSetNoOpChangeInProg silences handlers during
' code-driven changes, and mbServerSetNoPromptSave / mbServerSetNoSetDataChangedFlag stop a
' cascade from asking twice. Values go to and from ServerSettings.config only through
' FileCryptUtil, and the add-setting dialog exchanges data with this form through a return
' structure field.
Imports System.IO
Imports System.Xml
Imports System.Configuration
Imports System.Threading
Imports LanviTra.Common
Imports LanviTra.Crypt
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports CTCSUtils


Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Methods used by the System Settings tab"

    ''' <summary>
    ''' The result starts True, and each failed check sets it False and appends a line to sErrMsg.
    ''' The four required checks are reported in one message box. The range and threshold checks
    ''' then add to the same text, which is shown again at the end if anything failed.
    ''' </summary>
    Private Function SysSetValidateForSave() As Boolean
        SysSetValidateForSave = True
        Dim nServerQuerySleepTime As Integer
        Dim nServerMaxIdleTime As Integer
        Dim nServerCallCountThreshold As Integer
        Dim nServerMaxRunTime As Integer
        Dim nMaxSessPerServerCount As Integer
        Dim nSessionMaxIdleTime As Integer
        Dim nAcquireSessionTimeout As Integer
        Dim nRemoteProcessCount As Integer
        Dim sErrMsg As String = String.Empty

        Try
            ' If the conversion throws, the variable keeps its default of 0, so the zero check
            ' below reports the field as unset instead of raising an error.
            nAcquireSessionTimeout = Convert.ToInt32(nmSysSetSessTimeout.Value)
        Catch ex As System.Exception

        End Try
        ' Only exactly zero is rejected here. A negative value passes this required-field check.
        If nAcquireSessionTimeout = 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Acquire Session Timeout' greater than zero" & Constants.vbNewLine
        End If

        Try
            nRemoteProcessCount = Convert.ToInt32(nmSysSetRemoteProcCount.Value)
        Catch ex As System.Exception

        End Try
        If nRemoteProcessCount = 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Target Server Count' greater than zero" & Constants.vbNewLine
        End If

        ' SelectedIndex is -1 when no entry is chosen, so an empty combo also fails here.
        If cbSysSetCliLogLev.SelectedIndex = -1 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please select a client log level" & Constants.vbNewLine
        End If

        If cbSysSetServLogLev.SelectedIndex = -1 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please select a server log level" & Constants.vbNewLine
        End If

        If Not SysSetValidateForSave Then
            MessageBox.Show(sErrMsg)
        End If

        'This is not a required field
        Try
            ' Zero is a valid value for these optional thresholds and means no limit, so only
            ' negative numbers fail.
            nServerMaxIdleTime = Convert.ToInt32(nmSysSetServerIdleThresh.Value)
        Catch ex As System.Exception

        End Try
        If nServerMaxIdleTime < 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Server Idle Threshold' of zero (infinite) or greater" & Constants.vbNewLine
        End If

        'This is not a required field
        Try
            nServerCallCountThreshold = Convert.ToInt32(nmSysSetServerCallCountThresh.Value)
        Catch ex As System.Exception

        End Try
        If nServerCallCountThreshold < 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Server Call Count Threshold' of zero (infinite) or greater" & Constants.vbNewLine
        End If

        'This is not a required field
        Try
            nServerMaxRunTime = Convert.ToInt32(nmSysSetServerRunTimeThresh.Value)
        Catch ex As System.Exception

        End Try
        If nServerMaxRunTime < 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Server Total Run Time Threshold' of zero (infinite) or greater" & Constants.vbNewLine
        End If

        'This is not a required field
        Try
            nMaxSessPerServerCount = Convert.ToInt32(nmSysSetServerMaxConcurrSessions.Value)
        Catch ex As System.Exception

        End Try
        ' Only a negative count is rejected, so zero passes this check.
        If nMaxSessPerServerCount < 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Max Concurrent Sessions Per Server' greater than zero" & Constants.vbNewLine
        End If

        'This is not a required field
        Try
            nSessionMaxIdleTime = Convert.ToInt32(nmSysSetSessionIdleThresh.Value)
        Catch ex As System.Exception

        End Try
        If nSessionMaxIdleTime < 0 Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set an 'Session Idle Threshold' of zero (infinite) or greater" & Constants.vbNewLine
        End If

        ' The server idle threshold must not be finite and smaller than the session one. Server 10
        ' with session 20 fails the first clause. Server 30 with session 0 (no limit) fails the
        ' second. Server 0 with session 20 passes, because 0 means unlimited, and 0 with 0 also
        ' passes.
        If (nServerMaxIdleTime < nSessionMaxIdleTime And nServerMaxIdleTime > 0) Or (nServerMaxIdleTime > nSessionMaxIdleTime And nSessionMaxIdleTime = 0) Then
            SysSetValidateForSave = False
            sErrMsg &= "Please set the 'Server Idle Threshold' greater than or equal to the 'Session Idle Threshold'" & Constants.vbNewLine
        End If

        If Not SysSetValidateForSave Then
            MessageBox.Show(sErrMsg)
        End If

    End Function

    ''' <summary>
    ''' Returns True only after the XML file has been written. If validation fails, nothing is
    ''' touched and False is returned. Only setting elements that already exist under the matching
    ''' instance and app are updated; settings missing from the file are not added. If no instance
    ''' or app matches, the file is saved unchanged and the result is still True.
    ''' </summary>
    Private Function SysSetSaveChanges(ByVal sInstanceName As String, ByVal sAppName As String) As Boolean
        SysSetSaveChanges = False
        Dim bDesktopInteract As Boolean
        Dim nInstanceNodeCounter As Integer
        Dim nAppNodeCounter As Integer
        Dim sSchedJobPath As String

        If SysSetValidateForSave() Then
            Dim sCurrentStep As String = String.Empty
            Try
                Dim sSchedJobName As String = String.Empty
                Dim sFilePath As String = msConfigPath & "SystemSettings.config"
                sCurrentStep = "Loading XML from " & sFilePath
                Dim oXMLDoc As New XmlDocument
                sSchedJobPath = String.Empty
                ' Keeps the file's original whitespace and indentation when it is saved back.
                oXMLDoc.PreserveWhitespace = True
                oXMLDoc.Load(sFilePath)

                sCurrentStep = "Finding Instances node in XML doc"
                ' GetElementsByTagName searches the whole document, and only the first Instances
                ' element found is used.
                Dim xnInstancesNodes As XmlNodeList = oXMLDoc.GetElementsByTagName("Instances")
                If xnInstancesNodes.Count = 0 Then
                    Throw New Exception("XML doc not in the expected format")
                End If

                sCurrentStep = "Reading instance/app combinations"
                Dim xnInstances As XmlNode = xnInstancesNodes(0)
                Dim xnlInstancesChildren As XmlNodeList = xnInstances.ChildNodes
                Dim xnInstance As XmlNode
                Dim xnlInstanceChildren As XmlNodeList
                Dim xnApp As XmlNode
                For nInstanceNodeCounter = 0 To xnlInstancesChildren.Count - 1
                    xnInstance = xnlInstancesChildren(nInstanceNodeCounter)

                    ' Child lists include whitespace and comment nodes, so only element nodes are
                    ' compared by name.
                    If xnInstance.NodeType = XmlNodeType.Element Then
                        ' Names are compared upper-cased, so the instance element's case need not
                        ' match the combo text.
                        If xnInstance.Name.ToUpper = sInstanceName.ToUpper Then
                            'This is the instance we need to look at. Now look for the app
                            xnlInstanceChildren = xnInstance.ChildNodes
                            For nAppNodeCounter = 0 To xnlInstanceChildren.Count - 1
                                xnApp = xnlInstanceChildren(nAppNodeCounter)

                                If xnApp.NodeType = XmlNodeType.Element Then
                                    If xnApp.Name.ToUpper = sAppName.ToUpper Then
                                        Dim xnlSettingsChildren As XmlNodeList = xnApp.ChildNodes
                                        Dim xnSetting As XmlNode
                                        Dim n As Integer
                                        For n = 0 To xnlSettingsChildren.Count - 1
                                            xnSetting = xnlSettingsChildren(n)

                                            If xnSetting.NodeType = XmlNodeType.Element Then
                                                ' Each setting element name is matched
                                                ' case-insensitively against the known keys.
                                                ' Elements with any other name are left as they are.
                                                If xnSetting.Name.ToUpper.Trim = ("MaxSecondsWaitInitSession").ToUpper Then
                                                    ' The control value is assigned straight to
                                                    ' InnerText and relies on implicit conversion to
                                                    ' text.
                                                    xnSetting.InnerText = nmSysSetSessTimeout.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("TargetNumRemoteProcesses").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetRemoteProcCount.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ClientLogLevel").ToUpper Then
                                                    If cbSysSetCliLogLev.SelectedIndex = -1 Then
                                                        cbSysSetCliLogLev.SelectedIndex = 0
                                                    End If
                                                    ' The level is stored one-based: the first combo
                                                    ' entry writes 1, and the third writes 3.
                                                    Dim nCliLogLev As Integer = cbSysSetCliLogLev.SelectedIndex + 1
                                                    xnSetting.InnerText = nCliLogLev
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerLogLevel").ToUpper Then
                                                    If cbSysSetServLogLev.SelectedIndex = -1 Then
                                                        cbSysSetServLogLev.SelectedIndex = 0
                                                    End If
                                                    Dim nServerLogLev As Integer = cbSysSetServLogLev.SelectedIndex + 1
                                                    xnSetting.InnerText = nServerLogLev
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerIdleThresh").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetServerIdleThresh.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerCallCountThresh").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetServerCallCountThresh.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerRunTimeThresh").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetServerRunTimeThresh.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("MaxSessionsPerServer").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetServerMaxConcurrSessions.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("SessionIdleThresh").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetSessionIdleThresh.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerLogRetention").ToUpper Then
                                                    xnSetting.InnerText = nmSysSetServerLogRetention.Value
                                                ElseIf xnSetting.Name.ToUpper.Trim = ("ServerDesktopInteract").ToUpper Then
                                                    ' bDesktopInteract becomes True only if the file has
                                                    ' this element and the box is checked. A file
                                                    ' without the element never triggers the job
                                                    ' creation below.
                                                    If chkSysSetServerDesktop.Checked Then
                                                        xnSetting.InnerText = "true"
                                                        bDesktopInteract = True
                                                    Else
                                                        xnSetting.InnerText = "false"
                                                    End If

                                                End If 'check for various settings
                                            End If
                                        Next
                                        ' Stops after the first matching app, so a duplicate app
                                        ' element later in the instance is not updated.
                                        Exit For
                                    End If 'check for app name
                                End If
                            Next
                            ' Stops after the first matching instance for the same reason.
                            Exit For
                        End If 'check for instance name
                    End If
                Next

                'check to see if we need to create a scheduled job
                If Not mbAllowDsktpInteract And bDesktopInteract Then
                    If Not Utils.DsktpInteractSchedJobExists(sSchedJobName) Then
                        Utils.CreateDsktpInteractSchedJob(sSchedJobName)
                        sSchedJobPath = msConfigPath & "CTDsktpInteract.exe"
                    End If
                End If

                ' The file is written only after all edits succeed. Any exception before this
                ' leaves the file unchanged, returns False and keeps mbSysSetTabChanged set.
                oXMLDoc.Save(sFilePath)
                SysSetSaveChanges = True
                mbSysSetTabChanged = False
            Catch ex As Exception
                ' sCurrentStep tells which stage failed, for example loading the file or finding
                ' the Instances node.
                MessageBox.Show("Error saving changes; " & sCurrentStep & "; " & ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sets mbAllowDsktpInteract if any listed system setting already allows desktop interaction.
    ''' It only ever sets the flag True, and if the list cannot be read it shows the error and
    ''' leaves the flag unchanged.
    ''' </summary>
    Private Sub SysSetInitDsktpInteractFlag()
        Try
            Dim oaSettingsList As New List(Of SysSettingsStruct)
            Dim sSettingsListErr As String = String.Empty
            Dim oSysSetting As SysSettingsStruct
            If Not GetSysSettingList(oaSettingsList, sSettingsListErr) Then Throw New Exception(sSettingsListErr)
            For Each oSysSetting In oaSettingsList
                If oSysSetting.ServerDesktopInteract Then
                    mbAllowDsktpInteract = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Error retrieving system settings: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Methods used by the Server Settings tab"

    ''' <summary>
    ''' Gives the add-setting dialog access to the return structure. btnServerSetAddSetting_Click
    ''' fills in instance and app before the dialog opens, and moServerSetAddSetting_FormClosed
    ''' reads Setting and SaveProcessed back after it closes.
    ''' </summary>
    Friend Property ServerSetAddAppReturn() As Utils.AddSettingReturnStruct
        Get
            ServerSetAddAppReturn = moServerSetAddSettingReturnStruct
        End Get
        Set(ByVal Value As Utils.AddSettingReturnStruct)
            moServerSetAddSettingReturnStruct = Value
        End Set
    End Property

    ''' <summary>
    ''' Code that puts back the previous index sets mbServerSetNoOpChangeInProg first. The guard
    ''' makes that re-entrant call return at once, so the user is not asked again.
    ''' </summary>
    Private Sub cbServerSetInstance_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbServerSetInstance.SelectedIndexChanged
        If cbServerSetInstance.SelectedIndex > -1 And Not mbServerSetNoOpChangeInProg Then
            Dim sCurrStep As String = String.Empty
            Dim bOKToChange As Boolean

            If mbServerSetTabChanged = False Then
                'Tab values have not been changed. A prompt to save changes is not necessary
                bOKToChange = True
            Else
                'Tab values have been changed
                'If an app and setting are selected then prompt the user to save changes
                If cbServerSetApp.SelectedIndex > -1 And cbServerSetSetting.SelectedIndex > -1 And Not mbServerSetNoOpChangeInProg Then
                    Dim dr As DialogResult
                    dr = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If dr = DialogResult.Cancel Then
                        'Return to box value to original and don't change selected box
                        mbServerSetNoOpChangeInProg = True
                        ' On Cancel, the combo goes back to the last accepted instance index, and
                        ' the apps and settings are not reloaded.
                        cbServerSetInstance.SelectedIndex = mbServerSetInstanceIndex
                        bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                        mbServerSetNoOpChangeInProg = False
                    ElseIf dr = DialogResult.No Then
                        'Set the appropriate flags and continue with no save
                        mbServerSetNoPromptSave = True
                        mbServerSetNoSetDataChangedFlag = True
                        mbServerSetTabChanged = False
                        bOKToChange = True
                    ElseIf dr = DialogResult.Yes Then
                        'Save the changes
                        Dim sSelectedInstance As String = String.Empty
                        ' The combo already shows the new instance, so the save must target the
                        ' last accepted index. Otherwise the edit would be written under the wrong
                        ' instance.
                        If mbServerSetInstanceIndex > -1 Then
                            'Always save the last good selected index
                            sSelectedInstance = cbServerSetInstance.Items(mbServerSetInstanceIndex).ToString
                        Else
                            Throw New System.Exception("Cannot identify instance to save")
                        End If
                        ' On success, ServerSetSaveChanges itself clears mbServerSetTabChanged. On
                        ' failure, the combo goes back just like Cancel.
                        If Not ServerSetSaveChanges(sSelectedInstance, cbServerSetApp.Text, cbServerSetSetting.Text) Then
                            'Return to box value to original and don't change selected box
                            mbServerSetNoOpChangeInProg = True
                            cbServerSetInstance.SelectedIndex = mbServerSetInstanceIndex
                            bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                            mbServerSetNoOpChangeInProg = False
                        Else
                            'Set the appropriate flags and continue
                            mbServerSetNoPromptSave = True
                            mbServerSetNoSetDataChangedFlag = True
                            bOKToChange = True
                        End If
                    End If
                Else
                    bOKToChange = True
                End If
            End If

            If bOKToChange Then
                'Retrieve apps
                mbServerSetInstanceIndex = cbServerSetInstance.SelectedIndex
                cbServerSetApp.Items.Clear()
                cbServerSetSetting.Items.Clear()
                Try
                    Dim sErrMsg As String = String.Empty
                    Dim sItem As String
                    Dim alFileList As New ArrayList
                    sCurrStep = "Getting list of applications for instance " & cbServerSetInstance.Text
                    ' The app list comes from SystemSettings.config for the chosen instance. A
                    ' non-empty error text is turned into an exception so it is reported with the
                    ' current step.
                    alFileList = Utils.GetAppNamesFromConfig("SystemSettings.config", cbServerSetInstance.Text, sErrMsg)
                    If sErrMsg.Length > 0 Then
                        Throw New System.Exception(sErrMsg)
                    End If
                    If alFileList.Count > 0 Then
                        alFileList.Sort(New SimpleStringComparer(False))
                        For Each sItem In alFileList
                            cbServerSetApp.Items.Add(sItem)
                        Next
                        ' Selecting the first app raises cbServerSetApp_SelectedIndexChanged. That
                        ' fills the setting combo, which in turn loads the first setting's value.
                        cbServerSetApp.SelectedIndex = 0
                    Else
                        'There are no settings, so clear the settings combo and the settings value text
                        cbServerSetApp.Text = String.Empty
                        cbServerSetSetting.Text = String.Empty
                        txtServerSetValue.Text = String.Empty
                    End If
                    ' Cleared only after the cascade has run, so the next change the user makes
                    ' will ask about saving again.
                    mbServerSetNoPromptSave = False
                    mbServerSetNoSetDataChangedFlag = False
                Catch ex As Exception
                    MessageBox.Show("Error selecting settings from ServerSettings.config; " & sCurrStep & "; " & ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the instance handler, one level down. It does not ask when
    ''' mbServerSetNoPromptSave was set by the instance handler's cascade. Setting names come from
    ''' ServerSettings.config for the current instance and app.
    ''' </summary>
    Private Sub cbServerSetApp_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbServerSetApp.SelectedIndexChanged
        If cbServerSetApp.SelectedIndex > -1 Then
            Dim sCurrStep As String = String.Empty
            Dim sErrMsg As String = String.Empty
            Dim bOKToChange As Boolean

            If cbServerSetApp.SelectedIndex > -1 And Not mbServerSetNoOpChangeInProg Then
                If mbServerSetTabChanged = False Then
                    'Tab values have not been changed. A prompt to save changes is not necessary
                    bOKToChange = True
                Else
                    'Tab values have been changed
                    If Not mbServerSetNoPromptSave Then
                        Dim dr As DialogResult
                        dr = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If dr = DialogResult.Cancel Then
                            'Return to box value to original and don't change selected box
                            mbServerSetNoOpChangeInProg = True
                            cbServerSetApp.SelectedIndex = mbServerSetAppIndex
                            bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                            mbServerSetNoOpChangeInProg = False
                        ElseIf dr = DialogResult.No Then
                            'Set the appropriate flags and continue with no save
                            mbServerSetNoSetDataChangedFlag = True
                            mbServerSetTabChanged = False
                            bOKToChange = True
                        ElseIf dr = DialogResult.Yes Then
                            'Save the changes
                            Dim sSelectedApp As String = String.Empty
                            ' The app combo already shows the new app, so the save uses the last
                            ' accepted app index together with the current instance and setting.
                            If mbServerSetAppIndex > -1 Then
                                'Always save the last good selected index
                                sSelectedApp = cbServerSetApp.Items(mbServerSetAppIndex).ToString
                            Else
                                Throw New System.Exception("Cannot identify app to save")
                            End If
                            If Not ServerSetSaveChanges(cbServerSetInstance.Text, sSelectedApp, cbServerSetSetting.Text) Then
                                'Return to box value to original and don't change selected box
                                mbServerSetNoOpChangeInProg = True
                                cbServerSetApp.SelectedIndex = mbServerSetAppIndex
                                bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                                mbServerSetNoOpChangeInProg = False
                            Else
                                'Set the appropriate flags and continue
                                mbServerSetNoSetDataChangedFlag = True
                                bOKToChange = True
                            End If
                        End If
                    End If
                End If

                If bOKToChange Then
                    mbServerSetAppIndex = cbServerSetApp.SelectedIndex
                    cbServerSetSetting.Items.Clear()
                    Try
                        Dim alSettingList As New ArrayList
                        sCurrStep = "Getting list of settings for app " & cbServerSetApp.Text
                        alSettingList = Utils.GetSettingNamesFromConfig("ServerSettings.config", cbServerSetInstance.Text, cbServerSetApp.Text, sErrMsg)
                        If sErrMsg.Length > 0 Then
                            Throw New System.Exception(sErrMsg)
                        End If
                        ' Choosing the first setting raises
                        ' cbServerSetSetting_SelectedIndexChanged, which loads its value into the
                        ' text box.
                        If alSettingList.Count > 0 Then
                            Dim sSettingName As String
                            alSettingList.Sort(New SimpleStringComparer(False))
                            For Each sSettingName In alSettingList
                                cbServerSetSetting.Items.Add(sSettingName)
                            Next
                            cbServerSetSetting.SelectedIndex = 0
                        Else
                            'There are no settings, so clear the settings combo and the settings value text
                            cbServerSetSetting.Text = String.Empty
                            txtServerSetValue.Text = String.Empty
                        End If
                        mbServerSetNoPromptSave = False
                        mbServerSetNoSetDataChangedFlag = False
                    Catch ex As Exception
                        MessageBox.Show("Error selecting settings from ServerSettings.config; " & sCurrStep & "; " & ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The value box is editable only while a setting is chosen. The rest follows the same prompt
    ''' pattern as the instance and app handlers.
    ''' </summary>
    Private Sub cbServerSetSetting_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbServerSetSetting.SelectedIndexChanged
        If cbServerSetSetting.SelectedIndex = -1 Then
            txtServerSetValue.Enabled = False
        Else
            txtServerSetValue.Enabled = True
            If cbServerSetSetting.SelectedIndex > -1 And Not mbServerSetNoOpChangeInProg Then
                Dim sCurrStep As String = String.Empty
                Dim bOKToChange As Boolean

                If mbServerSetTabChanged = False Then
                    'Tab values have not been changed. A prompt to save changes is not necessary
                    bOKToChange = True
                Else
                    'Tab values have been changed
                    If Not mbServerSetNoPromptSave Then
                        Dim dr As DialogResult
                        dr = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If dr = DialogResult.Cancel Then
                            'Return to box value to original and don't change selected box
                            mbServerSetNoOpChangeInProg = True
                            cbServerSetSetting.SelectedIndex = mbServerSetSettingIndex
                            bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                            mbServerSetNoOpChangeInProg = False
                        ElseIf dr = DialogResult.No Then
                            'Set the appropriate flags and continue with no save
                            mbServerSetNoSetDataChangedFlag = True
                            mbServerSetTabChanged = False
                            bOKToChange = True
                        ElseIf dr = DialogResult.Yes Then
                            'Save the changes
                            Dim sSelectedSetting As String = String.Empty
                            ' The combo already shows the new setting, so the save uses the last
                            ' accepted setting index.
                            If mbServerSetSettingIndex > -1 Then
                                'Always save the last good selected index
                                sSelectedSetting = cbServerSetSetting.Items(mbServerSetSettingIndex).ToString
                            Else
                                Throw New System.Exception("Cannot identify setting to save")
                            End If

                            If Not ServerSetSaveChanges(cbServerSetInstance.Text, _
                                                        cbServerSetApp.Text, sSelectedSetting) Then
                                'Return to box value to original and don't change selected box
                                mbServerSetNoOpChangeInProg = True
                                cbServerSetSetting.SelectedIndex = mbServerSetSettingIndex
                                bOKToChange = False 'Not necessary to set this, but doing so clarifies the action to be taken
                                mbServerSetNoOpChangeInProg = False
                            Else
                                'Set the appropriate flags and continue
                                mbServerSetNoSetDataChangedFlag = True
                                bOKToChange = True
                            End If
                        End If
                    End If
                End If

                If bOKToChange Then
                    mbServerSetSettingIndex = cbServerSetSetting.SelectedIndex
                    'Load the setting parameters into data entry fields
                    mbServerSetNoOpChangeInProg = True
                    ServerSetLoadAppSettingsFromXML(cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text)
                    mbServerSetNoOpChangeInProg = False
                    ' With the cascade done, these are reset so that later edits ask normally.
                    mbServerSetNoPromptSave = False
                    mbServerSetNoSetDataChangedFlag = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads the stored value, dropping edits. During the reload the no-op flag is not set, so
    ''' TextChanged marks the tab as changed, and the loader and the next line clear it again.
    ''' </summary>
    Private Sub btnServerSetRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerSetRevert.Click
        Dim dr As DialogResult
        If cbServerSetSetting.SelectedIndex > -1 Then
            dr = MessageBox.Show("Revert to last saved state?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr = DialogResult.OK Then
                'Since we are reloading the last state of the values, don't prompt to save changes
                ServerSetLoadAppSettingsFromXML(cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text)
                mbServerSetTabChanged = False
            End If
        Else
            MessageBox.Show("Please select a setting")
        End If
    End Sub

    Private Sub btnServerSetSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerSetSave.Click
        Dim dr As DialogResult
        If cbServerSetSetting.SelectedIndex > -1 Then
            dr = MessageBox.Show("Save Changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr = DialogResult.OK Then
                ' Failures are reported inside ServerSetSaveChanges, so only success needs a
                ' message here.
                If ServerSetSaveChanges(cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text) Then
                    MessageBox.Show("Save Complete")
                End If
            End If
        Else
            MessageBox.Show("Please select a setting")
        End If
    End Sub

    ''' <summary>
    ''' This is the only place that marks Server Settings edits as unsaved. Loads that run under the
    ''' no-op flag, or with no setting chosen, do not count.
    ''' </summary>
    Private Sub txtServerSetValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServerSetValue.TextChanged
        If mbServerSetNoOpChangeInProg = False And cbServerSetSetting.SelectedIndex > -1 Then
            mbServerSetTabChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the add-setting dialog after unsaved edits have been saved or dropped. If the tab is
    ''' changed and an app is chosen but no setting is, neither branch applies and the dialog does
    ''' not open. Cancel also leaves it closed.
    ''' </summary>
    Private Sub btnServerSetAddSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerSetAddSetting.Click
        Dim bOKToLaunchAddSetting As Boolean
        If mbServerSetTabChanged = False Or cbServerSetApp.SelectedIndex = -1 Then
            'No need to prompt a save if no values have been changed or the user has not yet selected an app from the dropdown
            bOKToLaunchAddSetting = True
        ElseIf mbServerSetTabChanged = True And cbServerSetSetting.SelectedIndex > -1 Then
            Dim dr As DialogResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            ' On No, the stored value is reloaded, which also clears mbServerSetTabChanged.
            If dr = DialogResult.No Then
                'Reload the app settings, undoing changes made, then continue on
                ServerSetLoadAppSettingsFromXML(cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text)
                bOKToLaunchAddSetting = True
            ElseIf dr = DialogResult.Yes Then
                ' If the save fails, the dialog stays closed and the edits remain.
                If ServerSetSaveChanges(cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text) Then
                    bOKToLaunchAddSetting = True
                End If
            End If
        End If
        If bOKToLaunchAddSetting Then
            ' Resets the structure to its default first, so no Setting or SaveProcessed value is
            ' left over from an earlier dialog. Then it passes the current instance and app.
            moServerSetAddSettingReturnStruct = Nothing
            moServerSetAddSettingReturnStruct.InstanceName = cbServerSetInstance.Text
            moServerSetAddSettingReturnStruct.AppName = cbServerSetApp.Text
            ' The dialog is shown modally. moServerSetAddSetting_FormClosed runs when it closes
            ' and handles the result.
            moServerSetAddSetting = New ServerSetAddSetting(Me)
            moServerSetAddSetting.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Asks the user, then deletes the setting node from ServerSettings.config for the current
    ''' instance and app. The combo entry is removed only if the file change succeeded.
    ''' </summary>
    Private Sub btnServerSetDeleteSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerSetDeleteSetting.Click
        If cbServerSetSetting.SelectedIndex = -1 Then
            MessageBox.Show("Please select a setting to delete")
        Else
            Dim sErrMsg As String = String.Empty
            Dim dr As DialogResult = MessageBox.Show("Are you sure you want to delete this setting?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr = DialogResult.Yes Then
                If Not Utils.RemoveSettingNameNode("ServerSettings.config", cbServerSetInstance.Text, cbServerSetApp.Text, cbServerSetSetting.Text, sErrMsg) Then
                    MessageBox.Show("Error completing delete operation: " & sErrMsg)
                Else
                    ' The combo entry is removed only after the file delete has succeeded, so the
                    ' list keeps matching the file. An unsaved edit belonged to the deleted setting.
                    mbServerSetTabChanged = False
                    cbServerSetSetting.Items.RemoveAt(cbServerSetSetting.SelectedIndex)
                    If cbServerSetSetting.Items.Count > 0 Then
                        ' Selecting the first remaining setting raises the setting handler, which
                        ' loads that value. The changed flag was cleared just before, so no prompt
                        ' appears.
                        cbServerSetSetting.SelectedIndex = 0
                    Else
                        'There are no settings, so clear the settings combo and the settings value text
                        cbServerSetSetting.Text = String.Empty
                        txtServerSetValue.Text = String.Empty
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the new setting to the combo only if the dialog reported a non-empty name and
    ''' SaveProcessed. The dialog is disposed in every case.
    ''' </summary>
    Private Sub moServerSetAddSetting_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moServerSetAddSetting.FormClosed
        'Add the setting to the settings combo and make it selected
        Dim sSetting As String = String.Empty

        Try
            ' The exception guard leaves sSetting empty if reading the returned name throws, and
            ' the add is then skipped.
            sSetting = moServerSetAddSettingReturnStruct.Setting
        Catch ex As Exception

        End Try
        If sSetting IsNot Nothing AndAlso sSetting.Length > 0 AndAlso moServerSetAddSettingReturnStruct.SaveProcessed Then
            'If a selection is returned, add it to the settings combo in sorted order.
            Dim alSortedSettingItems As New ArrayList
            ' Rebuilds the list with the new name so the combo stays sorted the same way as when
            ' it was filled.
            For Each s As String In cbServerSetSetting.Items
                alSortedSettingItems.Add(s)
            Next
            alSortedSettingItems.Add(sSetting)
            alSortedSettingItems.Sort(New SimpleStringComparer(False))
            Dim nIndex As Integer
            Dim nNewAppIndex As Integer
            ' The no-op flag keeps the setting handler quiet while the combo is cleared and
            ' refilled.
            mbServerSetNoOpChangeInProg = True
            cbServerSetSetting.Items.Clear()
            For Each s As String In alSortedSettingItems
                cbServerSetSetting.Items.Add(s)
                ' Records where the new name lands. Adding B to A, C sorts to A, B, C, so
                ' nNewAppIndex becomes 1. If the name was already in the list, the index of the
                ' last equal entry is kept.
                If s = sSetting Then nNewAppIndex = nIndex
                nIndex += 1
            Next
            mbServerSetNoOpChangeInProg = False
            ' Set after the flag is cleared, so the setting handler runs and loads the new
            ' setting's value.
            cbServerSetSetting.SelectedIndex = nNewAppIndex
        End If
        moServerSetAddSetting.Dispose()
    End Sub

    ''' <summary>
    ''' Decrypts all settings for the instance and app into a hashtable and shows the requested one
    ''' in the value box. The lookup uses the upper-cased setting name. If the name is missing or
    ''' decryption fails, an error is shown and the text box keeps its old text.
    ''' </summary>
    Private Sub ServerSetLoadAppSettingsFromXML(ByVal sInstanceName As String, _
                                                ByVal sAppName As String, _
                                                ByVal sSettingName As String)
        Dim sConfigFilePath As String
        Dim sCurrStep As String = String.Empty
        Dim sErrMsg As String = String.Empty

        Try
            sConfigFilePath = msConfigPath & "ServerSettings.config"
            Dim htAppSettingsHash As New Hashtable
            If Not LanviTra.FileCryptUtil.GetDecryptedSettings(sConfigFilePath, sInstanceName, sAppName, htAppSettingsHash, sErrMsg) Then
                Throw New System.Exception(sErrMsg)
            End If

            If htAppSettingsHash.Item(sSettingName.ToUpper) Is Nothing Then
                Throw New System.Exception("Setting " & sSettingName & " not found in config file")
            Else
                txtServerSetValue.Text = CType(htAppSettingsHash.Item(sSettingName.ToUpper), String)
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading config settings; " & sCurrStep & "; " & ex.Message)
        End Try
        ' Runs even when loading failed, so the tab is always marked unchanged afterwards.
        mbServerSetTabChanged = False
    End Sub

    ''' <summary>
    ''' Makes no checks: the result is True on every call, so ServerSetSaveChanges always goes on to
    ''' write.
    ''' </summary>
    Private Function ServerSetValidateForSave() As Boolean
        ServerSetValidateForSave = True
        Dim sErrMsgs As String = String.Empty

        If Not ServerSetValidateForSave Then
            MessageBox.Show(sErrMsgs)
        End If
    End Function

    ''' <summary>
    ''' Encrypts the text box value and writes it under the given instance, app and setting in
    ''' ServerSettings.config. The combo handlers pass the previously accepted item for the combo
    ''' that just changed. Returns True and clears mbServerSetTabChanged only on success, and shows
    ''' any error itself so callers need only check the result.
    ''' </summary>
    Private Function ServerSetSaveChanges(ByVal sInstanceName As String, _
                                          ByVal sAppName As String, _
                                          ByVal sSettingName As String) As Boolean
        ServerSetSaveChanges = False
        Dim sCurrStep As String = String.Empty
        Dim sErrMsg As String = String.Empty
        Dim sConfigFilePath As String

        If ServerSetValidateForSave() Then
            Try
                sConfigFilePath = msConfigPath & "ServerSettings.config"
                If Not LanviTra.FileCryptUtil.SetEncryptedSetting(sConfigFilePath, sInstanceName, sAppName, sSettingName, txtServerSetValue.Text, sErrMsg) Then
                    MessageBox.Show("Error saving setting: " & sErrMsg)
                    ' On a reported failure the result stays False and the changed flag stays set,
                    ' so callers put the previous selection back.
                    Exit Function
                End If
                ServerSetSaveChanges = True
                mbServerSetTabChanged = False
            Catch ex As Exception
                MessageBox.Show("Error saving changes; " & sCurrStep & "; " & ex.Message)
            End Try
        End If
    End Function


#End Region

#Region "Methods used by the Logic Settings tab"

    ''' <summary>
    ''' Same role as ServerSetAddAppReturn, holding the structure for the logic-settings add dialog.
    ''' </summary>
    Friend Property LogicSetAddAppReturn() As Utils.AddSettingReturnStruct
        Get
            LogicSetAddAppReturn = moLogicSetAddSettingReturnStruct
        End Get
        Set(ByVal Value As Utils.AddSettingReturnStruct)
            moLogicSetAddSettingReturnStruct = Value
        End Set
    End Property

#End Region

End Class
