''' <summary>
''' Dialog that collects a new argument name for a published routine. Save checks that the trimmed
''' name is non-empty and passes LanviTra.Common.StringIsNonHTMLChars, then asks for confirmation.
''' Only a Yes answer writes the trimmed name to the parent CTGUI's PubRtAddArgReturn.
''' </summary>
Public Class PubRtAddArg

    Private moParentForm As CTGUI

    Public Sub New(ByRef oParentForm As CTGUI)
        InitializeComponent()
        moParentForm = oParentForm
    End Sub

    Private Sub btnAddRtArgSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRtArgSave.Click
        If txtAddRtArgName.Text.Trim.Length = 0 Then
            MessageBox.Show("Please enter an argument name")
        ElseIf Not LanviTra.Common.StringIsNonHTMLChars(txtAddRtArgName.Text.Trim) Then
            MessageBox.Show("Please do not use special characters in the argument name")
        Else
            Dim dlgResult As DialogResult
            dlgResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            ' No closes without writing a value, while Cancel falls through and leaves the dialog
            ' open for editing.
            If dlgResult = DialogResult.No Then
                Me.Close()
            ElseIf dlgResult = DialogResult.Yes Then

                ' The trimmed text is used, so "  x " is stored as "x".
                moParentForm.PubRtAddArgReturn = txtAddRtArgName.Text.Trim
                Me.Close()
            End If
        End If

    End Sub

    Private Sub btnAddRtArgCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRtArgCancel.Click
        Me.Close()
    End Sub

End Class
