''' <summary>
''' Lets the user choose the account that two out-of-process COM instances run under, and shows
''' which accounts they run as now. The set-user handler checks the user name and that both
''' passwords match, then reads two group names through LanviTra.Common. It can create a local
''' account, then adds the user to both groups. For instance 1 and then instance 2, it kills any
''' running process of that instance and sets its run-as identity. The reset handler sets both
''' instances back to "Launching User". Progress lines build up in txtOutput, sLocation records the
''' current step so an error says where it failed, and each handler ends by calling SetRunAsLabel.
''' </summary>
Public Class MainSetRunAs

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            ' The domain box starts as this machine's host name. Any failure here, including one
            ' in SetRunAsLabel, is swallowed so the form still opens.
            txtDomain.Text = System.Net.Dns.GetHostName
            SetRunAsLabel()
        Catch ex As Exception
            'dont care
        End Try
    End Sub

    ''' <summary>
    ''' Shows instance 1's run-as user and adds instance 2's only when the two differ ignoring case.
    ''' For example, "PC\ops" and "pc\OPS" show just "PC\ops", while "PC\ops" and "PC\svc" show
    ''' "PC\ops, PC\svc". Any error leaves the label as it was.
    ''' </summary>
    Private Sub SetRunAsLabel()
        Try
            Dim sBinary1UserName As String = String.Empty
            Dim sBinary2UserName As String = String.Empty
            ' sjustusfor is passed to both calls but its value is never read here.
            Dim sjustusfor As String = String.Empty
            sBinary1UserName = LanviTra.Common.GetRunAsUser(1, sjustusfor)
            sBinary2UserName = LanviTra.Common.GetRunAsUser(2, sjustusfor)
            lblCurrentRunAsValue.Text = sBinary1UserName
            If sBinary1UserName.ToUpper <> sBinary2UserName.ToUpper Then
                lblCurrentRunAsValue.Text = lblCurrentRunAsValue.Text & ", " & sBinary2UserName
            End If
        Catch ex As Exception
            'don't care
        End Try
    End Sub


    ''' <summary>
    ''' Choosing an existing user re-enables the domain box but keeps its text, so a host name put
    ''' there by the new-local-user option stays until it is edited.
    ''' </summary>
    Private Sub rbExistingUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbExistingUser.CheckedChanged
        If rbExistingUser.Checked Then
            txtDomain.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' For a new local account the domain is forced to the host name and locked. That same domain
    ''' is later passed to AddUserToGroup and SetOutProcRunAsUser.
    ''' </summary>
    Private Sub rbNewLocalUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbNewLocalUser.CheckedChanged
        Try
            If rbNewLocalUser.Checked Then
                txtDomain.Text = System.Net.Dns.GetHostName
                txtDomain.Enabled = False
            End If
        Catch ex As Exception
            'we dont care if this fails
        End Try
    End Sub

    Private Sub btnSetUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetUser.Click

        ' Declared outside the outer Try so that both catch blocks can report the last step
        ' reached.
        Dim sLocation As String = String.Empty

        Try
            ' Output is cleared before the prompt, so answering No also leaves it empty.
            txtOutput.Text = String.Empty
            Dim dr As DialogResult
            dr = MessageBox.Show("This operation may take several minutes.  After making this change, the component may not function properly until you reboot your system.  Proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr = DialogResult.Yes Then
                sLocation = "Making sure password fields match each other"
                Dim sDomain As String = txtDomain.Text.Trim
                Dim sUser As String = txtUser.Text.Trim
                ' Both passwords are compared and used exactly as typed, so leading or
                ' trailing spaces stay part of the password that is stored.
                Dim sPassword As String = txtPassword.Text
                Dim sPassword2 As String = txtPassword2.Text
                Dim soutmessage As String = String.Empty
                Dim sErrMessage As String = String.Empty
                ' Validation stops at the first failed check and shows one message. In these cases
                ' nothing on the system is changed and no completion text is written.
                If sUser.Length = 0 Then
                    MessageBox.Show("Please provide a user name")
                ElseIf sPassword.Length = 0 Or sPassword2.Length = 0 Then
                    MessageBox.Show("Please enter and re-enter the password")
                ElseIf sPassword <> sPassword2 Then
                    MessageBox.Show("The two entered passwords do not match.  Please try again.")
                Else
                    ' The wait cursor is restored in the Finally block, so it also resets on
                    ' failure.
                    Cursor = Cursors.WaitCursor
                    Try

                        Dim sCTSIPCActorsGroup As String = String.Empty
                        Dim sCTSIPCCliUsersGroup As String = String.Empty

                        sLocation = "Getting Actors group name from registry"
                        sCTSIPCActorsGroup = LanviTra.Common.GetCTSIPCActorsGroup(sErrMessage)
                        ' A group lookup counts as failed if the name is empty or any error text
                        ' came back. The thrown message carries that text to the inner catch.
                        If sCTSIPCActorsGroup.Length = 0 Or sErrMessage.Length > 0 Then
                            Throw New Exception("Unable to obtain group name from registry; " & sErrMessage)
                        End If
                        sLocation = "Getting Client Users group name from registry"
                        sCTSIPCCliUsersGroup = LanviTra.Common.GetCTSIPCCliUsersGroup(sErrMessage)
                        If sCTSIPCCliUsersGroup.Length = 0 Or sErrMessage.Length > 0 Then
                            Throw New Exception("Unable to obtain group name from registry; " & sErrMessage)
                        End If

                        ' For a new user the account is created before any group step, so it
                        ' exists when it is added to the groups. For an existing user this step is
                        ' skipped.
                        If rbNewLocalUser.Checked Then
                            'create user first 
                            sLocation = "Creating local user " & sUser
                            txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                            ' The new account is created with the entered password, which is the
                            ' same one later given to the components.
                            If LanviTra.Common.CreateLocalUser(sUser, sPassword, soutmessage, sErrMessage) = False Then
                                Throw New System.Exception(sErrMessage)
                            End If
                        End If

                        'add user to client users group
                        sLocation = "Adding user " & sUser & " to the " & sCTSIPCCliUsersGroup & " group"
                        txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                        ' A False result throws and aborts every remaining step. The inner catch
                        ' then shows sLocation with the error text, and neither instance's run-as
                        ' identity is changed.
                        If LanviTra.Common.AddUserToGroup(sDomain, sUser, sCTSIPCCliUsersGroup, soutmessage, sErrMessage) = False Then
                            Throw New System.Exception(sErrMessage)
                        End If
                        'add user to actors group
                        sLocation = "Adding user " & sUser & " to the " & sCTSIPCActorsGroup & " group"
                        txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                        If LanviTra.Common.AddUserToGroup(sDomain, sUser, sCTSIPCActorsGroup, soutmessage, sErrMessage) = False Then
                            Throw New System.Exception(sErrMessage)
                        End If

                        ' Killing a running instance is best effort: a failure is only appended to
                        ' the output, and the run-as change still goes ahead.
                        Try
                            'end process if open
                            sLocation = "Ending CTOutProcCOMInst1.exe process if it is running"
                            Dim p1 As Process
                            Dim procs1() As Process
                            procs1 = Process.GetProcessesByName("CTOutProcCOMInst1")
                            For Each p1 In procs1
                                p1.Kill()
                            Next p1
                        Catch ex As Exception
                            txtOutput.Text = txtOutput.Text & sLocation & "; " & ex.Message & vbCrLf
                        End Try
                        'change runas
                        sLocation = "Setting DCOM run-as user on Instance 1 COM Object..."
                        txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                        ' Instance 1 is changed before instance 2 is touched, so if this fails,
                        ' instance 2 keeps its previous identity. The result message is appended
                        ' and then cleared so it is not repeated after the next call.
                        If LanviTra.Common.SetOutProcRunAsUser(1, sUser, sDomain, sPassword, soutmessage, sErrMessage) = False Then
                            Throw New System.Exception(sErrMessage)
                        Else
                            txtOutput.Text = txtOutput.Text & soutmessage & vbCrLf
                            soutmessage = String.Empty
                        End If
                        Try
                            'end process if open
                            sLocation = "Ending CTOutProcCOMInst2.exe process if it is running"
                            Dim p2 As Process
                            Dim procs2() As Process
                            procs2 = Process.GetProcessesByName("CTOutProcCOMInst2")
                            For Each p2 In procs2
                                p2.Kill()
                            Next p2
                        Catch ex As Exception
                            txtOutput.Text = txtOutput.Text & sLocation & "; " & ex.Message & vbCrLf
                        End Try
                        'change runas
                        sLocation = "Setting DCOM run-as user on Instance 2 COM Object..."
                        txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                        ' Same sequence for instance 2, with the same user, domain and password as
                        ' instance 1.
                        If LanviTra.Common.SetOutProcRunAsUser(2, sUser, sDomain, sPassword, soutmessage, sErrMessage) = False Then
                            Throw New System.Exception(sErrMessage)
                        Else
                            txtOutput.Text = txtOutput.Text & soutmessage & vbCrLf
                            soutmessage = String.Empty
                        End If


                    Catch ex As Exception
                        ' The error is shown here, and the code then falls through to the
                        ' completion text below.
                        MessageBox.Show(sLocation & "; " & ex.Message)
                    Finally
                        Cursor = Cursors.Default
                    End Try
                    ' Appended even after an error, which is why it asks the user to review the
                    ' output for failures.
                    txtOutput.Text = txtOutput.Text & "Processing complete.  Please review the output above for any errors" & vbCrLf & "Please reboot your system"
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the inner block, such as in the prompt or while reading the
            ' text boxes.
            MessageBox.Show(sLocation & "; " & ex.Message)
        End Try
        ' Refreshed in every case, including when the user answered No, so the label matches
        ' whatever state the instances ended in.
        SetRunAsLabel()
    End Sub

    ''' <summary>
    ''' Sets both instances to run as "Launching User" with an empty domain and password. It does
    ''' not kill their processes or change group membership.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sLocation As String = String.Empty
        Try
            Dim dr As DialogResult
            Dim soutmessage As String = String.Empty
            Dim sErrMessage As String = String.Empty
            txtOutput.Text = String.Empty
            ' Output is cleared before asking, and a No answer changes nothing except the
            ' refreshed label.
            dr = MessageBox.Show("After making this change, the component may not function properly until you reboot your system.  Proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr = DialogResult.Yes Then
                'change runas
                sLocation = "Setting DCOM run-as user on Instance 1 COM Object..."
                txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                ' A failure on instance 1 throws before instance 2 is reset, so instance 2 keeps
                ' its current identity.
                If LanviTra.Common.SetOutProcRunAsUser(1, "Launching User", String.Empty, String.Empty, soutmessage, sErrMessage) = False Then
                    Throw New System.Exception(sErrMessage)
                Else
                    txtOutput.Text = txtOutput.Text & soutmessage & vbCrLf
                    soutmessage = String.Empty
                End If
                'change runas
                sLocation = "Setting DCOM run-as user on Instance 2 COM Object..."
                txtOutput.Text = txtOutput.Text & sLocation & vbCrLf
                If LanviTra.Common.SetOutProcRunAsUser(2, "Launching User", String.Empty, String.Empty, soutmessage, sErrMessage) = False Then
                    Throw New System.Exception(sErrMessage)
                Else
                    txtOutput.Text = txtOutput.Text & soutmessage & vbCrLf
                End If

            End If
        Catch ex As Exception
            MessageBox.Show(sLocation & "; " & ex.Message)
        End Try
        ' Refreshes the label after success, failure or cancel, the same as the set-user handler.
        SetRunAsLabel()
    End Sub

End Class
