''' <summary>
''' Dialog that lets the user pick a registered routine that is not yet published and hand it back
''' to the parent CTGUI. The constructor fills the combo box from
''' LanviTra.Common.GetUnPublishedRoutines. Save writes the chosen text to PubRtAddRoutineReturn
''' only on a Yes confirmation.
''' </summary>
Public Class PubRtAddRoutine

    Private moParentForm As CTGUI

    Public Sub New(ByRef oParentForm As CTGUI)

        InitializeComponent()

        moParentForm = oParentForm

        ' The combo box must be filled before the count check below, or the empty-list label would
        ' always be shown.
        PopulateUnPublishedRoutines()

        If cbAddRtPubRoutine.Items.Count = 0 Then
            lblAddRtPubNoneAvail.Text = "There are no registered routines from the " & vbCrLf & _
                "Manage Routines tab which are not already" & vbCrLf & _
                "published on the Published Routines tab"
        End If

    End Sub

    Private Sub PopulateUnPublishedRoutines()

        Dim sFromGetUnPublishedRoutines As String
        Dim sRtnList As Generic.List(Of String)
        Dim sRtName As String
        Dim sMessage As String = String.Empty

        Try

            sFromGetUnPublishedRoutines = String.Empty
            sRtnList = New Generic.List(Of String)
            sRtName = String.Empty

            sMessage = "Getting list of unpublished routines"
            ' The call signals failure by returning False and puts its error text in the string
            ' argument; throwing it routes that text to the catch, prefixed with the current step.
            If Not LanviTra.Common.GetUnPublishedRoutines(sRtnList, sFromGetUnPublishedRoutines) Then
                Throw New System.Exception(sFromGetUnPublishedRoutines)
            End If

            For Each sRtName In sRtnList
                cbAddRtPubRoutine.Items.Add(sRtName)
            Next

            ' With no routines there is nothing to publish, so Save is disabled.
            If sRtnList.Count = 0 Then
                btnAddRtPubSave.Enabled = False
            End If

        Catch excep As Exception
            MessageBox.Show(sMessage & "; " & excep.Message)
        End Try

    End Sub

    Private Sub btnAddRtPubSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRtPubSave.Click
        If cbAddRtPubRoutine.Text.Length = 0 Then
            MessageBox.Show("Please select a routine to publish")
        Else
            Dim dlgResult As DialogResult
            dlgResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            ' No closes without writing a value, while Cancel leaves the dialog open.
            If dlgResult = DialogResult.No Then
                Me.Close()
            ElseIf dlgResult = DialogResult.Yes Then
                moParentForm.PubRtAddRoutineReturn = cbAddRtPubRoutine.Text
                Me.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Closing here leaves PubRtAddRoutineReturn unset by this dialog.
    ''' </summary>
    Private Sub btnAddRtPubCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRtPubCancel.Click
        Me.Close()

    End Sub

End Class
