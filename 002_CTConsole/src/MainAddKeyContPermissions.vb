' A form for managing permissions on the key container. One button grants access to a single user
' or group typed in by the operator. The other, after confirmation, deletes and recreates the
' container, then grants access in turn to the local Administrators group, the CT admins group and
' the actors group. Output from each step is appended to txtOutput. The first failure is raised,
' stops the remaining steps and is shown with the current sStep text.
Partial Public Class MainAddKeyContPermissions
	Private Sub btnAddPermissions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddPermissions.Click
		Dim sStep As String = String.Empty

		txtOutput.Text = String.Empty
		Try
			Dim sErr As String = String.Empty
			Dim sOutput As String = String.Empty
			sStep = "Getting home directory for .NET Framework"

			' The domain may be left blank and is passed through as typed. Only the user or group
			' name is required.
			Dim sDomain As String = txtDomain.Text.Trim
			Dim sUser As String = txtUser.Text.Trim
			If sUser.Length = 0 Then
				MessageBox.Show("Please provide a user or group name")
				Exit Sub
			End If
			Dim bRet As Boolean = LanviTra.Common.AddKeyContainerPermissions(sUser, sDomain, sOutput, sErr)
			If bRet = False Then
				MessageBox.Show(sErr)
			Else
				txtOutput.Text = sOutput
			End If
		Catch ex As Exception
			MessageBox.Show(sStep & "; " & ex.Message)
		End Try
	End Sub

	Public Sub New()
		InitializeComponent()
		' The machine's host name is filled in as the default domain. If the lookup fails, the box
		' stays empty and the form still opens.
		Try
			txtDomain.Text = System.Net.Dns.GetHostName()
		Catch ex As Exception

		End Try
	End Sub

	Private Sub btnRecreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecreate.Click
		Dim sStep As String = String.Empty

		Try
			Dim sLocalActors As String = String.Empty
			Dim sLocalAdmins As String = String.Empty
			Dim sErr As String = String.Empty
			sStep = "Getting Actors group name from registry"
			' Both group names are read before the confirmation prompt, so a lookup failure aborts
			' before the container is touched.
			sLocalActors = LanviTra.Common.GetCTSIPCActorsGroup(sErr)
			' A blank name or any error text aborts. `Or` evaluates both conditions.
			If sLocalActors.Length = 0 Or sErr.Length > 0 Then
				Throw New Exception("Unable to obtain group name from registry; " & sErr)
			End If
			sStep = "Getting CT Admins group name from registry"
			sLocalAdmins = LanviTra.Common.GetCTSIPCAdminsGroup(sErr)
			If sLocalAdmins.Length = 0 Or sErr.Length > 0 Then
				Throw New Exception("Unable to obtain group name from registry; " & sErr)
			End If

			' Replacing the container makes existing encrypted settings unreadable. Only Yes
			' proceeds.
			Dim oResp As System.Windows.Forms.DialogResult = MessageBox.Show("After making this change, you will not be able to decrypt any existing settings under the Server Settings tab.  These settings will need to be manually re-entered.  Ensure that you have the decrypted values available before proceeding.  Proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
			If oResp = Windows.Forms.DialogResult.Yes Then
				Dim bRet As Boolean
				Dim sOutput As String = String.Empty
				txtOutput.Text = String.Empty

				sStep = "Deleting existing key container"
				txtOutput.Text &= sStep & vbCrLf
				' Delete runs before create. If a later step throws, the steps already finished
				' are not undone, so the container can be left deleted and not recreated.
				bRet = LanviTra.Common.DeleteKeyContainer(sOutput, sErr)
				If bRet = False Then
					Throw New Exception(sErr)
				Else
					txtOutput.Text &= sOutput & vbCrLf
				End If
				' Cleared so the next step's output is not mixed with this one's.
				sOutput = String.Empty

				sStep = "Re-creating key container"
				txtOutput.Text &= sStep & vbCrLf
				bRet = LanviTra.Common.CreateKeyContainer(sOutput, sErr)
				If bRet = False Then
					Throw New Exception(sErr)
				Else
					txtOutput.Text &= sOutput & vbCrLf
				End If
				sOutput = String.Empty

				Dim bFound As Boolean
				Dim sDomain As String = "BUILTIN"
				Dim sLocalAdmin As String = "Administrators"
				sStep = "Getting the localized name of the BUILTIN\Administrators group"
				' Looks up the localized name of the built-in admins group. If the lookup fails or
				' reports an error, the English defaults are restored.
				bFound = CTCSUtils.AcctHelper.GetAdminsGrpName(sDomain, sLocalAdmin, sErr)
				If bFound = False Or sErr.Length > 0 Then
					sDomain = "BUILTIN"
					sLocalAdmin = "Administrators"
				End If

				' Cleared so an error from a failed admins-group lookup is not reported as a
				' failure of the grant below.
				sErr = String.Empty
				sStep = "Giving permissions on the key container to the " & sLocalAdmin & " group"
				' Groups are granted with an empty domain, unlike the single-user button, which
				' passes the typed domain.
				bRet = LanviTra.Common.AddKeyContainerPermissions(sLocalAdmin, String.Empty, sOutput, sErr)
				If bRet = False Then
					Throw New Exception(sErr)
				Else
					txtOutput.Text &= sOutput & vbCrLf
				End If

				sStep = "Giving permissions on the key container to the " & sLocalAdmins & " group"
				bRet = LanviTra.Common.AddKeyContainerPermissions(sLocalAdmins, String.Empty, sOutput, sErr)
				If bRet = False Then
					Throw New Exception(sErr)
				Else
					txtOutput.Text &= sOutput & vbCrLf
				End If

				sStep = "Giving permissions on the key container to the " & sLocalActors & " group"
				bRet = LanviTra.Common.AddKeyContainerPermissions(sLocalActors, String.Empty, sOutput, sErr)
				If bRet = False Then
					Throw New Exception(sErr)
				Else
					txtOutput.Text &= sOutput & vbCrLf
				End If

			End If
		Catch ex As Exception
			' sStep names the step that failed. Output from the steps already completed stays in
			' txtOutput.
			MessageBox.Show(sStep & "; " & ex.Message)
		End Try
	End Sub
End Class
