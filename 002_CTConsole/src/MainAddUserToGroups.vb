Imports System.Net
Imports System.Web
Imports System.Security.Cryptography
Imports LanviTra.Common

''' <summary>
''' Form that adds one user, on the domain or machine typed in the form, to any chosen subset of
''' three groups whose names are looked up when the form is built.
''' </summary>
Public Class MainAddUserToGroups

    Public Sub New()
        InitializeComponent()

        Dim sMessage As String = String.Empty
        ' Any exception here is swallowed. A failure part-way leaves the later check boxes enabled
        ' and showing their designer text.
        Try
            Dim sAdmins As String = String.Empty
            Dim sActors As String = String.Empty
            Dim sClientUsers As String = String.Empty
            Dim sErrors As String = String.Empty

            ' Prefilled with the local host name; the user can overwrite it before adding.
            txtDomain.Text = Dns.GetHostName

            sMessage = "Getting Client Users group name from registry"
            sClientUsers = GetCTSIPCCliUsersGroup(sErrors)
            sMessage = "Getting Actors group name from registry"
            sActors = GetCTSIPCActorsGroup(sErrors)
            sMessage = "Getting Admins group name from registry"
            sAdmins = GetCTSIPCAdminsGroup(sErrors)
            ' An empty name means the lookup returned nothing. The box is disabled so it cannot be
            ' checked, which keeps its designer text from being used as a group name.
            If sClientUsers.Length = 0 Then
                chkClientUsers.Enabled = False
            Else
                chkClientUsers.Text = sClientUsers
            End If
            If sActors.Length = 0 Then
                chkActors.Enabled = False
            Else
                chkActors.Text = sActors
            End If
            If sAdmins.Length = 0 Then
                chkAdmins.Enabled = False
            Else
                chkAdmins.Text = sAdmins
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Groups are tried in a fixed order: Client Users, Actors, Admins. The first failed
    ''' AddUserToGroup throws its error, so later groups are skipped and earlier ones stay added.
    ''' The message box joins that error with sMessage, which names the failing group.
    ''' </summary>
    Private Sub btnAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddUser.Click
        Dim sMessage As String = String.Empty
        Try
            Dim sDomain As String

            txtOutput.Text = String.Empty

            sDomain = txtDomain.Text.Trim

            Dim sUser As String = txtUser.Text.Trim
            ' sSID and sError are shared by all three calls, and each ByRef call may overwrite
            ' them.
            Dim sSID As String = String.Empty
            Dim sError As String = String.Empty

            If chkClientUsers.Checked Then
                sMessage = "Adding user " & sUser & " to the " & chkClientUsers.Text & " group"
                ' The line is appended before the call, so after a failure the last output line
                ' names the group that was not added.
                txtOutput.Text &= sMessage & vbCrLf
                If Not AddUserToGroup(sDomain, sUser, chkClientUsers.Text, sSID, sError) Then
                    Throw New Exception(sError)
                End If
            End If

            If chkActors.Checked Then
                sMessage = "Adding user " & sUser & " to the " & chkActors.Text & " group"
                txtOutput.Text &= sMessage & vbCrLf
                If Not AddUserToGroup(sDomain, sUser, chkActors.Text, sSID, sError) Then
                    Throw New Exception(sError)
                End If
            End If

            If chkAdmins.Checked Then
                sMessage = "Adding user " & sUser & " to the " & chkAdmins.Text & " group"
                txtOutput.Text &= sMessage & vbCrLf
                If Not AddUserToGroup(sDomain, sUser, chkAdmins.Text, sSID, sError) Then
                    Throw New Exception(sError)
                End If
            End If

            ' Reached only when every checked group succeeded. With nothing checked, this is the
            ' only output line.
            txtOutput.Text &= "Processing complete."
        Catch ex As Exception
            MessageBox.Show(sMessage & "; " & ex.Message)
        End Try
    End Sub

End Class
