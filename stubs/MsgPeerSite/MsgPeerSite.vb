Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports LanviTra

''' <summary>
''' Stand-in for the message peer's web site (the vendor's PHP pages) on 127.0.0.1, for
''' BaseURL = http://127.0.0.1:&lt;port&gt;; it serves any OrgCode/MachineCode path.
'''   MsgPeerSite &lt;folder&gt; [port]      (default port 8090)
''' Requests for this machine: a plain &lt;Req&gt; XML file dropped in &lt;folder&gt;/requests/&lt;DName&gt;/
''' (new_priv, new_shared or new_pub; new_priv_chunk to have it sent in two chunks) is encrypted
''' the way the peer does it (a fresh Rijndael
''' 256/256 key and IV, wrapped with the public key of the machine's CTSIPCKeyContainer1) and
''' handed out by CTRetrieveRequests2.php until the worker acknowledges it; the file then moves
''' to &lt;folder&gt;/delivered/. A file named like an id keeps its name (&lt;epoch ms&gt;_&lt;1..3&gt;_&lt;seconds&gt;,
''' or a chat's &lt;conversation&gt;_&lt;transmission&gt;, a plain &lt;Chat&gt; sent under the key of its
''' conversation's request); any other is named &lt;epoch ms&gt;_1_3600. Responses posted to CTAcceptResponse2.php are joined, decrypted
''' and stored as &lt;folder&gt;/responses/&lt;request file name&gt;. Notifications posted to
''' CTEmailNotifySelf.php are stored in &lt;folder&gt;/notify/, routines synced to CTRoutineSync.php
''' in &lt;folder&gt;/routines/, the public key sent to CTVerify.php in &lt;folder&gt;/verify/ and the
''' signups posted to CTSignup.php in &lt;folder&gt;/signup/.
''' The ticker's pages (012_VelreMex/src/Vehicle.config): CTVehicleDetails.php answers with the
''' catalogue &lt;vd&gt; kept in &lt;folder&gt;/vehicles.xml; CTDealerRequest.php gives each dealer
''' request an id and keeps it as &lt;folder&gt;/dealerrequests/&lt;id&gt;.xml; CTManualResponse.php and
''' CTDealerResponse.php decrypt the answer and keep it as &lt;folder&gt;/manresp/&lt;request id&gt;.xml;
''' partchatter/DealerContact.php?shortname=x serves &lt;folder&gt;/dealers/x.html.

''' </summary>
Module MsgPeerSite
    Private msFolder As String
    Private ReadOnly moServed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly moChunks As New Dictionary(Of String, SortedDictionary(Of Integer, String))
    Private ReadOnly moSent As New Dictionary(Of String, String)
    Private ReadOnly moConvKeys As New Dictionary(Of String, Byte()())

    Sub Main(ByVal sArgs() As String)
        msFolder = Path.GetFullPath(If(sArgs.Length > 0, sArgs(0), "."))
        For Each sDir In {"requests/new_priv", "requests/new_shared", "requests/new_pub", "requests/new_priv_chunk", "delivered", "responses", "notify", "routines", "verify", "signup", "dealerrequests", "manresp", "dealers"}
            Directory.CreateDirectory(Path.Combine(msFolder, sDir))
        Next
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & If(sArgs.Length > 1, sArgs(1), "8090") & "/")
        oListener.Start()
        Console.WriteLine("Message peer stand-in on " & oListener.Prefixes.First & " over " & msFolder)
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(oContext))
        Loop
    End Sub

    Private Sub Serve(ByVal oContext As HttpListenerContext)
        Dim sAnswer As String
        Try
            Dim sBody As String = New StreamReader(oContext.Request.InputStream).ReadToEnd()
            Select Case Path.GetFileName(oContext.Request.Url.AbsolutePath).ToLower
                Case "ctretrieverequests2.php" : sAnswer = RetrieveRequests(sBody)
                Case "ctacceptresponse2.php" : sAnswer = AcceptResponse(sBody)
                Case "ctemailnotifyself.php"
                    File.WriteAllText(Path.Combine(msFolder, "notify", Date.UtcNow.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid.ToString("N") & ".xml"), sBody)
                    sAnswer = "true"
                Case "ctroutinesync.php" : sAnswer = SyncRoutines(sBody)
                Case "ctsignup.php"
                    File.WriteAllText(Path.Combine(msFolder, "signup", Date.UtcNow.ToString("yyyyMMddHHmmssfff") & ".xml"), sBody)
                    sAnswer = "Thank you, your request has been received"
                Case "ctverify.php"
                    ' The machine's public key, as the console sends it, is kept; the account is taken as verified.
                    File.WriteAllText(Path.Combine(msFolder, "verify", "publickey.pem"), sBody)
                    sAnswer = If(sBody.StartsWith("-----BEGIN PUBLIC KEY-----"), "true", "false")
                Case "ctvehicledetails.php"
                    Dim sCatalogue As String = Path.Combine(msFolder, "vehicles.xml")
                    sAnswer = If(File.Exists(sCatalogue), TickerAnswer("<resptxt>" & Global.System.Security.SecurityElement.Escape(File.ReadAllText(sCatalogue)) & "</resptxt>"), _
                                 "<resp><retval>false</retval><errs>no vehicle catalogue</errs></resp>")
                Case "ctdealerrequest.php"
                    Dim sReqID As String = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalMilliseconds) & "_2_3600"
                    File.WriteAllText(Path.Combine(msFolder, "dealerrequests", sReqID & ".xml"), sBody)
                    sAnswer = TickerAnswer("<reqid>" & sReqID & "</reqid>")
                Case "ctmanualresponse.php", "ctdealerresponse.php" : sAnswer = ManualResponse(sBody)
                Case "dealercontact.php"
                    Dim sPage As String = Path.Combine(msFolder, "dealers", Path.GetFileName(oContext.Request.QueryString("shortname") & ".html"))
                    If Not File.Exists(sPage) Then Throw New FileNotFoundException("no such dealer")
                    sAnswer = File.ReadAllText(sPage)
                Case Else
                    oContext.Response.StatusCode = 404
                    sAnswer = "no such page"
            End Select
        Catch ex As Exception
            oContext.Response.StatusCode = 500
            sAnswer = ex.Message
        End Try
        Try
            Dim oBytes As Byte() = Text.Encoding.UTF8.GetBytes(sAnswer)
            oContext.Response.OutputStream.Write(oBytes, 0, oBytes.Length)
            oContext.Response.Close()
        Catch ex As Exception
            ' the worker gave up waiting (or stopped) before the answer came
        End Try
    End Sub

    ''' <summary>
    ''' Confirms the acks received, then hands out the requests not yet acknowledged, waiting up to
    ''' 5 seconds (or the worker's Timeout, if shorter) for one to arrive.
    ''' </summary>
    Private Function RetrieveRequests(ByVal sBody As String) As String
        Dim oAckMsg As New XmlDocument
        oAckMsg.LoadXml(sBody)
        Dim sAcks As String = oAckMsg.SelectSingleNode("//AckMsg/Acks").InnerText
        SyncLock moServed
            For Each sAck In sAcks.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim sOriginal As String = Nothing
                Dim sParts As String() = Path.GetFileNameWithoutExtension(sAck).Split("_"c)
                Dim sRequest As String = String.Join("_", sParts.Take(3)) & ".xml"
                If moServed.TryGetValue(sRequest, sOriginal) AndAlso File.Exists(sOriginal) Then
                    File.Move(sOriginal, Path.Combine(msFolder, "delivered", Path.GetFileName(sOriginal)))
                End If
            Next
        End SyncLock
        Dim dUntil As Date = Date.UtcNow.AddSeconds(Math.Min(5, Math.Max(0, Val(oAckMsg.SelectSingleNode("//AckMsg/Timeout").InnerText))))
        Dim oReply As New XmlDocument
        oReply.LoadXml("<ReqRet><Errs /><AckAcks /><NewRequests /></ReqRet>")
        oReply.SelectSingleNode("//AckAcks").InnerText = sAcks
        Do
            For Each sFile In Directory.GetFiles(Path.Combine(msFolder, "requests"), "*.xml", SearchOption.AllDirectories)
                Dim sDName As String = Path.GetFileName(Path.GetDirectoryName(sFile))
                Dim sContent As String = Nothing
                Dim sName As String = ServedName(sFile, sContent)
                ' A request dropped in a ..._chunk folder goes out in two chunks, a_b_c_1_2.dat and a_b_c_2_2.dat.
                Dim oParts As String() = If(sDName.EndsWith("_chunk"), {sContent.Substring(0, sContent.Length \ 2), sContent.Substring(sContent.Length \ 2)}, {sContent})
                For iPart As Integer = 1 To oParts.Length
                    Dim oNewReq As XmlNode = oReply.SelectSingleNode("//NewRequests").AppendChild(oReply.CreateElement("NewReq"))
                    oNewReq.AppendChild(oReply.CreateElement("FName")).InnerText = If(oParts.Length = 1, sName, Path.GetFileNameWithoutExtension(sName) & "_" & iPart & "_" & oParts.Length & ".dat")
                    oNewReq.AppendChild(oReply.CreateElement("DName")).InnerText = sDName
                    oNewReq.AppendChild(oReply.CreateElement("Content")).InnerText = oParts(iPart - 1)
                Next
            Next
            If oReply.SelectSingleNode("//NewReq") IsNot Nothing OrElse Date.UtcNow >= dUntil Then Return oReply.OuterXml
            Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>
    ''' The name a request goes by and its contents as sent, encrypted once: a file named like an id
    ''' (&lt;epoch ms&gt;_&lt;1..3&gt;_&lt;seconds&gt;, or a chat's &lt;conversation&gt;_&lt;transmission&gt;,
    ''' its conversation &lt;epoch ms&gt;_&lt;...c&gt;) keeps its name; any other becomes &lt;epoch ms&gt;_1_3600.xml,
    ''' an hour to answer it.
    ''' </summary>
    Private Function ServedName(ByVal sFile As String, ByRef sContent As String) As String
        SyncLock moServed
            Dim sName As String = moServed.FirstOrDefault(Function(kv) kv.Value = sFile).Key
            If sName Is Nothing Then
                Dim sOwn As String = Path.GetFileNameWithoutExtension(sFile)
                sName = If(Regex.IsMatch(sOwn, "^\d+_([1-3]_\d+|[^_]*[cC]_[^_]+)$"), sOwn, CStr(CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalMilliseconds) + moServed.Count) & "_1_3600") & ".xml"
                moServed(sName) = sFile
                moSent(sName) = EncryptRequest(File.ReadAllText(sFile), Path.GetFileNameWithoutExtension(sName))
            End If
            sContent = moSent(sName)
            Return sName
        End SyncLock
    End Function

    ''' <summary>
    ''' A request goes out under a fresh key, kept for its conversation (ConvID); a chat (a "c" in its
    ''' name, as the worker reads it) goes out under the key of its conversation's request.
    ''' </summary>
    Private Function EncryptRequest(ByVal sReq As String, ByVal sName As String) As String
        Dim sEncrypted As String = Nothing, sErrors As String = Nothing
        Dim sParts As String() = sName.Split("_"c)
        Dim oConvKey As Byte()() = Nothing
        If sName.ToUpper.Contains("C") AndAlso moConvKeys.TryGetValue(sParts(0) & "_" & sParts(1), oConvKey) Then
            If Not FileCryptUtil.AESEncryptString(sReq, oConvKey(0), oConvKey(1), sEncrypted, sErrors) Then Throw New Exception(sErrors)
            Return "<msg><encryptstr>" & sEncrypted & "</encryptstr></msg>"
        End If
        Dim oKey(31) As Byte, oIV(31) As Byte
        Using oRandom As New RNGCryptoServiceProvider
            oRandom.GetBytes(oKey)
            oRandom.GetBytes(oIV)
        End Using
        Dim oPublicKey As RSAParameters
        Using oContainer As New RSACryptoServiceProvider(2048, New CspParameters With {.KeyContainerName = "CTSIPCKeyContainer1", .Flags = CspProviderFlags.UseMachineKeyStore})
            oPublicKey = oContainer.ExportParameters(False)
        End Using
        Dim oConvID As Match = Regex.Match(sReq, "<ConvID>([^<]+)</ConvID>")
        If oConvID.Success Then moConvKeys(oConvID.Groups(1).Value) = {oKey, oIV}
        If Not FileCryptUtil.AESEncryptString(sReq, oKey, oIV, sEncrypted, sErrors) Then Throw New Exception(sErrors)
        Using oRSA As New RSACryptoServiceProvider
            oRSA.ImportParameters(oPublicKey)
            Return "<msg><aeskey>" & Convert.ToBase64String(oRSA.Encrypt(oKey, False)) & "</aeskey><aesiv>" & _
                   Convert.ToBase64String(oRSA.Encrypt(oIV, False)) & "</aesiv><encryptstr>" & sEncrypted & "</encryptstr></msg>"
        End Using
    End Function

    ''' <summary>
    ''' Keeps each chunk; once all have come, decrypts the joined contents with the plain key and IV
    ''' the worker sends along and stores the response under the request's file name.
    ''' </summary>
    Private Function AcceptResponse(ByVal sBody As String) As String
        Dim oResp As New XmlDocument
        oResp.LoadXml(sBody)
        Dim sReqID As String = oResp.SelectSingleNode("//Resp/ReqID").InnerText
        Dim sContents As String = JoinedChunks(sReqID, oResp.SelectSingleNode("//Resp"))
        If sContents IsNot Nothing Then
            Dim sPlain As String = Nothing, sErrors As String = Nothing
            If Not FileCryptUtil.AESDecryptStr(sContents, Convert.FromBase64String(oResp.SelectSingleNode("//Resp/KeyStr").InnerText), _
                                               Convert.FromBase64String(oResp.SelectSingleNode("//Resp/IVStr").InnerText), sPlain, sErrors) Then
                Return "<AcRespRet><Ret>false</Ret><Errs>" & Global.System.Security.SecurityElement.Escape(sErrors) & "</Errs></AcRespRet>"
            End If
            Dim sOriginal As String = Nothing
            SyncLock moServed
                moServed.TryGetValue(sReqID & ".xml", sOriginal)
            End SyncLock
            File.WriteAllText(Path.Combine(msFolder, "responses", If(sOriginal Is Nothing, sReqID & ".xml", Path.GetFileName(sOriginal))), sPlain)
        End If
        Return "<AcRespRet><Ret>true</Ret><Errs /></AcRespRet>"
    End Function
    Private Function TickerAnswer(ByVal sContent As String) As String
        Return "<resp><retval>true</retval><errs />" & sContent & "</resp>"
    End Function

    Private Function ManualResponse(ByVal sBody As String) As String
        Dim oResp As New XmlDocument
        oResp.LoadXml(sBody)
        Dim sText As String = Nothing, sErrors As String = Nothing
        If Not FileCryptUtil.AESDecryptStr(oResp.SelectSingleNode("//resp/encryptstr").InnerText, Convert.FromBase64String(oResp.SelectSingleNode("//resp/KeyStr").InnerText), _
                                           Convert.FromBase64String(oResp.SelectSingleNode("//resp/IVStr").InnerText), sText, sErrors) Then
            Return "<resp><retval>false</retval><errs>" & Global.System.Security.SecurityElement.Escape(sErrors) & "</errs></resp>"
        End If
        oResp.SelectSingleNode("//resp/encryptstr").InnerText = sText
        oResp.Save(Path.Combine(msFolder, "manresp", Path.GetFileName(oResp.SelectSingleNode("//resp/reqid").InnerText) & ".xml"))
        Return TickerAnswer(String.Empty)
    End Function

    ''' <summary>
    ''' Keeps the published routines the console syncs: the chunks of each privacy level are joined
    ''' into routines/&lt;level&gt;.xml once all have come.
    ''' </summary>
    Private Function SyncRoutines(ByVal sBody As String) As String
        Dim oRout As New XmlDocument
        oRout.LoadXml(sBody)
        Dim sLevel As String = oRout.SelectSingleNode("//Rout/PLvl").InnerText
        Dim sContents As String = JoinedChunks("routines/" & sLevel, oRout.SelectSingleNode("//Rout"))
        If sContents IsNot Nothing Then File.WriteAllText(Path.Combine(msFolder, "routines", sLevel & ".xml"), sContents)
        Return "<AcRoutRet><Ret>true</Ret><Errs /></AcRoutRet>"
    End Function

    ''' <summary>
    ''' Keeps the chunk (ChunkNum, Contents) under sKey; once all TotalChunks have come, returns them
    ''' joined in order and forgets them, else Nothing.
    ''' </summary>
    Private Function JoinedChunks(ByVal sKey As String, ByVal oNode As XmlNode) As String
        SyncLock moChunks
            If Not moChunks.ContainsKey(sKey) Then moChunks(sKey) = New SortedDictionary(Of Integer, String)
            Dim oParts As SortedDictionary(Of Integer, String) = moChunks(sKey)
            oParts(CInt(Val(oNode("ChunkNum").InnerText))) = oNode("Contents").InnerText
            If oParts.Count < Math.Max(CInt(Val(oNode("TotalChunks").InnerText)), 1) Then Return Nothing
            moChunks.Remove(sKey)
            Return String.Concat(oParts.Values)
        End SyncLock
    End Function
End Module
