Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Text
Imports System.Threading
Imports LanviTra
Imports LanviTra.Common

''' <summary>
''' Shared helpers for a request and chat exchange with a message peer over HTTP, with local copies
''' kept under a root data directory. A request is read from its inq file and decrypted; its AES key
''' and IV are then reused to encrypt chat replies and manual responses. These are posted with
''' DoPost and, once accepted, saved so that LoadConversationStructFromFiles and LoadManRespFromFile
''' can read them back. Chat posts are split into chunks and retried, and a new request can be
''' handed to a script object on a pool thread while it is under two minutes old. Viewed state is
''' kept as empty marker files, and smaller helpers make random keys, space padding and
''' epoch-millisecond strings; most Friend functions report failure through a Boolean and a ByRef
''' error string prefixed with the step in progress.
''' </summary>
Public Class Utils

#Region "Constants"

    ''' <summary>
    ''' Age limit, in seconds, for firing the new-request script. InvokeOnNewReq compares it with
    ''' the request time, so a request seen 90 s after its file appeared still triggers the script
    ''' and one seen after 150 s does not.
    ''' </summary>
    Friend Const NEWREQEVENTTHRESHSECS As Integer = 120

#End Region

#Region "Structures"

    ''' <summary>
    ''' Pairs the script object with its argument because a WaitCallback carries a single Object;
    ''' InvokeOnNewReq boxes one of these and OnNewReq unboxes it on the pool thread.
    ''' </summary>
    Private Structure NewReqScriptStruct
        Dim ScriptRunner As ITickerNewRequest
        Dim NewRequestStruct As TickerNewReqStruct
    End Structure

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Sends a chat message or file name for a conversation. It builds a Chat XML, AES-encrypts it
    ''' with the request's key and IV, splits the ciphertext into chunks each wrapped in a Resp
    ''' envelope, and tries each chunk up to three times. Only when every chunk is accepted does it
    ''' write the whole ciphertext as one unchunked ConvID_suffix plus o .xml file in inq/chat, the
    ''' form LoadConversationStructFromFiles reads back as outbound. On any failure it returns False
    ''' with the step name and message in sErrors.
    ''' </summary>
    Friend Shared Function PostNextOutboundChat(ByVal sText As String, _
                                            ByVal sFileName As String, _
                                            ByVal oRequestStruct As TickerContext.RequestStruct, _
                                            ByVal sTxmnSuffix As String, _
                                            ByVal sRootDataDirectory As String, _
                                            ByVal oMsgPeerSettingsStruct As MsgPeerSettingsStruct, _
                                            ByVal oMsgPeerSecureSettingsStruct As MsgPeerSecureSettingsStruct, _
                                            ByVal oProxy As WebProxy, _
                                            ByRef sErrors As String) As Boolean

        Dim bReturn As Boolean = False
        Dim sThisMethod As String = String.Empty

        Try
            Dim bLastPostWasSuccess As Boolean = False
            Dim bPostSuccess As Boolean
            Dim bFullPost As Boolean

            Dim sTemp As String = String.Empty
            Dim xdResponseDoc As New XmlDocument
            Dim sRespContents As String = String.Empty
            Dim sRespCBContents As String = String.Empty
            Dim sEncryptedMachineCode As String = String.Empty
            Dim sTxmnChunkID As String = String.Empty
            Dim sPostResults As String
            Dim sLastPostResult As String
            Dim sRespPushBaseURL As String
            Dim sTxmnDirectory As String
            Dim sTxmnSavePath As String

            Dim iIteration As Integer
            Dim iTotalChunks As Integer
            Dim iLastChunkSize As Integer
            Dim iNumPostAttempts As Integer
            Dim iCurrentPostChunk As Integer
            Dim iFailedPosts As Integer
            Dim iCurrentContentPos As Integer
            Dim iPostChunkSize As Integer
            Dim iPostTimeoutMillisecs As Integer

            Dim xdRespDoc As XmlDocument
            Dim xdPostResultDoc As XmlDocument

            ' Normalises the root so the concatenation below puts exactly one separator before
            ' inq.
            If Not sRootDataDirectory.EndsWith(Path.DirectorySeparatorChar) Then
                sRootDataDirectory = sRootDataDirectory & Path.DirectorySeparatorChar
            End If

            sTxmnDirectory = sRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "chat"

            iNumPostAttempts = 3
            sRespPushBaseURL = String.Empty

            ' A zero chunk size or timeout in the settings falls back to 50000 characters and
            ' 60000 ms respectively.
            iPostChunkSize = Convert.ToInt32(oMsgPeerSettingsStruct.UploadChunkSize)
            If iPostChunkSize = 0 Then
                iPostChunkSize = 50000
            End If

            iPostTimeoutMillisecs = Convert.ToInt32(oMsgPeerSettingsStruct.RespPushTimeout)
            If iPostTimeoutMillisecs = 0 Then
                iPostTimeoutMillisecs = 60000
            End If

            sPostResults = String.Empty
            sLastPostResult = String.Empty
            sTxmnSavePath = String.Empty
            sRespPushBaseURL = oMsgPeerSettingsStruct.BaseURL
            If Not sRespPushBaseURL.EndsWith("/") Then
                sRespPushBaseURL = sRespPushBaseURL & "/"
            End If
            ' The endpoint is BaseURL/OrgCode/MachineCode/CTAcceptResponse2.php; the slash check
            ' keeps a BaseURL given with or without a trailing slash from producing a doubled or
            ' missing separator.
            sRespPushBaseURL = sRespPushBaseURL & oMsgPeerSecureSettingsStruct.OrgCode & "/" & oMsgPeerSecureSettingsStruct.MachineCode & "/CTAcceptResponse2.php"

            sThisMethod = "Creating XML document for message"
            xdRespDoc = New XmlDocument
            xdRespDoc.LoadXml("<Chat><ConvID /><Txt /><FileName /><Responder /></Chat>")
            xdRespDoc.SelectSingleNode("//Chat/ConvID").InnerText = oRequestStruct.ConversationID
            xdRespDoc.SelectSingleNode("//Chat/Txt").InnerText = sText

            ' An empty file name leaves FileName empty; the reader treats a non-empty FileName as
            ' a file message and then does not read the Txt text.
            If sFileName.Length > 0 Then
                xdRespDoc.SelectSingleNode("//Chat/FileName").InnerText = sFileName
            End If

            xdRespDoc.SelectSingleNode("//Chat/Responder").InnerText = oMsgPeerSecureSettingsStruct.MachineCode
            sRespContents = xdRespDoc.OuterXml

            sThisMethod = "Encrypting response"
            ' AESEncryptString reports failure through its Boolean with the reason in sTemp, which
            ' is rethrown so the outer catch tags it with sThisMethod.
            If Not FileCryptUtil.AESEncryptString(sRespContents, oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sRespCBContents, sTemp) Then
                Throw New Exception(sTemp)
            End If

            sThisMethod = "Encrypting directory information"
            ' The machine code gets random space padding before encryption, so the CBContents
            ' value sent with the chunks can differ between calls even with the same key and IV.
            If Not FileCryptUtil.AESEncryptString(Utils.RandomPadString(oMsgPeerSecureSettingsStruct.MachineCode), oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sEncryptedMachineCode, sTemp) Then
                Throw New Exception(sTemp)
            End If

            ' The chunk ID is the ReqID of every chunk and also the saved file's base name, so
            ' reusing a suffix within a conversation finds an existing file and the save step
            ' below is skipped.
            sTxmnChunkID = oRequestStruct.ConversationID & "_" & sTxmnSuffix

            ' Chunk count by integer division: 120000 characters at 50000 per chunk gives DivRem 2
            ' remainder 20000, so 3 chunks with a last one of 20000. Exactly 100000 gives 2
            ' remainder 0, stays 2 chunks, and the last is taken at full size by the Else branch
            ' in the loop.
            If sRespCBContents.Length <= iPostChunkSize Then
                iTotalChunks = 1
                iLastChunkSize = sRespCBContents.Length
            Else
                iTotalChunks = Math.DivRem(sRespCBContents.Length, iPostChunkSize, iLastChunkSize)

                If iLastChunkSize > 0 Then
                    iTotalChunks = iTotalChunks + 1
                End If
            End If

            ' iIteration counts from 1, so it doubles as the ChunkNum sent with each chunk.
            iIteration = 1
            iCurrentContentPos = 0
            sThisMethod = "Posting chat response chunks"

            While iIteration <= iTotalChunks
                bLastPostWasSuccess = False
                ' The envelope is reloaded from the template for every chunk so no field set for
                ' the previous chunk carries over.
                xdResponseDoc.LoadXml("<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>")

                ' The short slice is used only on the final chunk and only when there is a
                ' remainder; iCurrentContentPos advances only after full-size slices, since the
                ' short one ends the loop.
                If iIteration = iTotalChunks And iLastChunkSize > 0 Then
                    xdResponseDoc.SelectSingleNode("//Resp/Contents").InnerText = sRespCBContents.Substring(iCurrentContentPos, iLastChunkSize)
                Else
                    xdResponseDoc.SelectSingleNode("//Resp/Contents").InnerText = sRespCBContents.Substring(iCurrentContentPos, iPostChunkSize)
                    iCurrentContentPos = iCurrentContentPos + iPostChunkSize
                End If

                xdResponseDoc.SelectSingleNode("//Resp/PLvl").InnerText = oRequestStruct.Privacy
                xdResponseDoc.SelectSingleNode("//Resp/ReqID").InnerText = sTxmnChunkID
                ' TotalChunks is the same on every chunk and ChunkNum runs 1 to TotalChunks, which
                ' lets the receiver put the pieces back in order.
                xdResponseDoc.SelectSingleNode("//Resp/ChunkNum").InnerText = iIteration
                xdResponseDoc.SelectSingleNode("//Resp/TotalChunks").InnerText = iTotalChunks
                xdResponseDoc.SelectSingleNode("//Resp/CBDir").InnerText = oRequestStruct.CallbackDir
                xdResponseDoc.SelectSingleNode("//Resp/CBContents").InnerText = sEncryptedMachineCode
                ' Each chunk carries the request's AES key and IV as Base64 beside the ciphertext;
                ' the local copy saved below leaves these two fields empty.
                xdResponseDoc.SelectSingleNode("//Resp/EFile").InnerText = "0"
                xdResponseDoc.SelectSingleNode("//Resp/KeyStr").InnerText = Convert.ToBase64String(oRequestStruct.AESKeyBytes)
                xdResponseDoc.SelectSingleNode("//Resp/IVStr").InnerText = Convert.ToBase64String(oRequestStruct.AESIVBytes)

                ' Retry loop: up to three tries for this chunk, with a 4-second pause after each
                ' refused or failed try, so a chunk that never succeeds costs about 12 seconds
                ' before the send gives up.
                iCurrentPostChunk = 0
                While iCurrentPostChunk < iNumPostAttempts
                    sLastPostResult = String.Empty
                    ' DoPost returning False means the HTTP exchange itself failed, with the
                    ' reason in sTemp; True only means a reply arrived, which must still report
                    ' the chunk as accepted.
                    bPostSuccess = DoPost(sRespPushBaseURL, oMsgPeerSecureSettingsStruct.UserName, oMsgPeerSecureSettingsStruct.Password, iPostTimeoutMillisecs, xdResponseDoc.OuterXml, oMsgPeerSecureSettingsStruct.UseProxy, oProxy, sPostResults, bFullPost, sTemp)

                    If bPostSuccess Then
                        sThisMethod = "Loading response after completing call to push response for chat " & sTxmnChunkID
                        xdPostResultDoc = New XmlDocument
                        Try
                            xdPostResultDoc.LoadXml(sPostResults.Trim)

                            ' Accepted only when AcRespRet/Ret reads true in any letter case. A
                            ' missing node throws into the inner catch and counts as a refused
                            ' try, the same as unparsable XML.
                            If xdPostResultDoc.SelectSingleNode("//AcRespRet/Ret").InnerText.ToLower = "true" Then
                                bLastPostWasSuccess = True
                                Exit While
                            Else
                                sLastPostResult = sPostResults
                                Thread.Sleep(4000)
                            End If
                        Catch ex As Exception
                            sLastPostResult = sPostResults
                            Thread.Sleep(4000)
                        End Try
                    Else
                        sLastPostResult = sTemp
                        iFailedPosts = iFailedPosts + 1
                        Thread.Sleep(4000)
                    End If

                    iCurrentPostChunk = iCurrentPostChunk + 1
                End While

                ' A chunk that used all its tries without success stops the whole send; later
                ' chunks are never posted.
                If iCurrentPostChunk >= iNumPostAttempts And Not bLastPostWasSuccess Then
                    Exit While
                End If

                iIteration = iIteration + 1
            End While

            ' The flag is reset at the start of each chunk and the loop stops at the first failed
            ' chunk, so it is True here exactly when every chunk was accepted.
            If Not bLastPostWasSuccess Then
                Throw New Exception("Unable to post chat response: " & sLastPostResult)
            End If

            sThisMethod = "Saving chat response to the chat directory"

            ' The o before the extension marks the file as outbound for
            ' LoadConversationStructFromFiles; an existing file is left untouched.
            sTxmnSavePath = sTxmnDirectory & Path.DirectorySeparatorChar & sTxmnChunkID & "o.xml"
            If Not File.Exists(sTxmnSavePath) Then
                xdResponseDoc = New XmlDocument
                xdResponseDoc.LoadXml("<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>")
                ' The whole ciphertext is stored in one Contents element as chunk 1 of 1, so
                ' reading it back needs no reassembly.
                xdResponseDoc.SelectSingleNode("//Resp/Contents").InnerText = sRespCBContents
                xdResponseDoc.SelectSingleNode("//Resp/PLvl").InnerText = oRequestStruct.Privacy
                xdResponseDoc.SelectSingleNode("//Resp/ReqID").InnerText = sTxmnChunkID
                xdResponseDoc.SelectSingleNode("//Resp/ChunkNum").InnerText = "1"
                xdResponseDoc.SelectSingleNode("//Resp/TotalChunks").InnerText = "1"
                xdResponseDoc.SelectSingleNode("//Resp/CBDir").InnerText = oRequestStruct.CallbackDir
                xdResponseDoc.SelectSingleNode("//Resp/CBContents").InnerText = sEncryptedMachineCode
                xdResponseDoc.SelectSingleNode("//Resp/EFile").InnerText = "0"
                xdResponseDoc.SelectSingleNode("//Resp/KeyStr").InnerText = String.Empty
                xdResponseDoc.SelectSingleNode("//Resp/IVStr").InnerText = String.Empty
                xdResponseDoc.Save(sTxmnSavePath)
            End If

            bReturn = True

        Catch ex As Exception
            ' The error text starts with the last step name set, e.g. "Posting chat response
            ' chunks; Unable to post chat response: ..." when the retries run out.
            sErrors = sThisMethod & "; " & ex.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Hands a recent request to the script object on a thread-pool thread, pairing each published
    ''' input and output argument name with its value. Requests older than NEWREQEVENTTHRESHSECS are
    ''' skipped but still return True, so True means no error rather than that the script ran. The
    ''' script's own result and exceptions never reach this caller.
    ''' </summary>
    Friend Shared Function InvokeOnNewReq(ByVal oMsgPeerSettings As MsgPeerSettingsStruct, _
                                        ByVal oMsgPeerSecureSettings As MsgPeerSecureSettingsStruct, _
                                        ByVal oScriptRunner As ITickerNewRequest, _
                                        ByRef oRequestStruct As TickerContext.RequestStruct, _
                                        ByRef oResponseStruct As TickerContext.ResponseStruct, _
                                        ByRef sErrors As String) As Boolean

        Dim bReturn As Boolean = False
        Dim sThisMethod As String = String.Empty

        Try
            Dim iTemp As Integer
            Dim alTemp As List(Of String)
            Dim sTemp As String = String.Empty
            Dim oPublishedMethod As New Common.PublishedRoutineStruct
            ' Built from the settings up front, but only filled and queued when the request is
            ' recent enough.
            Dim oNewRequestStruct As New TickerNewReqStruct(oMsgPeerSettings, oMsgPeerSecureSettings)

            ' DateDiff counts whole seconds from the request time to now; when the struct comes
            ' from LoadRequestStructFromFile, that time is the request file's creation time.
            If DateDiff(DateInterval.Second, oRequestStruct.ReqTime, Now) < NEWREQEVENTTHRESHSECS Then

                sThisMethod = "Loading published routine details for " & oRequestStruct.Routine

                ' The published routine description supplies the argument names; if it cannot be
                ' loaded, nothing is queued and False is returned.
                If Not GetPublishedRoutineDetails(oRequestStruct.Routine, oPublishedMethod, sTemp) Then
                    Throw New Exception(sTemp)
                End If

                sThisMethod = "Populating new request struct"
                oNewRequestStruct.RoutineName = oRequestStruct.Routine
                oNewRequestStruct.PrivacyLevel = oRequestStruct.Privacy
                oNewRequestStruct.RequestUser = oRequestStruct.User
                oNewRequestStruct.RequestSource = oRequestStruct.Source
                oNewRequestStruct.RequestDestination = oRequestStruct.Destination
                oNewRequestStruct.ErrorText = oResponseStruct.ErrorsString
                oNewRequestStruct.WarningText = oResponseStruct.WarningsString

                iTemp = 0
                ' Builds one name and value pair per position, running to the longer of the two
                ' lists and padding the shorter side with empty strings. For example, 3 published
                ' input names and 2 supplied values give 3 pairs, the third holding its name and
                ' an empty value.
                While iTemp < oRequestStruct.InputArgList.Count Or iTemp < oPublishedMethod.InArgs.Count
                    alTemp = New List(Of String)

                    If iTemp < oPublishedMethod.InArgs.Count Then
                        alTemp.Add(oPublishedMethod.InArgs(iTemp).Name)
                    Else
                        alTemp.Add(String.Empty)
                    End If

                    If iTemp < oRequestStruct.InputArgList.Count Then
                        alTemp.Add(oRequestStruct.InputArgList.Item(iTemp))
                    Else
                        alTemp.Add(String.Empty)
                    End If

                    iTemp = iTemp + 1
                    oNewRequestStruct.InputAL.Add(alTemp.ToArray)
                End While

                iTemp = 0
                ' Same pairing for outputs, with values taken from the response struct, so a
                ' request with no loaded response yields pairs whose values are all empty.
                While iTemp < oResponseStruct.OutputArgList.Count Or iTemp < oPublishedMethod.OutArgs.Count
                    alTemp = New List(Of String)

                    If iTemp < oPublishedMethod.OutArgs.Count Then
                        alTemp.Add(oPublishedMethod.OutArgs(iTemp).Name)
                    Else
                        alTemp.Add(String.Empty)
                    End If

                    If iTemp < oResponseStruct.OutputArgList.Count Then
                        alTemp.Add(oResponseStruct.OutputArgList.Item(iTemp))
                    Else
                        alTemp.Add(String.Empty)
                    End If

                    iTemp = iTemp + 1
                    oNewRequestStruct.OutputAL.Add(alTemp.ToArray)
                End While

                sThisMethod = "Invoking OnNewRequest method of custom assembly"
                ' Queued rather than called directly so a slow script does not hold up the caller;
                ' this function returns before the script runs.
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf OnNewReq), New NewReqScriptStruct With {.ScriptRunner = oScriptRunner, .NewRequestStruct = oNewRequestStruct})

            End If

            bReturn = True

        Catch ex As Exception
            sErrors = sThisMethod & "; " & ex.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Rebuilds a conversation from the files in inq/chat whose names start with the conversation
    ''' ID, decrypting each with the request's AES key and reading its text, file name and
    ''' responder. Files that fail to load, decrypt or parse are dropped silently, and IDs listed in
    ''' oTxmnIDsToSkip are left out. The list is then sorted with ChatTxmnComparer, and LastTxmnTime
    ''' is taken from its last item.
    ''' </summary>
    Friend Shared Function LoadConversationStructFromFiles(ByVal sRootDataDirectory As String, _
                                                           ByVal oRequestStruct As TickerContext.RequestStruct, _
                                                           ByVal oTxmnIDsToSkip As List(Of String), _
                                                           ByRef oConversationStruct As TickerContext.ConversationStruct, _
                                                           ByRef sErrors As String) As Boolean

        Dim bReturn As Boolean = False
        Dim sThisMethod As String = String.Empty

        Try
            Dim bOutbound As Boolean

            Dim iLastSeparatorPos As Integer

            Dim sDecrypt As String = String.Empty
            Dim xdTxmnDoc As New XmlDocument
            Dim sEncryptText As String = String.Empty
            Dim sDecryptText As String = String.Empty
            Dim xdMsgDoc As New XmlDocument
            Dim sTxmn As String = String.Empty
            Dim sTxmnDirectory As String

            Dim fiTemp As FileInfo
            Dim oChatTxmnStruct As TickerContext.ChatTxmnStruct
            Dim asTxmnFiles() As String

            If Not sRootDataDirectory.EndsWith(Path.DirectorySeparatorChar) Then
                sRootDataDirectory = sRootDataDirectory & Path.DirectorySeparatorChar
            End If
            sTxmnDirectory = sRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "chat"

            Dim sFilename As String = String.Empty
            Dim sTxmnID As String = String.Empty

            ' A Nothing skip list becomes an empty one so the Contains check below needs no null
            ' test.
            If oTxmnIDsToSkip Is Nothing Then
                oTxmnIDsToSkip = New List(Of String)
            End If

            ' A fresh struct is assigned before the scan, so the caller holds an empty
            ' conversation even when the directory read later fails.
            oConversationStruct = New TickerContext.ConversationStruct
            oConversationStruct.ConversationID = oRequestStruct.ConversationID
            oConversationStruct.ReqID = oRequestStruct.ReqID
            oConversationStruct.ChatTxmnList = New List(Of TickerContext.ChatTxmnStruct)

            sThisMethod = "Checking files in chat directory for transmissions relevant to the current conversation"
            ' The prefix is compared against full paths in lower case, so the match ignores letter
            ' case in both the directory and the conversation ID.
            sFilename = sTxmnDirectory & Path.DirectorySeparatorChar & oRequestStruct.ConversationID
            sFilename = sFilename.ToLower

            ' Directory.GetFiles throws when inq/chat does not exist; that reaches the outer catch
            ' and the function returns False.
            asTxmnFiles = Directory.GetFiles(sTxmnDirectory)
            For Each sTxmn In asTxmnFiles
                ' Each file has its own try, so a failure drops only that file and the scan moves
                ' on to the next one.
                Try
                    If sTxmn.ToLower.StartsWith(sFilename) Then
                        bOutbound = False

                        sThisMethod = "Parsing transmission file name"
                        iLastSeparatorPos = sTxmn.LastIndexOf(Path.DirectorySeparatorChar)
                        iLastSeparatorPos = iLastSeparatorPos + 1
                        ' Derives the transmission ID from the file name. For example,
                        ' .../chat/abc_3o.xml gives abc_3o, then abc_3 after the extension is cut,
                        ' and the trailing o marks it outbound; an inbound abc_4.xml gives abc_4.
                        sTxmnID = sTxmn.Substring(iLastSeparatorPos, sTxmn.Length - iLastSeparatorPos)

                        iLastSeparatorPos = sTxmnID.LastIndexOf(".")
                        If iLastSeparatorPos > -1 Then
                            sTxmnID = sTxmnID.Substring(0, iLastSeparatorPos)
                        End If

                        If sTxmnID.EndsWith("o") Then
                            sTxmnID = sTxmnID.Substring(0, sTxmnID.Length - 1)
                            bOutbound = True
                        End If

                        ' Skip IDs are compared after the o is removed, so one entry covers both
                        ' an outbound file and an inbound file of the same base name.
                        If Not oTxmnIDsToSkip.Contains(sTxmnID) Then
                            oChatTxmnStruct = New TickerContext.ChatTxmnStruct()
                            oChatTxmnStruct.Outbound = bOutbound
                            oChatTxmnStruct.TxmnID = sTxmnID
                            oChatTxmnStruct.ConversationID = oRequestStruct.ConversationID
                            oChatTxmnStruct.ReqID = oRequestStruct.ReqID
                            oChatTxmnStruct.MessageText = String.Empty
                            oChatTxmnStruct.FileName = String.Empty
                            oChatTxmnStruct.Responder = String.Empty

                            sThisMethod = "Getting file creation time"
                            fiTemp = New FileInfo(sTxmn)
                            ' The file's creation time serves as the transmission time, the value
                            ' that sorting and LastTxmnTime depend on.
                            oChatTxmnStruct.TxmnTime = fiTemp.CreationTime

                            sThisMethod = "Loading XML from " & sTxmn
                            ' xdTxmnDoc and xdMsgDoc are reused across files; Load and LoadXml
                            ' replace their whole content each time.
                            xdTxmnDoc.Load(sTxmn)

                            ' Outbound files are the Resp copies written by PostNextOutboundChat;
                            ' inbound ones are msg files with the ciphertext in encryptstr.
                            If oChatTxmnStruct.Outbound Then
                                sEncryptText = xdTxmnDoc.SelectSingleNode("//Resp/Contents").InnerText
                            Else
                                sEncryptText = xdTxmnDoc.SelectSingleNode("//msg/encryptstr").InnerText
                            End If

                            sThisMethod = "Decrypting message content"
                            If Not FileCryptUtil.AESDecryptStr(sEncryptText, oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sDecryptText, sDecrypt) Then
                                Throw New Exception(sDecrypt)
                            End If

                            sThisMethod = "Parsing decrypted message text"
                            xdMsgDoc.LoadXml(sDecryptText)

                            ' FileName and Responder are optional in the decrypted Chat; a missing
                            ' node throws NullReferenceException here and the empty default stays.
                            Try
                                sThisMethod = "Reading name of file sent via chat (if applicable)"
                                oChatTxmnStruct.FileName = xdMsgDoc.SelectSingleNode("//Chat/FileName").InnerText
                            Catch ex As Exception

                            End Try

                            Try
                                oChatTxmnStruct.Responder = xdMsgDoc.SelectSingleNode("//Chat/Responder").InnerText
                            Catch ex As Exception

                            End Try

                            ' Text is read only for messages without a file name, so a
                            ' transmission carrying a file keeps an empty MessageText.
                            If oChatTxmnStruct.FileName.Trim.Length = 0 Then
                                Try
                                    sThisMethod = "Reading message text XML"
                                    oChatTxmnStruct.MessageText = xdMsgDoc.SelectSingleNode("//Chat/Txt").InnerText
                                Catch ex As Exception

                                End Try
                            End If

                            oConversationStruct.ChatTxmnList.Add(oChatTxmnStruct)
                        End If
                    End If

                Catch ex As Exception

                End Try
            Next

            ' Ordering comes from ChatTxmnComparer; lists of zero or one item need no sort.
            If oConversationStruct.ChatTxmnList.Count > 1 Then
                oConversationStruct.ChatTxmnList.Sort(New TickerContext.ChatTxmnComparer)
            End If

            ' With no matching files, LastTxmnTime keeps whatever the new ConversationStruct
            ' holds.
            If oConversationStruct.ChatTxmnList.Count > 0 Then
                oConversationStruct.LastTxmnTime = oConversationStruct.ChatTxmnList.Item(oConversationStruct.ChatTxmnList.Count - 1).TxmnTime
            End If

            bReturn = True

        Catch ex As Exception
            sErrors = sThisMethod & "; " & ex.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Reads a request CTMsgWorker keeps (inq/reqarch, else inq/req, &lt;ReqID&gt;.xml): the outer
    ''' &lt;msg&gt; holds the RSA-wrapped AES key and IV and the encrypted &lt;Req&gt;. With
    ''' bLoadResponse its response (outq/resp, else outq/resparch) is read too, when there is one.
    ''' </summary>
    Friend Shared Function LoadRequestStructFromFile(ByVal sReqID As String, _
                                                     ByRef oRequestStruct As TickerContext.RequestStruct, _
                                                     ByVal bLoadResponse As Boolean, _
                                                     ByRef oResponseStruct As TickerContext.ResponseStruct, _
                                                     ByVal sRootDataDirectory As String, _
                                                     ByRef sErrors As String) As Boolean

        Dim bReturn As Boolean = False
        Dim sThisMethod As String = String.Empty

        Try
            Dim sTemp As String = String.Empty
            Dim sReqText As String = String.Empty
            Dim sReqFile As String = String.Empty
            Dim xdMsgDoc As New XmlDocument
            Dim xdReqDoc As New XmlDocument

            If Not sRootDataDirectory.EndsWith(Path.DirectorySeparatorChar) Then
                sRootDataDirectory = sRootDataDirectory & Path.DirectorySeparatorChar
            End If

            sThisMethod = "Finding request file " & sReqID
            ' reqarch is tried first. If neither file exists, the loop leaves sReqFile at the req
            ' path and the Load below throws, so the error names that path.
            For Each sDir As String In {"reqarch", "req"}
                sReqFile = sRootDataDirectory & "inq" & Path.DirectorySeparatorChar & sDir & Path.DirectorySeparatorChar & sReqID & ".xml"
                If File.Exists(sReqFile) Then
                    Exit For
                End If
            Next

            sThisMethod = "Loading XML from " & sReqFile
            xdMsgDoc.Load(sReqFile)

            oRequestStruct = New TickerContext.RequestStruct
            oRequestStruct.ReqID = sReqID
            ' ReqTime is the file's creation time, which InvokeOnNewReq compares with its
            ' two-minute window.
            oRequestStruct.ReqTime = New FileInfo(sReqFile).CreationTime
            oRequestStruct.Privacy = NodeText(xdMsgDoc, "//msg/PLvl")

            sThisMethod = "Decrypting request"
            ' Unwraps the AES key and IV stored in the message and decrypts the request; the
            ' response decrypt below and later chat and manual-response calls read the key and IV
            ' from oRequestStruct.
            If Not FileCryptUtil.DecryptFromEncryptedKey(xdMsgDoc.SelectSingleNode("//msg/encryptstr").InnerText, _
                                                         xdMsgDoc.SelectSingleNode("//msg/aeskey").InnerText, _
                                                         xdMsgDoc.SelectSingleNode("//msg/aesiv").InnerText, _
                                                         sReqText, oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sTemp) Then
                Throw New Exception(sTemp)
            End If

            sThisMethod = "Parsing decrypted request"
            xdReqDoc.LoadXml(sReqText)
            ' NodeText turns absent elements into empty strings, so a request without, say, CBDir
            ' or RUser still loads.
            oRequestStruct.Routine = NodeText(xdReqDoc, "//Req/Rtn")
            oRequestStruct.ConversationID = NodeText(xdReqDoc, "//Req/ConvID")
            oRequestStruct.CallbackDir = NodeText(xdReqDoc, "//Req/CBDir")
            oRequestStruct.Source = NodeText(xdReqDoc, "//Req/Source")
            oRequestStruct.Destination = NodeText(xdReqDoc, "//Req/Dest")
            oRequestStruct.User = NodeText(xdReqDoc, "//Req/RUser")
            oRequestStruct.InputArgList = New List(Of String)
            ' Input values keep document order; their names come later from the published routine
            ' and are paired by position in InvokeOnNewReq.
            For Each oNode As XmlNode In xdReqDoc.SelectNodes("//Req/InArgs/InArg")
                oRequestStruct.InputArgList.Add(oNode.InnerText)
            Next

            ' The response struct is reset to empty lists and strings, so callers get a usable
            ' empty response when bLoadResponse is False or no response file exists.
            oResponseStruct = New TickerContext.ResponseStruct
            oResponseStruct.OutputArgList = New List(Of String)
            oResponseStruct.ErrorsString = String.Empty
            oResponseStruct.WarningsString = String.Empty

            If bLoadResponse Then
                ' resp is checked before resparch, and the first file found is the only one read.
                For Each sDir As String In {"resp", "resparch"}
                    Dim sRespFile As String = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & sDir & Path.DirectorySeparatorChar & sReqID & ".xml"
                    If File.Exists(sRespFile) Then
                        sThisMethod = "Loading response " & sRespFile
                        Dim xdRespDoc As New XmlDocument
                        Dim sRespText As String = String.Empty
                        xdRespDoc.Load(sRespFile)
                        If Not FileCryptUtil.AESDecryptStr(xdRespDoc.SelectSingleNode("//Resp/Contents").InnerText, oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sRespText, sTemp) Then
                            Throw New Exception(sTemp)
                        End If
                        xdRespDoc.LoadXml(sRespText)
                        For Each oNode As XmlNode In xdRespDoc.SelectNodes("//Resp/OutputArgs/OutArg")
                            oResponseStruct.OutputArgList.Add(oNode.InnerText)
                        Next
                        ' Several Err or Warn elements are joined with newlines; none at all gives
                        ' an empty string.
                        oResponseStruct.ErrorsString = String.Join(ControlChars.NewLine, xdRespDoc.SelectNodes("//Resp/Errs/Err").Cast(Of XmlNode).Select(Function(n) n.InnerText))
                        oResponseStruct.WarningsString = String.Join(ControlChars.NewLine, xdRespDoc.SelectNodes("//Resp/Warns/Warn").Cast(Of XmlNode).Select(Function(n) n.InnerText))
                        Exit For
                    End If
                Next
            End If

            bReturn = True

        Catch ex As Exception
            sErrors = sThisMethod & "; " & ex.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing node instead of the NullReferenceException that
    ''' SelectSingleNode(...).InnerText would raise.
    ''' </summary>
    Private Shared Function NodeText(ByVal xdDoc As XmlDocument, ByVal sXPath As String) As String
        Dim oNode As XmlNode = xdDoc.SelectSingleNode(sXPath)
        If oNode Is Nothing Then
            Return String.Empty
        End If
        Return oNode.InnerText
    End Function

    ''' <summary>
    ''' The manual response saved by PostManualResponse, decrypted with the request's key.
    ''' </summary>
    Friend Shared Function LoadManRespFromFile(ByVal sReqID As String, ByVal oAESKeyBytes As Byte(), ByVal oAESIVBytes As Byte(), _
                                               ByRef sResponseText As String, ByVal sRootDataDirectory As String, ByRef sErrors As String) As Boolean
        ' A missing file or element throws into the catch and yields False with the message;
        ' otherwise the result is whatever AESDecryptStr returns, with its reason in sErrors on
        ' failure.
        Try
            Dim xdDoc As New XmlDocument
            xdDoc.Load(ManRespFile(sRootDataDirectory, sReqID))
            Return FileCryptUtil.AESDecryptStr(xdDoc.SelectSingleNode("//msg/encryptstr").InnerText, oAESKeyBytes, oAESIVBytes, sResponseText, sErrors)
        Catch ex As Exception
            sErrors = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Path.Combine inserts separators as needed, so root data and ID 123 give
    ''' data/outq/man_resp/123.xml. XmlDocument.Save in PostManualResponse needs that directory to
    ''' exist already.
    ''' </summary>
    Private Shared Function ManRespFile(ByVal sRootDataDirectory As String, ByVal sReqID As String) As String
        Return Path.Combine(sRootDataDirectory, "outq", "man_resp", sReqID & ".xml")
    End Function

    ''' <summary>
    ''' Answers a request by hand: the text goes, encrypted with the request's key, to the manual
    ''' response page (the dealer response page for a dealer's request), which starts a network
    ''' chat (sInitChatRoutine) with the requester on the request's conversation. Once the server
    ''' accepts it, the text is kept in outq/man_resp/&lt;ReqID&gt;.xml.
    ''' </summary>
    Friend Shared Function PostManualResponse(ByVal sText As String, _
                                              ByVal oRequestStruct As TickerContext.RequestStruct, _
                                              ByVal sRootDataDirectory As String, _
                                              ByVal sManRespPage As String, _
                                              ByVal sDealerRespPage As String, _
                                              ByVal sInitChatRoutine As String, _
                                              ByVal oMsgPeerSettings As MsgPeerSettingsStruct, _
                                              ByVal oMsgPeerSecureSettings As MsgPeerSecureSettingsStruct, _
                                              ByVal oTickerContext As TickerContext, _
                                              ByVal oProxy As WebProxy, _
                                              ByRef sErrors As String) As Boolean

        Dim bReturn As Boolean = False
        Dim sThisMethod As String = String.Empty

        Try
            Dim bFullPost As Boolean
            Dim sTemp As String = String.Empty
            Dim sEncrypted As String = String.Empty
            Dim sResp As String = String.Empty
            Dim sURL As String
            Dim iTimeout As Integer
            Dim xdDoc As New XmlDocument

            sThisMethod = "Encrypting response"
            ' Encrypted once; the same ciphertext is posted and later saved, so
            ' LoadManRespFromFile decrypts it with the request's key and IV.
            If Not FileCryptUtil.AESEncryptString(sText, oRequestStruct.AESKeyBytes, oRequestStruct.AESIVBytes, sEncrypted, sTemp) Then
                Throw New Exception(sTemp)
            End If

            sURL = oMsgPeerSettings.BaseURL
            If Not sURL.EndsWith("/") Then
                sURL = sURL & "/"
            End If
            sURL = sURL & oMsgPeerSecureSettings.OrgCode & "/" & oMsgPeerSecureSettings.MachineCode & "/"
            ' A destination of dlrnet in any letter case selects the dealer page; any other
            ' destination, including Nothing, uses the manual page.
            If RequestDestIsDealer(oRequestStruct.Destination) Then
                sURL = sURL & sDealerRespPage
            Else
                sURL = sURL & sManRespPage
            End If

            ' A zero timeout in the settings falls back to 60000 ms, as in PostNextOutboundChat.
            iTimeout = Convert.ToInt32(oMsgPeerSettings.RespPushTimeout)
            If iTimeout = 0 Then
                iTimeout = 60000
            End If

            xdDoc.LoadXml("<resp><reqid /><convid /><rtn /><PLvl /><encryptstr /><KeyStr /><IVStr /></resp>")
            xdDoc.SelectSingleNode("//resp/reqid").InnerText = oRequestStruct.ReqID
            xdDoc.SelectSingleNode("//resp/convid").InnerText = oRequestStruct.ConversationID
            xdDoc.SelectSingleNode("//resp/rtn").InnerText = sInitChatRoutine
            xdDoc.SelectSingleNode("//resp/PLvl").InnerText = oRequestStruct.Privacy
            xdDoc.SelectSingleNode("//resp/encryptstr").InnerText = sEncrypted
            xdDoc.SelectSingleNode("//resp/KeyStr").InnerText = Convert.ToBase64String(oRequestStruct.AESKeyBytes)
            xdDoc.SelectSingleNode("//resp/IVStr").InnerText = Convert.ToBase64String(oRequestStruct.AESIVBytes)

            sThisMethod = "Posting response to " & sURL
            ' A single attempt only, unlike the chat posts; a transport failure throws with
            ' DoPost's reason.
            If Not DoPost(sURL, oMsgPeerSecureSettings.UserName, oMsgPeerSecureSettings.Password, iTimeout, xdDoc.OuterXml, _
                          oMsgPeerSecureSettings.UseProxy, oProxy, sResp, bFullPost, sTemp) Then
                Throw New Exception(sTemp)
            End If
            xdDoc = New XmlDocument
            xdDoc.LoadXml(sResp.Trim)
            ' The server must answer with resp/retval reading true. Any other value throws with
            ' the text of resp/errs (empty if absent), and a missing retval throws
            ' NullReferenceException; either way nothing is saved.
            If xdDoc.SelectSingleNode("//resp/retval").InnerText.ToLower <> "true" Then
                Throw New Exception(NodeText(xdDoc, "//resp/errs"))
            End If

            sThisMethod = "Saving response"
            xdDoc = New XmlDocument
            ' Only the ciphertext is kept, wrapped as msg/encryptstr, the shape
            ' LoadManRespFromFile reads.
            xdDoc.LoadXml("<msg><encryptstr /></msg>")
            xdDoc.SelectSingleNode("//msg/encryptstr").InnerText = sEncrypted
            xdDoc.Save(ManRespFile(sRootDataDirectory, oRequestStruct.ReqID))

            bReturn = True

        Catch ex As Exception
            sErrors = sThisMethod & "; " & ex.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' A chat with a peer dealer ("Org/Machine"): sent as an outbound chat called back to the
    ''' dealer's path.
    ''' </summary>
    Friend Shared Function PostInterDealerChat(ByVal sText As String, _
                                               ByVal oRequestStruct As TickerContext.RequestStruct, _
                                               ByVal sTxmnSuffix As String, _
                                               ByVal sPeerDealerPath As String, _
                                               ByVal sRootDataDirectory As String, _
                                               ByVal oMsgPeerSettingsStruct As MsgPeerSettingsStruct, _
                                               ByVal oMsgPeerSecureSettingsStruct As MsgPeerSecureSettingsStruct, _
                                               ByVal oProxy As WebProxy, _
                                               ByRef sErrors As String) As Boolean
        ' The peer dealer path replaces the callback directory, so every chunk's CBDir carries it;
        ' the message goes as text with no file name.
        oRequestStruct.CallbackDir = sPeerDealerPath
        Return PostNextOutboundChat(sText, String.Empty, oRequestStruct, sTxmnSuffix, sRootDataDirectory, _
                                    oMsgPeerSettingsStruct, oMsgPeerSecureSettingsStruct, oProxy, sErrors)
    End Function

    ''' <summary>
    ''' A session password and an AES key and IV for a new dealer request; the key and IV also
    ''' come back wrapped with the machine's RSA key, as RSADecryptStrToBytes reads them.
    ''' </summary>
    Friend Shared Function GenerateSessionPassword(ByRef sSessionPassword As String, ByRef oAESKey As Byte(), ByRef oAESIV As Byte(), _
                                                   ByRef sEncryptedAESKey As String, ByRef sEncryptedAESIV As String, ByRef sErrors As String) As Boolean
        ' Each value is 32 characters from a 62-character ASCII alphabet, so UTF-8 turns the key
        ' and IV into 32-byte arrays.
        Dim sKey As String = RandomChars(32)
        Dim sIV As String = RandomChars(32)
        sSessionPassword = RandomChars(32)
        oAESKey = Encoding.UTF8.GetBytes(sKey)
        oAESIV = Encoding.UTF8.GetBytes(sIV)
        ' AndAlso wraps the IV only if wrapping the key succeeded, and sErrors holds the failing
        ' call's reason; the plain arrays and password are set in either case.
        Return FileCryptUtil.RSAEncryptString(sKey, sEncryptedAESKey, sErrors) AndAlso FileCryptUtil.RSAEncryptString(sIV, sEncryptedAESIV, sErrors)
    End Function

    ''' <summary>
    ''' Each random byte picks a character by its value mod 62, e.g. byte 65 gives index 3, the
    ''' letter D. An iLength of 0 allocates an empty array and returns an empty string.
    ''' </summary>
    Private Shared Function RandomChars(ByVal iLength As Integer) As String
        Const CHARS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim oBytes(iLength - 1) As Byte
        Dim sbReturn As New StringBuilder
        Using oRandom As New System.Security.Cryptography.RNGCryptoServiceProvider
            oRandom.GetBytes(oBytes)
        End Using
        For Each bValue As Byte In oBytes
            sbReturn.Append(CHARS(bValue Mod CHARS.Length))
        Next
        Return sbReturn.ToString
    End Function

    ''' <summary>
    ''' Milliseconds since 1970 (UTC).
    ''' </summary>
    Friend Shared Function GetMillsStr() As String
        ' ToUniversalTime makes the count independent of the local time zone, and CLng rounds the
        ' fractional milliseconds to a whole number.
        Return Convert.ToString(CLng((Now.ToUniversalTime - New DateTime(1970, 1, 1)).TotalMilliseconds))
    End Function

    ''' <summary>
    ''' The peer names a request &lt;epoch&gt;_&lt;priority&gt;_&lt;seconds to answer&gt;; the middle
    ''' field, which CTMsgWorker does not read, is the priority (1 high to 3 low). 0 when absent.
    ''' </summary>
    Friend Shared Function GetRequestPriority(ByVal sReqID As String, ByVal sRootDataDirectory As String) As Integer
        ' Needs exactly three underscore-separated parts with a numeric middle: 100_2_60 gives 2,
        ' while 100_x_60 or 100_2 gives 0.
        Dim sParts() As String = sReqID.Split("_"c)
        Dim iPriority As Integer
        If sParts.Length = 3 AndAlso Integer.TryParse(sParts(1), iPriority) Then
            Return iPriority
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Compares in lower case against dlrnet; Nothing counts as not a dealer.
    ''' </summary>
    Friend Shared Function RequestDestIsDealer(ByVal sDestination As String) As Boolean
        Return sDestination IsNot Nothing AndAlso sDestination.ToLower = "dlrnet"
    End Function

    ''' <summary>
    ''' Viewed markers: an empty file &lt;RD&gt;tickerviewed/&lt;kind&gt;_&lt;ID&gt; per request,
    ''' response to a user's request or chat transmission seen.
    ''' </summary>
    Private Shared Function ViewedMarker(ByVal sRootDataDirectory As String, ByVal sKind As String, ByVal sID As String) As String
        ' The kind prefix keeps the ID spaces apart, so a request and a transmission with the same
        ' ID get separate markers, req_42 and txmn_42.
        Return Path.Combine(sRootDataDirectory, "tickerviewed", sKind & "_" & sID)
    End Function

    ''' <summary>
    ''' Marking creates tickerviewed if needed and writes an empty file; unmarking deletes it, and
    ''' File.Delete does not fail when the file is already gone. Any I/O error is swallowed, so a
    ''' failed mark just leaves the item unviewed.
    ''' </summary>
    Private Shared Sub SetViewed(ByVal sRootDataDirectory As String, ByVal sKind As String, ByVal sID As String, ByVal bViewed As Boolean)
        Dim sMarker As String = ViewedMarker(sRootDataDirectory, sKind, sID)
        Try
            If bViewed Then
                Directory.CreateDirectory(Path.GetDirectoryName(sMarker))
                File.WriteAllText(sMarker, String.Empty)
            Else
                File.Delete(sMarker)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Viewed means only that the marker file exists; its content is never read.
    ''' </summary>
    Friend Shared Function ReqAlreadyViewed(ByVal sReqID As String, ByVal sRootDataDirectory As String) As Boolean
        Return File.Exists(ViewedMarker(sRootDataDirectory, "req", sReqID))
    End Function

    Friend Shared Sub SetReqViewed(ByVal sRootDataDirectory As String, ByVal sReqID As String)
        SetViewed(sRootDataDirectory, "req", sReqID, True)
    End Sub

    Friend Shared Function ManReqRespAlreadyViewed(ByVal sRespID As String, ByVal sRootDataDirectory As String) As Boolean
        Return File.Exists(ViewedMarker(sRootDataDirectory, "mrr", sRespID))
    End Function

    Friend Shared Sub SetManReqRespViewed(ByVal sRootDataDirectory As String, ByVal sRespID As String)
        SetViewed(sRootDataDirectory, "mrr", sRespID, True)
    End Sub

    Friend Shared Sub SetManReqRespNotViewed(ByVal sRootDataDirectory As String, ByVal sRespID As String)
        SetViewed(sRootDataDirectory, "mrr", sRespID, False)
    End Sub

    Friend Shared Function ChatTxmnAlreadyViewed(ByVal sTxmnID As String, ByVal sRootDataDirectory As String) As Boolean
        Return File.Exists(ViewedMarker(sRootDataDirectory, "txmn", sTxmnID))
    End Function

    ''' <summary>
    ''' Marks each ID in turn; a failure on one is swallowed inside SetViewed and does not stop the
    ''' rest.
    ''' </summary>
    Friend Shared Sub SetChatTxmnsViewed(ByVal sRootDataDirectory As String, ByVal oTxmnIDList As List(Of String))
        For Each sTxmnID As String In oTxmnIDList
            SetViewed(sRootDataDirectory, "txmn", sTxmnID, True)
        Next
    End Sub

    ''' <summary>
    ''' Surrounds the value with 0 to 9 spaces on each side, e.g. M1 may become three spaces, M1,
    ''' then one space, so identical input gives varying output. On any exception the unpadded value
    ''' is returned.
    ''' </summary>
    Friend Shared Function RandomPadString(ByVal sVal As String) As String
        Dim sReturn As String = sVal

        Try
            Dim iTemp As Integer
            Dim iNumSpaces As Integer
            Dim sbReturn As New StringBuilder
            Dim rRand As New Random

            iNumSpaces = rRand.Next(10)
            iTemp = 0
            While iTemp < iNumSpaces
                sbReturn.Append(" ")
                iTemp = iTemp + 1
            End While

            sbReturn.Append(sVal)

            iNumSpaces = rRand.Next(10)
            iTemp = 0
            While iTemp < iNumSpaces
                sbReturn.Append(" ")
                iTemp = iTemp + 1
            End While

            sReturn = sbReturn.ToString
        Catch ex As Exception

        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Epoch milliseconds cut or padded to exactly eight digits: 1234567890123 keeps its last
    ''' eight, 67890123, while a shorter value gets leading zeros, so 42 becomes 00000042.
    ''' </summary>
    Friend Shared Function MillDiffEightDigits() As String
        Dim sReturn As String = String.Empty

        Dim dteNow As Date = Now.ToUniversalTime
        Dim dteJan1st71 As New DateTime(1970, 1, 1, 0, 0, 0)
        Dim tspTemp As System.TimeSpan = dteNow - dteJan1st71
        Dim lngTemp As Long = CLng(tspTemp.TotalMilliseconds())

        sReturn = Convert.ToString(lngTemp)

        If sReturn.Length > 8 Then
            sReturn = sReturn.Substring(sReturn.Length - 8, 8)
        ElseIf sReturn.Length = 0 Then
            sReturn = "00000000"
        ElseIf sReturn.Length = 1 Then
            sReturn = "0000000" & sReturn
        ElseIf sReturn.Length = 2 Then
            sReturn = "000000" & sReturn
        ElseIf sReturn.Length = 3 Then
            sReturn = "00000" & sReturn
        ElseIf sReturn.Length = 4 Then
            sReturn = "0000" & sReturn
        ElseIf sReturn.Length = 5 Then
            sReturn = "000" & sReturn
        ElseIf sReturn.Length = 6 Then
            sReturn = "00" & sReturn
        ElseIf sReturn.Length = 7 Then
            sReturn = "0" & sReturn
        End If

        Return sReturn
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Runs on a thread-pool thread; exceptions from the cast or the script are swallowed here,
    ''' because an exception left unhandled on a pool thread ends the process.
    ''' </summary>
    Private Shared Sub OnNewReq(ByVal oNewReqScriptStructObj As Object)
        Dim oNewReqScriptStruct As NewReqScriptStruct
        Try
            oNewReqScriptStruct = CType(oNewReqScriptStructObj, NewReqScriptStruct)
            oNewReqScriptStruct.ScriptRunner.OnNewRequest(oNewReqScriptStruct.NewRequestStruct)
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
