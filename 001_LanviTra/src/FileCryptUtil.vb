' Encrypts and decrypts application settings held in XML files and in single strings, with every
' RSA operation going through one 2048-bit key pair opened from a named container in the machine
' key store. XML settings are protected with XML Encryption. A fresh random AES-256 session key
' encrypts the element, and that session key is wrapped with the RSA public key using PKCS#1 v1.5
' and tagged with a key name. A reader registers the same name with AddKeyNameMapping so
' EncryptedXml can find the RSA key and unwrap the session key. Two layouts are handled: a fixed
' Configuration/General file of peer-messaging settings, and an Instances tree addressed by
' instance, app and setting names, matched case-insensitively. Separate string helpers RSA-unwrap
' a Base64 AES key and IV and then AES-decrypt or encrypt text with them, and every method reports
' through a Boolean result and a ByRef error string naming the step in progress.
Imports System.Xml
Imports System.IO
Imports LanviTra.Common
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Cryptography.Xml

''' <summary>
''' Every member that touches RSA opens the same named machine-store container, so data encrypted
''' here only decrypts where that key pair is present. The RSACryptoServiceProvider constructor
''' loads the stored pair, or creates and stores a new 2048-bit pair when the container is empty.
''' EncryptFile and DecryptFile are instance methods and need an object; the other methods are
''' Shared.
''' </summary>
Public Class FileCryptUtil

    ''' <summary>
    ''' EncryptedXml looks its AES-256 algorithm up by URI, which Mono's CryptoConfig does not map.
    ''' </summary>
    Shared Sub New()
        ' A shared constructor runs once before any shared member or instance is first used, so
        ' the mapping is in place before any EncryptedXml call here handles data tagged with this
        ' URI.
        CryptoConfig.AddAlgorithm(GetType(RijndaelManaged), "http://www.w3.org/2001/04/xmlenc#aes256-cbc")
    End Sub

    ''' <summary>
    ''' Reads the peer-messaging file written by SetEncryptedMsgPeerSettings and fills oSettings
    ''' from its General section. It returns True with the string fields reset to empty when the
    ''' file is still plain, and True after a full decrypt and read. It returns False with sErrors
    ''' set on any failure, including a single missing element; a failure partway leaves oSettings
    ''' holding whatever was read before it.
    ''' </summary>
    Public Shared Function GetDecryptedMsgPeerSettings(ByRef oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean

        Dim oCspParams As CspParameters
        Dim oKey As RSACryptoServiceProvider
        Dim oEncryptedDoc As XmlDocument
        Dim oExtractedDoc As XmlDocument
        Dim oEncryptedNodes As XmlNodeList
        Dim oEncryptedNode As XmlNode
        Dim oEncryptedData As EncryptedXml
        ' Holds a description of the current step, not the file's contents; the catch block copies
        ' it into sErrors so a failure names where it happened.
        Dim sFileContents As String = String.Empty
        Dim sSharedConfigFilePath As String = String.Empty

        Try

            Dim sEncryptedFilePath As String = String.Empty
            ' The value from GetConfigFilePath is treated as a folder, and the fixed file name is
            ' appended with the platform separator, e.g. a folder Cfg gives
            ' Cfg\MsgPeerSecureSettings.config on Windows.
            sSharedConfigFilePath = GetConfigFilePath(sEncryptedFilePath)
            sSharedConfigFilePath = sSharedConfigFilePath & System.IO.Path.DirectorySeparatorChar & "MsgPeerSecureSettings.config"

            ' A new structure discards whatever the caller passed in, and the strings are set to
            ' empty so they are not Nothing when the method returns early.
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

            sFileContents = "Loading XML document from file: " & sSharedConfigFilePath
            ' Must equal the KeyInfoName that SetEncryptedMsgPeerSettings stores with the wrapped
            ' session key, because AddKeyNameMapping below registers the RSA key under this name
            ' and the lookup is by exact string.
            Dim sKeyName As String = "MsgPeerSecureSettings"

            'First, load up the encrypted XML file 
            oEncryptedDoc = New XmlDocument()
            ' Loaded without PreserveWhitespace, so insignificant whitespace is dropped and the
            ' EncryptedData element becomes the first child of Configuration, which the
            ' ReplaceChild call further down relies on.
            oEncryptedDoc.Load(sSharedConfigFilePath)

            'Let's first check if it's an unencrypted file - 
            sFileContents = "Checking if document is already unencrypted - if so, then all of the settings should be empty"
            ' Any exception from this check is ignored, and the method goes on to treat the file
            ' as encrypted.
            Try
                ' In the encrypted form General, and OrgCode with it, is hidden inside
                ' EncryptedData, so a visible OrgCode element means the file was never encrypted;
                ' the method then reports success without reading any value.
                If oEncryptedDoc.GetElementsByTagName("OrgCode").Count > 0 Then
                    Return True
                End If
            Catch ex As Exception
                'if Org code invalid and so if have error on previous row...can ignore
            End Try

            'So it is an encrypted file - now decrypt
            sFileContents = "Finding Configuration node in XML doc"
            ' Configuration is the root written by SetEncryptedMsgPeerSettings; in the encrypted
            ' form its only child is the EncryptedData element.
            oEncryptedNodes = oEncryptedDoc.GetElementsByTagName("Configuration")

            If oEncryptedNodes.Count = 0 Then
                ' A file with neither a visible OrgCode nor a Configuration element is in neither
                ' known form and is reported as a format error.
                Throw New Exception("XML doc not in the expected format")
            End If
            oEncryptedNode = oEncryptedNodes.Item(0)

            oExtractedDoc = New XmlDocument
            sFileContents = "Loading XML into xml doc structure"
            ' The InnerXml of Configuration is copied into a separate document so EncryptedXml
            ' works on the EncryptedData element alone; LoadXml needs a single root, which holds
            ' while Configuration has one child element.
            oExtractedDoc.LoadXml(oEncryptedNode.InnerXml)

            sFileContents = "Instantiating crypto objects"
            oCspParams = New CspParameters
            ' Same container name and machine store as every other RSA use in this class; the
            ' account running the code needs access to that container, which the hint added in the
            ' catch block refers to.
            oCspParams.KeyContainerName = "CTSIPCKeyContainer1"
            oCspParams.Flags = CspProviderFlags.UseMachineKeyStore

            ' The 2048 size only matters when the container holds no key yet; a newly created pair
            ' cannot unwrap a session key wrapped by the earlier one, so decryption then fails.
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sFileContents = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
            oEncryptedData = New EncryptedXml(oExtractedDoc)

            sFileContents = "Calling AddKeyNameMapping on the encrypted XML doc"
            ' Links the key name to the RSA key so that DecryptDocument can unwrap the session key
            ' held in the EncryptedKey whose KeyInfoName matches.
            oEncryptedData.AddKeyNameMapping(sKeyName, oKey)

            sFileContents = "Decrypting encrypted XML doc"
            ' Replaces, inside oExtractedDoc, each EncryptedData element with its plaintext, so
            ' afterwards the document element is the decrypted General element.
            oEncryptedData.DecryptDocument()
            oKey.Dispose()

            sFileContents = "Replacing the decrypted portion of the XML document"
            ' Puts the decrypted General back under Configuration in place of its first child, the
            ' EncryptedData element, so the tag lookups below search plaintext. ImportNode is
            ' needed because a node cannot be inserted into a document other than its own.
            oEncryptedNode.ReplaceChild(oEncryptedDoc.ImportNode(oExtractedDoc.DocumentElement, True), oEncryptedNode.ChildNodes(0))

            sFileContents = "Finding OrgCode node in XML doc"
            ' Each setting below follows the same pattern: the first element with the tag must
            ' exist or the whole read fails, and its text is taken unchanged. The tags must match
            ' those written by SetEncryptedMsgPeerSettings, e.g. FTPUName feeds FTPUser and
            ' FTPUploadDir feeds FTPUploadsDir.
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
            ' Flags are only ever switched on here; any text StringIsBooleanTrue rejects leaves
            ' the flag as the new structure set it. The writer stores flags as "1" or "0".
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
            ' An empty or non-numeric port, e.g. "" or "80a", makes Convert.ToInt32 throw. The
            ' exception is swallowed, the port keeps the value from the new structure, and the
            ' remaining settings are still read.
            Try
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
                ' Same handling as the proxy port: text that does not parse leaves the port
                ' unchanged and the read carries on.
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

            ' Reached only when every expected element was found.
            Return True

        Catch ex As Exception
            ' The message joins the file path, the last step description and the exception text.
            sErrors = "Error decrypting config file " & sSharedConfigFilePath & "; " & sFileContents & "; " & ex.Message
            ' Exceptions whose message starts with either phrase get an extra hint about key
            ' container permissions. ToUpper makes the test case-insensitive.
            If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then
                sErrors = sErrors & "; ensure the the user account has permissions on the encryption key container"
            End If
        End Try

    End Function

    ''' <summary>
    ''' Unwraps a Base64 AES key and IV with the container's RSA private key, then AES-decrypts
    ''' sEncryptedStr with them. The unwrapped key and IV bytes are handed back through the ByRef
    ''' arrays, so a caller can reuse them, e.g. with AESEncryptString. Returns True only for a
    ''' non-empty plaintext. An empty result returns False with sErrors untouched, and a failed step
    ''' puts its helper's message into sErrors, prefixed by the step name.
    ''' </summary>
    Public Shared Function DecryptFromEncryptedKey(ByVal sEncryptedStr As String, ByVal sEncryptedAESKeyStr As String, ByVal sEncryptedAESIVStr As String, _
                                            ByRef sDecryptedStr As String, ByRef oAESKeyBytes() As Byte, ByRef oAESIVBytes() As Byte, ByRef sErrors As String) As Boolean

        Dim sOpInProcess As String = String.Empty
        Try
            Dim sJustErrs As String = String.Empty
            ' Only Nothing is replaced here; AESDecryptStr resets the value to empty before it
            ' decrypts.
            If sDecryptedStr Is Nothing Then
                sDecryptedStr = String.Empty
            End If
            sOpInProcess = "Decrypting AES key and iv"
            If Not RSADecryptStrToBytes(sEncryptedAESKeyStr, oAESKeyBytes, sJustErrs) Then
                Throw New Exception(sJustErrs)
            End If
            ' The IV goes through its own RSA decryption, just like the key, so each arrives as a
            ' separate 256-byte RSA block, which is 344 Base64 characters with a 2048-bit key.
            If Not RSADecryptStrToBytes(sEncryptedAESIVStr, oAESIVBytes, sJustErrs) Then
                Throw New Exception(sJustErrs)
            End If

            sOpInProcess = "Performing symmetric decryption"
            ' AESDecryptStr uses a 256-bit block, so the unwrapped IV must be 32 bytes or
            ' assigning it fails inside that call.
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
    ''' RSA-decrypts Base64 ciphertext with the container's private key using PKCS#1 v1.5 padding,
    ''' selected by the False argument, and returns the raw bytes. With a 2048-bit key the text must
    ''' decode to a 256-byte block. Returns True only when at least one byte comes out. Errors are
    ''' caught, the provider is disposed on both paths, and sErrors gets the step name plus the
    ''' exception text.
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
            ' Disposing the provider later releases only this object; with a named container the
            ' key pair stays persisted in the store.
            oKey = New RSACryptoServiceProvider(2048, oCspParams)

            sOpInProcess = "Performing decryption"
            ' Malformed Base64 makes Convert.FromBase64String throw, which reaches the catch with
            ' the step "Performing decryption".
            oDecryptedBytes = oKey.Decrypt(Convert.FromBase64String(sEncryptedStr), False)
            If oDecryptedBytes.Length > 0 Then
                RSADecryptStrToBytes = True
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
    ''' Same decryption as RSADecryptStrToBytes, but the plaintext bytes are re-encoded as Base64,
    ''' e.g. a 32-byte unwrapped AES key comes back as a 44-character string. An empty plaintext
    ''' returns False and leaves oDecryptedBase64Str as it was.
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
            ' PKCS#1 v1.5 encryption adds random padding, so the same input gives a different
            ' Base64 string on each call, always 344 characters for a 2048-bit key. Only the
            ' private key in the container can reverse it, e.g. through RSADecryptStrToBytes.
            sEncryptedStr = Convert.ToBase64String(oKey.Encrypt(Encoding.UTF8.GetBytes(sInputStr), False))
            ' Input over the size limit makes Encrypt throw before this line, leaving the result
            ' False.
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
    ''' Decrypts Base64 ciphertext with Rijndael using a 256-bit block, PKCS7 padding and the
    ''' default CBC mode, then reads the bytes as UTF-8. The ciphertext is pushed through a
    ''' write-mode CryptoStream into a MemoryStream. Returns True only for non-empty text. On
    ''' failure, sErrors is set first and then each of the four objects is released inside its own
    ''' Try, so an exception from a Dispose cannot replace the recorded error.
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
            ' Assigning Key below sets the size from the array length, so a 16-, 24- or 32-byte
            ' key is accepted and any other length throws at that assignment.
            oRIJ.KeySize = 256
            ' A 256-bit block makes the IV 32 bytes and every ciphertext a multiple of 32 bytes;
            ' whoever produced the ciphertext must have used the same block size.
            oRIJ.BlockSize = 256
            oRIJ.Padding = PaddingMode.PKCS7
            oRIJ.Key = oAESKeyBytes
            oRIJ.IV = oAESIVBytes

            sOpInProcess = "Creating decryptor"
            oDecryptor = oRIJ.CreateDecryptor()

            oCryptStream = New CryptoStream(oMemStream, oDecryptor, CryptoStreamMode.Write)
            Dim byteEncryptedStr As Byte() = Convert.FromBase64String(sEncryptedStr)
            sOpInProcess = "Performing decryption"
            oCryptStream.Write(byteEncryptedStr, 0, byteEncryptedStr.Length)
            ' FlushFinalBlock processes the last buffered block and checks and strips the PKCS7
            ' padding, throwing if it is malformed; without it the final bytes would never reach
            ' the memory stream.
            oCryptStream.FlushFinalBlock()
            ' ToArray copies the decrypted bytes before the streams are closed, e.g. 64 ciphertext
            ' bytes carrying 40 bytes of text give back those 40 bytes.
            Dim oDecryptedBytes As Byte() = oMemStream.ToArray()

            oMemStream.Close()
            oMemStream.Dispose()
            oCryptStream.Close()
            oCryptStream.Dispose()
            oDecryptor.Dispose()
            oRIJ.Dispose()

            sDecryptedStr = Encoding.UTF8.GetString(oDecryptedBytes)

            ' An empty plaintext, e.g. a ciphertext that was a single block of pure padding,
            ' returns False without any error message.
            If sDecryptedStr.Length > 0 Then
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
    ''' Reverse of AESDecryptStr with the same key, block and padding settings: the UTF-8 bytes are
    ''' written through an encrypting CryptoStream, padded with PKCS7 to a multiple of 32 bytes and
    ''' returned as Base64. For example the 5-byte text "hello" pads to one 32-byte block and
    ''' becomes 44 Base64 characters, while exactly 32 input bytes grow to 64 because PKCS7 then
    ''' adds a whole block. Even an empty string yields one block, so a call that does not throw
    ''' returns True.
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
            ' The key and IV are passed explicitly; they are the same values just assigned to the
            ' object.
            oEncryptor = oRIJ.CreateEncryptor(oRIJ.Key, oRIJ.IV)

            oCryptStream = New CryptoStream(oMemStream, oEncryptor, CryptoStreamMode.Write)

            Dim byteDecoded() As Byte
            Dim byteInputString() As Byte = Encoding.UTF8.GetBytes(sInputString)
            sOpInProcess = "Performing encryption"
            oCryptStream.Write(byteInputString, 0, byteInputString.Length)
            ' Writes the padded last block; the memory stream is read only after this call.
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

	''' <summary>
	''' Encrypts a single setting in an Instances-style file and saves the file. The element
	''' Instances, then instance, then app, then setting is found by case-insensitive name at each
	''' level. Its content is replaced by a SettingVal element holding the value, and that
	''' SettingVal element is encrypted with a fresh AES-256 session key wrapped by the container's
	''' RSA public key and labelled "instance|app". GetDecryptedSettings reads the value back under
	''' that key name. A missing instance, app or setting returns False with a "not found" message.
	''' </summary>
	Public Shared Function SetEncryptedSetting(sPath As String, sInstanceName As String, sAppName As String, sSettingName As String, sSettingValue As String, ByRef sErrors As String) As Boolean

		'Load the Xml file into XmlDocument object.
		Dim sErrLoc As String = String.Empty
		Dim oXmlDoc As XmlDocument
		Dim oXmlInstancesNode As XmlNode
		Dim bSaveChanges As Boolean = False
		Dim alKey As RijndaelManaged = Nothing

		Try

			sErrLoc = "Loading XML from " & sPath
			oXmlDoc = New XmlDocument()
			' Nothing arguments become empty strings so the required-field check can test lengths;
			' an empty value is allowed and is encrypted as an empty SettingVal.
			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			If sSettingName Is Nothing Then sSettingName = String.Empty
			If sSettingValue Is Nothing Then sSettingValue = String.Empty
			If sPath.Length = 0 Or sInstanceName.Length = 0 Or sAppName.Length = 0 Or sSettingName.Length = 0 Then Throw New Exception("Path, Instance name, app name, and setting name are required")

			' Key name shared by every setting of one instance and app, e.g. instance Prod and app
			' Web give "Prod|Web". Elements are matched ignoring case, but the key name is
			' compared exactly on decryption, so a reader must pass the names in the same case.
			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			' PreserveWhitespace keeps the file's formatting when it is saved back; a Nothing
			' XmlResolver stops the loader from fetching external resources such as DTDs.
			oXmlDoc.PreserveWhitespace = True
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oInstancesNodeList As XmlNodeList = oXmlDoc.GetElementsByTagName("Instances")
			If oInstancesNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")

			sErrLoc = "Reading instance/app combinations"
			oXmlInstancesNode = oInstancesNodeList(0)
			' Only the first instance element with a matching name is searched; Exit For stops the
			' scan after it even when its app or setting is missing.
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
												oCP.KeyContainerName = "CTSIPCKeyContainer1"
												oCP.Flags = CspProviderFlags.UseMachineKeyStore
												Dim aPubKey As New RSACryptoServiceProvider(2048, oCP)

												sErrLoc = "Instantiating crypto key object"
												alKey = New RijndaelManaged()
												alKey.KeySize = 256

												sErrLoc = "Instantiating encrypted XML doc"
												Dim oEncryptedXml As New EncryptedXml()

												sErrLoc = "Encrypting session key"
												' The random AES key, generated on first access to
												' Key, is wrapped with RSA PKCS#1 v1.5, False
												' meaning no OAEP; the 32-byte key becomes a
												' 256-byte block stored in the EncryptedKey.
												Dim bSessionKey As Byte() = EncryptedXml.EncryptKey(alKey.Key, aPubKey, False)

												Dim ikMapping As New KeyInfoName()
												ikMapping.Value = sEncryptionKeyID

												sErrLoc = "Creating the new XML node for the setting value"
												Dim oSettingValXmlNode As XmlNode
												Dim oSettingValXmlDoc As New XmlDocument()
												' The SettingVal wrapper is built in a scratch
												' document and imported, so that the setting element
												' stays in the file and only this child is
												' encrypted; GetDecryptedSettings looks for the
												' child by this name.
												oSettingValXmlDoc.LoadXml("<SettingVal></SettingVal>")
												Dim oSettingValXmlNodeList As XmlNodeList = oSettingValXmlDoc.GetElementsByTagName("SettingVal")
												oSettingValXmlNode = oSettingValXmlNodeList(0)
												' RemoveAll drops the setting's existing children
												' and attributes, including EncryptedData left by an
												' earlier call, so a setting holds one value at a
												' time.
												oChildChildNode.RemoveAll()
												oChildChildNode.AppendChild(oXmlDoc.ImportNode(oSettingValXmlNode, True))
												'now set the inner text value
												oChildChildNode.ChildNodes(0).InnerText = sSettingValue

												sErrLoc = "Casting xml node to xml element"
												' ChildNodes(0) is the SettingVal just appended,
												' which is the only child after RemoveAll.
												Dim oElement As XmlElement = DirectCast(oChildChildNode.ChildNodes(0), XmlElement)

												sErrLoc = "Encrypting xml element"
												' False encrypts the whole SettingVal element, tags
												' included, so decryption restores the element
												' rather than only its text; this matches the
												' Element type set below.
												Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

												sErrLoc = "Instantiating and populating new encrypted data structure"
												Dim encryptedElement As New EncryptedData()
												encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
												' Id example: "Prod|Web|Timeout". The DataReference
												' below points to it with a leading #, tying the
												' wrapped key to this EncryptedData.
												encryptedElement.Id = sEncryptionKeyID & "|" & sSettingName
												' This is the URI the shared constructor maps to
												' RijndaelManaged, so decryption can rebuild the
												' algorithm from it.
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

												' The KeyInfoName goes on the EncryptedKey, not the
												' EncryptedData; on decryption EncryptedXml reads it
												' to pick the RSA key registered under the same name
												' by AddKeyNameMapping.
												encryptedKey.KeyInfo.AddClause(ikMapping)
												encryptedElement.CipherData.CipherValue = bEncryptedXmlElement

												sErrLoc = "Replacing the XML element with the encrypted text"
												' Swaps SettingVal for the EncryptedData element in
												' oXmlDoc, leaving the setting element itself in
												' clear with only its value hidden.
												EncryptedXml.ReplaceElement(oElement, encryptedElement, False)
												bSaveChanges = True
												' GoTo leaves all three loops at once after the
												' first matching setting.
												GoTo SaveSetting
											End If
										End If
									Next
									' The app was found but not the setting, so the scan ends with
									' bSaveChanges still False.
									GoTo SaveSetting
								End If
							End If
						Next
						Exit For
					End If
				End If
			Next

SaveSetting:

			If bSaveChanges Then
				' Save overwrites the file at sPath, and it is reached only after the encryption
				' above succeeded.
				oXmlDoc.Save(sPath)
				Return True
			Else
				sErrors = "Setting " & sSettingName & " not found"
				Return False
			End If

		Catch ex As Exception
			sErrors = "Error saving changes; " & sErrLoc & "; " & ex.Message
		Finally
			' Clear wipes the AES key material held by the object whether the method succeeded or
			' failed.
			If alKey IsNot Nothing Then alKey.Clear()
		End Try

	End Function

	''' <summary>
	''' Decrypts one instance/app section in memory and returns its settings in oSettingsHT, keyed
	''' by upper-cased setting name with the trimmed text of the SettingVal child as value; a
	''' setting element with no SettingVal child maps to an empty string. The file is not written.
	''' Returns True also when the instance or app section is missing, leaving the table as it was.
	''' A table passed in is added to, not cleared.
	''' </summary>
	Public Shared Function GetDecryptedSettings(sPath As String, sInstanceName As String, sAppName As String, ByRef oSettingsHT As Hashtable, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Try
			If oSettingsHT Is Nothing Then oSettingsHT = New Hashtable
			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			' Unlike SetEncryptedSetting, an empty path is not rejected here; Load then fails and
			' its message goes to sErrors.
			If sInstanceName.Length = 0 Or sAppName.Length = 0 Then Throw New Exception("Instance name and app name are required")

			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			'First we need to find where in the file this is at
			sErrLoc = "Loading XML document from file: " & sPath
			Dim oXmlDoc = New XmlDocument()
			' Loaded without PreserveWhitespace because this document is only read.
			oXmlDoc.XmlResolver = Nothing
			oXmlDoc.Load(sPath)

			sErrLoc = "Finding Instances node in XML doc"
			Dim oInstancesNodeList As XmlNodeList = oXmlDoc.GetElementsByTagName("Instances")
			If oInstancesNodeList.Count = 0 Then Throw New Exception("XML doc not in the expected format")
			Dim oInstancesNode As XmlNode = oInstancesNodeList(0)

			Dim bFound As Boolean
			Dim oXmlNode As XmlNode

			sErrLoc = "Looking for " & sInstanceName & " section within XML doc"
			' Takes the first child whose name equals the instance name ignoring case; text and
			' comment nodes have names starting with # and do not match ordinary element names.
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
					' The app element's OuterXml becomes a document of its own, so DecryptDocument
					' touches only EncryptedData inside this app section and uses this section's
					' key name.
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
					' The key name must be "instance|app" exactly as SetEncryptedSetting or
					' EncryptFile built it; an EncryptedKey tagged with any other name finds no
					' key, and DecryptDocument throws.
					oEncryptedXml.AddKeyNameMapping(sEncryptionKeyID, rsaDecryptKey)

					sErrLoc = "Decrypting encrypted XML doc"
					oEncryptedXml.DecryptDocument()
					rsaDecryptKey.Dispose()

					sErrLoc = "Replacing the decrypted portion of the XML document"
					' The decrypted app element replaces the encrypted one in this in-memory
					' document only.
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
													' Example: a Timeout element holding SettingVal " 30
													' " gives key TIMEOUT with value "30"; only the
													' first SettingVal child of a setting is used.
													If Not oSettingsHT.ContainsKey(oChildChildNode.Name.ToUpper) Then oSettingsHT.Add(oChildChildNode.Name.ToUpper, oChildChildChildNode.InnerText.Trim)
													Exit For
												End If
											End If
										Next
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
			If ex.Message.ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then sErrors &= "; ensure the the user account has permissions on the encryption key container"
		End Try

	End Function

	''' <summary>
	''' Encrypts, in memory, every element child of one instance/app section and hands the changed
	''' document back through oXMLDoc without saving it; a caller that wants the change on disk must
	''' save the document. All elements in the section share one AES-256 session key wrapped once
	''' with the RSA public key, but each gets its own EncryptedData and EncryptedKey carrying the
	''' key name "instance|app". Returns True even when the instance or app is not found, with the
	''' document left as loaded.
	''' </summary>
	Public Function EncryptFile(sPath As String, ByRef oXMLDoc As XmlDocument, sInstanceName As String, sAppName As String, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim alKey As RijndaelManaged = Nothing
		Try

			If sPath Is Nothing Then sPath = String.Empty
			If sInstanceName Is Nothing Then sInstanceName = String.Empty
			If sAppName Is Nothing Then sAppName = String.Empty
			If sInstanceName.Length = 0 Or sAppName.Length = 0 Then Throw New Exception("Instance name and app name are required")

			Dim sEncryptionKeyID As String = sInstanceName & "|" & sAppName

			' A document passed in is reused, but Load replaces its contents with the file.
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

					' An empty app section creates no keys and is left unchanged.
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
						' Wrapped once; the same 256-byte block is placed in every EncryptedKey
						' below.
						Dim bSessionKey As Byte() = EncryptedXml.EncryptKey(alKey.Key, rsaPubKey, False)

						Dim kNameMapping As New KeyInfoName()
						kNameMapping.Value = sEncryptionKeyID

						Dim iSetting As Integer = 1

						' Indexing stays valid while elements are replaced, because ReplaceElement
						' puts the EncryptedData in the same position and the child count does not
						' change. Non-element children such as whitespace or comments are left as
						' they are.
						For iChild As Integer = 0 To oInstancesNode.ChildNodes.Count - 1
							oXmlNode = oInstancesNode.ChildNodes(iChild)
							If oXmlNode.NodeType = XmlNodeType.Element Then
								'encrypt this one
								sErrLoc = "Casting xml node to xml element"
								Dim oElement As XmlElement = DirectCast(oXmlNode, XmlElement)

								sErrLoc = "Encrypting xml element"
								' The whole setting element is encrypted here, not a SettingVal
								' child, so the setting's name is hidden too in this layout.
								Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

								sErrLoc = "Instantiating and populating new encrypted data structure"
								Dim encryptedElement As New EncryptedData()
								encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
								' Ids are numbered per encrypted element, e.g. "Prod|Web|1" and
								' "Prod|Web|2", so each DataReference points at one EncryptedData.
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
			' Wipes the shared AES key once all elements are done, or after a failure.
			If alKey IsNot Nothing Then alKey.Clear()
		End Try
	End Function

	''' <summary>
	''' Decrypts one instance/app section inside the document handed back through oXMLDoc and does
	''' not save it. The steps match GetDecryptedSettings up to the ReplaceChild and stop there, so
	''' the caller receives the plain section in place. PreserveWhitespace keeps the formatting of
	''' the rest of the file if the caller saves it. Returns True even when the section is not
	''' found.
	''' </summary>
	Public Function DecryptFile(sPath As String, ByRef oXMLDoc As XmlDocument, sInstanceName As String, sAppName As String, ByRef sErrors As String) As Boolean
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
					' A section without EncryptedData inside comes back unchanged, because
					' DecryptDocument acts only on EncryptedData elements.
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
					rsaDecryptKey.Dispose()

					sErrLoc = "Replacing the decrypted portion of the XML document"
					' The instance element in the caller's document now holds the plaintext app
					' element.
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
	''' Writes the peer-messaging settings as a new file at sPath. A fixed Configuration/General
	''' document is built and filled from oSettings, and the whole General element is encrypted with
	''' a fresh AES-256 session key wrapped by the container's RSA key under the key name
	''' "MsgPeerSecureSettings". GetDecryptedMsgPeerSettings reverses this. Any existing file at
	''' sPath is overwritten, and none of its previous content is kept.
	''' </summary>
	Public Shared Function SetEncryptedMsgPeerSettings(sPath As String, oSettings As MsgPeerSecureSettingsStruct, ByRef sErrors As String) As Boolean
		Dim sErrLoc As String = String.Empty
		Dim alKey As RijndaelManaged = Nothing

		Try

			'Load the Xml file into XmlDocument object.
			Dim sKeyContainerName As String = "MsgPeerSecureSettings"

			'need to get things encrypted now, so populate the original structuring
			Dim oXmlDoc As XmlDocument = New XmlDocument()
			' Every element is written empty first, so each SelectSingleNode below finds its node,
			' and assigning InnerText escapes any markup characters in the values.
			Dim sb As StringBuilder = New StringBuilder
			sErrLoc = "Creating shell XML document"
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
			' Flags are stored as "1" or "0"; the reader passes that text to StringIsBooleanTrue.
			If oSettings.UseProxy Then
				oXmlDoc.SelectSingleNode("//Configuration/General/UseProxy").InnerText = "1"
			Else
				oXmlDoc.SelectSingleNode("//Configuration/General/UseProxy").InnerText = "0"
			End If
			oXmlDoc.SelectSingleNode("//Configuration/General/ProxyServer").InnerText = oSettings.ProxyServer
			' Ports are written as decimal text, e.g. 8080 becomes "8080", which the reader parses
			' back with Convert.ToInt32.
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

			' General is the only element with this name in the shell, so nl(0) below is the
			' element to encrypt.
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
			' False encrypts the General element together with its tags, so the reader gets a
			' General element back after decryption.
			Dim bEncryptedXmlElement As Byte() = oEncryptedXml.EncryptData(oElement, alKey, False)

			sErrLoc = "Instantiating and populating new encrypted data structure"
			Dim encryptedElement As New EncryptedData()
			encryptedElement.Type = "http://www.w3.org/2001/04/xmlenc#Element"
			' A fixed Id is enough here because the file holds exactly one EncryptedData element.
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
			oXmlDoc.Save(sPath)

			Return True

		Catch ex As Exception
			sErrors = "Error saving changes; " & sErrLoc & "; " & ex.Message
		Finally
			If alKey IsNot Nothing Then alKey.Clear()
		End Try

	End Function

	''' <summary>
	''' Returns the public half of the container's RSA key as PEM text through BouncyCastle, for a
	''' peer that encrypts data with it; only the public values are read from the provider. Data the
	''' peer encrypts with PKCS#1 v1.5 can be opened with RSADecryptStrToBytes or
	''' RSADecryptStrToBase64Str. Returns True when the text is non-empty; on failure sErrors holds
	''' only the exception message.
	''' </summary>
	Public Shared Function ExportPublicKeyStrForPHP(ByRef sKeyStr As String, ByRef sErrors As String) As Boolean
		Dim sw As StringWriter = Nothing
		Dim rsaCSP As RSACryptoServiceProvider = Nothing
		Try
			sKeyStr = String.Empty
			'Now get the public key for that encrypted data because for the message PEER communication we use the public key to encrypt the data
			Dim cspParams As New CspParameters()
			cspParams.KeyContainerName = "CTSIPCKeyContainer1"
			cspParams.Flags = CspProviderFlags.UseMachineKeyStore
			rsaCSP = New RSACryptoServiceProvider(2048, cspParams)

			'convert the encryption key into a format useable by PHP
			Dim publicKey As Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters = Org.BouncyCastle.Security.DotNetUtilities.GetRsaPublicKey(rsaCSP)
			sw = New StringWriter
			Dim pw As Org.BouncyCastle.OpenSsl.PemWriter = New Org.BouncyCastle.OpenSsl.PemWriter(sw)
			pw.WriteObject(publicKey)
			' Closing a StringWriter keeps its text, so ToString still returns the PEM afterwards.
			sw.Close()
			sKeyStr = sw.ToString

			If sKeyStr.Length > 0 Then ExportPublicKeyStrForPHP = True

			'kill objects
			sw.Dispose()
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
