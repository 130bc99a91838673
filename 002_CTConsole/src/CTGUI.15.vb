Imports System.Text
Imports System.Threading
Imports System.IO
Imports LanviTra
Imports CyleRia
Imports CTSHost
Imports CTCSUtils

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This runs on a worker thread per test session and writes every result to the log through
    ''' moTRUtil. NumCalls is used only when SingleCall is False. A single call goes out with an
    ''' empty session id and never obtains or releases a session.
    ''' </summary>
    Private Sub TRRunTestSessionDotNet(ByVal oTRTestSessionStruct As TRTestSessionStruct)

        Dim sLocation As String = String.Empty
        Dim lReturn As Boolean
        Dim lRejectReason As Integer
        Dim sSessionId As String = String.Empty
        Dim oTRCommands As New SessionEntry
        Dim bSessionObtained As Boolean

        Try
            Dim oReturnArray As New ArrayList
            Dim oErrorArray As New ArrayList
            Dim oWarningArray As New ArrayList
            Dim sOneEntry As String = String.Empty
            Dim oStringBuilder As New StringBuilder
            Dim lNumCalls As Integer = 1
            Dim sRejectReason As String = String.Empty
            Dim sOneErrorDetail As String = String.Empty
            Dim bLoopAgain As Boolean
            Dim bRetried As Boolean
            Dim oInputArray As New ArrayList

            ' BasicRoutineCall1 receives this list with three empty entries. The same list, and
            ' the same return, error and warning lists, are passed on every call this method
            ' makes.
            oInputArray.Add(String.Empty)
            oInputArray.Add(String.Empty)
            oInputArray.Add(String.Empty)

            If oTRTestSessionStruct.SingleCall Then

                ' make a single call without establishing or destroying the session
                sLocation = "Making call to BasicRoutineCall1"
                lReturn = oTRCommands.BasicRoutineCall1(sSessionId, oTRTestSessionStruct.InstanceName, oTRTestSessionStruct.AppName, oTRTestSessionStruct.Routine, oTRTestSessionStruct.InputParams, oInputArray, oReturnArray, oErrorArray, oWarningArray)
                moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to BasicRoutineCall1 returns " & lReturn)

                ' if there are return array values, write to the log
                If oReturnArray.Count > 0 Then
                    ' Clearing the builder here lets the output, error and warning blocks reuse
                    ' one builder. Each block sends only its own text to the log.
                    oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                    oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & " output array values:" & vbCrLf)
                    For Each sOneEntry In oReturnArray
                        oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(oStringBuilder.ToString)
                End If

                ' if there are errors, write to the log
                If oErrorArray.Count > 0 Then
                    oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                    oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & " error array values:" & vbCrLf)
                    For Each sOneEntry In oErrorArray
                        oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(oStringBuilder.ToString)
                End If

                ' if there are back end warnings, write to the log
                If oWarningArray.Count > 0 Then
                    oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                    oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & " warning array values:" & vbCrLf)
                    For Each sOneEntry In oWarningArray
                        oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                    Next
                    moTRUtil.AppendMsg(oStringBuilder.ToString)
                End If

            Else

                sLocation = "Making call to ObtainSession"

                ' first, obtain a session
                lReturn = oTRCommands.ObtainSession(sSessionId, oTRTestSessionStruct.InstanceName, oTRTestSessionStruct.AppName, lRejectReason)
                ' sRejectReason stays empty if the conversion fails, so the log still carries the
                ' numeric reject code.
                If Not lReturn Then
                    Try
                        sRejectReason = CType(lRejectReason, LanviTra.Constants.ObtainSessionRejectReason).ToString()
                    Catch exc As Exception
                        ' don't do anything
                    End Try
                    moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to ObtainSession returns " & lReturn & "; reject code = " & lRejectReason & " (" & sRejectReason & ")")
                Else

                    moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to ObtainSession returns " & lReturn & "; session id = " & sSessionId)
                    bSessionObtained = True

                    ' while the number of calls hasn't been exceeded
                    While lNumCalls <= oTRTestSessionStruct.NumCalls
                        ' bLoopAgain is reset on every pass and only cleared after the first new
                        ' session obtained for a call number. That retry pass therefore does not
                        ' use up a call number; a second retry for the same call number does.
                        bLoopAgain = True
                        ' make the calls
                        sLocation = "Making call to BasicRoutineCall1"
                        lReturn = oTRCommands.BasicRoutineCall1(sSessionId, oTRTestSessionStruct.InstanceName, oTRTestSessionStruct.AppName, oTRTestSessionStruct.Routine, oTRTestSessionStruct.InputParams, oInputArray, oReturnArray, oErrorArray, oWarningArray)
                        moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", CALL " & lNumCalls & " to BasicRoutineCall1 returns " & lReturn)

                        If lReturn Then

                            ' if there are return array values, write to the log
                            If oReturnArray.Count > 0 Then
                                oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                                oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", CALL " & lNumCalls & " output array values:" & vbCrLf)
                                For Each sOneEntry In oReturnArray
                                    oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(oStringBuilder.ToString)
                            End If

                            ' if there are errors, write to the log
                            If oErrorArray.Count > 0 Then
                                oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                                oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", CALL " & lNumCalls & " error array values:" & vbCrLf)
                                For Each sOneEntry In oErrorArray
                                    oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(oStringBuilder.ToString)
                            End If

                            ' if there are back end warnings, write to the log
                            If oWarningArray.Count > 0 Then
                                oStringBuilder.Remove(0, oStringBuilder.ToString.Length)
                                oStringBuilder.Append(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", CALL " & lNumCalls & " warning array values:" & vbCrLf)
                                For Each sOneEntry In oWarningArray
                                    oStringBuilder.Append(vbTab & sOneEntry & vbCrLf)
                                Next
                                moTRUtil.AppendMsg(oStringBuilder.ToString)
                            End If

                        Else

                            ' if the error array contains reason codes that may be invalidated sessions, check for the case when we must obtain a new session and try again

                            If oErrorArray.Count > 0 Then
                                Try
                                    ' Only the first entry of the error array is checked, and only
                                    ' these three codes lead to a new session. Any other first
                                    ' code ends the loop. If the first entry cannot be converted
                                    ' to Integer, the empty Catch below lets the pass count as a
                                    ' call and the loop goes on.
                                    If CType(oErrorArray(0), Integer) = 12001 Or _
                                        CType(oErrorArray(0), Integer) = 12004 Or _
                                        CType(oErrorArray(0), Integer) = 12005 Then


                                        ' The error code's enum name is added to the log line next
                                        ' to the numeric code.
                                        sOneErrorDetail = CType(oErrorArray(0), LanviTra.Constants.RoutineExecutionErrors).ToString()
                                        moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to BasicRoutineCall1 returns error code = " & CStr(oErrorArray(0)) & " (" & sOneErrorDetail & ") so attempting to obtain new session")
                                        sLocation = "Making call to ObtainSession"
                                        ' first, obtain a session
                                        lReturn = oTRCommands.ObtainSession(sSessionId, oTRTestSessionStruct.InstanceName, oTRTestSessionStruct.AppName, lRejectReason)
                                        ' If a new session cannot be obtained, the loop ends. The
                                        ' release below still runs, with whatever id ObtainSession
                                        ' left in sSessionId.
                                        If Not lReturn Then
                                            sRejectReason = CType(lRejectReason, LanviTra.Constants.ObtainSessionRejectReason).ToString()
                                            moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to ObtainSession returns " & lReturn & "; reject code = " & lRejectReason & " (" & sRejectReason & ")")
                                            Exit While
                                        Else
                                            moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", call to ObtainSession returns " & lReturn & "; session id = " & sSessionId)
                                        End If
                                        bLoopAgain = bRetried
                                    Else
                                        ' otherwise, just break out of the loop and go on
                                        Exit While
                                    End If
                                Catch exc As Exception
                                    ' don't do anything
                                End Try
                            Else
                                ' otherwise, just break out of the loop and go on
                                Exit While
                            End If

                        End If

                        ' The call counter advances on every pass except the first one for a
                        ' call number that obtained a replacement session.
                        If bLoopAgain Then
                            ' increment the number of calls
                            lNumCalls = lNumCalls + 1
                            bRetried = False
                        Else
                            bRetried = True
                        End If


                    End While

                    ' release the session
                    sLocation = "Making call to ReleaseSession"
                    ' The session is released on every exit from the loop, including the Exit
                    ' While paths. When an exception reaches the outer Catch, the session is
                    ' released there.
                    bSessionObtained = False
                    oTRCommands.ReleaseSession(sSessionId)
                    moTRUtil.AppendMsg(Common.DateTime3ToString(Now) & " THREAD " & oTRTestSessionStruct.ThreadNumber & ", Session " & sSessionId & " released" & vbCrLf)

                End If

            End If

            ' The thread's status entry is set to 1 here and again in the Catch, so it is updated
            ' whether the session run ends normally or by an exception.
            moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, oTRTestSessionStruct.ThreadNumber, 1)

        Catch exc As Exception

            moTRUtil.UpdateThreadStatus(moTestThreadStatusHT, oTRTestSessionStruct.ThreadNumber, 1)
            moTRUtil.AppendMsg(Now.ToLocalTime() & " Error in thread " & oTRTestSessionStruct.ThreadNumber & ": " & sLocation & "; " & exc.Message)
            If bSessionObtained Then oTRCommands.ReleaseSession(sSessionId)

        End Try

    End Sub

    ' the column by which the process list is sorted

    ' indicates whether the list is sorted in reverse order on the selected column

    ' this object is instantiated and used simply to determine the .Net type information
    ' for the IPC connection that is used for inter-process messages to the server
    ' in order to avoid creation of this object thousands of times, we'll do it just once
    ' and cache the results

    ''' <summary>
    ''' Selecting the first application below raises cbServerStatApp_SelectedIndexChanged, which
    ''' reloads the process list for the new instance and application.
    ''' </summary>
    Private Sub cbServerStatInstance_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbServerStatInstance.SelectedIndexChanged

        If cbServerStatInstance.SelectedIndex > -1 Then

            Dim sLocation As String = String.Empty
            Try
                ' clear out the app combo
                cbServerStatApp.Items.Clear()

                Dim sError As String = String.Empty
                Dim oAppList As New ArrayList
                Dim sItem As String

                ' get a list of AppNames for the selected instance
                sLocation = "Getting list of applications for instance " & cbServerStatInstance.Text
                ' Failure is reported through sError rather than by an exception, so a non-empty
                ' sError is turned into one here and shown with the current step.
                oAppList = Utils.GetAppNamesFromConfig("SystemSettings.config", cbServerStatInstance.Text, sError)
                If sError.Length > 0 Then
                    Throw New Exception(sError)
                End If

                ' populate the list
                sLocation = "Repopulating app drop-down and selecting first element"
                ' if there are instances, sort the list and select the first one
                If oAppList.Count > 0 Then
                    ' sort the list
                    oAppList.Sort(New SimpleStringComparer(False))

                    ' now add the sorted list elements to the combobox
                    For Each sItem In oAppList
                        cbServerStatApp.Items.Add(sItem)
                    Next
                    ' select the first item
                    cbServerStatApp.SelectedIndex = 0

                Else
                    ' clear the app combo
                    cbServerStatApp.Text = String.Empty

                End If

            Catch exc As Exception
                MessageBox.Show(sLocation & "; " & exc.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The process list is always cleared first, so it stays empty when either drop-down has no
    ''' selection.
    ''' </summary>
    Private Sub cbServerStatApp_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbServerStatApp.SelectedIndexChanged

        Dim oProcList As ArrayList
        Dim oItem As ListViewItem
        Try
            lvServerStatProcesses.Items.Clear()
            If cbServerStatInstance.SelectedIndex > -1 And cbServerStatApp.SelectedIndex > -1 Then
                oProcList = ServerStatGetProcList(cbServerStatInstance.Text, cbServerStatApp.Text)
                If oProcList IsNot Nothing Then
                    ' Sorting happens before the column 1 text is converted, so the comparer sees
                    ' the text exactly as ServerStatGetProcList returned it.
                    oProcList.Sort(New ListViewItemStringComparer(miServerStatTabSortColumn, mbServerStatLastSortDescending))
                    For Each oItem In oProcList
                        ' change any int values to INts - this is preferred so that they can be sorted in int order
                        ' rather than lexical order
                        If oItem.SubItems(1).Text.Length > 0 Then
                            ' Non-numeric text in column 1 makes CInt throw. The Catch then
                            ' reports the error, and the items added before it remain in the view.
                            oItem.SubItems(1).Text = CInt(oItem.SubItems(1).Text)
                        End If
                        lvServerStatProcesses.Items.Add(oItem)
                    Next
                End If
            End If
        Catch exc As Exception
            MessageBox.Show("Error repopulating process list: " & exc.Message)
        End Try

    End Sub

    Private Sub lvServerStatProcesses_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvServerStatProcesses.ColumnClick

        Dim iCnt As Integer
        Dim oTempList As ArrayList
        Dim oItem As ListViewItem

        Try
            ' With zero or one items, the click is ignored and the sort column and direction stay
            ' unchanged.
            If lvServerStatProcesses.Items.Count > 1 Then
                oTempList = New ArrayList

                ' need to remove all of the list items from the view so that they can be re-sorted
                ' NOTE: need to iterate backwards and remove the items starting with the last one to improve the efficiency of the remove operation
                For iCnt = lvServerStatProcesses.Items.Count - 1 To 0 Step -1
                    oItem = lvServerStatProcesses.Items(iCnt)
                    ' Column 1 holds the process id, the same text that is passed to
                    ' GetProcessById when terminating. With zero padding to 10 places, "0000000099"
                    ' sorts before "0000000123", whereas the plain strings "99" and "123" would sort
                    ' the other way.
                    lvServerStatProcesses.Items.RemoveAt(iCnt)
                    ' prepend any int values with leading zeroes so that they
                    ' will sort properly (only needs to be done for the primary column)

                    oItem.SubItems(1).Text = Common.PrefixWithZeroes(oItem.SubItems(1).Text, 10)
                    oTempList.Add(oItem)
                Next

                ' now determine the desired sort order
                If e.Column = miServerStatTabSortColumn Then
                    ' Clicking the current sort column flips the direction. Clicking a new column
                    ' starts it ascending. Both fields persist and are reused by
                    ' cbServerStatApp_SelectedIndexChanged when the list is reloaded.
                    mbServerStatLastSortDescending = Not (mbServerStatLastSortDescending)
                Else
                    ' change the sort column to the desired one and set
                    miServerStatTabSortColumn = e.Column
                    mbServerStatLastSortDescending = False
                End If

                ' sort the list and add back the items to the listview in the desired order
                oTempList.Sort(New ListViewItemStringComparer(miServerStatTabSortColumn, mbServerStatLastSortDescending))
                ' now add the sorted list elements to the listview
                ' first remove any leading zeroes

                For Each oItem In oTempList
                    ' change any int values to INts - this is preferred so that they can be sorted in int order
                    ' rather than lexical order
                    If oItem.SubItems(1).Text.Length > 0 Then
                        ' Converting through CInt drops the padding again, so "00123" is shown as
                        ' "123".
                        oItem.SubItems(1).Text = CInt(oItem.SubItems(1).Text)
                    End If
                    lvServerStatProcesses.Items.Add(oItem)
                Next


            End If
        Catch exc As Exception
            MessageBox.Show("Error sorting process list: " & exc.Message)
        End Try

    End Sub

    Private Sub btnServerStatInitShutdown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerStatInitShutdown.Click

        If lvServerStatProcesses.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select a process for which to initiate shutdown.")
        Else
            Dim res As DialogResult
            res = MessageBox.Show("Initiate shutdown on this process?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If res = DialogResult.Yes Then
                Dim sLocation As String = String.Empty
                Dim sError As String = String.Empty
                Try
                    sLocation = "Getting shutdown token from registry"
                    Dim sToken As String = Utils.GetServerShutdownToken(sError)
                    ' A Nothing token is treated like an empty one, and no shutdown is requested
                    ' without a token.
                    If sToken Is Nothing Then
                        sToken = String.Empty
                    End If
                    If sToken.Length = 0 Then
                        MessageBox.Show("Unable to obtain a valid shutdown token from the registry")
                    Else
                        ' the HostWorker object in the server process onto which to call a method
                        Dim oRemoteObj As HostWorker
                        ' need to build the Remote "object location"
                        Dim sRemoteObjLocation As String
                        sLocation = "Instantiating HostWorker object for classtype information"
                        ' The HostWorker type is looked up once and kept in moHostWorkerType for
                        ' every later shutdown request.
                        If moHostWorkerType Is Nothing Then
                            Dim oDummyHW As New HostWorker
                            moHostWorkerType = oDummyHW.GetType
                        End If
                        sRemoteObjLocation = lvServerStatProcesses.Items(lvServerStatProcesses.SelectedIndices(0)).SubItems(1).Text & "+" & cbServerStatInstance.Text & "+" & cbServerStatApp.Text
                        ' now obtain the interface to the remote object in the server process
                        oRemoteObj = CType(Activator.GetObject(moHostWorkerType, "ipc://" & sRemoteObjLocation & "/CTREMOTEOBJLOC"), HostWorker)
                        If oRemoteObj Is Nothing Then
                            MessageBox.Show("Unable to obtain a connection to the server in order to request shutdown.")
                        Else
                            ' Activator.GetObject only builds a remoting proxy. A server that
                            ' cannot be reached shows up as an exception from this call, which is
                            ' reported in the Catch below.
                            If oRemoteObj.InitShutdown(sToken) Then
                                MessageBox.Show("Shutdown requested")
                            Else
                                MessageBox.Show("Shutdown request unsuccessful.  Please refer to the server log for more information (may require verbose logging).")
                            End If
                        End If
                    End If
                Catch exc As Exception
                    MessageBox.Show("Error initiating shutdown: " & sLocation & "; " & exc.Message)
                End Try
            End If
        End If

    End Sub

    Private Sub btnServerStatTerminate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerStatTerminate.Click

        If lvServerStatProcesses.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select a process to terminate.")
        Else
            Dim res As DialogResult
            res = MessageBox.Show("Immediately terminate this process?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If res = DialogResult.Yes Then
                Dim sLocation As String = String.Empty
                Dim sError As String = String.Empty
                Try
                    ' get the handle for the selected process
                    sLocation = "Getting handle to the identified process"
                    ' GetProcessById throws when no process has this id. That case is reported in
                    ' the Catch, not by the "already exited" message.
                    Dim oProc As Process = Process.GetProcessById(CInt(lvServerStatProcesses.Items(lvServerStatProcesses.SelectedIndices(0)).SubItems(1).Text))
                    If oProc IsNot Nothing Then
                        ' ProcessName has no extension, so ".EXE" is appended and both sides are
                        ' upper-cased before comparing with the listed name. For example,
                        ' "CTRServerA" matches "ctrservera.exe".
                        Dim sTempName As String = lvServerStatProcesses.Items(lvServerStatProcesses.SelectedIndices(0)).SubItems(0).Text
                        ' be extra careful to ensure that we're killing the right process name 
                        ' (process IDs could have been recycled for other app processes)
                        If LanviTra.Common.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(sTempName)).Any(Function(p) p.Id = oProc.Id) Then
                            sLocation = "Terminating the identified process"
                            ' The list is not refreshed after Kill, so the terminated row stays
                            ' visible until the drop-downs are changed.
                            oProc.Kill()
                            MessageBox.Show("Process terminated - please toggle the drop-down selections to refresh the grid")
                        Else
                            MessageBox.Show("The process appears to have already exited")
                        End If
                    End If
                Catch exc As Exception
                    MessageBox.Show("Error terminating process: " & sLocation & "; " & exc.Message)
                End Try
            End If
        End If


    End Sub

    Private Sub btnServerStatStartServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerStatStartServer.Click

        ' Both drop-downs need a selection, because the executable name comes from the instance
        ' and the argument from the application.
        If cbServerStatInstance.SelectedIndex = -1 Or cbServerStatApp.SelectedIndex = -1 Then
            MessageBox.Show("Please select both an instance and an application")
        Else
            ' msRootDirectory must end with a path separator. A root of "X\" starts
            ' "X\Bin\CTRServerA.exe" for instance A, with the application name passed as the only
            ' argument.
            Try
                Process.Start(msRootDirectory & "Bin" & Path.DirectorySeparatorChar & "CTRServer" & cbServerStatInstance.Text & ".exe", cbServerStatApp.Text)
                MessageBox.Show("Process started - please toggle the drop-down selections to refresh the grid")
            Catch exc As Exception
                MessageBox.Show("Error starting process: " & exc.Message)
            End Try
        End If

    End Sub

    Private Sub btnServerStatRefreshCOM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerStatRefreshCOM.Click

        Dim oProclist As ArrayList
        Dim oItem As ListViewItem
        Try
            ' Helper processes are listed in the order ServerStatGetCOMProcList returns them.
            ' Column clicks on this list do not re-sort it.
            lvServerStatCOMProcs.Items.Clear()
            oProclist = ServerStatGetCOMProcList()
            If oProclist IsNot Nothing Then
                For Each oItem In oProclist
                    lvServerStatCOMProcs.Items.Add(oItem)
                Next
            End If
        Catch exc As Exception
            MessageBox.Show("Error repopulating process list: " & exc.Message)
        End Try


    End Sub

    Private Sub btnServerStatEndCOMProc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerStatEndCOMProc.Click

        If lvServerStatCOMProcs.SelectedIndices.Count = 0 Then
            MessageBox.Show("Please select a process to terminate.")
        Else
            Dim res As DialogResult
            res = MessageBox.Show("Immediately terminate this process?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If res = DialogResult.Yes Then
                Dim sLocation As String = String.Empty
                Dim sError As String = String.Empty
                Try
                    ' get the handle for the selected process
                    sLocation = "Getting handle to the identified process"
                    ' This is the same id and name check as for server processes, applied to the
                    ' selected row of the helper process list.
                    Dim oProc As Process = Process.GetProcessById(CInt(lvServerStatCOMProcs.Items(lvServerStatCOMProcs.SelectedIndices(0)).SubItems(1).Text))
                    If oProc IsNot Nothing Then
                        Dim sTempName As String = lvServerStatCOMProcs.Items(lvServerStatCOMProcs.SelectedIndices(0)).SubItems(0).Text
                        ' be extra careful to ensure that we're killing the right process name 
                        ' (process IDs could have been recycled for other app processes)
                        If LanviTra.Common.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(sTempName)).Any(Function(p) p.Id = oProc.Id) Then
                            sLocation = "Terminating the identified process"
                            ' The helper list is only rebuilt by the Refresh List button, so the
                            ' killed process stays listed until then.
                            oProc.Kill()
                            MessageBox.Show("Process terminated - please click the Refresh List button to refresh the process list")
                        Else
                            MessageBox.Show("The process appears to have already exited")
                        End If
                    End If
                Catch exc As Exception
                    MessageBox.Show("Error terminating process: " & sLocation & "; " & exc.Message)
                End Try
            End If
        End If


    End Sub

End Class
