Imports System.Xml
Imports System.IO
Imports LanviTra.Common
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Cryptography.Xml

''' <summary>
''' Each function reports failure by returning False and putting text in sErrors. A function that
''' leaves by its Catch block returns the Boolean default of False.
''' </summary>
Public Class FileCryptUtil

    ''' <summary>
    ''' Loads the secure settings file and decrypts its Configuration element with the RSA key from
    ''' the machine key store. It then copies each setting into oSettings. Every element below is
    ''' required; a missing one makes the function return False.
    ''' </summary>
    Public Shared Function GetDecryptedMsgPeerSettings(ByRef oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean

        Dim oCspParams As CspParameters
        Dim oKey As RSACryptoServiceProvider
        Dim oEncryptedDoc As XmlDocument
        Dim oExtractedDoc As XmlDocument
        Dim oEncryptedNodes As XmlNodeList
        Dim oEncryptedNode As XmlNode
        Dim oEncryptedData As EncryptedXml
        Dim sFileContents As String = String.Empty
        Dim sSharedConfigFilePath As String = String.Empty

        Try

            Dim sEncryptedFilePath As String = String.Empty
            ' The file name is appended to the directory this returns.
            sSharedConfigFilePath = GetConfigFilePath(sEncryptedFilePath)
            sSharedConfigFilePath = sSharedConfigFilePath & System.IO.Path.DirectorySeparatorChar & "MsgPeerSecureSettings.config"

            ' Fields are filled in file order. If a step fails part way, the function returns
            ' False with the earlier fields already set and the later ones still empty.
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

            ' sFileContents holds the current step, not file text. The Catch block adds it to
            ' sErrors to show where the failure happened.
            sFileContents = "Loading XML document from file: " & sSharedConfigFilePath
            Dim sKeyName As String = "MsgPeerSecureSettings"

            'First, load up the encrypted XML file 
            oEncryptedDoc = New XmlDocument()
            oEncryptedDoc.Load(sSharedConfigFilePath)

            'Let's first check if it's an unencrypted file - 
            sFileContents = "Checking if document is already unencrypted - if so, then all of the settings should be empty"
            Try
                ' A plaintext file is recognised by a visible OrgCode element. It returns True at
                ' once, and none of its values are copied into oSettings.
                If oEncryptedDoc.GetElementsByTagName("OrgCode").Count > 0 Then
                    Return True
                End If
            Catch ex As Exception
                'if Org code invalid and so if have error on previous row...can ignore
            End Try

            'So it is an encrypted file - now decrypt
            sFileContents = "Finding Configuration node in XML doc"
            ' Only the first Configuration element is decrypted. Its inner XML must have a single
            ' root, or LoadXml throws.
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("Configuration")

            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oEncryptedNode = oEncryptedNodes.Item(0)

            oExtractedDoc = New XmlDocument
            sFileContents = "Loading XML into xml doc structure"
            ' Decryption runs on a separate document that holds only this subtree. The result is
            ' then imported back into the full document.
            oExtractedDoc.LoadXml(oEncryptedNode.InnerXml)

            sFileContents = "Instantiating crypto objects"
            oCspParams = New CspParameters
            oCspParams.KeyContainerName = "CTSIPCKeyContainer1"
            oCspParams.Flags = CspProviderFlags.UseMachineKeyStore

            ' The 2048 size applies only when the container does not exist yet; an existing key is
            ' loaded as it is. A newly created key cannot decrypt older files, and decryption then
            ' fails with a "Bad Data" message.
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sFileContents = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
            oEncryptedData = New EncryptedXml(oExtractedDoc)

            sFileContents = "Calling AddKeyNameMapping on the encrypted XML doc"
            ' sKeyName must equal the KeyName in the encrypted data's KeyInfo, or DecryptDocument
            ' cannot find the RSA key.
            oEncryptedData.AddKeyNameMapping(sKeyName, oKey)

            sFileContents = "Decrypting encrypted XML doc"
            oEncryptedData.DecryptDocument()

            sFileContents = "Replacing the decrypted portion of the XML document"
            ' Assumes the encrypted content is the first child of Configuration. ImportNode is
            ' needed because the decrypted node belongs to the other document.
            oEncryptedNode.ReplaceChild(oEncryptedDoc.ImportNode(oExtractedDoc.DocumentElement, True), oEncryptedNode.ChildNodes(0))

            sFileContents = "Finding OrgCode node in XML doc"
            ' GetElementsByTagName searches the whole document, so if a tag name appears more than
            ' once, the first match wins.
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("OrgCode")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.OrgCode = oEncryptedNodes.Item(0).InnerText

            'Now on to machinecode
            sFileContents = "Finding MachineCode node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("MachineCode")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.MachineCode = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding Username node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("Username")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.UserName = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding Password node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("Password")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.Password = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding PIN node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("PIN")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.PIN = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding UseProxy node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("UseProxy")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            ' Flags are only ever set to True here; any other text leaves them at the value they
            ' already had.
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.UseProxy = True
            End If

            sFileContents = "Finding ProxyServer node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyServer")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.ProxyServer = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding ProxyPort node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyPort")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            Try
                ' Empty or non-numeric text throws inside Convert.ToInt32, which is caught here.
                oSettings.ProxyPort = Convert.ToInt32(oEncryptedNodes.Item(0).InnerText)
            Catch ex As Exception
                'Leave as zero
            End Try

            sFileContents = "Finding ProxySSL node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxySSL")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.ProxyUseSSL = True
            End If

            sFileContents = "Finding ProxyDefaultCreds node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyDefaultCreds")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.ProxyUseDefaultCreds = True
            End If

            sFileContents = "Finding ProxyUName node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyUName")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.ProxyUName = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding ProxyPwd node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyPwd")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.ProxyPwd = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding ProxyBypassLocal node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyBypassLocal")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.ProxyBypassLocal = True
            End If

            sFileContents = "Finding ProxyBypassRegex1 node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyBypassRegex1")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.ProxyRegex1 = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding ProxyBypassRegex2 node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("ProxyBypassRegex2")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.ProxyRegex2 = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding FTPServer node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPServer")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.FTPServer = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding FTPPort node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPPort")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            Try
                oSettings.FTPPort = Convert.ToInt32(oEncryptedNodes.Item(0).InnerText)
            Catch ex As Exception
                'Leave as zero
            End Try

            sFileContents = "Finding FTPSSL node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPSSL")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.FTPUseSSL = True
            End If

            sFileContents = "Finding FTPUName node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPUName")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.FTPUser = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding FTPPwd node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPPwd")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.FTPPwd = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding FTPProxy node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPProxy")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            If StringIsBooleanTrue(oEncryptedNodes.Item(0).InnerText) Then
                oSettings.FTPUseProxy = True
            End If

            sFileContents = "Finding FTPUploadDir node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPUploadDir")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.FTPUploadsDir = oEncryptedNodes.Item(0).InnerText

            sFileContents = "Finding FTPDownloadDir node in XML doc"
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("FTPDownloadDir")
            If oEncryptedNodes.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            oSettings.FTPDownloadsDir = oEncryptedNodes.Item(0).InnerText

            Return True

        Catch ex As Exception
            sErrors = "Error decrypting config file " & sSharedConfigFilePath & "; " & sFileContents & "; " & ex.Message
            ' The match uses uppercased English message text, so a localised exception message
            ' will not get the permissions hint.
            If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then
                sErrors = sErrors & "; ensure the the user account has permissions on the encryption key container"
            End If
        End Try

    End Function

    ''' <summary>
    ''' Unwraps the AES key and IV with RSA and then decrypts the payload. The key and IV bytes are
    ''' also passed back, so the caller gets the same pair. An empty plaintext counts as failure,
    ''' but then sErrors is not set.
    ''' </summary>
    Public Shared Function DecryptFromEncryptedKey(ByVal sEncryptedStr As String, ByVal sEncryptedAESKeyStr As String, ByVal sEncryptedAESIVStr As String, _
                                            ByRef sDecryptedStr As String, ByRef oAESKeyBytes() As Byte, ByRef oAESIVBytes() As Byte, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Try
            Dim sJustErrs As String = String.Empty
            ' The caller never gets Nothing back, even if unwrapping the key fails before
            ' AESDecryptStr runs.
            If sDecryptedStr Is Nothing Then
                sDecryptedStr = String.Empty
            End If
            sOpInProcess = "Decrypting AES key and iv"
            ' sJustErrs is reused for each call. Its text is thrown and then prefixed with
            ' sOpInProcess in the Catch block.
            If Not RSADecryptStrToBytes(sEncryptedAESKeyStr, oAESKeyBytes, sJustErrs) Then
                Throw New Exception(sJustErrs)
            End If
            If Not RSADecryptStrToBytes(sEncryptedAESIVStr, oAESIVBytes, sJustErrs) Then
                Throw New Exception(sJustErrs)
            End If

            sOpInProcess = "Performing symmetric decryption"
            If Not AESDecryptStr(sEncryptedStr, oAESKeyBytes, oAESIVBytes, sDecryptedStr, sJustErrs) Then
                Throw New Exception(sJustErrs)
            End If

            If sDecryptedStr.Length > 0 Then
                Return True
            End If

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Input is Base64 text encrypted with the container's public key. fOAEP is False, so the peer
    ''' must use PKCS#1 v1.5 padding. With a 2048-bit key the ciphertext is 256 bytes and the
    ''' plaintext at most 245 bytes.
    ''' </summary>
    Public Shared Function RSADecryptStrToBytes(ByVal sEncryptedStr As String, ByRef oDecryptedBytes() As Byte, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Dim oKey As RSACryptoServiceProvider = Nothing
        Dim oCspParams As CspParameters

        Try
            oCspParams = New CspParameters
            sOpInProcess = "Getting reference to key container"
            oCspParams.KeyContainerName = "CTSIPCKeyContainer1"
            oCspParams.Flags = CspProviderFlags.UseMachineKeyStore
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sOpInProcess = "Performing decryption"
            ' Bad Base64 throws a FormatException, and a wrong key or wrong padding throws a
            ' CryptographicException; both are reported through sErrors.
            oDecryptedBytes = oKey.Decrypt(Convert.FromBase64String(sEncryptedStr), False)
            ' An empty result returns False without setting sErrors.
            If oDecryptedBytes.Length > 0 Then
                RSADecryptStrToBytes = True
            End If

            ' Dispose releases the handle only; the key stays in the named container for later
            ' calls.
            oKey.Dispose()

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
            If oKey IsNot Nothing Then
                oKey.Dispose()
            End If

        End Try

    End Function


    ''' <summary>
    ''' Same as RSADecryptStrToBytes, but the plaintext bytes come back Base64-encoded as text.
    ''' </summary>
    Public Shared Function RSADecryptStrToBase64Str(ByVal sEncryptedStr As String, ByRef oDecryptedBase64Str As String, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Dim oKey As RSACryptoServiceProvider = Nothing
        Dim oCspParams As CspParameters

        Try
            oCspParams = New CspParameters
            sOpInProcess = "Getting reference to key container"
            oCspParams.KeyContainerName = "CTSIPCKeyContainer1"
            oCspParams.Flags = CspProviderFlags.UseMachineKeyStore
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sOpInProcess = "Performing decryption"
            Dim oDecryptedBytes As Byte() = oKey.Decrypt(Convert.FromBase64String(sEncryptedStr), False)
            If oDecryptedBytes.Length > 0 Then
                oDecryptedBase64Str = Convert.ToBase64String(oDecryptedBytes)
                RSADecryptStrToBase64Str = True
            End If

            oKey.Dispose()

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
            If oKey IsNot Nothing Then
                oKey.Dispose()
            End If

        End Try

    End Function


    ''' <summary>
    ''' The counterpart of RSADecryptStrToBytes: encrypts the UTF-8 bytes of sInputStr with the
    ''' container's public key (PKCS#1 v1.5 padding) and returns Base64 text. With a 2048-bit key
    ''' the input is at most 245 bytes.
    ''' </summary>
    Public Shared Function RSAEncryptString(ByVal sInputStr As String, ByRef sEncryptedStr As String, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Dim oKey As RSACryptoServiceProvider = Nothing
        Dim oCspParams As CspParameters

        Try
            oCspParams = New CspParameters
            sOpInProcess = "Getting reference to key container"
            oCspParams.KeyContainerName = "CTSIPCKeyContainer1"
            oCspParams.Flags = CspProviderFlags.UseMachineKeyStore
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sOpInProcess = "Performing encryption"
            sEncryptedStr = Convert.ToBase64String(oKey.Encrypt(Encoding.UTF8.GetBytes(sInputStr), False))
            RSAEncryptString = True

            oKey.Dispose()

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
            If oKey IsNot Nothing Then
                oKey.Dispose()
            End If

        End Try

    End Function


    ''' <summary>
    ''' Decrypts Base64 ciphertext into UTF-8 text using Rijndael in the default CBC mode. Both
    ''' sides must use the same settings.
    ''' </summary>
    Public Shared Function AESDecryptStr(ByVal sEncryptedStr As String, ByVal oAESKeyBytes As Byte(), ByVal oAESIVBytes As Byte(), _
                                  ByRef sDecryptedStr As String, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Dim oRIJ As RijndaelManaged
        Dim oDecryptor As ICryptoTransform = Nothing
        Dim oCryptStream As CryptoStream = Nothing
        Dim oMemStream As MemoryStream

        oRIJ = New RijndaelManaged
        oMemStream = New MemoryStream

        Try
            sDecryptedStr = String.Empty

            sOpInProcess = "Setting AES Key parameters"
            oRIJ.KeySize = 256
            ' A 256-bit block is Rijndael, not the 128-bit AES block, so the peer must use a
            ' 32-byte block too. The key must be 32 bytes.
            oRIJ.BlockSize = 256
            oRIJ.Padding = PaddingMode.PKCS7
            oRIJ.Key = oAESKeyBytes
            ' BlockSize must be set before IV: the IV must be BlockSize / 8 = 32 bytes, or this
            ' line throws.
            oRIJ.IV = oAESIVBytes

            sOpInProcess = "Creating decryptor"
            oDecryptor = oRIJ.CreateDecryptor()

            ' In Write mode the plaintext collects in oMemStream as ciphertext is pushed through.
            oCryptStream = New CryptoStream(oMemStream, oDecryptor, CryptoStreamMode.Write)
            Dim byteEncryptedStr As Byte() = Convert.FromBase64String(sEncryptedStr)
            sOpInProcess = "Performing decryption"
            oCryptStream.Write(byteEncryptedStr, 0, byteEncryptedStr.Length)
            ' FlushFinalBlock handles the last block and removes the PKCS7 padding. A wrong key,
            ' wrong IV or damaged data usually fails here with a padding error.
            oCryptStream.FlushFinalBlock()
            ' The bytes are taken before the streams are closed below.
            Dim oDecryptedBytes As Byte() = oMemStream.ToArray()

            oMemStream.Close()
            oMemStream.Dispose()
            oCryptStream.Close()
            oCryptStream.Dispose()
            oDecryptor.Dispose()
            oRIJ.Dispose()

            ' Invalid UTF-8 sequences become replacement characters rather than throwing. An empty
            ' result returns False without setting sErrors.
            sDecryptedStr = Encoding.UTF8.GetString(oDecryptedBytes)

            If sDecryptedStr.Length > 0 Then
                Return True
            End If

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
            ' Any of these objects may already be disposed. Each cleanup step is wrapped in its
            ' own Try so one failure does not skip the rest.
            If oMemStream IsNot Nothing Then
                Try
                    oMemStream.Close()
                    oMemStream.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oCryptStream IsNot Nothing Then
                Try
                    oCryptStream.Close()
                    oCryptStream.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oDecryptor IsNot Nothing Then
                Try
                    oDecryptor.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oRIJ IsNot Nothing Then
                Try
                    oRIJ.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If

        End Try

    End Function

    ''' <summary>
    ''' The reverse of AESDecryptStr, with the same 32-byte key, 32-byte IV and block settings. The
    ''' output is Base64 of the ciphertext. PKCS7 always adds padding: 40 input bytes become 64
    ''' ciphertext bytes and 88 Base64 characters. Empty input still gives 32 bytes and 44
    ''' characters, so it returns True.
    ''' </summary>
    Public Shared Function AESEncryptString(ByVal sInputString As String, ByVal oAESKeyBytes As Byte(), ByVal oAESIVBytes As Byte(), _
                                     ByRef sEncryptedStr As String, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Dim oRIJ As RijndaelManaged
        Dim oEncryptor As ICryptoTransform = Nothing
        Dim oCryptStream As CryptoStream = Nothing
        Dim oMemStream As MemoryStream

        oRIJ = New RijndaelManaged
        oMemStream = New MemoryStream

        Try
            sEncryptedStr = String.Empty

            sOpInProcess = "Setting AES Key parameters"
            oRIJ.KeySize = 256
            oRIJ.BlockSize = 256
            oRIJ.Padding = PaddingMode.PKCS7
            oRIJ.Key = oAESKeyBytes
            oRIJ.IV = oAESIVBytes

            sOpInProcess = "Creating encryptor"
            ' Passes the same key and IV that were just set on oRIJ.
            oEncryptor = oRIJ.CreateEncryptor(oRIJ.Key, oRIJ.IV)

            oCryptStream = New CryptoStream(oMemStream, oEncryptor, CryptoStreamMode.Write)

            Dim byteDecoded() As Byte
            Dim byteInputString() As Byte = Encoding.UTF8.GetBytes(sInputString)
            sOpInProcess = "Performing encryption"
            oCryptStream.Write(byteInputString, 0, byteInputString.Length)
            ' Without FlushFinalBlock the last padded block is never written, and the peer cannot
            ' decrypt the output.
            oCryptStream.FlushFinalBlock()

            byteDecoded = oMemStream.ToArray()

            oMemStream.Close()
            oMemStream.Dispose()
            oCryptStream.Close()
            oCryptStream.Dispose()

            sEncryptedStr = Convert.ToBase64String(byteDecoded)

            If sEncryptedStr.Length > 0 Then
                Return True
            End If

        Catch ex As Exception
            sErrors = sOpInProcess & "; " & ex.Message
            If oMemStream IsNot Nothing Then
                Try
                    oMemStream.Close()
                    oMemStream.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oCryptStream IsNot Nothing Then
                Try
                    oCryptStream.Close()
                    oCryptStream.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oEncryptor IsNot Nothing Then
                Try
                    oEncryptor.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
            If oRIJ IsNot Nothing Then
                Try
                    oRIJ.Dispose()
                Catch ex2 As Exception
                    'do nothing - bc trying to dispose to clean up after exceptions - ok if dispose already caused exception
                End Try
            End If
        End Try

    End Function

End Class
