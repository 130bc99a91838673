''' <summary>
''' A dialog that collects a new setting name for the instance and app already chosen on the parent
''' form, checks it, and adds it to LogicSettings.config. The constructor reads the instance and app
''' from the parent's LogicSetAddAppReturn. Save confirms first, then validates in this order:
''' blank, allowed characters, reserved names, then names already in the config, ignoring case. Only
''' after a successful write does it replace the parent's LogicSetAddAppReturn with a new value
''' whose SaveProcessed is True. Cancel, No or any failure leave that value as it was.
''' </summary>
Public Class LogicSetAddSetting
	Private moParentForm As CTGUI

	Public Sub New(ByRef oParentForm As CTGUI)
		InitializeComponent()
		' Kept so Save can read and later replace the parent's LogicSetAddAppReturn.
		Me.moParentForm = oParentForm

		txtInstance.Text = moParentForm.LogicSetAddAppReturn.InstanceName
		txtApp.Text = moParentForm.LogicSetAddAppReturn.AppName
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.Close()
	End Sub

	Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
		' Yes continues and No closes without saving. Cancel, or closing the box, keeps the dialog
		' open with its entries intact.
		Dim oResp As DialogResult = MessageBox.Show("Save Changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
		If oResp = Windows.Forms.DialogResult.No Then
			Me.Close()
			Exit Sub
		ElseIf oResp = Windows.Forms.DialogResult.Yes Then
			' ok cont
		Else
			Exit Sub		' cancel
		End If

		' Each failed check has already shown its own message, so this just stops.
		If Me.ValidateSettingName = False Then
			Exit Sub
		End If

		Dim sErr As String = String.Empty
		Dim sSettingName As String = txtSetting.Text.Trim
		' Writes the same trimmed text that validation accepted. On failure the dialog stays open
		' and shows the returned error.
		Dim oRet As Boolean = Utils.AddNewSettingNameNode("LogicSettings.config", moParentForm.LogicSetAddAppReturn.InstanceName, moParentForm.LogicSetAddAppReturn.AppName, sSettingName, sErr)
		If oRet = False Then
			MessageBox.Show(sErr)
			Exit Sub
		Else
			' A fresh value is built rather than editing the parent's. SaveProcessed set to True
			' is what marks this as a completed save.
			Dim oAppReturns As Utils.AddSettingReturnStruct
			oAppReturns.InstanceName = moParentForm.LogicSetAddAppReturn.InstanceName
			oAppReturns.AppName = moParentForm.LogicSetAddAppReturn.AppName
			oAppReturns.Setting = sSettingName
			oAppReturns.SaveProcessed = True
			moParentForm.LogicSetAddAppReturn = oAppReturns
			Me.Close()
		End If
	End Sub
	''' <summary>
	''' Returns True only when every check passes. Each rejection shows a message and returns False.
	''' Any exception is reported with sStep, the step that was running, and also returns False.
	''' </summary>
	Private Function ValidateSettingName() As Boolean
		Dim bRet As Boolean = False
		Dim bAlreadyInUse As Boolean
		Dim sStep As String = String.Empty
		Try
			Dim sSetting As String = txtSetting.Text.Trim
			If sSetting.Length = 0 Then
				MessageBox.Show("Setting name cannot be blank")
				Exit Function
			End If

			If LanviTra.Common.StringIsAlphaNumericOrUBar(sSetting) = False Then
				MessageBox.Show("Setting name must only contain A-Z, 0-9, _")
				Exit Function
			End If

			' ensure user hasn't used a reserved name

			Dim oReserved As ArrayList = Utils.GetReservedXMLTagNames()
			' A missing list is treated as empty, so the reserved-name check always passes.
			If oReserved Is Nothing Then
				oReserved = New ArrayList
			End If
			' The upper-cased name is compared, so "name" is tested as "NAME". The match is exact,
			' so only upper-case entries in the list can match.
			If oReserved.Contains(sSetting.ToUpper) Then
				MessageBox.Show(sSetting & " is a reserved word within the config file.  Please enter a different name.")
				Exit Function
			End If

			Dim sErr As String = String.Empty
			Dim oSettings As New ArrayList
			sStep = "Getting list of settings for instance " & moParentForm.LogicSetAddAppReturn.InstanceName & ", app " & moParentForm.LogicSetAddAppReturn.AppName
			oSettings = Utils.GetSettingNamesFromConfig("LogicSettings.config", moParentForm.LogicSetAddAppReturn.InstanceName, moParentForm.LogicSetAddAppReturn.AppName, sErr)
			' Error text from the lookup is raised so the Catch below reports it with sStep and
			' validation fails.
			If sErr.Length > 0 Then
				Throw New Exception(sErr)
			End If
			Dim sItem As String
			For Each sItem In oSettings
				' Compares both sides upper-cased, so "MySetting" clashes with an existing
				' "MYSETTING".
				If sSetting.ToUpper = sItem.ToUpper Then
					MessageBox.Show("Setting name is already in use.  Please enter a different name.")
					bAlreadyInUse = True
					Exit For
				End If
			Next
			If bAlreadyInUse = True Then
				Exit Function
			End If

			bRet = True
		Catch ex As Exception
			MessageBox.Show("Error in validation: " & sStep & "; " & ex.Message)
		End Try
		Return bRet
	End Function
End Class
