' Edits published routines and their input and output argument lists on one tab of the CTGUI form,
' and opens a hardware overview page from a link. PubRtInitDropDowns fills the status and privacy
' combos and their code-to-name tables. PubRtLoadPublishedRoutines fills and sorts the routine
' list. PubRtResetForm shows one routine and its arguments, and PubRtClearForm blanks and disables
' the editors. Edits go back through PubRtSaveChanges and Utils.PubRtSaveDetails, argument
' reordering through Utils.PubRtReplaceArgs, and syncing through Utils.SyncRoutinesWithServer.
' Form fields carry the shared state: the Changed flags mark pending edits, miPubRtRoutineIndex
' and miPubRtArgIndex mark the rows being edited, and the two NoOpChangeInProg flags are raised
' while code rewrites the controls.
Imports LanviTra.Common
Imports LanviTra.VBOCXCommon
Imports CTSHost.WindowsHostController
Imports CTCSUtils.CSUtilsCommon
Imports CTCSUtils.FileUtils
Imports CyleRia.CyleRiaModule

Imports System.Drawing
Imports System.Drawing.Image

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "

#End Region


    ''' <summary>
    ''' Moves the selected argument of the active argument tab one place down. It rebuilds the list
    ''' without that argument, reinserts it one slot later and sends the whole reordered list to
    ''' Utils.PubRtReplaceArgs. Example: with A, B, C, D and B selected, the rebuilt list is A, C,
    ''' D, and B goes in at index 2, giving A, C, B, D.
    ''' </summary>
    Private Sub pbPubRtMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbPubRtMoveDown.Click

        Dim bFoundPrevTab As Boolean
        Dim sIEMsg As String
        Dim iCurrIndex As Integer
        Dim iIndex As Integer
        Dim oArg As PublishedArgStruct
        Dim oListItem As ListViewItem
        Dim oArgList As List(Of ListViewItem)
        Dim oMoveUpArg As PublishedArgStruct
        Dim oMoveUpListItem As ListViewItem
        Dim oArgs As List(Of PublishedArgStruct)
        Dim bChanged As Boolean

        sIEMsg = String.Empty
        oArgList = New List(Of ListViewItem)
        oArgs = New List(Of PublishedArgStruct)
        ' Both no-op flags stay raised for the whole rebuild and are lowered in Finally, so they
        ' are cleared even when an exception is reported.
        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            'Move down and save this arg in the list
            If tcPubRtArgs.SelectedIndex = 0 Then
                ' True only for the input-argument tab (index 0) and False for the output tab; it
                ' is passed unchanged to Utils.PubRtReplaceArgs.
                bFoundPrevTab = True
                ' Needs a selected argument, at least two arguments to reorder and a selected
                ' routine to save them under; And evaluates all three tests, which is harmless
                ' because each is only a Count read.
                If lvPubRtInArgs.SelectedIndices.Count > 0 And lvPubRtInArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    iCurrIndex = lvPubRtInArgs.SelectedIndices(0)
                    ' Pending edits to the current argument are saved first with bArgOnly True, so
                    ' the reorder works on saved text; a failed save is shown, but the move still
                    ' goes ahead.
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, sIEMsg) Then
                            MessageBox.Show(sIEMsg)
                        End If
                    End If
                    ' The last row cannot move down, so bChanged stays False and no server call
                    ' follows.
                    If iCurrIndex < lvPubRtInArgs.Items.Count - 1 Then
                        oMoveUpListItem = lvPubRtInArgs.Items(iCurrIndex)
                        oMoveUpArg = New PublishedArgStruct
                        oMoveUpArg.Name = oMoveUpListItem.SubItems(0).Text
                        oMoveUpArg.Description = oMoveUpListItem.SubItems(1).Text
                        'Create the new ordered lists
                        For Each oListItem In lvPubRtInArgs.Items
                            ' iIndex counts rows so that the selected one is skipped. oArgList
                            ' keeps the ListViewItem objects for the display, and oArgs keeps
                            ' name/description copies in the same order for the save.
                            If iIndex <> iCurrIndex Then
                                oArgList.Add(oListItem)
                                oArg = New PublishedArgStruct
                                oArg.Name = oListItem.SubItems(0).Text
                                oArg.Description = oListItem.SubItems(1).Text
                                oArgs.Add(oArg)
                            End If
                            iIndex += 1
                        Next
                        'Update the listviews
                        lvPubRtInArgs.Items.Clear()
                        ' The Clear above detaches the rows. Re-adding a ListViewItem that still
                        ' belongs to a ListView would raise an exception.
                        For Each oListItem In oArgList
                            lvPubRtInArgs.Items.Add(oListItem)
                        Next
                        ' iCurrIndex + 1 is at most the reduced list's count, because the earlier
                        ' test kept iCurrIndex below Items.Count - 1. Insert therefore never goes
                        ' past the end, and at that limit it appends.
                        oArgs.Insert(iCurrIndex + 1, oMoveUpArg)
                        lvPubRtInArgs.Items.Insert(iCurrIndex + 1, oMoveUpListItem)
                        'Select this arg
                        lvPubRtInArgs.Items(iCurrIndex + 1).Selected = True
                        bChanged = True
                    End If
                End If
            Else
                ' Same reorder for the output-argument tab; bFoundPrevTab stays False here.
                If lvPubRtOutArgs.SelectedIndices.Count > 0 And lvPubRtOutArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    iCurrIndex = lvPubRtOutArgs.SelectedIndices(0)
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, sIEMsg) Then
                            MessageBox.Show(sIEMsg)
                        End If
                    End If
                    If iCurrIndex < lvPubRtOutArgs.Items.Count - 1 Then
                        oMoveUpListItem = lvPubRtOutArgs.Items(iCurrIndex)
                        oMoveUpArg = New PublishedArgStruct
                        oMoveUpArg.Name = oMoveUpListItem.SubItems(0).Text
                        oMoveUpArg.Description = oMoveUpListItem.SubItems(1).Text
                        'Create the new ordered lists
                        For Each oListItem In lvPubRtOutArgs.Items
                            If iIndex <> iCurrIndex Then
                                oArgList.Add(oListItem)
                                oArg = New PublishedArgStruct
                                oArg.Name = oListItem.SubItems(0).Text
                                oArg.Description = oListItem.SubItems(1).Text
                                oArgs.Add(oArg)
                            End If
                            iIndex += 1
                        Next
                        'Update the listview
                        lvPubRtOutArgs.Items.Clear()
                        For Each oListItem In oArgList
                            lvPubRtOutArgs.Items.Add(oListItem)
                        Next
                        oArgs.Insert(iCurrIndex + 1, oMoveUpArg)
                        lvPubRtOutArgs.Items.Insert(iCurrIndex + 1, oMoveUpListItem)
                        'Select this arg
                        lvPubRtOutArgs.Items(iCurrIndex + 1).Selected = True
                        bChanged = True
                    End If
                End If
            End If

            If bChanged Then
                ' The routine name comes from column 0 of the selected routine row. oArgs holds
                ' the full list in its new order, so the stored arguments are replaced as a whole.
                If Not Utils.PubRtReplaceArgs(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, oArgs, bFoundPrevTab, sIEMsg) Then
                    MessageBox.Show(sIEMsg)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

        ' Runs after the Try block even when an exception was shown, so miPubRtArgIndex matches
        ' the row now selected in the active tab, or is -1. PubRtSaveChanges uses it to know which
        ' argument the edit boxes belong to.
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

    ''' <summary>
    ''' Moves the selected argument to the bottom of the active tab: it is removed, the others keep
    ''' their order, and it is appended. Example: A, B, C, D with B selected gives A, C, D, B. An
    ''' argument already at the bottom is left alone, and nothing is sent to Utils.PubRtReplaceArgs.
    ''' </summary>
    Private Sub pbPubRtPageDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbPubRtPageDown.Click

        Dim bFoundPrevTab As Boolean
        Dim sIEMsg As String
        Dim iCurrIndex As Integer
        Dim iIndex As Integer
        Dim oArg As PublishedArgStruct
        Dim oListItem As ListViewItem
        Dim oArgList As List(Of ListViewItem)
        Dim oMoveDownArg As PublishedArgStruct
        Dim oMoveDownListItem As ListViewItem
        Dim oArgs As List(Of PublishedArgStruct)
        Dim bChanged As Boolean

        sIEMsg = String.Empty
        oArgList = New List(Of ListViewItem)
        oArgs = New List(Of PublishedArgStruct)
        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            'Move to the bottom and save this arg in the list
            If tcPubRtArgs.SelectedIndex = 0 Then
                bFoundPrevTab = True
                If lvPubRtInArgs.SelectedIndices.Count > 0 And lvPubRtInArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    iCurrIndex = lvPubRtInArgs.SelectedIndices(0)
                    ' As in pbPubRtMoveDown_Click, pending argument edits are saved before the
                    ' reorder, and a save failure does not stop it.
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, sIEMsg) Then
                            MessageBox.Show(sIEMsg)
                        End If
                    End If
                    ' Already last means already at the bottom, so bChanged stays False.
                    If iCurrIndex < lvPubRtInArgs.Items.Count - 1 Then
                        oMoveDownListItem = lvPubRtInArgs.Items(iCurrIndex)
                        oMoveDownArg = New PublishedArgStruct
                        oMoveDownArg.Name = oMoveDownListItem.SubItems(0).Text
                        oMoveDownArg.Description = oMoveDownListItem.SubItems(1).Text
                        'Create the new ordered lists
                        For Each oListItem In lvPubRtInArgs.Items
                            If iIndex <> iCurrIndex Then
                                oArgList.Add(oListItem)
                                oArg = New PublishedArgStruct
                                oArg.Name = oListItem.SubItems(0).Text
                                oArg.Description = oListItem.SubItems(1).Text
                                oArgs.Add(oArg)
                            End If
                            iIndex += 1
                        Next
                        'Update the listviews
                        lvPubRtInArgs.Items.Clear()
                        For Each oListItem In oArgList
                            lvPubRtInArgs.Items.Add(oListItem)
                        Next
                        ' Appending, not inserting, is what puts the argument at the bottom. oArgs
                        ' and the ListView get it at the same position, so the saved order matches
                        ' the display.
                        oArgs.Add(oMoveDownArg)
                        lvPubRtInArgs.Items.Add(oMoveDownListItem)
                        'Select this arg
                        lvPubRtInArgs.Items(lvPubRtInArgs.Items.Count - 1).Selected = True
                        bChanged = True
                    End If
                End If
            Else
                ' Output-tab version of the same steps.
                If lvPubRtOutArgs.SelectedIndices.Count > 0 And lvPubRtOutArgs.Items.Count > 1 And lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                    iCurrIndex = lvPubRtOutArgs.SelectedIndices(0)
                    If mbPubRtArgChanged Then
                        If Not PubRtSaveChanges(True, False, sIEMsg) Then
                            MessageBox.Show(sIEMsg)
                        End If
                    End If
                    If iCurrIndex < lvPubRtOutArgs.Items.Count - 1 Then
                        oMoveDownListItem = lvPubRtOutArgs.Items(iCurrIndex)
                        oMoveDownArg = New PublishedArgStruct
                        oMoveDownArg.Name = oMoveDownListItem.SubItems(0).Text
                        oMoveDownArg.Description = oMoveDownListItem.SubItems(1).Text
                        'Create the new ordered lists
                        For Each oListItem In lvPubRtOutArgs.Items
                            If iIndex <> iCurrIndex Then
                                oArgList.Add(oListItem)
                                oArg = New PublishedArgStruct
                                oArg.Name = oListItem.SubItems(0).Text
                                oArg.Description = oListItem.SubItems(1).Text
                                oArgs.Add(oArg)
                            End If
                            iIndex += 1
                        Next
                        'Update the listview
                        lvPubRtOutArgs.Items.Clear()
                        For Each oListItem In oArgList
                            lvPubRtOutArgs.Items.Add(oListItem)
                        Next
                        oArgs.Add(oMoveDownArg)
                        lvPubRtOutArgs.Items.Add(oMoveDownListItem)
                        'Select this arg
                        lvPubRtOutArgs.Items(lvPubRtOutArgs.Items.Count - 1).Selected = True
                        bChanged = True
                    End If
                End If

            End If

            ' Nothing is sent unless a move actually took place.
            If bChanged Then
                If Not Utils.PubRtReplaceArgs(lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text, oArgs, bFoundPrevTab, sIEMsg) Then
                    MessageBox.Show(sIEMsg)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

        ' Same selection bookkeeping as after the move-down, done outside the Try so it runs even
        ' after an error.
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

    ''' <summary>
    ''' Does a full save of the routine and its current argument after a Yes. bArgOnly False makes
    ''' PubRtSaveChanges also refresh the routine row and end the routine's pending state.
    ''' </summary>
    Private Sub btnPubRtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtSave.Click

        Dim eResponse As DialogResult
        Dim sIEMsg As String

        eResponse = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If eResponse = Windows.Forms.DialogResult.Yes Then
            sIEMsg = String.Empty
            If Not PubRtSaveChanges(False, False, sIEMsg) Then
                MessageBox.Show(sIEMsg)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Discards pending edits by reloading the routine list from the source and reselecting the
    ''' routine by name. The changed flags and the Save and Cancel buttons are reset only after a
    ''' Yes.
    ''' </summary>
    Private Sub btnPubRtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtCancel.Click

        Dim eResponse As DialogResult
        Dim sSelectedRoutine As Object

        eResponse = MessageBox.Show("Discard Changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If eResponse = Windows.Forms.DialogResult.Yes Then
            ' Stays empty when no routine is selected, which makes PubRtLoadPublishedRoutines
            ' select nothing; CStr turns the Object back into a String for the call.
            sSelectedRoutine = String.Empty
            If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
                sSelectedRoutine = lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text
            End If
            ' bAcquireData True fetches the data again; bMaintainSort True keeps the current sort
            ' direction instead of toggling it.
            PubRtLoadPublishedRoutines(True, miPubRtTabSortColumn, True, CStr(sSelectedRoutine))
            btnPubRtSave.Enabled = False
            btnPubRtCancel.Enabled = False
            mbPubRtRoutineChanged = False
            mbPubRtArgChanged = False
        End If

    End Sub

    ''' <summary>
    ''' Offers to save pending edits before syncing. A failed save cancels the sync so its error is
    ''' not lost. Answering No still syncs, leaving the unsaved edits in the form.
    ''' </summary>
    Private Sub btnPubRtSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPubRtSync.Click

        Dim eResponse As System.Windows.Forms.DialogResult
        Dim sIEMsg As String
        Dim bProceed As Boolean

        sIEMsg = String.Empty
        bProceed = True
        If mbPubRtRoutineChanged Or mbPubRtArgChanged Then
            eResponse = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If eResponse = Windows.Forms.DialogResult.Yes Then
                If Not PubRtSaveChanges(False, False, sIEMsg) Then
                    bProceed = False
                    MessageBox.Show(sIEMsg)
                End If
            End If
        End If

        If bProceed Then
            ' sIEMsg is shared with the save step above; it is shown only when the sync reports
            ' failure.
            If Utils.SyncRoutinesWithServer(sIEMsg) Then
                MessageBox.Show("Sync Successful")
            Else
                MessageBox.Show(sIEMsg)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the form's routine fields, plus the argument in the edit boxes, to
    ''' Utils.PubRtSaveDetails and, on success, copies the saved text back into the list rows.
    ''' Returns True without doing anything when no routine is selected. On failure it returns False
    ''' with the message in sErrors and leaves the changed flags set, so the edits stay pending.
    ''' </summary>
    Private Function PubRtSaveChanges(ByVal bArgOnly As Boolean, ByVal bPrevArgTab As Boolean, ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim bInArg As Boolean
        Dim sIEMsg As String
        Dim oRoutine As PublishedRoutineStruct
        Dim oCBItem As CBItem
        Dim oArg As PublishedArgStruct

        If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            sIEMsg = String.Empty
            oRoutine = New PublishedRoutineStruct
            oArg = New PublishedArgStruct
            oRoutine.Name = txtPubRtRoutineName.Text
            ' Both combos must have a selection, because SelectedIndex -1 would make Items(-1)
            ' raise an exception that this function does not catch. The value stored is the CBItem
            ' code, not the text shown.
            oCBItem = CType(cbPubRtRoutineStatus.Items(cbPubRtRoutineStatus.SelectedIndex), CBItem)
            oRoutine.Status = oCBItem.Value
            oCBItem = CType(cbPubRtRoutinePrivacy.Items(cbPubRtRoutinePrivacy.SelectedIndex), CBItem)
            oRoutine.Privacy = oCBItem.Value
            oRoutine.Description = txtPubRtRoutineDescr.Text
            ' Only two flags are sent; no file is implied when both are False, which matches how
            ' PubRtResetForm sets the three radio buttons.
            oRoutine.RendersFile = rbPubRtRendersFile.Checked
            oRoutine.EmailsFile = rbPubRtEmailsFile.Checked
            ' bInArg starts True for the input tab (index 0), and bPrevArgTab flips it so the tab
            ' not now showing is targeted. Example: tab 1 with bPrevArgTab True gives bInArg True.
            If tcPubRtArgs.SelectedIndex = 0 Then
                bInArg = True
            End If
            If bPrevArgTab Then
                bInArg = Not bInArg
            End If
            ' With no argument row being edited (index -1), oArg is sent empty together with index
            ' -1.
            If miPubRtArgIndex > -1 Then
                oArg.Name = txtPubRtArgName.Text
                oArg.Description = txtPubRtArgDescr.Text
            End If
            If Not Utils.PubRtSaveDetails(oRoutine, oArg, bInArg, miPubRtArgIndex, bArgOnly, sIEMsg) Then
                sErrors = sIEMsg
                bSuccess = False
            Else
                ' A full save copies status, privacy and description into the row at
                ' miPubRtRoutineIndex and ends the routine's pending state.
                If Not bArgOnly Then
                    lvPubRtPublishedRoutines.Items(miPubRtRoutineIndex).SubItems(2).Text = cbPubRtRoutineStatus.Text
                    lvPubRtPublishedRoutines.Items(miPubRtRoutineIndex).SubItems(3).Text = cbPubRtRoutinePrivacy.Text
                    lvPubRtPublishedRoutines.Items(miPubRtRoutineIndex).SubItems(1).Text = txtPubRtRoutineDescr.Text
                    mbPubRtRoutineChanged = False
                    btnPubRtSave.Enabled = False
                    btnPubRtCancel.Enabled = False
                Else
                    ' An argument-only save keeps Save and Cancel enabled while routine edits are
                    ' still pending.
                    If Not mbPubRtRoutineChanged Then
                        btnPubRtSave.Enabled = False
                        btnPubRtCancel.Enabled = False
                    End If
                End If
                ' With bPrevArgTab the target argument list is not the one showing, so no row is
                ' touched. Otherwise only the description column is refreshed, and the name column
                ' stays as it was.
                If Not bPrevArgTab Then
                    If bInArg Then
                        If lvPubRtInArgs.SelectedIndices.Count > 0 And miPubRtArgIndex > -1 Then
                            lvPubRtInArgs.Items(miPubRtArgIndex).SubItems(1).Text = txtPubRtArgDescr.Text
                        End If
                    Else
                        If lvPubRtOutArgs.SelectedIndices.Count > 0 And miPubRtArgIndex > -1 Then
                            lvPubRtOutArgs.Items(miPubRtArgIndex).SubItems(1).Text = txtPubRtArgDescr.Text
                        End If
                    End If
                End If
                ' Cleared in both save modes once Utils.PubRtSaveDetails reports success.
                mbPubRtArgChanged = False
                bSuccess = True
            End If
        Else
            bSuccess = True
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Shows oRoutine in the editors. It selects its row in the routine list by name, refreshes
    ''' that row's description, status and privacy cells, sets the combos and radio buttons, and
    ''' rebuilds both argument lists. The no-op flags are raised throughout and lowered in Finally.
    ''' </summary>
    Private Sub PubRtResetForm(ByVal oRoutine As PublishedRoutineStruct)

        Dim oArg As PublishedArgStruct
        Dim oCBItem As CBItem
        Dim oListItem As ListViewItem
        Dim iRoutineIndex As Integer
        Dim sSelectedRoutine As String

        sSelectedRoutine = String.Empty
        If lvPubRtPublishedRoutines.SelectedIndices.Count > 0 Then
            sSelectedRoutine = lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).SubItems(0).Text
        End If
        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            ' A routine row must be selected on entry, because both branches read
            ' SelectedIndices(0). If no row has oRoutine.Name, the search ends with iRoutineIndex
            ' equal to Items.Count, and the next row access raises an exception that the Catch
            ' reports.
            If sSelectedRoutine <> oRoutine.Name Then
                lvPubRtPublishedRoutines.Items(lvPubRtPublishedRoutines.SelectedIndices(0)).Selected = False
                While iRoutineIndex < lvPubRtPublishedRoutines.Items.Count
                    If lvPubRtPublishedRoutines.Items(iRoutineIndex).SubItems(0).Text = oRoutine.Name Then
                        lvPubRtPublishedRoutines.Items(iRoutineIndex).Selected = True
                        Exit While
                    End If
                    iRoutineIndex += 1
                End While
            Else
                iRoutineIndex = lvPubRtPublishedRoutines.SelectedIndices(0)
            End If
            lvPubRtPublishedRoutines.Items(iRoutineIndex).SubItems(1).Text = oRoutine.Description
            ' moRoutineStatusHT and moRoutinePrivacyHT, built in PubRtInitDropDowns, turn stored
            ' codes into display names; for example, status "1" becomes "Enabled".
            lvPubRtPublishedRoutines.Items(iRoutineIndex).SubItems(2).Text = CType(moRoutineStatusHT.Item(oRoutine.Status), String)
            lvPubRtPublishedRoutines.Items(iRoutineIndex).SubItems(3).Text = CType(moRoutinePrivacyHT.Item(oRoutine.Privacy), String)
            txtPubRtRoutineName.Text = oRoutine.Name
            ' iRoutineIndex is reused as a plain counter for the combo searches. A code with no
            ' matching CBItem leaves that combo's selection unchanged.
            iRoutineIndex = 0
            While iRoutineIndex < cbPubRtRoutineStatus.Items.Count
                oCBItem = CType(cbPubRtRoutineStatus.Items(iRoutineIndex), CBItem)
                If oCBItem.Value = oRoutine.Status Then
                    cbPubRtRoutineStatus.SelectedIndex = iRoutineIndex
                    Exit While
                End If
                iRoutineIndex += 1
            End While
            iRoutineIndex = 0
            While iRoutineIndex < cbPubRtRoutinePrivacy.Items.Count
                oCBItem = CType(cbPubRtRoutinePrivacy.Items(iRoutineIndex), CBItem)
                If oCBItem.Value = oRoutine.Privacy Then
                    cbPubRtRoutinePrivacy.SelectedIndex = iRoutineIndex
                    Exit While
                End If
                iRoutineIndex += 1
            End While
            txtPubRtRoutineDescr.Text = oRoutine.Description
            ' RendersFile wins if both flags are set, and exactly one radio button ends up
            ' checked.
            If oRoutine.RendersFile Then
                rbPubRtNoFile.Checked = False
                rbPubRtRendersFile.Checked = True
                rbPubRtEmailsFile.Checked = False
            ElseIf oRoutine.EmailsFile Then
                rbPubRtNoFile.Checked = False
                rbPubRtRendersFile.Checked = False
                rbPubRtEmailsFile.Checked = True
            Else
                rbPubRtNoFile.Checked = True
                rbPubRtRendersFile.Checked = False
                rbPubRtEmailsFile.Checked = False
            End If
            lvPubRtInArgs.Items.Clear()
            For Each oArg In oRoutine.InArgs
                ' Each row is built with two empty cells first so that SubItems(1) exists before
                ' its text is set.
                oListItem = New ListViewItem(New String() {"", ""})
                oListItem.SubItems(0).Text = oArg.Name
                oListItem.SubItems(1).Text = oArg.Description
                lvPubRtInArgs.Items.Add(oListItem)
            Next
            lvPubRtOutArgs.Items.Clear()
            For Each oArg In oRoutine.OutArgs
                oListItem = New ListViewItem(New String() {"", ""})
                oListItem.SubItems(0).Text = oArg.Name
                oListItem.SubItems(1).Text = oArg.Description
                lvPubRtOutArgs.Items.Add(oListItem)
            Next
            ' The argument edit boxes are emptied and the input tab is brought to the front.
            txtPubRtArgName.Text = String.Empty
            txtPubRtArgDescr.Text = String.Empty
            tcPubRtArgs.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

    End Sub

    ''' <summary>
    ''' Returns the editors to a blank state and disables the editable controls. Both edit indexes
    ''' become -1, meaning no routine or argument row is being edited, and the no-op flags cover the
    ''' changes.
    ''' </summary>
    Private Sub PubRtClearForm()

        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            txtPubRtRoutineName.Text = String.Empty
            txtPubRtRoutineDescr.Text = String.Empty
            cbPubRtRoutineStatus.SelectedIndex = -1
            cbPubRtRoutinePrivacy.SelectedIndex = -1
            rbPubRtNoFile.Checked = True
            rbPubRtRendersFile.Checked = False
            rbPubRtEmailsFile.Checked = False
            tcPubRtArgs.SelectedIndex = 0
            lvPubRtInArgs.Items.Clear()
            lvPubRtOutArgs.Items.Clear()
            txtPubRtArgName.Text = String.Empty
            txtPubRtArgDescr.Text = String.Empty
            cbPubRtRoutineStatus.Enabled = False
            cbPubRtRoutinePrivacy.Enabled = False
            rbPubRtNoFile.Enabled = False
            rbPubRtRendersFile.Enabled = False
            rbPubRtEmailsFile.Enabled = False
            txtPubRtRoutineDescr.Enabled = False
            txtPubRtArgDescr.Enabled = False
            miPubRtRoutineIndex = -1
            miPubRtArgIndex = -1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            mbPubRtNoOpChangeInProg = False
            mbPubRtArgNoOpChangeInProg = False
        End Try

    End Sub

    ''' <summary>
    ''' Fills the status and privacy combos with CBItem(display, code) pairs and builds hashtables
    ''' that map each code back to its display name. The two must list the same pairs, because
    ''' PubRtSaveChanges saves CBItem.Value while PubRtResetForm shows the hashtable name. Clearing
    ''' the combos and creating new hashtables lets this run again without duplicate entries or
    ''' duplicate-key exceptions from Hashtable.Add.
    ''' </summary>
    Private Sub PubRtInitDropDowns()

        cbPubRtRoutineStatus.Items.Clear()
        cbPubRtRoutineStatus.Items.Add(New CBItem("Disabled", "0"))
        cbPubRtRoutineStatus.Items.Add(New CBItem("Enabled", "1"))
        moRoutineStatusHT = New Hashtable
        moRoutineStatusHT.Add("0", "Disabled")
        moRoutineStatusHT.Add("1", "Enabled")

        cbPubRtRoutinePrivacy.Items.Clear()
        cbPubRtRoutinePrivacy.Items.Add(New CBItem("Private", "priv"))
        cbPubRtRoutinePrivacy.Items.Add(New CBItem("Shared", "shared"))
        cbPubRtRoutinePrivacy.Items.Add(New CBItem("Public", "pub"))
        moRoutinePrivacyHT = New Hashtable
        moRoutinePrivacyHT.Add("priv", "Private")
        moRoutinePrivacyHT.Add("shared", "Shared")
        moRoutinePrivacyHT.Add("pub", "Public")

    End Sub

    ''' <summary>
    ''' Fills the routine ListView from freshly fetched data (bAcquireData) or by re-sorting the
    ''' rows already shown, then reselects the row whose first column equals sSelectedRoutine.
    ''' bMaintainSort keeps the stored sort direction; otherwise iColumn is handled like a header
    ''' click.
    ''' </summary>
    Private Sub PubRtLoadPublishedRoutines(ByVal bAcquireData As Boolean, ByVal iColumn As Integer, ByVal bMaintainSort As Boolean, ByVal sSelectedRoutine As String)

        Dim sIEMsg As String
        Dim iReselectIndex As Integer
        Dim oRoutine As PublishedRoutineStruct
        Dim oListItem As ListViewItem
        Dim oLI As ListViewItem
        Dim oItemList As List(Of ListViewItem)
        Dim oRoutineList As List(Of PublishedRoutineStruct)
        Dim sHoldComments As String

        ' sHoldComments names the step in progress so that an error message says where it failed,
        ' as in "Sorting list of routines; " followed by the exception text.
        sHoldComments = String.Empty
        mbPubRtNoOpChangeInProg = True
        mbPubRtArgNoOpChangeInProg = True
        Try
            sIEMsg = String.Empty
            oRoutineList = New List(Of PublishedRoutineStruct)
            oItemList = New List(Of ListViewItem)
            iReselectIndex = -1
            ' Nothing is treated as no selection so the Length tests below cannot fail.
            If sSelectedRoutine Is Nothing Then
                sSelectedRoutine = String.Empty
            End If
            If bAcquireData Then
                sHoldComments = "Getting list of published routines"
                If Not GetPublishedRoutines(oRoutineList, sIEMsg) Then
                    Throw New Exception(sIEMsg)
                End If
                For Each oRoutine In oRoutineList
                    oListItem = New ListViewItem(New String() {"", "", "", ""})
                    oListItem.SubItems(0).Text = oRoutine.Name
                    oListItem.SubItems(1).Text = oRoutine.Description
                    ' Status and Privacy go in as GetPublishedRoutines returns them, with no
                    ' hashtable lookup.
                    oListItem.SubItems(2).Text = oRoutine.Status
                    oListItem.SubItems(3).Text = oRoutine.Privacy
                    oItemList.Add(oListItem)
                Next
            Else
                ' Without new data, the existing row objects are kept and only reordered.
                For Each oLI In lvPubRtPublishedRoutines.Items
                    oItemList.Add(oLI)
                Next
            End If
            sHoldComments = "Clearing contents of ListView control"
            ' Clearing detaches the rows so the same objects can be added back.
            lvPubRtPublishedRoutines.Items.Clear()
            If oItemList.Count > 0 Then
                sHoldComments = "Determining sort direction"
                ' Example: with column 1 sorted ascending, another click on column 1 makes it
                ' descending, while a click on column 2 sorts column 2 ascending. An empty list
                ' skips this block and leaves the sort state as it was.
                If Not bMaintainSort Then
                    If iColumn = miPubRtTabSortColumn Then
                        mbPubRtLastSortDescending = Not mbPubRtLastSortDescending
                    Else
                        miPubRtTabSortColumn = iColumn
                        mbPubRtLastSortDescending = False
                    End If
                End If
                sHoldComments = "Sorting list of routines"
                oItemList.Sort(New ListViewItemListComparer(iColumn, mbPubRtLastSortDescending))
                sHoldComments = "Re-populating ListView control"
                For Each oListItem In oItemList
                    lvPubRtPublishedRoutines.Items.Add(oListItem)
                    ' If several rows share the name, the last one added is the one reselected.
                    If sSelectedRoutine.Length > 0 Then
                        If oListItem.SubItems(0).Text = sSelectedRoutine Then
                            iReselectIndex = lvPubRtPublishedRoutines.Items.Count - 1
                        End If
                    End If
                Next
                If sSelectedRoutine.Length > 0 And iReselectIndex > -1 Then
                    lvPubRtPublishedRoutines.Items(iReselectIndex).Selected = True
                    ' EnsureVisible scrolls the reselected row into view.
                    lvPubRtPublishedRoutines.EnsureVisible(iReselectIndex)
                End If
            End If
            ' Save and Cancel are disabled only when loading finishes without an exception.
            btnPubRtSave.Enabled = False
            btnPubRtCancel.Enabled = False
        Catch ex As Exception
            MessageBox.Show(sHoldComments & "; " & ex.Message)
        End Try
        ' There is no Finally, but the Catch handles every exception, so these flags are still
        ' lowered.
        mbPubRtNoOpChangeInProg = False
        mbPubRtArgNoOpChangeInProg = False

    End Sub

    ''' <summary>
    ''' Opens the hardware overview page by starting the program named in FileName through the
    ''' shell, with "-new" and the address from GetHWOverviewURL. Any exception, including a program
    ''' that cannot start, is caught and ignored, so a failed click shows nothing.
    ''' </summary>
    Private Sub lblReqHWOverview_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblReqHWOverview.LinkClicked

        Dim sURL As String
        Dim oPSI As ProcessStartInfo
        Dim oProcess As Process

        Try
            sURL = String.Empty
            oPSI = New ProcessStartInfo
            oPSI.UseShellExecute = True
            oPSI.FileName = "iexplore"
            oPSI.Arguments = "-new " & GetHWOverviewURL(sURL)
            oProcess = Process.Start(oPSI)
        Catch ex As Exception

        End Try

    End Sub

End Class
