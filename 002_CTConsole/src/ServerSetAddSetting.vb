''' <summary>
''' Dialog that adds a new setting name under an existing instance and application in
''' ServerSettings.config. The constructor reads the instance and application from the parent form's
''' ServerSetAddAppReturn structure, so the parent must fill that structure before it creates the
''' dialog. On save, the dialog asks for confirmation, runs ValidateSettingName and writes the node
''' through Utils.AddNewSettingNameNode. It then replaces the parent's structure with one holding
''' the new setting and SaveProcessed = True, which lets the parent tell a completed add from a
''' cancelled one after the dialog closes.
''' </summary>
Public Class ServerSetAddSetting

    ''' <summary>
    ''' Parent form that serves as both input and output: its ServerSetAddAppReturn gives the target
    ''' instance and application, and it receives the result structure after a successful save.
    ''' </summary>
    Private moParentForm As CTGUI

    Public Sub New(ByRef oParentForm As CTGUI)

        ' This call is required by the designer.
        InitializeComponent()

        moParentForm = oParentForm

        'Prepopulate app name and instance name
        Me.txtInstance.Text = moParentForm.ServerSetAddAppReturn.InstanceName
        Me.txtApp.Text = moParentForm.ServerSetAddAppReturn.AppName

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnCancel.Click

        ' Closes without touching the parent's structure, so the parent sees whatever it put there
        ' itself.
        Me.Close()

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnSave.Click

        Dim oResult As DialogResult
        Dim sError As String = ""
        Dim sSettingName As String = ""
        Dim oResultStruct As Utils.AddSettingReturnStruct

        'Ask user if they want to save changes
        oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        ' Cancel matches neither branch, so the dialog stays open and the user can keep editing.
        If oResult = Windows.Forms.DialogResult.No Then

            Me.Close()

        ElseIf oResult = Windows.Forms.DialogResult.Yes Then

            'Validate setting name
            If ValidateSettingName() = False Then
                ' Validation has already shown its own message, so the dialog simply stays open.
                Exit Sub
            End If

            ' Trimmed in the same way as in ValidateSettingName, so the name that is saved is the
            ' one that was checked.
            sSettingName = Me.txtSetting.Text.Trim

            'Add
            If Utils.AddNewSettingNameNode("ServerSettings.config", _
                                            moParentForm.ServerSetAddAppReturn.InstanceName, _
                                            moParentForm.ServerSetAddAppReturn.AppName, _
                                            sSettingName, _
                                            sError) = False Then

                ' On failure the dialog stays open and the parent's structure is left unchanged.
                MessageBox.Show(sError)
                Exit Sub

            End If

            'Success, return the new setting structure
            oResultStruct = New Utils.AddSettingReturnStruct
            ' A new structure is built, not edited in place, so the parent's previous values are
            ' fully replaced.
            With oResultStruct
                .InstanceName = moParentForm.ServerSetAddAppReturn.InstanceName
                .AppName = moParentForm.ServerSetAddAppReturn.AppName
                .Setting = sSettingName
                .SaveProcessed = True
            End With

            'Set the application name return struct so it can be checked by the calling form
            moParentForm.ServerSetAddAppReturn = oResultStruct

            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed name is non-blank, has only letters, digits and
    ''' underscores, is not a reserved tag name and does not match an existing setting of this
    ''' instance and application.
    ''' </summary>
    Private Function ValidateSettingName() As Boolean

        Dim sError As String = ""
        Dim sTask As String = ""
        Dim sNewSettingName As String
        Dim sSettingName As String
        Dim oReservedNames As ArrayList
        Dim oExistingNames As ArrayList
        Dim bNameAlreadyExists As Boolean

        Try

            sNewSettingName = Me.txtSetting.Text.Trim

            'Check for blank name
            If sNewSettingName.Length = 0 Then
                MessageBox.Show("Setting name cannot be blank")
                Return False
            End If

            'Check for invalid characters
            If LanviTra.Common.StringIsAlphaNumericOrUBar(sNewSettingName) = False Then
                MessageBox.Show("Setting name must only contain A-Z, 0-9, _")
                Return False
            End If

            'Check for reserved names
            oReservedNames = Utils.GetReservedXMLTagNames()
            ' A Nothing result is treated as an empty reserved list, so the check passes instead
            ' of failing.
            If oReservedNames Is Nothing Then oReservedNames = New ArrayList
            ' The name is upper-cased before the lookup, so only upper-case entries in the
            ' reserved list can ever match.
            If oReservedNames.Contains(sNewSettingName.ToUpper) = True Then
                MessageBox.Show(sNewSettingName & " is a reserved word within the config file.  Please enter a different name.")
                Return False
            End If

            'Get existing names, and look for conflict
            sError = ""
            oExistingNames = New ArrayList
            sTask = "Getting list of settings for instance " & moParentForm.ServerSetAddAppReturn.InstanceName & ", app " & moParentForm.ServerSetAddAppReturn.AppName
            oExistingNames = Utils.GetSettingNamesFromConfig("ServerSettings.config", moParentForm.ServerSetAddAppReturn.InstanceName, moParentForm.ServerSetAddAppReturn.AppName, sError)
            ' A lookup error is thrown so that the Catch block reports it together with sTask.
            If sError.Length > 0 Then Throw New Exception(sError)

            bNameAlreadyExists = False
            For Each sSettingName In oExistingNames

                ' The comparison ignores case, so "Timeout" conflicts with an existing "TIMEOUT".
                If sNewSettingName.ToUpper = sSettingName.ToUpper Then
                    MessageBox.Show("Setting name is already in use.  Please enter a different name.")
                    bNameAlreadyExists = True
                    Exit For
                End If

            Next

            If bNameAlreadyExists = True Then Return False

            Return True

        Catch oExcept As Exception

            ' After this message the function ends with no Return, so it returns False, the
            ' default for Boolean, and the save is blocked.
            MessageBox.Show("Error in validation: " & sTask & "; " & oExcept.Message)

        End Try

    End Function


End Class
