Imports LanviTra
Imports CTCSUtils

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets the FormClosed handlers below pick up each dialog's result.
    ''' </summary>
    Private WithEvents moPubRtAddRoutine As PubRtAddRoutine
    Private WithEvents moPubRtAddArg As PubRtAddArg


    Private Sub btnPubRtPublishNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtPublishNew.Click

        Dim lbNoSave As Boolean
        Dim loResult As DialogResult
        Dim lbFillArgsTabOnly As Boolean

        If Not mbPubRtRoutineChanged And Not mbPubRtArgChanged Then
            lbNoSave = True
        Else
            'they're about to create a new publication - capture any changes they might want to make to the one that's displayed now.
            loResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If loResult = Windows.Forms.DialogResult.No Then
                lbNoSave = True
            ElseIf loResult = Windows.Forms.DialogResult.Yes Then
                Dim lsMessage As String = String.Empty
                ' The first argument to PubRtSaveChanges asks for only the arguments tab to be
                ' refilled. It is True when only an argument edit is pending.
                If Not mbPubRtRoutineChanged Then
                    ' Current routine isn't changed, but the current *argument* change needs to be saved, so fill the args tab only
                    lbFillArgsTabOnly = True
                End If
                ' On Yes, lbNoSave stays False, so the add dialog is not opened in this click.
                ' Only the unchanged path and the No answer reach it below.
                If Not PubRtSaveChanges(lbFillArgsTabOnly, False, lsMessage) Then
                    MessageBox.Show(lsMessage)
                End If
            Else
                'they selected cancel.  Do nothing.
            End If
        End If

        If lbNoSave Then
            ' moPubRtAddRoutine_FormClosed acts only on a non-empty value. Clearing the value here
            ' keeps an earlier name from being added again when the dialog closes without setting
            ' it.
            msPubRtAddRoutineReturn = String.Empty
            ' Assigning a new instance to this WithEvents field moves the FormClosed handler to
            ' the new dialog.
            moPubRtAddRoutine = New PubRtAddRoutine(Me)
            moPubRtAddRoutine.ShowDialog()
            moPubRtAddRoutine.Dispose()
        End If


    End Sub

    Private Sub btnPubRtNewArg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtNewArg.Click

        Dim lbTabChangeOnly As Boolean
        Dim lbSaveFirst As Boolean
        Dim lsMessage As String
        lsMessage = String.Empty

        If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            If tcPubRtArgs.SelectedIndex = 0 Then
                ' lbTabChangeOnly is True only for the inputs tab. It chooses which list row
                ' receives the saved description below.
                If lvPubRtInArgs.SelectedIndices.Count > 0 And mbPubRtArgChanged Then
                    'if the desc's been changed, both tabs will have to be filled, otherwise treat it like a purely tab changes operation
                    lbSaveFirst = True
                    lbTabChangeOnly = True
                End If
            Else
                If lvPubRtOutArgs.SelectedIndices.Count > 0 And mbPubRtArgChanged Then
                    lbSaveFirst = True
                End If
            End If

            If lbSaveFirst Then
                'Save any changes that might need to be made to the selected argument.  Do not reload either tab (yet) as about to create a new argument.
                If Not PubRtSaveChanges(True, False, lsMessage) Then
                    MessageBox.Show(lsMessage)
                Else
                    If lbTabChangeOnly Then
                        'reflect the description change on the screen
                        lvPubRtInArgs.Items.Item(lvPubRtInArgs.SelectedIndices(0)).SubItems(1).Text = txtPubRtArgDescr.Text
                    Else
                        lvPubRtOutArgs.Items.Item(lvPubRtOutArgs.SelectedIndices(0)).SubItems(1).Text = txtPubRtArgDescr.Text
                    End If

                End If
            End If

            msPubRtAddArgReturn = String.Empty
            moPubRtAddArg = New PubRtAddArg(Me)
            moPubRtAddArg.ShowDialog()
            moPubRtAddArg.Dispose()
        End If
    End Sub

    Private Sub btnPubRtDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtDelete.Click
        Dim lsPubID As String
        Dim lsMessage As String
        Dim loResult As DialogResult

        If lvPubRtPublishedRoutines.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select a publication to delete.")
        Else
            loResult = MessageBox.Show("Are you sure you want to delete this publication?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If loResult = Windows.Forms.DialogResult.Yes Then
                ' SubItems(0) holds the publication ID, which every Utils and Common call uses as
                ' the key.
                lsPubID = lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text

                lsMessage = String.Empty

                If Not Utils.RemoveRoutinePubNode(lsPubID, lsMessage) Then
                    MessageBox.Show(lsMessage)
                Else
                    ' The list is reloaded before the form is cleared, so no deleted row stays
                    ' selected.
                    PubRtLoadPublishedRoutines(True, miPubRtTabSortColumn, True, String.Empty)
                    PubRtClearForm()
                End If
            End If
        End If
    End Sub

    Private Sub btnPubRtDeleteArg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtDeleteArg.Click
        Dim lbIsInArg As Boolean
        Dim lsMessage As String
        Dim loResult As DialogResult
        Dim lsPubID As String
        Dim lsArgName As String
        Dim liIndex As Integer = -1

        lsMessage = String.Empty

        ' Tab 0 holds input arguments and tab 1 output arguments, here and in every handler.
        If tcPubRtArgs.SelectedIndex = 0 And lvPubRtInArgs.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select an argument to delete.")
        ElseIf tcPubRtArgs.SelectedIndex = 1 And lvPubRtOutArgs.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select an argument to delete.")
        Else
            loResult = MessageBox.Show("Are you sure you want to delete this argument?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If loResult = Windows.Forms.DialogResult.Yes Then
                If tcPubRtArgs.SelectedIndex = 0 Then
                    lbIsInArg = True
                    liIndex = lvPubRtInArgs.SelectedIndices(0)
                Else
                    lbIsInArg = False
                    liIndex = lvPubRtOutArgs.SelectedIndices(0)
                End If

                lsPubID = lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text
                ' The row position is passed as the argument index, so this relies on the list
                ' order matching the stored order. The move handlers keep the two in step through
                ' PubRtReplaceArgs.
                If Not Utils.RemoveRoutineArgNode(lsPubID, lbIsInArg, liIndex, lsMessage) Then
                    MessageBox.Show(lsMessage)
                Else
                    'remove the row from the listview
                    If lbIsInArg Then
                        lvPubRtInArgs.Items.RemoveAt(lvPubRtInArgs.SelectedIndices(0))
                    Else
                        lvPubRtOutArgs.Items.RemoveAt(lvPubRtOutArgs.SelectedIndices(0))
                    End If

                    ' This resets argument editing to "none selected". miPubRtArgIndex of -1 means
                    ' no argument is being edited.
                    txtPubRtArgName.Text = String.Empty
                    txtPubRtArgDescr.Text = String.Empty
                    mbPubRtArgChanged = False
                    mbPubRtArgNoOpChangeInProg = False
                    txtPubRtArgDescr.Enabled = False
                    miPubRtArgIndex = -1

                    ' Save and Cancel stay enabled if routine-level edits are still pending.
                    If Not mbPubRtRoutineChanged Then
                        btnPubRtSave.Enabled = False
                        btnPubRtCancel.Enabled = False
                    End If

                End If
            End If
        End If

    End Sub

    Private Sub moPubRtAddRoutine_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moPubRtAddRoutine.FormClosed

        Dim lsMessage As String

        If msPubRtAddRoutineReturn.Length > 0 Then
            lsMessage = String.Empty

            If Not Utils.PubRtAddNewPub(msPubRtAddRoutineReturn, lsMessage) Then
                MessageBox.Show(lsMessage)
            Else
                ' The returned name goes where other calls pass the ID of the row to reselect, so
                ' the new publication ends up selected.
                PubRtLoadPublishedRoutines(True, miPubRtTabSortColumn, True, msPubRtAddRoutineReturn)
                lvPubRtPublishedRoutines.Select()
            End If
        End If

    End Sub

    Private Sub moPubRtAddArg_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moPubRtAddArg.FormClosed
        Dim lbIsInArg As Boolean
        Dim lsMessage As String
        Dim loListViewItem As ListViewItem

        ' A new argument needs a selected routine to attach to. lbIsInArg stays False on the
        ' outputs tab.
        If msPubRtAddArgReturn.Length > 0 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            lsMessage = String.Empty
            If tcPubRtArgs.SelectedIndex = 0 Then
                lbIsInArg = True
            End If

            If Not Utils.PubRtAddNewArg(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, msPubRtAddArgReturn, lbIsInArg, lsMessage) Then
                MessageBox.Show(lsMessage)
            Else
                ' The flag stops the deselect and select below from saving, and stops the
                ' description reset from marking the argument as changed. Finally clears it even
                ' after an exception.
                mbPubRtArgNoOpChangeInProg = True

                ' Two subitems are created so that SubItems(1) exists. Other handlers read and
                ' write the description there.
                loListViewItem = New ListViewItem(New String() {"", ""})
                loListViewItem.SubItems(0).Text = msPubRtAddArgReturn
                Try
                    If lbIsInArg Then
                        If lvPubRtInArgs.SelectedIndices.Count > 0 Then
                            lvPubRtInArgs.Items(lvPubRtInArgs.SelectedIndices(0)).Selected = False
                        End If
                        lvPubRtInArgs.Items.Add(loListViewItem)
                        ' The new row is appended and selected, so the user can type its
                        ' description straight away.
                        lvPubRtInArgs.Items(lvPubRtInArgs.Items.Count - 1).Selected = True
                    Else
                        If lvPubRtOutArgs.SelectedIndices.Count > 0 Then
                            lvPubRtOutArgs.Items(lvPubRtOutArgs.SelectedIndices(0)).Selected = False
                        End If
                        lvPubRtOutArgs.Items.Add(loListViewItem)
                        lvPubRtOutArgs.Items(lvPubRtOutArgs.Items.Count - 1).Selected = True
                    End If

                    txtPubRtArgName.Text = msPubRtAddArgReturn
                    txtPubRtArgDescr.Text = String.Empty

                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                Finally
                    mbPubRtArgNoOpChangeInProg = False
                End Try

            End If
        End If
    End Sub

    Private Sub lvPubRtPublishedRoutines_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvPubRtPublishedRoutines.ColumnClick
        'we're going to rebuild the listview now to sort it according to the correct field
        Dim lsPubID As String

        lsPubID = String.Empty

        If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            lsPubID = lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text
        End If

        ' The clicked column becomes the sort column, and the current publication ID is passed so
        ' its row is reselected after the rebuild.
        PubRtLoadPublishedRoutines(False, e.Column, False, lsPubID)
    End Sub


    Private Sub lvPubRtPublishedRoutines_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvPubRtPublishedRoutines.SelectedIndexChanged

        Dim lsMessage As String

        lsMessage = String.Empty

        If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            ' This runs before miPubRtRoutineIndex is updated below, so during the save the field
            ' still holds the previously selected row. The deselect event that comes first in a
            ' selection change takes the Else branch and does not save. The save happens on the
            ' event for the new selection.
            If (mbPubRtRoutineChanged Or mbPubRtArgChanged) And Not mbPubRtNoOpChangeInProg Then
                If Not PubRtSaveChanges(False, False, lsMessage) Then
                    MessageBox.Show(lsMessage)
                End If
            End If

            cbPubRtRoutineStatus.Enabled = True
            cbPubRtRoutinePrivacy.Enabled = True
            txtPubRtRoutineDescr.Enabled = True
            rbPubRtNoFile.Enabled = True
            rbPubRtRendersFile.Enabled = True
            rbPubRtEmailsFile.Enabled = True


            ' The new row index is recorded only after any save for the previous routine has
            ' finished.
            miPubRtRoutineIndex = lvPubRtPublishedRoutines.SelectedIndices(0)

            'Get the published routine details
            Dim loRoutine As Common.PublishedRoutineStruct = Nothing
            If Not Common.GetPublishedRoutineDetails(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, loRoutine, lsMessage) Then
                MessageBox.Show(lsMessage)
            Else
                PubRtResetForm(loRoutine)
            End If

        Else
            'routine is being unselected.  Gray out routine-level controls on screen
            cbPubRtRoutineStatus.Enabled = False
            cbPubRtRoutinePrivacy.Enabled = False
            txtPubRtRoutineDescr.Enabled = False
            rbPubRtNoFile.Enabled = False
            rbPubRtRendersFile.Enabled = False
            rbPubRtEmailsFile.Enabled = False

        End If
    End Sub

    Private Sub tcPubRtArgs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tcPubRtArgs.SelectedIndexChanged
        Dim liIndex As Integer
        Dim lsMessage As String

        lsMessage = String.Empty

        ' SelectedIndex already holds the newly shown tab when this runs, so the pending edit
        ' belongs to the argument selected on the other tab. The save must happen here, before the
        ' deselect below clears the name and description boxes and resets miPubRtArgIndex.
        If mbPubRtArgChanged And Not mbPubRtArgNoOpChangeInProg Then
            'Save any changes - they have to occur before the tab change event is fired and when the user selects a new argument, the whole page is repopulated including
            'form-level variables that help to track what has been changed.  When the move command is executed for the same screen, those variables are tracking the second (output)
            'object but the command is being issues on the first (input) object.  So, any changes have to be saved first - and the output listview item must be updated in case
            'they've moved from an arg with one name to one with another.
            If Not PubRtSaveChanges(True, True, lsMessage) Then
                MessageBox.Show(lsMessage)
            End If

            mbPubRtArgNoOpChangeInProg = True
            ' New tab 0 means the user came from the outputs tab, so the output row gets the saved
            ' description. New tab 1 means the input row does. The flag is set first so that
            ' rewriting the row does not start another save.
            If tcPubRtArgs.SelectedIndex = 0 Then
                If lvPubRtOutArgs.SelectedIndices.Count > 0 Then
                    lvPubRtOutArgs.Items.Item(lvPubRtOutArgs.SelectedIndices(0)).SubItems(1).Text = txtPubRtArgDescr.Text
                End If
            Else
                If lvPubRtInArgs.SelectedIndices.Count > 0 Then
                    lvPubRtInArgs.Items.Item(lvPubRtInArgs.SelectedIndices(0)).SubItems(1).Text = txtPubRtArgDescr.Text
                End If
            End If
        End If

        mbPubRtArgNoOpChangeInProg = True
        'deselect whichever listviews are selected
        If tcPubRtArgs.SelectedIndex = 0 Then
            For liIndex = 0 To lvPubRtInArgs.Items.Count - 1
                If lvPubRtInArgs.Items(liIndex).Selected Then
                    lvPubRtInArgs.Items(liIndex).Selected = False
                    Exit For
                End If
            Next liIndex
        Else
            For liIndex = 0 To lvPubRtOutArgs.Items.Count - 1
                If lvPubRtOutArgs.Items(liIndex).Selected Then
                    lvPubRtOutArgs.Items(liIndex).Selected = False
                    Exit For
                End If
            Next liIndex
        End If

        txtPubRtArgName.Text = String.Empty
        txtPubRtArgDescr.Text = String.Empty
        mbPubRtArgChanged = False
        mbPubRtArgNoOpChangeInProg = False
        txtPubRtArgDescr.Enabled = False
        miPubRtArgIndex = -1
    End Sub

    Private Sub lvPubRtInArgs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvPubRtInArgs.SelectedIndexChanged

        Dim lsMessage As String

        lsMessage = String.Empty

        If mbPubRtArgChanged And Not mbPubRtArgNoOpChangeInProg Then
            ' The save runs while miPubRtArgIndex and txtPubRtArgDescr still describe the
            ' previously selected row. The next line relies on that to write the saved description
            ' back into the old row, before the fields are reloaded for the new one.
            If Not PubRtSaveChanges(True, False, lsMessage) Then
                MessageBox.Show(lsMessage)
            Else
                lvPubRtInArgs.Items.Item(miPubRtArgIndex).SubItems(1).Text = txtPubRtArgDescr.Text
            End If
        End If

        ' A change of selected row raises this event for the deselect too. In that case Count is 0
        ' and the argument editor is disabled.
        If lvPubRtInArgs.SelectedIndices.Count = 0 Then
            miPubRtArgIndex = -1
            txtPubRtArgDescr.Enabled = False
        Else
            mbPubRtArgNoOpChangeInProg = True


            miPubRtArgIndex = lvPubRtInArgs.SelectedIndices(0)
            txtPubRtArgName.Text = lvPubRtInArgs.Items(lvPubRtInArgs.SelectedIndices(0)).SubItems(0).Text
            txtPubRtArgDescr.Text = lvPubRtInArgs.Items(lvPubRtInArgs.SelectedIndices(0)).SubItems(1).Text
            txtPubRtArgDescr.Enabled = True
            mbPubRtArgNoOpChangeInProg = False
        End If

    End Sub

    Private Sub lvPubRtOutArgs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvPubRtOutArgs.SelectedIndexChanged
        Dim lsMessage As String

        lsMessage = String.Empty

        ' Same order as the input list. Save, and write the description back into the old row,
        ' before miPubRtArgIndex moves to the new selection.
        If mbPubRtArgChanged And Not mbPubRtArgNoOpChangeInProg Then
            If Not PubRtSaveChanges(True, False, lsMessage) Then
                MessageBox.Show(lsMessage)
            Else
                lvPubRtOutArgs.Items.Item(miPubRtArgIndex).SubItems(1).Text = txtPubRtArgDescr.Text
            End If
        End If

        If lvPubRtOutArgs.SelectedIndices.Count = 0 Then
            miPubRtArgIndex = -1
            txtPubRtArgDescr.Enabled = False
        Else
            mbPubRtArgNoOpChangeInProg = True

            miPubRtArgIndex = lvPubRtOutArgs.SelectedIndices(0)
            txtPubRtArgName.Text = lvPubRtOutArgs.Items(lvPubRtOutArgs.SelectedIndices(0)).SubItems(0).Text
            txtPubRtArgDescr.Text = lvPubRtOutArgs.Items(lvPubRtOutArgs.SelectedIndices(0)).SubItems(1).Text
            txtPubRtArgDescr.Enabled = True
            mbPubRtArgNoOpChangeInProg = False
        End If

    End Sub

    Private Sub cbPubRtRoutineStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPubRtRoutineStatus.SelectedIndexChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg And cbPubRtRoutineStatus.SelectedIndex <> -1 Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
        End If
    End Sub

    Private Sub cbPubRtRoutinePrivacy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPubRtRoutinePrivacy.SelectedIndexChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg And cbPubRtRoutinePrivacy.SelectedIndex <> -1 Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the button being cleared and the one being checked, so one
    ''' choice raises two events. Both only set the change flags.
    ''' </summary>
    Private Sub rbPubRtNoFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPubRtNoFile.CheckedChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
        End If
    End Sub

    Private Sub rbPubRtRendersFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPubRtRendersFile.CheckedChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
            ' This test shows the message once, for the button that became checked, and not for
            ' the one that was cleared.
            If rbPubRtRendersFile.Checked Then
                ' Both file modes expect output 1 to be the file name and output 2 to be the file
                ' bytes as a Base-64 string.
                MessageBox.Show("In order to render a file, your routine's first output must be the file name to be displayed to the user.  The second output must be a Base-64 string representation of the file bytes.")
            End If
        End If
    End Sub

    Private Sub rbPubRtEmailsFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPubRtEmailsFile.CheckedChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
            If rbPubRtEmailsFile.Checked Then
                MessageBox.Show("In order to email a file, your routine's first output must be the file name to be displayed to the user.  The second output must be a Base-64 string representation of the file bytes.")
            End If
        End If
    End Sub


    Private Sub txtPubRtRoutineDescr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPubRtRoutineDescr.TextChanged
        'a change has been made at the routine level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtNoOpChangeInProg Then
            mbPubRtRoutineChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
        End If
    End Sub

    Private Sub txtPubRtArgDescr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPubRtArgDescr.TextChanged
        'a change has been made at the argument level - turn the Save and Cancel buttons on to indicate to the user that a save/cancel is possible at this stage.
        If Not mbPubRtArgNoOpChangeInProg Then
            mbPubRtArgChanged = True
            btnPubRtSave.Enabled = True
            btnPubRtCancel.Enabled = True
        End If
    End Sub

    Private Sub pbPubRtPageUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbPubRtPageUp.Click
        'if there's no argument selected or the argument is at the topmost - do nothing.  otherwise, select the argument and move it to the top, reindexing all
        'the argument names with a new attribute for order and one for index
        Dim llIBM As Boolean
        Dim liIndex As Integer
        Dim liArrayIndex As Integer
        Dim lbIsInArg As Boolean
        Dim loArgList As List(Of Common.PublishedArgStruct)
        Dim loArgStruct As Common.PublishedArgStruct
        Dim lsMessage As String
        Dim loListViewItem As ListViewItem
        Dim loSortedList As List(Of ListViewItem)
        Dim loEnumListViewItem As ListViewItem
        Dim loListItem As Common.PublishedArgStruct
        lsMessage = String.Empty

        loSortedList = New List(Of ListViewItem)
        loArgList = New List(Of Common.PublishedArgStruct)

        ' Both flags stay set while the list is cleared and rebuilt. That way the selection and
        ' text events fired by the rebuild neither save nor mark anything as changed. Finally
        ' clears them even after an exception.
        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            If tcPubRtArgs.SelectedIndex = 0 Then
                lbIsInArg = True
                ' A move needs a selected argument, at least two rows, and a selected publication
                ' to store the order under.
                If lvPubRtInArgs.SelectedIndices.Count > 0 And lvPubRtInArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    liIndex = lvPubRtInArgs.SelectedIndices(0)
                    ' The pending description edit is saved before the rows are rebuilt, because
                    ' the rebuild's selection events run with saving suppressed.
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, lsMessage) Then
                            MessageBox.Show(lsMessage)
                        End If
                    End If

                    ' Row 0 is already at the top. Nothing moves, llIBM stays False, and the store
                    ' is not called, although any pending edit has already been saved above.
                    If liIndex > 0 Then
                        'store off the selected item, and create an argstruct from it for sending to the database
                        loListViewItem = lvPubRtInArgs.Items(liIndex)
                        loListItem = New Common.PublishedArgStruct
                        loListItem.Name = loListViewItem.SubItems(0).Text
                        loListItem.Description = loListViewItem.SubItems(1).Text

                        'push all the listview items into a list and throw out the selected one - then push them back into our listview.
                        For Each loEnumListViewItem In lvPubRtInArgs.Items
                            ' liArrayIndex starts at 0 and counts every row, including the skipped
                            ' one. Example: rows A,B,C,D with C selected (index 2) leave A,B,D
                            ' here. Inserting at 0 then gives C,A,B,D.
                            If liArrayIndex <> liIndex Then
                                loSortedList.Add(loEnumListViewItem)

                                loArgStruct = New Common.PublishedArgStruct
                                loArgStruct.Name = loEnumListViewItem.SubItems(0).Text
                                loArgStruct.Description = loEnumListViewItem.SubItems(1).Text
                                loArgList.Add(loArgStruct)
                            End If
                            liArrayIndex = liArrayIndex + 1
                        Next loEnumListViewItem

                        ' The same ListViewItem objects are re-added, so they have to leave the
                        ' list first. A ListViewItem can belong to only one ListView at a time.
                        lvPubRtInArgs.Items.Clear()
                        For Each loEnumListViewItem In loSortedList
                            lvPubRtInArgs.Items.Add(loEnumListViewItem)
                        Next loEnumListViewItem

                        'insert the selected item back into the listview in the right slot and into the list of argstructs which will be used to rebuild the order on the xml doc
                        loArgList.Insert(0, loListItem)
                        lvPubRtInArgs.Items.Insert(0, loListViewItem)
                        lvPubRtInArgs.Items(0).Selected = True
                        llIBM = True
                    End If
                End If
            Else
                If lvPubRtOutArgs.SelectedIndices.Count > 0 And lvPubRtOutArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    liIndex = lvPubRtOutArgs.SelectedIndices(0)
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, lsMessage) Then
                            MessageBox.Show(lsMessage)
                        End If
                    End If

                    If liIndex > 0 Then
                        'store off the selected item, and create an argstruct from it for sending to the database
                        loListViewItem = lvPubRtOutArgs.Items(liIndex)
                        loListItem = New Common.PublishedArgStruct
                        loListItem.Name = loListViewItem.SubItems(0).Text
                        loListItem.Description = loListViewItem.SubItems(1).Text

                        'push all the listview items into a list and throw out the selected one - then push them back into our listview.
                        For Each loEnumListViewItem In lvPubRtOutArgs.Items
                            If liArrayIndex <> liIndex Then
                                loSortedList.Add(loEnumListViewItem)

                                loArgStruct = New Common.PublishedArgStruct
                                loArgStruct.Name = loEnumListViewItem.SubItems(0).Text
                                loArgStruct.Description = loEnumListViewItem.SubItems(1).Text
                                loArgList.Add(loArgStruct)
                            End If
                            liArrayIndex = liArrayIndex + 1
                        Next loEnumListViewItem

                        lvPubRtOutArgs.Items.Clear()
                        For Each loEnumListViewItem In loSortedList
                            lvPubRtOutArgs.Items.Add(loEnumListViewItem)
                        Next loEnumListViewItem

                        'insert the selected item back into the listview in the right slot and into the list of argstructs which will be used to rebuild the order on the xml doc
                        loArgList.Insert(0, loListItem)
                        lvPubRtOutArgs.Items.Insert(0, loListViewItem)
                        lvPubRtOutArgs.Items(0).Selected = True
                        llIBM = True
                    End If

                End If
            End If

            ' llIBM is True only when a row actually moved, so the store is called only for real
            ' reorders.
            If llIBM Then
                'as things changed, ask the host to update the database to reflect the new ordering
                If Not Utils.PubRtReplaceArgs(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, loArgList, lbIsInArg, lsMessage) Then
                    MessageBox.Show(lsMessage)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

        ' miPubRtArgIndex is recomputed from the selection the move left behind, so later saves
        ' and description write-backs target the row's new position.
        If tcPubRtArgs.SelectedIndex = 0 Then
            If lvPubRtInArgs.SelectedIndices.Count = 0 Then
                miPubRtArgIndex = -1
            Else
                miPubRtArgIndex = lvPubRtInArgs.SelectedIndices(0)
            End If
        Else
            If lvPubRtOutArgs.SelectedIndices.Count = 0 Then
                miPubRtArgIndex = -1
            Else
                miPubRtArgIndex = lvPubRtOutArgs.SelectedIndices(0)
            End If
        End If
    End Sub

    Private Sub pbPubRtMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbPubRtMoveUp.Click
        'if there's no argument selected or the argument is at the topmost - do nothing.  otherwise, select the argument and move it up one row, reindexing all
        'the argument names with a new attribute for order and one for index
        Dim llIBM As Boolean
        Dim liIndex As Integer
        Dim liArrayIndex As Integer
        Dim lbIsInArg As Boolean
        Dim loArgList As List(Of Common.PublishedArgStruct)
        Dim loArgStruct As Common.PublishedArgStruct
        Dim lsMessage As String
        Dim loListViewItem As ListViewItem
        Dim loSortedList As List(Of ListViewItem)
        Dim loEnumListViewItem As ListViewItem
        Dim loListItem As Common.PublishedArgStruct

        lsMessage = String.Empty

        loSortedList = New List(Of ListViewItem)
        loArgList = New List(Of Common.PublishedArgStruct)

        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            If tcPubRtArgs.SelectedIndex = 0 Then
                lbIsInArg = True
                If lvPubRtInArgs.SelectedIndices.Count > 0 And lvPubRtInArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    liIndex = lvPubRtInArgs.SelectedIndices(0)
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, lsMessage) Then
                            MessageBox.Show(lsMessage)
                        End If
                    End If

                    If liIndex > 0 Then
                        'store off the selected item, and create an argstruct from it for sending to the database
                        loListViewItem = lvPubRtInArgs.Items(liIndex)
                        loListItem = New Common.PublishedArgStruct
                        loListItem.Name = loListViewItem.SubItems(0).Text
                        loListItem.Description = loListViewItem.SubItems(1).Text

                        'push all the listview items into a list and throw out the selected one - then push them back into our listview.
                        For Each loEnumListViewItem In lvPubRtInArgs.Items
                            If liArrayIndex <> liIndex Then
                                loSortedList.Add(loEnumListViewItem)

                                loArgStruct = New Common.PublishedArgStruct
                                loArgStruct.Name = loEnumListViewItem.SubItems(0).Text
                                loArgStruct.Description = loEnumListViewItem.SubItems(1).Text
                                loArgList.Add(loArgStruct)
                            End If
                            liArrayIndex = liArrayIndex + 1
                        Next loEnumListViewItem

                        lvPubRtInArgs.Items.Clear()
                        For Each loEnumListViewItem In loSortedList
                            lvPubRtInArgs.Items.Add(loEnumListViewItem)
                        Next loEnumListViewItem

                        'insert the selected item back into the listview in the right slot and into the list of argstructs which will be used to rebuild the order on the xml doc
                        loArgList.Insert(liIndex - 1, loListItem)
                        lvPubRtInArgs.Items.Insert(liIndex - 1, loListViewItem)
                        lvPubRtInArgs.Items(liIndex - 1).Selected = True
                        llIBM = True
                    End If

                End If
            Else
                If lvPubRtOutArgs.SelectedIndices.Count > 0 And lvPubRtOutArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    liIndex = lvPubRtOutArgs.SelectedIndices(0)
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, lsMessage) Then
                            MessageBox.Show(lsMessage)
                        End If
                    End If

                    If liIndex > 0 Then
                        'store off the selected item, and create an argstruct from it for sending to the database
                        loListViewItem = lvPubRtOutArgs.Items(liIndex)
                        loListItem = New Common.PublishedArgStruct
                        loListItem.Name = loListViewItem.SubItems(0).Text
                        loListItem.Description = loListViewItem.SubItems(1).Text

                        'push all the listview items into a list and throw out the selected one - then push them back into our listview.
                        For Each loEnumListViewItem In lvPubRtOutArgs.Items
                            If liArrayIndex <> liIndex Then
                                loSortedList.Add(loEnumListViewItem)

                                loArgStruct = New Common.PublishedArgStruct
                                loArgStruct.Name = loEnumListViewItem.SubItems(0).Text
                                loArgStruct.Description = loEnumListViewItem.SubItems(1).Text
                                loArgList.Add(loArgStruct)
                            End If
                            liArrayIndex = liArrayIndex + 1
                        Next loEnumListViewItem

                        lvPubRtOutArgs.Items.Clear()
                        For Each loEnumListViewItem In loSortedList
                            lvPubRtOutArgs.Items.Add(loEnumListViewItem)
                        Next loEnumListViewItem

                        'insert the selected item back into the listview in the right slot and into the list of argstructs which will be used to rebuild the order on the xml doc
                        loArgList.Insert(liIndex - 1, loListItem)
                        lvPubRtOutArgs.Items.Insert(liIndex - 1, loListViewItem)
                        lvPubRtOutArgs.Items(liIndex - 1).Selected = True
                        llIBM = True
                    End If

                End If
            End If

            If llIBM Then
                'as things changed, ask the host to update the database to reflect the new ordering
                If Not Utils.PubRtReplaceArgs(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, loArgList, lbIsInArg, lsMessage) Then
                    MessageBox.Show(lsMessage)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

        If tcPubRtArgs.SelectedIndex = 0 Then
            If lvPubRtInArgs.SelectedIndices.Count = 0 Then
                miPubRtArgIndex = -1
            Else
                miPubRtArgIndex = lvPubRtInArgs.SelectedIndices(0)
            End If
        Else
            If lvPubRtOutArgs.SelectedIndices.Count = 0 Then
                miPubRtArgIndex = -1
            Else
                miPubRtArgIndex = lvPubRtOutArgs.SelectedIndices(0)
            End If
        End If
    End Sub

End Class
