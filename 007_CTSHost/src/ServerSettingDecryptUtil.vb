Imports System.Xml

'This class has to be in a separate assembly with a separately referenced assembly for crypto methods (such as 
' System.Security.Cryptography), OR in a separate non-serializable assembly that lives in the GAC
Friend Class ServerSettingDecryptUtil

    ''' <summary>
    ''' Expects
    ''' &lt;Instances&gt;&lt;instance&gt;&lt;app&gt;...&lt;/app&gt;&lt;/instance&gt;&lt;/Instances&gt;,
    ''' where the app element is XML-encrypted. After decryption, each child of the app element
    ''' is one setting, with an optional SettingVal child. For example,
    ''' &lt;Instances&gt;&lt;InstA&gt;&lt;AppB&gt;&lt;Port&gt;&lt;SettingVal&gt; 80
    ''' &lt;/SettingVal&gt;&lt;/Port&gt; yields oSettingsHT("PORT") = "80". Returns True even
    ''' when the instance or app section is absent; the table is then unchanged.
    ''' </summary>
    Friend Shared Function GetDecryptedSettings(ByVal sPath As String, ByVal sInstanceName As String, _
     ByVal sAppName As String, ByRef oSettingsHT As Hashtable, ByRef sErrors As String) As Boolean
        Dim bReturn As Boolean
        Dim bFound As Boolean
        'this method looks up an instance of the settings provided, decrypting the xml values on the fly
        'if sPath is not a fully qualified path, then the system will assume it's located in the same relative
        ' path as the host assembly, NOT the webserver runtime executable files (obviously...)
        Dim sFailStep As String = String.Empty
        Dim oNode As XmlNode
        Dim oNodes As XmlNodeList
        Dim NonEncryptedNode As XmlNode
        Dim oXML As XmlDocument
        Dim sKey As String

        Try
            If oSettingsHT Is Nothing Then oSettingsHT = New Hashtable
            If sPath Is Nothing Then sPath = String.Empty
            If sInstanceName Is Nothing Then sInstanceName = String.Empty
            If sAppName Is Nothing Then sAppName = String.Empty


            If sInstanceName.Length = 0 Or sAppName.Length = 0 Then
                Throw New Exception("Instance name and app name are required")
            End If
            'set the key to be used for decryption; must correlate to the string which was used during encryption
            sKey = sInstanceName & "|" & sAppName
            sFailStep = "Loading XML document from file: " + sPath
            oXML = New XmlDocument
            ' With no resolver, no external DTDs or entities are fetched while loading.
            oXML.XmlResolver = Nothing
            oXML.Load(sPath)
            sFailStep = "Finding Instances node in XML doc"
            ' Searches the whole document; only the first Instances element is used.
            oNodes = oXML.GetElementsByTagName("Instances")
            If oNodes.Count = 0 Then
                'didn't find it
                Throw New Exception("XML doc not in the expected format")
            End If
            oNode = oNodes.Item(0)
            'find the section of the requested instance
            sFailStep = "Looking for " & sInstanceName & " section within XML doc"
            For Each NonEncryptedNode In oNode.ChildNodes
                ' Names are compared case-insensitively, and the first match wins.
                If NonEncryptedNode.Name.ToUpper = sInstanceName.ToUpper Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                sFailStep = "Looking for " & sAppName & " section under " & sInstanceName & " section within XML doc"
                bFound = False
                oNode = NonEncryptedNode
                For Each NonEncryptedNode In oNode.ChildNodes
                    If NonEncryptedNode.Name.ToUpper = sAppName.ToUpper Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then
                    Dim oFragmentDoc As XmlDocument
                    'this is the part that decrypts
                    'Load the app node - treat it as an encrypted XML document 
                    'decrypt this portion 
                    'Replace it in the same document
                    oFragmentDoc = New XmlDocument
                    sFailStep = "Loading XML for instance " & sInstanceName & ", app " & sAppName & " into xml doc structure"
                    ' EncryptedXml works on a whole document, so the app element is copied
                    ' into its own document and later imported back.
                    oFragmentDoc.LoadXml(NonEncryptedNode.OuterXml)
                    'Now that the XML is loaded into an XmlDocument, the decryption can begin. 
                    'Create a new CspParameters object to specify a key container. 
                    sFailStep = "Instantiating crypto objects"
                    Dim cspParams As New System.Security.Cryptography.CspParameters()
                    ' The key comes from a named container in the machine key store. The
                    ' account running the host needs access to it, and the error hint below
                    ' refers to this. If the container is absent, a new key is created, and
                    ' decryption then fails with bad data.
                    cspParams.KeyContainerName = "CTSIPCKeyContainer1"
                    cspParams.Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore
                    'Get the RSA key from the machine key container.  This key decrypts 
                    'the symmetric key which was used to encrypt the XML document. 
                    Dim rsaKey As New System.Security.Cryptography.RSACryptoServiceProvider(2048, cspParams)
                    'Create a new instance of the EncryptedXml class 
                    'and use it to decrypt the XmlDocument.
                    sFailStep = "Instantiating encrypted XML doc from the XML doc loaded from the XML file"
                    Dim exml As New System.Security.Cryptography.Xml.EncryptedXml(oFragmentDoc)
                    sFailStep = "Calling AddKeyNameMapping on the encrypted XML doc"
                    exml.AddKeyNameMapping(sKey, rsaKey)
                    '
                    'Decrypt the app element.
                    sFailStep = "Decrypting encrypted XML doc"
                    ' Replaces the encrypted elements inside oFragmentDoc with their
                    ' plaintext.
                    exml.DecryptDocument()
                    rsaKey.Dispose()
                    'Replace the original encrypted node with the decrypted one in the original XML document
                    sFailStep = "Replacing the decrypted portion of the XML document"
                    ' oNode is the instance element here. ImportNode is required because a
                    ' node owned by another document cannot be inserted directly.
                    oNode.ReplaceChild(oXML.ImportNode(oFragmentDoc.DocumentElement, True), NonEncryptedNode)

                    ''Now put these settings in the hashtable
                    Dim oChildren As XmlNodeList
                    Dim oChild As XmlNode
                    Dim oSHChildren As XmlNodeList
                    Dim oSHChild As XmlNode
                    Dim oValChildren As XmlNodeList
                    Dim oValChild As XmlNode
                    Dim lChildCount As Integer
                    Dim lChildPtr As Integer
                    Dim lSHChildCount As Integer
                    Dim lSHChildPtr As Integer
                    Dim lValChildCount As Integer
                    Dim lValChildPtr As Integer
                    Dim bFoundValNode As Boolean

                    ' Scans the instance's children again to find the decrypted app element;
                    ' the Exit For below stops after the first match.
                    oChildren = oNode.ChildNodes
                    lChildCount = oChildren.Count

                    For lChildPtr = 0 To lChildCount - 1
                        oChild = oChildren.Item(lChildPtr)

                        If oChild.NodeType = XmlNodeType.Element Then

                            'if this is the decrypted app node, get the setting values
                            If oChild.Name.ToUpper = sAppName.ToUpper Then
                                'ok, for each child, get the setting name and value
                                oSHChildren = oChild.ChildNodes
                                lSHChildCount = oSHChildren.Count
                                For lSHChildPtr = 0 To lSHChildCount - 1
                                    oSHChild = oSHChildren.Item(lSHChildPtr)
                                    If oSHChild.NodeType = XmlNodeType.Element Then
                                        'get down one more level of child nodes
                                        oValChildren = oSHChild.ChildNodes
                                        lValChildCount = oValChildren.Count
                                        bFoundValNode = False
                                        For lValChildPtr = 0 To lValChildCount - 1
                                            oValChild = oValChildren.Item(lValChildPtr)
                                            'a very important part of this loop is dealing with
                                            'the fact that the inner text of an empty node is the
                                            'following:
                                            '  vbcrlf & "         "
                                            ' so we have to redefault it back to ""
                                            '
                                            'also saves us the trauma of dealing with settings in a file w/no val set
                                            '
                                            If oValChild.NodeType = XmlNodeType.Element Then
                                                If oValChild.Name.ToUpper = "SettingVal".ToUpper Then
                                                    ' The first occurrence of a setting name wins; later
                                                    ' duplicates are ignored.
                                                    If Not oSettingsHT.ContainsKey(oSHChild.Name.ToUpper) Then
                                                        oSettingsHT.Add(oSHChild.Name.ToUpper, oValChild.InnerText.Trim)
                                                    End If
                                                    bFoundValNode = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        ' A setting element without a SettingVal child is
                                        ' stored as an empty string.
                                        If Not bFoundValNode AndAlso Not oSettingsHT.ContainsKey(oSHChild.Name.ToUpper) Then
                                            oSettingsHT.Add(oSHChild.Name.ToUpper, String.Empty)
                                        End If
                                    End If
                                Next
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            bReturn = True
        Catch ex As Exception
            sErrors = "Error decrypting config file " & sPath & "; " & sFailStep & "; " & ex.Message
            ' These messages usually come from the key container, so a permissions hint is
            ' appended.
            If ex.Message().ToUpper.StartsWith("BAD DATA") Or ex.Message.ToUpper.StartsWith("OBJECT ALREADY EXISTS") Then
                sErrors = sErrors & "; ensure the the user account has permissions on the encryption key container"
            End If
            sErrors = sErrors & "(" & ex.Message
            If Not ex.InnerException Is Nothing Then
                sErrors = sErrors & "; " & ex.InnerException.Message
            End If
            sErrors = sErrors & ")"
        End Try
        Return bReturn
    End Function
End Class
