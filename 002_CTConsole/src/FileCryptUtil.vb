Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports LanviTra.Common

''' <summary>
''' Every method here uses the same RSA key from the machine key store container. Writers wrap a
''' fresh AES-256 session key with it, and readers find it through the key name stored in KeyInfo.
''' </summary>
Friend Class FileCryptUtil

	''' <summary>
	''' The content of the matching setting element is replaced by
	''' &lt;SettingVal&gt;value&lt;/SettingVal&gt;, and only that child is encrypted, so setting
	''' names stay readable. Names match case-insensitively. The file is saved only when a setting
	''' was found.
	''' </summary>
	Friend Shared Function SetEncryptedSetting(sPath As String, sInstanceName As String, sAppName As String, sSettingName As String, sSettingValue As String, ByRef sErrors As String) As Boolean

		'Load the Xml file into XmlDocument object.
		Dim sErrLoc As String = String.Empty
		Dim oXmlDoc As XmlDocument
		Dim oXmlInstancesNode As XmlNode
		Dim bSaveChanges As Boolean = False
		Dim alKey As RijndaelManaged = Nothing

		Try

			sErrLoc = "Loading XML from " & sPath
			oXmlDoc = New XmlDocument()
			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			If sSettingName Is Nothing Then sSettingName = String.Empty
			If sSettingValue Is Nothing Then sSettingValue = String.Empty
			If sPath.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Or sSettingName.Length = 0 Then Throw New Exception("Path, Instance name, app name, and setting name are required")

			' The key name has the form "instance|app", for example "Main|Web". The decrypting
			' methods map this same string to the RSA key, so changing the format makes files that
			' were already written unreadable.
			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			' Whitespace is preserved so that saving does not reformat the rest of the file.
			oXmlDoc.PreserveWhitespace = True
			' With no resolver, no external DTDs or entities are fetched while loading.
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oInstancesNodeList As XmlNodeList = oXmlDoc.GetElementsByTagName("Instances")
			If oInstancesNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")

			sErrLoc = "Reading instance/app combinations"
			oXmlInstancesNode = oInstancesNodeList(0)
			For Each oNode As XmlNode In oXmlInstancesNode.ChildNodes
				If oNode.NodeType = XmlNodeType.Element Then
					If oNode.Name.ToUpper = sInstanceName.ToUpper Then
						'this is the instanceName we care about
						For Each oChildNode As XmlNode In oNode.ChildNodes
							If oChildNode.NodeType = XmlNodeType.Element Then
								If oChildNode.Name.ToUpper = sAppName.ToUpper Then
									'this is the appName we care about
									For Each oChildChildNode As XmlNode In oChildNode.ChildNodes
										If oChildChildNode.NodeType = XmlNodeType.Element Then
											If oChildChildNode.Name.ToUpper = sSettingName.ToUpper Then
												sErrLoc = "Instantiating crypto objects"
												Dim oCP As New CspParameters()
												' With a named container, the provider opens the
												' existing key, or creates and persists one if none
												' exists. The 2048 size only applies when the key is
												' created.
												oCP.KeyContainerName = "CTSIPCKeyContainer1"
												oCP.Flags = CspProviderFlags.UseMachineKeyStore
												Dim aPubKey As New RSACryptoServiceProvider(2048, oCP)

												sErrLoc = "Instantiating crypto key object"
												' A new RijndaelManaged generates a random key. With
												' KeySize 256 and the default 128-bit block it is
												' AES-256, matching the aes256-cbc URI below.
												alKey = New RijndaelManaged()
												alKey.KeySize = 256

												sErrLoc = "Instantiating encrypted XML doc"
												Dim oEncryptedXml As New EncryptedXml()

												sErrLoc = "Encrypting session key"
												' Passing useOAEP False gives PKCS#1 v1.5 padding.
												' This must agree with the rsa-1_5 method URI set on
												' the EncryptedKey below.
												Dim bSessionKey As Byte() = EncryptedXml.EncryptKey(alKey.Key, aPubKey, False)

												Dim ikMapping As New KeyInfoName()
												ikMapping.Value = sEncryptionKeyID

												sErrLoc = "Creating the new XML node for the setting value"
												Dim oSettingValXmlNode As XmlNode
												Dim oSettingValXmlDoc As New XmlDocument()
												oSettingValXmlDoc.LoadXml("<SettingVal></SettingVal>")
												Dim oSettingValXmlNodeList As XmlNodeList = oSettingValXmlDoc.GetElementsByTagName("SettingVal")
												oSettingValXmlNode = oSettingValXmlNodeList(0)
												' RemoveAll drops both the child nodes and the
												' attributes, including any earlier encrypted value.
												oChildChildNode.RemoveAll()
												' The node belongs to another document, so it has to
												' be imported before it can be appended.
												oChildChildNode.AppendChild(oXmlDoc.ImportNode(oSettingValXmlNode, True))
												'now set the inner text value
												oChildChildNode.ChildNodes(0).InnerText = sSettingValue

												sErrLoc = "Casting xml node to xml element"
												Dim oElement As XmlElement = DirectCast(oChildChildNode.ChildNodes(0), XmlElement)

												sErrLoc = "Encrypting xml element"
												' content False encrypts the whole SettingVal
												' element, tags included. This matches the #Element
												' type set on the EncryptedData.
												Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

												sErrLoc = "Instantiating and populating new encrypted data structure"
												Dim encryptedElement As New EncryptedData()
												encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
												' The Id has the form "instance|app|setting", for
												' example "Main|Web|DbPwd". The DataReference below
												' points to it as "#" plus the Id.
												encryptedElement.Id = sEncryptionKeyID & "|" & sSettingName
												encryptedElement.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#aes256-cbc")

												sErrLoc = "Instantiating and populating encryption key"
												Dim encryptedKey As New EncryptedKey()
												encryptedKey.CipherData = New CipherData(bSessionKey)
												encryptedKey.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#rsa-1_5")

												sErrLoc = "Setting a data reference for the encrypted element"
												Dim dataReference As New DataReference()
												dataReference.Uri = "#" & encryptedElement.Id
												encryptedKey.AddReference(dataReference)

												sErrLoc = "Adding the encrypted key to the encrypted data element"
												encryptedElement.KeyInfo = New KeyInfo()
												encryptedElement.KeyInfo.AddClause(New KeyInfoEncryptedKey(encryptedKey))

												sErrLoc = "Adding the key name to the encrypted key"

												encryptedKey.KeyInfo.AddClause(ikMapping)
												encryptedElement.CipherData.CipherValue = bEncryptedXmlElement

												sErrLoc = "Replacing the XML element with the encrypted text"
												' content False replaces the SettingVal element
												' itself with the EncryptedData element.
												EncryptedXml.ReplaceElement(oElement, encryptedElement, False)
												bSaveChanges = True
												' Only the first matching setting is updated; this
												' jump leaves all the loops.
												GoTo SaveSetting
											End If
										End If
									Next
									GoTo SaveSetting
								End If
							End If
						Next
						' Only the first element matching the instance name is examined.
						Exit For
					End If
				End If
			Next

SaveSetting:

			If bSaveChanges Then
				oXmlDoc.Save(sPath)
				Return True
			Else
				sErrors = "Setting " & sSettingName & " not found"
				Return False
			End If

		Catch ex As Exception
			sErrors = "Error saving changes; " & sErrLoc & "; " & ex.Message
		Finally
			' The session key material is cleared on both success and failure.
			If alKey IsNot Nothing Then alKey.Clear()
		End Try

	End Function

	''' <summary>
	''' Fills the table with upper-cased setting names and trimmed plain values. Keys already in the
	''' table are kept. The decrypted text exists only in memory; the file is never saved.
	''' </summary>
	Friend Shared Function GetDecryptedSettings(sPath As String, sInstanceName As String, sAppName As String, ByRef oSettingsHT As Hashtable, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Try
			If oSettingsHT Is Nothing Then oSettingsHT = New Hashtable
			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			' The path is not checked here; loading an empty path throws and is reported through
			' sErrors.
			If sInstanceName.Length = 0 Or sAppName.Length = 0 Then Throw New Exception("Instance name and app name are required")

			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			'First we need to find where in the file this is at
			sErrLoc = "Loading XML document from file: " & sPath
			Dim oXmlDoc = New XmlDocument()
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oInstancesNodeList As XmlNodeList = oXmlDoc.GetElementsByTagName("Instances")
			If oInstancesNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Dim oInstancesNode As XmlNode = oInstancesNodeList(0)

			Dim bFound As Boolean
			Dim oXmlNode As XmlNode

			sErrLoc = "Looking for " & sInstanceName & " section within XML doc"
			For Each oXmlNode In oInstancesNode.ChildNodes
				If oXmlNode.Name.ToUpper = sInstanceName.ToUpper Then
					bFound = True
					Exit For
				End If
			Next
			If bFound Then

				sErrLoc = "Looking for " & sAppName & " section under " & sInstanceName & " section within XML doc"
				bFound = False
				oInstancesNode = oXmlNode

				For Each oXmlNode In oInstancesNode.ChildNodes
					If oXmlNode.Name.ToUpper = sAppName.ToUpper Then
						bFound = True
						Exit For
					End If
				Next

				If bFound Then

					Dim oInstXmlDoc = New XmlDocument()

					sErrLoc = "Loading XML for instance " & sInstanceName & ", app " & sAppName & " into xml doc structure"
					' The app section is copied into its own document so that DecryptDocument only
					' touches this section, using the one key name mapped below.
					oInstXmlDoc.LoadXml(oXmlNode.OuterXml)

					'process only children under InstanceMain
					sErrLoc = "Instantiating crypto objects"
					Dim oCP As New CspParameters()
					oCP.KeyContainerName = "CTSIPCKeyContainer1"
					oCP.Flags = CspProviderFlags.UseMachineKeyStore
					Dim rsaDecryptKey As New RSACryptoServiceProvider(2048, oCP)

					sErrLoc = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
					Dim oEncryptedXml = New EncryptedXml(oInstXmlDoc)

					sErrLoc = "Calling AddKeyNameMapping on the encrypted XML doc"
					' This name must equal the KeyInfoName written at encryption ("instance|app").
					' Otherwise DecryptDocument cannot resolve the session key.
					oEncryptedXml.AddKeyNameMapping(sEncryptionKeyID, rsaDecryptKey)

					sErrLoc = "Decrypting encrypted XML doc"
					' Each EncryptedData is replaced in place by its plain element. This throws
					' when the key cannot decrypt it.
					oEncryptedXml.DecryptDocument()

					sErrLoc = "Replacing the decrypted portion of the XML document"
					' The decrypted copy is put back into the loaded document so that the scan
					' below reads plain values.
					oInstancesNode.ReplaceChild(oXmlDoc.ImportNode(oInstXmlDoc.DocumentElement, True), oXmlNode)

					'this should now be unencrypted, so look for encrypted settings
					For Each oChildNode As XmlNode In oInstancesNode.ChildNodes
						If oChildNode.NodeType = XmlNodeType.Element Then
							If oChildNode.Name.ToUpper = sAppName.ToUpper Then
								'this is the appName we care about
								For Each oChildChildNode As XmlNode In oChildNode.ChildNodes
									If oChildChildNode.NodeType = XmlNodeType.Element Then
										bFound = False
										For Each oChildChildChildNode As XmlNode In oChildChildNode.ChildNodes
											If oChildChildChildNode.NodeType = XmlNodeType.Element Then
												If oChildChildChildNode.Name.ToUpper = "SettingVal".ToUpper Then
													bFound = True
													' The first value found for a name wins, since
													' existing keys are not overwritten.
													If Not oSettingsHT.ContainsKey(oChildChildNode.Name.ToUpper) Then oSettingsHT.Add(oChildChildNode.Name.ToUpper, oChildChildChildNode.InnerText.Trim)
													Exit For
												End If
											End If
										Next
										' A setting element without a SettingVal child maps to an
										' empty string.
										If Not bFound Then oSettingsHT.Add(oChildChildNode.Name.ToUpper, String.Empty)
									End If
								Next
								Exit For
							End If
						End If
					Next

				End If

			End If 'Instance section found

			Return True
		Catch ex As Exception
			sErrors = "Error decrypting config file " & sPath & "; " & sErrLoc & "; " & ex.Message
			' These message prefixes are treated as a sign that the account lacks rights on the
			' key container, so a hint is added.
			If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then sErrors &= "; ensure the the user account has permissions on the encryption key container"
		End Try

	End Function

	''' <summary>
	''' Encrypts each element child of the app section separately, only in memory. The caller
	''' receives the changed document through oXMLDoc and decides whether to save it. Returns True
	''' even when the section is missing.
	''' </summary>
	Friend Function EncryptFile(sPath As String, ByRef oXMLDoc As XmlDocument, sInstanceName As String, sAppName As String, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim alKey As RijndaelManaged = Nothing
		Try

			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			If sInstanceName.Length = 0 Or sAppName.Length = 0 Then Throw New Exception("Instance name and app name are required")

			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			If oXMLDoc Is Nothing Then oXMLDoc = New XmlDocument()

			oXMLDoc.PreserveWhitespace = True
			oXMLDoc.XmlResolver = Nothing

			sErrLoc = "Loading XML document from file: " & sPath
			oXMLDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oNodeList As XmlNodeList = oXMLDoc.GetElementsByTagName("Instances")
			If oNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Dim oInstancesNode As XmlNode = oNodeList(0)
			Dim bFound As Boolean
			Dim oXmlNode As XmlNode

			sErrLoc = "Looking for " & sInstanceName & " section within XML doc"
			For Each oXmlNode In oInstancesNode.ChildNodes
				If oXmlNode.Name.ToUpper = sInstanceName.ToUpper Then
					bFound = True
					Exit For
				End If
			Next
			If bFound Then

				sErrLoc = "Looking for " & sAppName & " section under " & sInstanceName & " section within XML doc"
				bFound = False
				oInstancesNode = oXmlNode

				For Each oXmlNode In oInstancesNode.ChildNodes
					If oXmlNode.Name.ToUpper = sAppName.ToUpper Then
						bFound = True
						Exit For
					End If
				Next

				If bFound Then

					oInstancesNode = oXmlNode

					' An empty section is left alone, and no key is created.
					If oInstancesNode.ChildNodes.Count > 0 Then

						sErrLoc = "Instantiating crypto objects"
						Dim oCP As New CspParameters()
						oCP.KeyContainerName = "CTSIPCKeyContainer1"
						oCP.Flags = CspProviderFlags.UseMachineKeyStore
						Dim rsaPubKey As New RSACryptoServiceProvider(2048, oCP)

						sErrLoc = "Instantiating crypto key object"
						alKey = New RijndaelManaged()
						alKey.KeySize = 256

						sErrLoc = "Instantiating encrypted XML doc"
						Dim oEncryptedXml As New EncryptedXml()

						sErrLoc = "Encrypting session key"
						' One session key is wrapped once and reused for every child. Each
						' EncryptedData carries its own EncryptedKey holding that same wrapped
						' key.
						Dim bSessionKey As Byte() = EncryptedXml.EncryptKey(alKey.Key, rsaPubKey, False)

						Dim kNameMapping As New KeyInfoName()
						kNameMapping.Value = sEncryptionKeyID

						Dim iSetting As Integer = 1

						' The upper bound is read once, and each ReplaceElement swaps one node for
						' one node, so the child count and the index positions stay valid while
						' elements are replaced.
						For iChild As Integer = 0 To oInstancesNode.ChildNodes.Count - 1
							oXmlNode = oInstancesNode.ChildNodes(iChild)
							If oXmlNode.NodeType = XmlNodeType.Element Then
								'encrypt this one
								sErrLoc = "Casting xml node to xml element"
								Dim oElement As XmlElement = DirectCast(oXmlNode, XmlElement)

								sErrLoc = "Encrypting xml element"
								Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

								sErrLoc = "Instantiating and populating new encrypted data structure"
								Dim encryptedElement As New EncryptedData()
								encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
								' The Id has the form "instance|app|n", where n counts element
								' children only, starting at 1. For example, the third element
								' gives "Main|Web|3".
								encryptedElement.Id = sEncryptionKeyID & "|" & iSetting
								encryptedElement.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#aes256-cbc")

								sErrLoc = "Instantiating and populating encryption key"
								Dim encryptedKey As New EncryptedKey()
								encryptedKey.CipherData = New CipherData(bSessionKey)
								encryptedKey.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#rsa-1_5")

								sErrLoc = "Setting a data reference for the encrypted element"
								Dim dataReference As New DataReference()
								dataReference.Uri = "#" & encryptedElement.Id
								encryptedKey.AddReference(dataReference)

								sErrLoc = "Adding the encrypted key to the encrypted data element"
								encryptedElement.KeyInfo = New KeyInfo()
								encryptedElement.KeyInfo.AddClause(New KeyInfoEncryptedKey(encryptedKey))

								sErrLoc = "Adding the key name to the encrypted key"

								encryptedKey.KeyInfo.AddClause(kNameMapping)
								encryptedElement.CipherData.CipherValue = bEncryptedXmlElement

								sErrLoc = "Replacing the XML element with the encrypted text"
								EncryptedXml.ReplaceElement(oElement, encryptedElement, False)

								iSetting += 1
							End If
						Next

					End If

				End If

			End If 'Instance section found

			Return True
		Catch ex As Exception
			sErrors = "Error encrypting config file " & sPath & "; " & sErrLoc & "; " & ex.Message
		Finally
			If alKey IsNot Nothing Then alKey.Clear()
		End Try
	End Function

	''' <summary>
	''' Reverses EncryptFile in memory only. The decrypted app section replaces the encrypted one
	''' inside oXMLDoc, and nothing is saved.
	''' </summary>
	Friend Function DecryptFile(sPath As String, ByRef oXMLDoc As XmlDocument, sInstanceName As String, sAppName As String, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Try
			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			If sInstanceName.Length = 0 Or sAppName.Length = 0 Then Throw New Exception("Instance name and app name are required")

			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			If oXMLDoc Is Nothing Then oXMLDoc = New XmlDocument()

			oXMLDoc.PreserveWhitespace = True
			oXMLDoc.XmlResolver = Nothing

			sErrLoc = "Loading XML document from file: " & sPath
			oXMLDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oNodeList As XmlNodeList = oXMLDoc.GetElementsByTagName("Instances")
			If oNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Dim oInstancesNode As XmlNode = oNodeList(0)
			Dim bFound As Boolean
			Dim oXmlNode As XmlNode

			sErrLoc = "Looking for " & sInstanceName & " section within XML doc"
			For Each oXmlNode In oInstancesNode.ChildNodes
				If oXmlNode.Name.ToUpper = sInstanceName.ToUpper Then
					bFound = True
					Exit For
				End If
			Next
			If bFound Then

				sErrLoc = "Looking for " & sAppName & " section under " & sInstanceName & " section within XML doc"
				bFound = False
				oInstancesNode = oXmlNode

				For Each oXmlNode In oInstancesNode.ChildNodes
					If oXmlNode.Name.ToUpper = sAppName.ToUpper Then
						bFound = True
						Exit For
					End If
				Next

				If bFound Then

					Dim oInstXmlDoc = New XmlDocument()

					sErrLoc = "Loading XML for instance " & sInstanceName & ", app " & sAppName & " into xml doc structure"
					' OuterXml keeps the app element as the root of the temporary document.
					oInstXmlDoc.LoadXml(oXmlNode.OuterXml)

					'process only children under InstanceMain
					sErrLoc = "Instantiating crypto objects"
					Dim oCP As New CspParameters()
					oCP.KeyContainerName = "CTSIPCKeyContainer1"
					oCP.Flags = CspProviderFlags.UseMachineKeyStore
					Dim rsaDecryptKey As New RSACryptoServiceProvider(2048, oCP)

					sErrLoc = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
					Dim oEncryptedXml = New EncryptedXml(oInstXmlDoc)

					sErrLoc = "Calling AddKeyNameMapping on the encrypted XML doc"
					oEncryptedXml.AddKeyNameMapping(sEncryptionKeyID, rsaDecryptKey)

					sErrLoc = "Decrypting encrypted XML doc"
					oEncryptedXml.DecryptDocument()

					sErrLoc = "Replacing the decrypted portion of the XML document"
					oInstancesNode.ReplaceChild(oXMLDoc.ImportNode(oInstXmlDoc.DocumentElement, True), oXmlNode)

				End If

			End If 'Instance section found

			Return True
		Catch ex As Exception
			sErrors = "Error decrypting config file " & sPath & "; " & sErrLoc & "; " & ex.Message
			If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then sErrors &= "; ensure the the user account has permissions on the encryption key container"
		End Try

	End Function

	''' <summary>
	''' Reads MsgPeerSecureSettings.config from the configuration folder. String fields start empty
	''' so they are never Nothing; flags and ports keep their default False or 0 unless set.
	''' </summary>
	Friend Shared Function GetDecryptedMsgPeerSettings(ByRef oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim sFilePath As String = String.Empty
		Try
			Dim sErrLocDetail As String = String.Empty
			sFilePath = GetConfigFilePath(sErrLocDetail) & System.IO.Path.DirectorySeparatorChar & "MsgPeerSecureSettings.config"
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
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sFilePath)

			sErrLoc = "Checking if document is already unencrypted - if so, then all of the settings should be empty"
			Try
				' A visible OrgCode element means the file is not encrypted. In that case True is
				' returned with all settings left empty, and any error in this check falls through
				' to decryption.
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
			' The Configuration element must hold exactly one root child (the EncryptedData
			' written by SetEncryptedMsgPeerSettings), or LoadXml fails.
			onChildXmlDoc.LoadXml(onFirst.InnerXml)

			sErrLoc = "Instantiating crypto objects"
			Dim oCP As New CspParameters()
			oCP.KeyContainerName = "CTSIPCKeyContainer1"
			oCP.Flags = CspProviderFlags.UseMachineKeyStore
			Dim rsaDecryptKey As New RSACryptoServiceProvider(2048, oCP)

			sErrLoc = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
			Dim oEncryptedXml = New EncryptedXml(onChildXmlDoc)

			sErrLoc = "Calling AddKeyNameMapping on the encrypted XML doc"
			' This value is only the key name matched against the KeyInfoName written at save. The
			' RSA key itself comes from the container set above.
			oEncryptedXml.AddKeyNameMapping(sKeyContainerName, rsaDecryptKey)

			sErrLoc = "Decrypting encrypted XML doc"
			oEncryptedXml.DecryptDocument()

			sErrLoc = "Replacing the decrypted portion of the XML document"
			' Because PreserveWhitespace is left off for this document, no whitespace nodes are
			' kept, so ChildNodes(0) is the encrypted element itself. Turning it on could make
			' this replace a whitespace node instead.
			onFirst.ReplaceChild(oXmlDoc.ImportNode(onChildXmlDoc.DocumentElement, True), onFirst.ChildNodes(0))

			sErrLoc = "Finding OrgCode node in XML doc"
			' GetElementsByTagName searches the whole document. Every tag below is required, and a
			' missing one throws.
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
			' Only a true value sets the flag; anything else leaves it False. The writer stores
			' "1" or "0".
			If StringIsBooleanTrue(onl(0).InnerText) Then oSettings.UseProxy = True

			sErrLoc = "Finding ProxyServer node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyServer")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			oSettings.ProxyServer = onl(0).InnerText

			sErrLoc = "Finding ProxyPort node in XML doc"
			onl = oXmlDoc.GetElementsByTagName("ProxyPort")
			If onl.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			' An empty or non-numeric value leaves the port at its default of 0.
			Try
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
			oSettings.FTPDownloadsDir = onl(0).InnerText

			Return True
		Catch ex As Exception
			sErrors = "Error decrypting config file " & sFilePath & "; " & sErrLoc & "; " & ex.Message
			If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then sErrors &= "; ensure the the user account has permissions on the encryption key container"
		End Try

	End Function

	''' <summary>
	''' Builds a fresh document from a fixed template and overwrites sPath entirely, so any other
	''' content in the file is lost.
	''' </summary>
	Friend Shared Function SetEncryptedMsgPeerSettings(sPath As String, oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim alKey As RijndaelManaged = Nothing

		Try

			'Load the Xml file into XmlDocument object.
			Dim sKeyContainerName As String = "MsgPeerSecureSettings"

			'need to get things encrypted now, so populate the original structuring
			Dim oXmlDoc As XmlDocument = New XmlDocument()
			Dim sb As StringBuilder = New StringBuilder
			sErrLoc = "Creating shell XML document"
			' These tag names must match what GetDecryptedMsgPeerSettings looks up. Several differ
			' from the field names, for example Username, FTPUName and FTPUploadDir.
			sb.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
			sb.Append("<Configuration>")
			sb.Append("<General>")
			sb.Append("<OrgCode />")
			sb.Append("<MachineCode />")
			sb.Append("<Username />")
			sb.Append("<Password />")
			sb.Append("<PIN />")
			sb.Append("<UseProxy />")
			sb.Append("<ProxyServer />")
			sb.Append("<ProxyPort />")
			sb.Append("<ProxySSL />")
			sb.Append("<ProxyDefaultCreds />")
			sb.Append("<ProxyUName />")
			sb.Append("<ProxyPwd />")
			sb.Append("<ProxyBypassLocal />")
			sb.Append("<ProxyBypassRegex1 />")
			sb.Append("<ProxyBypassRegex2 />")
			sb.Append("<FTPServer />")
			sb.Append("<FTPPort />")
			sb.Append("<FTPSSL />")
			sb.Append("<FTPUName />")
			sb.Append("<FTPPwd />")
			sb.Append("<FTPProxy />")
			sb.Append("<FTPUploadDir />")
			sb.Append("<FTPDownloadDir />")
			sb.Append("</General>")
			sb.Append("</Configuration>")
			oXmlDoc.PreserveWhitespace = True
			oXmlDoc.LoadXml(sb.ToString)

			sErrLoc = "Updating setting values within XML"
			oXmlDoc.SelectSingleNode("//Configuration/General/OrgCode").InnerText = oSettings.OrgCode
			oXmlDoc.SelectSingleNode("//Configuration/General/MachineCode").InnerText = oSettings.MachineCode
			oXmlDoc.SelectSingleNode("//Configuration/General/Username").InnerText = oSettings.UserName
			oXmlDoc.SelectSingleNode("//Configuration/General/Password").InnerText = oSettings.Password
			oXmlDoc.SelectSingleNode("//Configuration/General/PIN").InnerText = oSettings.PIN
			If oSettings.UseProxy Then
				oXmlDoc.SelectSingleNode("//Configuration/General/UseProxy").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/UseProxy").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyServer").InnerText = oSettings.ProxyServer
			' A port of 0 is written as "0".
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyPort").InnerText = CStr(oSettings.ProxyPort)
			If oSettings.ProxyUseSSL Then
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxySSL").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxySSL").InnerText = "0"
			End If
			If oSettings.ProxyUseDefaultCreds Then
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxyDefaultCreds").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxyDefaultCreds").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyUName").InnerText = oSettings.ProxyUName
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyPwd").InnerText = oSettings.ProxyPwd
			If oSettings.ProxyBypassLocal Then
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxyBypassLocal").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/ProxyBypassLocal").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyBypassRegex1").InnerText = oSettings.ProxyRegex1
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyBypassRegex2").InnerText = oSettings.ProxyRegex2
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPServer").InnerText = oSettings.FTPServer
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPPort").InnerText = CStr(oSettings.FTPPort)
			If oSettings.FTPUseSSL Then
				oXmlDoc.SelectSingleNode("//Configuration/General/FTPSSL").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/FTPSSL").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPUName").InnerText = oSettings.FTPUser
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPPwd").InnerText = oSettings.FTPPwd
			If oSettings.FTPUseProxy Then
				oXmlDoc.SelectSingleNode("//Configuration/General/FTPProxy").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/FTPProxy").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPUploadDir").InnerText = oSettings.FTPUploadsDir
			oXmlDoc.SelectSingleNode("//Configuration/General/FTPDownloadDir").InnerText = oSettings.FTPDownloadsDir

			' Only General is encrypted; the reader relies on the Configuration root staying in
			' clear text.
			Dim nl As XmlNodeList = oXmlDoc.GetElementsByTagName("General")

			sErrLoc = "Instantiating crypto objects"
			Dim cspParams As New CspParameters()
			cspParams.KeyContainerName = "CTSIPCKeyContainer1"
			cspParams.Flags = CspProviderFlags.UseMachineKeyStore
			Dim rsaPubKey As New RSACryptoServiceProvider(2048, cspParams)

			sErrLoc = "Instantiating crypto key object"
			alKey = New RijndaelManaged
			alKey.KeySize = 256

			sErrLoc = "Instantiating encrypted XML doc"
			Dim oEncryptedXml As New EncryptedXml()

			sErrLoc = "Encrypting session key"
			Dim bSessionKey As Byte() = EncryptedXml.EncryptKey(alKey.Key, rsaPubKey, False)

			Dim kNameMapping As New KeyInfoName()
			kNameMapping.Value = sKeyContainerName

			'get the xml element to encrypt
			sErrLoc = "Casting xml node to xml element"
			Dim oElement As XmlElement = DirectCast(nl(0), XmlElement)

			sErrLoc = "Encrypting xml element"
			Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

			sErrLoc = "Instantiating and populating new encrypted data structure"
			Dim encryptedElement As New EncryptedData()
			encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
			' The Id is fixed, so each file holds exactly one EncryptedData.
			encryptedElement.Id = sKeyContainerName
			encryptedElement.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#aes256-cbc")

			sErrLoc = "Instantiating and populating encryption key"
			Dim encryptedKey As New EncryptedKey()
			encryptedKey.CipherData = New CipherData(bSessionKey)
			encryptedKey.EncryptionMethod = New EncryptionMethod("http://www.w3.org/2001/04/xmlenc#rsa-1_5")

			sErrLoc = "Setting a data reference for the encrypted element"
			Dim dataReference As New DataReference()
			dataReference.Uri = "#" & encryptedElement.Id
			encryptedKey.AddReference(dataReference)

			sErrLoc = "Adding the encrypted key to the encrypted data element"
			encryptedElement.KeyInfo = New KeyInfo()
			encryptedElement.KeyInfo.AddClause(New KeyInfoEncryptedKey(encryptedKey))

			sErrLoc = "Adding the key name to the encrypted key"

			encryptedKey.KeyInfo.AddClause(kNameMapping)
			encryptedElement.CipherData.CipherValue = bEncryptedXmlElement

			sErrLoc = "Replacing the XML element with the encrypted text"
			EncryptedXml.ReplaceElement(oElement, encryptedElement, False)

			sErrLoc = "Saving XML to " & sPath
			' Save replaces the existing file.
			oXmlDoc.Save(sPath)

			Return True

		Catch ex As Exception
			sErrors = "Error saving changes; " & sErrLoc & "; " & ex.Message
		Finally
			If alKey IsNot Nothing Then alKey.Clear()
		End Try

	End Function

	''' <summary>
	''' Exports only the public part of the container key as a PEM string. Returns False when
	''' nothing was written. sErrors is set only when an exception occurs.
	''' </summary>
	Friend Shared Function ExportPublicKeyStrForPHP(ByRef sKeyStr As String, ByRef sErrors As String) As Boolean
		Dim sw As StringWriter = Nothing
		Dim rsaCSP As RSACryptoServiceProvider = Nothing
		Try
			sKeyStr = String.Empty
			'Now get the public key for that encrypted data because for the message PEER communication we use the public key to encrypt the data
			Dim cspParams As New CspParameters()
			cspParams.KeyContainerName = "CTSIPCKeyContainer1"
			cspParams.Flags = CspProviderFlags.UseMachineKeyStore
			' Opening the container creates the key pair if it does not exist yet, so an export
			' can generate the key.
			rsaCSP = New RSACryptoServiceProvider(2048, cspParams)

			'convert the encryption key into a format useable by PHP
			Dim publicKey As Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters = Org.BouncyCastle.Security.DotNetUtilities.GetRsaPublicKey(rsaCSP)
			sw = New StringWriter
			Dim pw As Org.BouncyCastle.OpenSsl.PemWriter = New Org.BouncyCastle.OpenSsl.PemWriter(sw)
			pw.WriteObject(publicKey)
			sw.Close()
			sKeyStr = sw.ToString

			If sKeyStr.Length > 0 Then ExportPublicKeyStrForPHP = True

			'kill objects
			sw.Dispose()
			' For a named container the key stays persisted after Dispose; only this handle is
			' released.
			rsaCSP.Dispose()
		Catch ex As Exception
			sErrors = ex.Message
			If Not sw Is Nothing Then
				Try
					sw.Close()
					sw.Dispose()
				Catch exIgnore As Exception
				End Try
			End If
			If Not rsaCSP Is Nothing Then rsaCSP.Dispose()
		End Try
	End Function

End Class
