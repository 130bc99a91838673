' A dialog collects a new test case name, checks it, and adds it to TestRoutines.config through
' Utils, then hands the result back to the CTGUI form that opened it. On save it asks for
' confirmation, runs ValidateTestCaseName, and calls Utils.AddNewTestCaseNode. Only when that call
' succeeds does it write a return struct into the parent's TRAddTestCaseReturnStruct and close.
Imports LanviTra

Partial Public Class TRAddTestCase

    'member variables
    Private moParentForm As CTGUI

    'constructor
    Public Sub New(ByRef oParentForm As CTGUI)
        InitializeComponent()
        ' Kept so btnSave can return its result and validation can read SysSetAddAppReturn from
        ' the same form.
        moParentForm = oParentForm
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim sMessage As String
        ' Yes saves and No closes without saving; Cancel matches neither branch, so the dialog
        ' stays open for more edits.
        Dim eAns As DialogResult = System.Windows.Forms.MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If eAns = Windows.Forms.DialogResult.No Then
            Me.Close()
        ElseIf eAns = Windows.Forms.DialogResult.Yes Then
            If ValidateTestCaseName() = True Then
                Dim sErr As String = String.Empty
                Dim sTestCase As String = Me.txtTestCase.Text.Trim
                ' On failure the dialog stays open with the entered name so the user can retry,
                ' and sErr carries the reason from Utils.
                If Not Utils.AddNewTestCaseNode(sTestCase, sErr) Then
                    sMessage = "Error completing add operation in TestRoutines.config: " & sErr
                    System.Windows.Forms.MessageBox.Show(sMessage)
                Else
                    Dim oReturnStruct As New Utils.TRAddTestCaseReturnStruct
                    oReturnStruct.TestCaseName = sTestCase
                    oReturnStruct.SaveProcessed = True
                    ' Set only after the config write succeeded, so SaveProcessed True on the
                    ' parent's struct means the node was added.
                    moParentForm.TRAddTestCaseReturnStruct = oReturnStruct
                    Me.Close()
                End If
            End If
        End If
    End Sub

    Private Function ValidateTestCaseName() As Boolean
        ValidateTestCaseName = False
        Dim bError As Boolean
        Dim sMsg As String = String.Empty
        Dim sMessage As String
        Try
            'Test Case name validation
            Dim sTestCase As String = Me.txtTestCase.Text.Trim
            If sTestCase.Length = 0 Then
                sMessage = "Test Case name cannot be blank"
                System.Windows.Forms.MessageBox.Show(sMessage)
                Return False
            End If
            If Common.StringIsAlphaNumeric(sTestCase) = False Then
                sMessage = "Test Case name must only contain A-Z, 0-9"
                System.Windows.Forms.MessageBox.Show(sMessage)
                Return False
            End If
            Dim sReservedWords As ArrayList = Utils.GetReservedXMLTagNames()
            If sReservedWords Is Nothing Then sReservedWords = New ArrayList
            ' The name is upper-cased before matching, so 'step' is rejected only if the list
            ' holds 'STEP'; a Nothing list was replaced above, so this check then passes.
            If sReservedWords.Contains(sTestCase.ToUpper) = True Then
                sMessage = sTestCase & " is a reserved word within the config file.  Please enter a different name."
                System.Windows.Forms.MessageBox.Show(sMessage)
                Return False
            End If

            'check that this name is not already being used
            Dim sErr As String = String.Empty
            Dim alTestCaseNames As New ArrayList
            sMsg = "Getting list of applications for instance " & moParentForm.SysSetAddAppReturn.InstanceName
            alTestCaseNames = Utils.GetTestCaseNamesFromConfig(sErr)
            If (sErr.Length > 0) Then Throw New Exception(sErr)
            For Each sTestCaseName As String In alTestCaseNames
                ' Case-insensitive, so 'Login' collides with an existing 'LOGIN'.
                If sTestCase.ToUpper = sTestCaseName.ToUpper Then
                    sMessage = "Test Case name is already in use.  Please enter a different name."
                    System.Windows.Forms.MessageBox.Show(sMessage)
                    bError = True
                    Exit For
                End If
            Next
            If bError = True Then Return False

            ValidateTestCaseName = True

        Catch ex As Exception
            ' Any thrown error, including a lookup failure from sErr, ends up here; the function
            ' keeps the False set at the top, so the caller skips the save.
            sMessage = "Error in validation: " & sMsg & "; " & ex.Message
            System.Windows.Forms.MessageBox.Show(sMessage)
        End Try
    End Function
End Class
