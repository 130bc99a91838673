''' <summary>
''' Dialog that adds a new application name under an existing instance. The constructor takes the
''' instance from the parent form's SysSetAddAppReturn structure. On save, the dialog asks for
''' confirmation, validates the name against SystemSettings.config, and adds an application node to
''' four system config files in a fixed order. Only when all four adds succeed does it put a new
''' structure with SaveProcessed = True back on the parent and close.
''' </summary>
Public Class SysSetAddApp

    ''' <summary>
    ''' Parent form whose SysSetAddAppReturn supplies the instance name and receives the result
    ''' structure.
    ''' </summary>
    Private moParentForm As CTGUI

    Public Sub New(ByRef oParentForm As CTGUI)

        ' This call is required by the designer.
        InitializeComponent()

        ' The parent's SysSetAddAppReturn must already hold the instance name, because it is read
        ' on the next line and again during save and validation.
        moParentForm = oParentForm

        'Prepopulate instance name
        Me.txtInstance.Text = moParentForm.SysSetAddAppReturn.InstanceName

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnCancel.Click

        ' Closes without setting a result, so the parent's SaveProcessed keeps whatever value it
        ' had before.
        Me.Close()

    End Sub


    Private Sub btnSave_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnSave.Click

        Dim oResult As DialogResult
        Dim sError As String = ""
        Dim sAppName As String = ""
        Dim sFileName As String
        Dim bAddException As Boolean = False
        Dim oResultStruct As Utils.SysSetAddAppReturnStruct
        Dim oSysConfigs As ArrayList

        'Ask user if they want to save changes
        oResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        ' Cancel falls through both branches and leaves the dialog open.
        If oResult = Windows.Forms.DialogResult.No Then

            Me.Close()

        ElseIf oResult = Windows.Forms.DialogResult.Yes Then

            'Validate app name
            If ValidateAppName() = False Then
                Exit Sub
            End If

            ' Uses the same trimmed text that ValidateAppName checked.
            sAppName = Me.txtApp.Text.Trim

            'Create the array list of system config files in which to add apps (Cloud 2.0 3849)
            oSysConfigs = New ArrayList
            ' The files are processed in list order, so an error in a later file is reached only
            ' after the earlier files have already had the node added.
            oSysConfigs.Add("ManageEvents.config")
            oSysConfigs.Add("LogicSettings.config")
            oSysConfigs.Add("ServerSettings.config")
            oSysConfigs.Add("SystemSettings.config")

            For Each sFileName In oSysConfigs

                ' The error is cleared before each file, so each message names only that file's
                ' failure.
                sError = ""
                If Utils.AddNewAppNameNode(sFileName, moParentForm.SysSetAddAppReturn.InstanceName, sAppName, sError) = False Then
                    MessageBox.Show("Error completing add operation in " & sFileName & ": " & sError)
                    bAddException = True
                    ' Stops at the first failure. Files after it are not attempted, and the dialog
                    ' stays open.
                    Exit For
                End If

            Next

            'Success, return the new application structure
            If bAddException = False Then

                ' Reached only when all four files accepted the new node.
                oResultStruct = New Utils.SysSetAddAppReturnStruct
                With oResultStruct
                    .InstanceName = moParentForm.SysSetAddAppReturn.InstanceName
                    .AppName = sAppName
                    .SaveProcessed = True
                End With

                'Set the application name return struct so it can be checked by the calling form
                moParentForm.SysSetAddAppReturn = oResultStruct

                Me.Close()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed name is non-blank, strictly alphanumeric (no underscore,
    ''' unlike setting names), not a reserved tag name and not already an application of this
    ''' instance.
    ''' </summary>
    Private Function ValidateAppName() As Boolean

        Dim sError As String = ""
        Dim sTask As String = ""
        Dim sNewAppName As String
        Dim sAppName As String
        Dim oReservedNames As ArrayList
        Dim oExistingNames As ArrayList
        Dim bNameAlreadyExists As Boolean

        Try

            sNewAppName = Me.txtApp.Text.Trim

            'Check for blank name
            If sNewAppName.Length = 0 Then
                MessageBox.Show("Application name cannot be blank")
                Return False
            End If

            'Check for invalid characters
            If LanviTra.Common.StringIsAlphaNumeric(sNewAppName) = False Then
                MessageBox.Show("Application name must only contain A-Z, 0-9")
                Return False
            End If

            'Check for reserved names
            oReservedNames = Utils.GetReservedXMLTagNames()
            ' A Nothing reserved list is replaced with an empty one, so the reserved check is
            ' skipped.
            If oReservedNames Is Nothing Then oReservedNames = New ArrayList
            If oReservedNames.Contains(sNewAppName.ToUpper) = True Then
                MessageBox.Show(sNewAppName & " is a reserved word within the config file.  Please enter a different name.")
                Return False
            End If

            'Get existing names, and look for conflict
            sError = ""
            oExistingNames = New ArrayList
            sTask = "Getting list of applications for instance " & moParentForm.SysSetAddAppReturn.InstanceName
            ' Existing names are read only from SystemSettings.config, even though the add writes
            ' to four files.
            oExistingNames = Utils.GetAppNamesFromConfig("SystemSettings.config", moParentForm.SysSetAddAppReturn.InstanceName, sError)
            If sError.Length > 0 Then Throw New Exception(sError)

            bNameAlreadyExists = False
            For Each sAppName In oExistingNames

                ' Case-insensitive match, so "Billing" is rejected if "BILLING" already exists.
                If sNewAppName.ToUpper = sAppName.ToUpper Then
                    MessageBox.Show("Application name is already in use.  Please enter a different name.")
                    bNameAlreadyExists = True
                    Exit For
                End If

            Next

            If bNameAlreadyExists = True Then Return False

            Return True

        Catch oExcept As Exception

            ' The function then ends with no Return, so it yields False and the save does not go
            ' ahead.
            MessageBox.Show("Error in validation: " & sTask & "; " & oExcept.Message)

        End Try

    End Function

End Class
