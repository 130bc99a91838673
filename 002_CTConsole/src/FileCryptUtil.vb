' Reads an XML settings file, decrypts its XML-encrypted Configuration section with an RSA key
' from the machine key store, and copies each setting into a settings structure. The single method
' runs a fixed sequence: load the file, skip decryption if plain elements are already present,
' decrypt the first Configuration element's content in a separate document, splice the decrypted
' element back, then read each expected element by tag name. Before each step it records a
' location label, so any exception can be reported together with the step where it happened.
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports LanviTra.Common

Friend Class FileCryptUtil

	''' <summary>
	''' Returns True after filling oSettings. On failure it returns False and sErrors describes the
	''' failed step; the Catch block has no Return, so the Function falls through to its default
	''' False. sErrors is written only on failure.
	''' </summary>
	Friend Shared Function GetDecryptedMsgPeerSettings(ByRef oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim sFilePath As String = String.Empty
		Try
			Dim sErrLocDetail As String = String.Empty
			sFilePath = GetConfigFilePath(sErrLocDetail) & System.IO.Path.DirectorySeparatorChar & "MsgPeerSecureSettings.config"
			' oSettings is replaced by a new instance and every string member is set to empty, so
			' no values carry over from the caller. On failure the caller still receives whatever
			' was filled in before the failing step.
			oSettings = New MsgPeerSecureSettingsStruct
			oSettings.OrgCode = String.Empty
			oSettings.MachineCode = String.Empty
			oSettings.UserName = String.Empty
			oSettings.Password = String.Empty
			oSettings.PIN = String.Empty
			oSettings.ProxyServer = String.Empty
			oSettings.ProxyUName = String.Empty
			oSettings.ProxyPwd = String.Empty
			oSettings.ProxyRegex1 = String.Empty
			oSettings.ProxyRegex2 = String.Empty
			oSettings.FTPServer = String.Empty
			oSettings.FTPUser = String.Empty
			oSettings.FTPPwd = String.Empty
			oSettings.FTPUploadsDir = String.Empty
			oSettings.FTPDownloadsDir = String.Empty

			sErrLoc = "Loading XML document from file: " & sFilePath
			Dim sKeyContainerName As String = "MsgPeerSecureSettings"
			Dim oXmlDoc As XmlDocument = New XmlDocument()
			' With no resolver, loading does not fetch any external DTD or entity that the file
			' references.
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sFilePath)

			sErrLoc = "Checking if document is already unencrypted - if so, then all of the settings should be empty"
			Try
				' An OrgCode element anywhere means the file is not in encrypted form, so the
				' method returns True at once with every string left empty. Any exception from
				' this probe is ignored and decryption is attempted.
				If oXmlDoc.GetElementsByTagName("OrgCode").Count > 0 Then
					Return True
				End If
			Catch ex As Exception

			End Try

			sErrLoc = "Finding Configuration node in XML doc"
			Dim onl As XmlNodeList = oXmlDoc.GetElementsByTagName("Configuration")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Dim onFirst As XmlNode = onl(0)

			Dim onChildXmlDoc As XmlDocument = New XmlDocument()
			sErrLoc = "Loading XML into xml doc structure"
			' LoadXml succeeds only if the Configuration element's inner XML is a single
			' well-formed element. Working in a separate document lets DecryptDocument replace
			' that element without touching the outer file's structure.
			onChildXmlDoc.LoadXml(onFirst.InnerXml)

			sErrLoc = "Instantiating crypto objects"
			Dim oCP As New CspParameters()
			' The RSA provider opens this named container in the machine store. If the process
			' account cannot use that key, decryption fails with the errors that the Catch block
			' adds a permissions hint for.
			oCP.KeyContainerName = "CTSIPCKeyContainer1"
			oCP.Flags = CspProviderFlags.UseMachineKeyStore
			Dim rsaDecryptKey As New RSACryptoServiceProvider(2048, oCP)

			sErrLoc = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
			Dim oEncryptedXml = New EncryptedXml(onChildXmlDoc)

			sErrLoc = "Calling AddKeyNameMapping on the encrypted XML doc"
			' EncryptedXml finds the decryption key by the key name recorded in the encrypted
			' data's KeyInfo, so this mapping name must match the name used at encryption. It is a
			' different string from the container name.
			oEncryptedXml.AddKeyNameMapping(sKeyContainerName, rsaDecryptKey)

			sErrLoc = "Decrypting encrypted XML doc"
			' DecryptDocument replaces each EncryptedData element in the child document with its
			' decrypted content.
			oEncryptedXml.DecryptDocument()
			rsaDecryptKey.Dispose()

			sErrLoc = "Replacing the decrypted portion of the XML document"
			' Only the first child of the Configuration node is swapped for the imported decrypted
			' root. The change exists only in memory, and the file on disk stays encrypted.
			onFirst.ReplaceChild(oXmlDoc.ImportNode(onChildXmlDoc.DocumentElement, True), onFirst.ChildNodes(0))

			sErrLoc = "Finding OrgCode node in XML doc"
			' GetElementsByTagName searches the whole document, so each lookup takes the first
			' element of that name in document order. Each element in this sequence is required,
			' and a missing one aborts the entire read.
			onl = oXmlDoc.GetElementsByTagName("OrgCode")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.OrgCode = onl(0).InnerText

			sErrLoc = "Finding MachineCode node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("MachineCode")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.MachineCode = onl(0).InnerText

			sErrLoc = "Finding Username node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("Username")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.UserName = onl(0).InnerText

			sErrLoc = "Finding Password node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("Password")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.Password = onl(0).InnerText

			sErrLoc = "Finding PIN node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("PIN")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.PIN = onl(0).InnerText

			sErrLoc = "Finding UseProxy node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("UseProxy")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			' Flags are only ever set to True here. Text that StringIsBooleanTrue rejects leaves
			' the flag as the new instance holds it.
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.UseProxy = True

			sErrLoc = "Finding ProxyServer node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyServer")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyServer = onl(0).InnerText

			sErrLoc = "Finding ProxyPort node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyPort")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Try
				' Empty or non-numeric port text is ignored rather than failing the read, so
				' ProxyPort keeps its initial value.
				oSettings.ProxyPort = Convert.ToInt32(onl(0).InnerText)
			Catch ex As Exception

			End Try

			sErrLoc = "Finding ProxySSL node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxySSL")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.ProxyUseSSL = True

			sErrLoc = "Finding ProxyDefaultCreds node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyDefaultCreds")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.ProxyUseDefaultCreds = True

			sErrLoc = "Finding ProxyUName node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyUName")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyUName = onl(0).InnerText

			sErrLoc = "Finding ProxyPwd node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyPwd")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyPwd = onl(0).InnerText

			sErrLoc = "Finding ProxyBypassLocal node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyBypassLocal")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.ProxyBypassLocal = True

			sErrLoc = "Finding ProxyBypassRegex1 node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyBypassRegex1")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyRegex1 = onl(0).InnerText

			sErrLoc = "Finding ProxyBypassRegex2 node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyBypassRegex2")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyRegex2 = onl(0).InnerText

			sErrLoc = "Finding FTPServer node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPServer")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.FTPServer = onl(0).InnerText

			sErrLoc = "Finding FTPPort node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPPort")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Try
				' As with the proxy port, a parse failure is swallowed and FTPPort keeps its
				' initial value.
				oSettings.FTPPort = Convert.ToInt32(onl(0).InnerText)
			Catch ex As Exception

			End Try

			sErrLoc = "Finding FTPSSL node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPSSL")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.FTPUseSSL = True

			sErrLoc = "Finding FTPUName node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPUName")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.FTPUser = onl(0).InnerText

			sErrLoc = "Finding FTPPwd node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPPwd")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.FTPPwd = onl(0).InnerText

			sErrLoc = "Finding FTPProxy node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPProxy")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.FTPUseProxy = True

			sErrLoc = "Finding FTPUploadDir node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPUploadDir")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.FTPUploadsDir = onl(0).InnerText

			sErrLoc = "Finding FTPDownloadDir node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("FTPDownloadDir")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			' This is the last required element; only after all of them are found does the method
			' return True.
			oSettings.FTPDownloadsDir = onl(0).InnerText

			Return True
		Catch ex As Exception
			' Example: if the PIN element is missing, sErrors becomes "Error decrypting config
			' file <path>; Finding PIN node in XML doc; XML doc not in the expected format".
			sErrors = "Error decrypting config file " & sFilePath & "; " & sErrLoc & "; " & ex.Message
			' The message is upper-cased before the prefix test, so a message such as "Bad Data."
			' matches "BAD DATA" and gets the key-permission hint appended.
			If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then sErrors &= "; ensure the the user account has permissions on the encryption key container"
		End Try

	End Function


End Class
