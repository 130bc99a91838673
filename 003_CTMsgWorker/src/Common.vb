' Shared helpers for a worker that trades request and response files with a peer through inq and
' outq folder trees under a root data directory. Request records from a peer XML document are
' written into inq subfolders, and each one written gets an empty marker in outq\reqack; files
' named in an AckAcks list are later deleted. A request file is then loaded and decrypted into a
' RequestRoutine, checked against the routine's configured privacy level and PIN, and answered by
' WriteRoutineRespFile. That method encrypts the reply with the same AES key and IV and splits it
' into chunk files when it exceeds the upload chunk size. Other helpers reach the host named
' inside a plus-separated session ID over IPC remoting, check Windows group membership, and clean
' up chunk, response and error files, mostly catching their own exceptions and reporting through a
' ByRef error string.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Friend Class Common

#Region "Public Structures"
    ''' <summary>
    ''' Carries one decoded request through its lifecycle: LoadRequestRoutineStructFromFile fills
    ''' the routing fields, arguments and key material, ValidateRequestPrivacySettings adds
    ''' RendersFile and EmailsFile, and WriteRoutineRespFile reads SessionID, PrivacyLevel,
    ''' CallbackDirectory and the key fields to build the reply. As a structure it is copied on
    ''' assignment, so the validator takes it ByRef to make its two flag writes reach the caller.
    ''' </summary>
    Friend Structure RequestRoutine
        ''' <summary>
        ''' True unless the decrypted request's Stateless element reads false in any letter case.
        ''' </summary>
        Dim Stateless As Boolean
        Dim SessionID As String
        Dim Inst As String
        Dim App As String
        Dim Routine As String
        Dim InputArgs As ArrayList
        ''' <summary>
        ''' One of pub, shared or priv, taken from the PLvl element of the outer message envelope; a
        ''' value matching none of these ranks as pub during validation.
        ''' </summary>
        Dim PrivacyLevel As String
        Dim ConversationID As String
        Dim PIN As String
        Dim CallbackDirectory As String
        Dim Source As String
        Dim Destination As String
        Dim RendersFile As Boolean
        Dim EmailsFile As Boolean
        ''' <summary>
        ''' Raw AES key and IV produced while decrypting the request; WriteRoutineRespFile reuses
        ''' this same pair to encrypt both the response body and the padded machine code.
        ''' </summary>
        Dim oAESKeyBytes() As Byte
        Dim oAESIVBytes() As Byte
        ''' <summary>
        ''' Encrypted key and IV strings exactly as read from the request envelope; they are copied
        ''' unchanged into every response chunk's KeyStr and IVStr elements.
        ''' </summary>
        Dim sAESKeyRSAStr As String
        Dim sAESIVRSAStr As String
        Dim RUser As String
    End Structure

    Friend Structure InProgRequestStruct
        Dim RequestID As String
        Dim Expiration As DateTime
        Dim SessionID As String
    End Structure
#End Region

#Region "Friend Shared Methods"
    ''' <summary>
    ''' Returns the names of the files directly inside sDir, each passed through the shared
    ''' file-name parser, in the order Directory.GetFiles yields them. A missing directory gives an
    ''' empty list and no error; an exception stops the loop, stores its message in sErrors and
    ''' still returns the names gathered so far. sErrors is not touched on success, so callers
    ''' should clear it first.
    ''' </summary>
    Friend Shared Function CollectFileNames(ByVal sDir As String, _
        ByRef sErrors As String) As ArrayList

        Dim oFileNames As New ArrayList
        Dim sFilePaths() As String
        Dim sFilePath As String

        Try
            If Directory.Exists(sDir) Then
                sFilePaths = Directory.GetFiles(sDir)
                For Each sFilePath In sFilePaths
                    oFileNames.Add(LanviTra.Common.ParseFileNameFromPath(sFilePath))
                Next 'file path
            End If 'dir exists
        Catch ex As Exception
            sErrors = ex.Message
        End Try

        Return oFileNames
    End Function

    ''' <summary>
    ''' Same walk as CollectFileNames, but each path goes through the token-name parser and is
    ''' upper-cased, so anything compared against these names must be upper case too.
    ''' </summary>
    Friend Shared Function CollectFileNamesNoExt(ByVal sDir As String, _
        ByRef sErrors As String) As ArrayList
        'If the files pulled have file extensions, this ext is trimed off

        Dim oFileNames As New ArrayList
        Dim sFilePaths() As String
        Dim sFilePath As String

        Try
            If Directory.Exists(sDir) Then
                sFilePaths = Directory.GetFiles(sDir)
                For Each sFilePath In sFilePaths
                    oFileNames.Add(LanviTra.Common.ParseTokenFileName(sFilePath).ToUpper())
                Next 'file path
            End If 'dir exists
        Catch ex As Exception
            sErrors = ex.Message
        End Try

        Return oFileNames
    End Function

    ''' <summary>
    ''' Joins the list items with sDelim between them, mapping Nothing items to empty text; for
    ''' example a, Nothing, c with a pipe gives a||c. A Nothing list, a Nothing delimiter or an
    ''' empty list returns an empty string, and a failure inside the loop, such as an item CStr
    ''' cannot convert, also returns an empty string rather than a partial join.
    ''' </summary>
    Friend Shared Function GetDelimitedStringFromAL(ByVal oAL As ArrayList, _
        ByVal sDelim As String) As String

        Dim sResult As String = String.Empty
        Dim i As Integer

        ' And and AndAlso share precedence and group left to right, so Count is only read after
        ' both Nothing checks have passed.
        If Not oAL Is Nothing And Not sDelim Is Nothing AndAlso oAL.Count > 0 Then
            Try
                Dim oSB As New StringBuilder
                Dim sItem As String = String.Empty
                Do While i < oAL.Count
                    If oAL(i) Is Nothing Then
                        sItem = String.Empty
                    Else
                        sItem = CStr(oAL(i))
                    End If
                    ' The delimiter goes before every item except the first, so the result never
                    ' ends with a delimiter.
                    If i > 0 Then
                        oSB.Append(sDelim)
                    End If
                    oSB.Append(sItem)
                    i = i + 1
                Loop
                sResult = oSB.ToString
            Catch ex As Exception
            End Try
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Deletes from sDir every file named in the pipe-separated text of the ReqRet/AckAcks element.
    ''' sDir is joined to each name by plain concatenation, so it must already end with a directory
    ''' separator. Returns True whenever the directory exists and the element was read, even if some
    ''' deletes failed; those show only in sErrors. A missing AckAcks element throws inside the
    ''' outer Try and gives False with the exception text.
    ''' </summary>
    Friend Shared Function ProcessReqAckAcks(ByRef oXMLDoc As XmlDocument, _
        ByVal sDir As String, _
        ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sAcks As String
        Dim sAck As String
        Dim sItems() As String

        ' Cleared here because later steps only write it when it is still empty or on an outer
        ' failure.
        sErrors = String.Empty

        Try
            If Directory.Exists(sDir) Then
                sAcks = oXMLDoc.SelectSingleNode("//ReqRet/AckAcks").InnerText
                If sAcks IsNot Nothing Then
                    ' Split keeps empty entries, so a||b yields three items; the length test below
                    ' skips the empty one.
                    sItems = sAcks.Split(CChar("|"))
                    sAck = String.Empty
                    For Each sAck In sItems
                        ' Names that are not one plain file name, such as . or .. or any name
                        ' holding a separator, are skipped without a message so each delete stays
                        ' inside sDir.
                        If sAck.Length > 0 AndAlso IsPlainFileName(sAck) Then
                            Try
                                If File.Exists(sDir & sAck) Then
                                    File.Delete(sDir & sAck)
                                End If
                            Catch ex0 As Exception
                                ' Only the first per-file failure is kept; later ones are dropped
                                ' so the message names a single file.
                                If sErrors.Length = 0 Then
                                    sErrors = "Problem processing " & sAck & "; " & ex0.Message
                                End If
                            End Try
                        End If
                    Next 'ack
                End If 'sAcks is not nothing

                ' Set after the loop regardless of per-file failures, so callers must also inspect
                ' sErrors.
                bSuccess = True
            End If 'dir exists
        Catch ex1 As Exception
            sErrors = ex1.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes each NewReq record under ReqRet/NewRequests into the matching inq subfolder and drops
    ''' an empty marker file of the same name into outq\reqack for every record written, sent to
    ''' reqdup or already present. Each record runs in its own Try, so a bad record appends a
    ''' message to sErrors and the loop moves on. sErrors is appended to, not cleared, so text the
    ''' caller passed in stays at the front. Returns True once outq\reqack exists, whatever happened
    ''' to single records; an exception outside the loop replaces sErrors with its message.
    ''' </summary>
    Friend Shared Function WriteNewRequests(ByRef oXMLDoc As XmlDocument, _
        ByVal sRootDataDir As String, _
        ByVal iPeerClockDiffAllowSecs As Integer, _
        ByRef sErrors As String) As Boolean

        'Iterates through Request/NewRequests node on the incoming document
        'and writes any request files to the needed directories.

        '10/3/11 Deprecated

        Dim bSuccess As Boolean
        Dim sRootInQDir As String = String.Empty
        Dim sReqChatDir As String
        Dim sReqChatChunksDir As String
        Dim sOutQReqAckDir As String
        Dim sReqReqDir As String
        Dim sReqReqChunksDir As String
        Dim sReqDupDir As String
        Dim sReqTimeoutDir As String
        Dim oNewReqsNode As XmlNode
        Dim bReqIsValid As Boolean
        Dim bWritingSuccess As Boolean
        Dim bIsChunkedReq As Boolean
        Dim bIsChatReq As Boolean
        Dim i As Integer
        Dim iInd As Integer
        Dim oNode As XmlNode
        Dim oReqNode As XmlNode
        Dim oReqInfoNodes As XmlNodeList
        Dim iLen As Integer
        Dim oXMLDoc2 As XmlDocument
        Dim sAckPath As String
        Dim sReqParts() As String
        Dim sWriteErrors As String
        Dim sReqDupPath As String
        Dim sReqShort As String
        Dim sDName As String
        Dim sFName As String
        Dim sReqContent As String
        Dim sBeginMsgTag As String
        Dim iIndBegin As Integer
        Dim sPrivacyLevel As String
        Dim sRequestWriteDir As String

        Try
            ' The trailing separator lets every folder path below be built by plain concatenation.
            If Not sRootDataDir.EndsWith(CStr(Path.DirectorySeparatorChar)) Then
                sRootDataDir = sRootDataDir & Path.DirectorySeparatorChar
            End If

            sRootInQDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar
            sOutQReqAckDir = sRootDataDir & "outq" & Path.DirectorySeparatorChar & "reqack" & Path.DirectorySeparatorChar
            sReqTimeoutDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "reqtimeout" & Path.DirectorySeparatorChar
            sReqDupDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "reqdup" & Path.DirectorySeparatorChar
            ' The req, req_chunk, chat and chat_chunk paths carry no trailing separator; a
            ' separator is added each time a file name is joined to them.
            sReqReqDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "req"
            sReqReqChunksDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "req_chunk"
            sReqChatDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "chat"
            sReqChatChunksDir = sRootDataDir & "inq" & Path.DirectorySeparatorChar & "chat_chunk"

            'Can only do the following if this directory exists
            If Directory.Exists(sOutQReqAckDir) Then
                ' A missing NewRequests element, or one with no children, is not an error and
                ' still returns True.
                oNewReqsNode = oXMLDoc.SelectSingleNode("//ReqRet/NewRequests")
                If oNewReqsNode IsNot Nothing Then
                    If oNewReqsNode.HasChildNodes Then
                        sWriteErrors = String.Empty
                        oXMLDoc2 = New XmlDocument
                        iLen = oNewReqsNode.ChildNodes.Count
                        sReqShort = String.Empty
                        sAckPath = String.Empty
                        sReqDupPath = String.Empty
                        sDName = String.Empty
                        sFName = String.Empty
                        sReqContent = String.Empty
                        sBeginMsgTag = "<msg>"
                        sPrivacyLevel = String.Empty
                        sRequestWriteDir = String.Empty
                        For i = 0 To iLen - 1
                            Try
                                bIsChunkedReq = False
                                oReqNode = oNewReqsNode.ChildNodes(i)
                                ' Text, whitespace and comment children are skipped; only elements
                                ' named NewReq, compared case-insensitively, are treated as
                                ' request records.
                                If oReqNode.NodeType = XmlNodeType.Element Then
                                    If oReqNode.Name.ToUpper = "NewReq".ToUpper Then
                                        'This looks like a message (meaning a record for a new request).  
                                        ' However, need to check the elements within to determine 
                                        ' if this message really contains info about a request.
                                        oReqInfoNodes = oReqNode.ChildNodes
                                        iInd = 0
                                        iIndBegin = oReqInfoNodes.Count
                                        sDName = String.Empty
                                        sFName = String.Empty
                                        sReqContent = String.Empty
                                        bReqIsValid = False
                                        bIsChatReq = False
                                        sRequestWriteDir = String.Empty
                                        sPrivacyLevel = "pub"
                                        ' FName, DName and Content are matched case-insensitively
                                        ' in any order; if one appears twice the last occurrence
                                        ' wins, and other children are ignored.
                                        For iInd = 0 To iIndBegin - 1
                                            oNode = oReqInfoNodes(iInd)
                                            If oNode.NodeType = XmlNodeType.Element Then
                                                If oNode.Name.ToUpper = "FName".ToUpper Then
                                                    sFName = oNode.InnerText
                                                ElseIf oNode.Name.ToUpper = "DName".ToUpper Then
                                                    sDName = oNode.InnerText
                                                ElseIf oNode.Name.ToUpper = "Content".ToUpper Then
                                                    sReqContent = oNode.InnerText
                                                End If
                                            End If
                                        Next 'node

                                        '-------- CHECK TO SEE IF MESSAGE IS CONTAINS COMPLETE REQUEST --------

                                        If sFName.Length > 0 AndAlso IsPlainFileName(sFName) Then
                                            ' From here on a record needs a plain file name; a
                                            ' record without a usable FName is dropped with no
                                            ' message at all.
                                            bWritingSuccess = False
                                            ' Both DName and Content must be non-empty; otherwise
                                            ' the record is reported as incomplete and nothing is
                                            ' written or acknowledged.
                                            If sDName.Length > 0 And sReqContent.Length > 0 Then
                                                Try
                                                    ' A letter C anywhere in the file name, in either
                                                    ' case, marks a chat request; this is a substring
                                                    ' test over the whole name, not a check of one
                                                    ' field.
                                                    If sFName.ToUpper().IndexOf("C") > -1 Then
                                                        bIsChatReq = True
                                                    End If
                                                    '--- check if it is chunked req
                                                    sReqParts = sFName.Split(CChar("_"))
                                                    ' Three underscore fields mark a whole request and
                                                    ' five mark one chunk; any other count leaves
                                                    ' sRequestWriteDir empty and the throw below rejects
                                                    ' the record.
                                                    If sReqParts.Length = 3 Then
                                                        'This is a regular (not callback) request
                                                        If bIsChatReq Then
                                                            sRequestWriteDir = sReqChatDir
                                                        Else
                                                            sRequestWriteDir = sReqReqDir
                                                        End If
                                                        bReqIsValid = True
                                                    ElseIf sReqParts.Length = 5 Then
                                                        If bIsChatReq Then
                                                            sRequestWriteDir = sReqChatChunksDir
                                                        Else
                                                            sRequestWriteDir = sReqReqChunksDir
                                                        End If
                                                        ' Only a chunk whose fourth field is exactly 1
                                                        ' counts as valid, so other chunks are written
                                                        ' without the privacy tag.
                                                        If sReqParts(3) = "1" Then
                                                            bReqIsValid = True
                                                        End If
                                                    End If
                                                    ' An empty write directory can only come from an
                                                    ' unexpected field count, since the three- and
                                                    ' five-field branches always set it.
                                                    If sRequestWriteDir.Length = 0 Then
                                                        Throw New Exception("Request file name has an unexpected number of fields")
                                                    End If

                                                    If bReqIsValid Then
                                                        'Possibly insert PLvl node
                                                        iInd = sReqContent.IndexOf(sBeginMsgTag)
                                                        ' The tag goes right after the first <msg> in the
                                                        ' content; content without <msg> is written
                                                        ' unchanged. DName new_priv or new_priv_chunk gives
                                                        ' priv, new_shared or new_shared_chunk gives shared,
                                                        ' anything else keeps pub. Example: DName new_shared
                                                        ' with content <msg><a/></msg> becomes
                                                        ' <msg><PLvl>shared</PLvl><a/></msg>, which is the
                                                        ' msg/PLvl element LoadRequestRoutineStructFromFile
                                                        ' later reads.
                                                        If iInd >= 0 Then
                                                            iInd = iInd + sBeginMsgTag.Length
                                                            If sDName.ToUpper = "new_priv".ToUpper Or sDName.ToUpper = "new_priv_chunk".ToUpper Then
                                                                sPrivacyLevel = "priv"
                                                            ElseIf sDName.ToUpper = "new_shared".ToUpper Or sDName.ToUpper = "new_shared_chunk".ToUpper Then
                                                                sPrivacyLevel = "shared"
                                                            End If
                                                            sReqContent = sReqContent.Substring(0, iInd) & "<PLvl>" & sPrivacyLevel & "</PLvl>" & _
                                                                                           sReqContent.Substring(iInd, sReqContent.Length - iInd)
                                                        End If
                                                    End If

                                                    '--- write the request file
                                                    sReqParts = sFName.Split(CChar("."))
                                                    If bIsChatReq Then
                                                        'write to inq/chat or inq/chat_chunk
                                                        If File.Exists(sRequestWriteDir & Path.DirectorySeparatorChar & sFName) Then
                                                            ' An existing chat file is left as it is but still
                                                            ' counts as written, so an ack marker is created for
                                                            ' the resent record.
                                                            bWritingSuccess = True
                                                        Else
                                                            bWritingSuccess = WriteTextFile1(sRequestWriteDir, sFName, sReqContent, sWriteErrors)
                                                        End If
                                                    Else
                                                        'write to inq/req
                                                        If File.Exists(sRequestWriteDir & Path.DirectorySeparatorChar & sFName) Then
                                                            ' An existing request file is never overwritten; the
                                                            ' new copy goes to inq\reqdup under the text before
                                                            ' the first dot plus .txt, so 5000_x_60.xml is saved
                                                            ' as 5000_x_60.txt.
                                                            bWritingSuccess = WriteTextFile1(sReqDupDir, sReqParts(0) & ".txt", sReqContent, sWriteErrors)
                                                        Else
                                                            ' AssumedReqProcessFailureTime reads the epoch and
                                                            ' estimated seconds from the name; if that moment
                                                            ' plus the allowed peer clock difference is already
                                                            ' past in UTC, the request goes to inq\reqtimeout
                                                            ' instead of inq\req. A name whose epoch field will
                                                            ' not convert yields a time one second ago, so it
                                                            ' also lands in reqtimeout.
                                                            If AssumedReqProcessFailureTime(sFName, iPeerClockDiffAllowSecs) < Now.ToUniversalTime() Then
                                                                'This means that the allowed time to complete the
                                                                ' request has been exceeded, and the maint thread
                                                                ' has voided it.
                                                                bWritingSuccess = WriteTextFile1(sReqTimeoutDir, sFName, sReqContent, sWriteErrors)
                                                            Else
                                                                'write out as usual
                                                                bWritingSuccess = WriteTextFile1(sRequestWriteDir, sFName, sReqContent, sWriteErrors)
                                                            End If
                                                        End If
                                                    End If

                                                    ' The ack marker takes the request's file name and
                                                    ' is created empty only when missing; a failed write
                                                    ' creates no marker, and the writer's message stays
                                                    ' in sWriteErrors rather than sErrors.
                                                    If bWritingSuccess Then
                                                        sAckPath = sOutQReqAckDir & sFName
                                                        If Not File.Exists(sAckPath) Then
                                                            File.Create(sAckPath).Close()
                                                        End If
                                                    End If

                                                Catch ex0 As Exception
                                                    ' Every per-record message begins with a semicolon,
                                                    ' so sErrors builds up as a running list across
                                                    ' records.
                                                    sErrors = sErrors & "; Error writing request file for  " & sFName & "; " & ex0.Message
                                                End Try
                                            Else
                                                sErrors = sErrors & "; Request file  " & sFName & " appears to be incomplete"
                                            End If
                                        End If 'FName found
                                    End If 'oReqNode.Name = "NewReq"
                                End If 'Element node
                            Catch ex0 As Exception
                                sErrors = sErrors & "; Error writing request file for message  " & i & " within new Requests document; " & ex0.Message
                            End Try
                        Next 'node counter

                    End If 'NewRequests has child nodes
                End If 'NewRequests is not nothing

                ' Reaching this line only needs the reqack folder to exist; per-record failures do
                ' not change the result.
                bSuccess = True
            End If 'outq\reqack directory exists
        Catch ex1 As Exception
            sErrors = ex1.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' True only for a non-empty name that is not . or .. and holds none of the platform's invalid
    ''' file-name characters, which include the directory separator, so the name stays a single
    ''' component inside its target folder.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return False
        If sName = "." Or sName = ".." Then Return False
        Return sName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

    ''' <summary>
    ''' Writes sContents to sPath joined with sFileName, replacing any existing file, using
    ''' StreamWriter's default UTF-8 encoding. Nothing arguments become empty strings; an empty file
    ''' name fails with a message, while an empty path leaves the name relative to the process's
    ''' current directory. sErrors is cleared on entry, so it is empty after a True result.
    ''' </summary>
    Friend Shared Function WriteTextFile1(ByVal sPath As String, _
        ByVal sFileName As String, _
        ByVal sContents As String, _
        ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sWriter As StreamWriter = Nothing

        Try
            Dim sFilePath As String = String.Empty
            sErrors = String.Empty
            If sPath Is Nothing Then
                sPath = String.Empty
            End If
            If sFileName Is Nothing Then
                sFileName = String.Empty
            End If
            If sContents Is Nothing Then
                sContents = String.Empty
            End If
            If sFileName.Length = 0 Then
                Throw New Exception("No file name specified")
            End If
            ' A separator is added only when missing, so dir and dir\ produce the same full path.
            If sPath.Length > 0 Then
                If Not sPath.EndsWith(CStr(Path.DirectorySeparatorChar)) Then
                    sPath = sPath & Path.DirectorySeparatorChar
                End If
                sFilePath = sPath
            End If
            sFilePath = sFilePath & sFileName
            sWriter = New StreamWriter(sFilePath)
            sWriter.Write(sContents)
            sWriter.Close()
            sWriter.Dispose()
            bSuccess = True
        Catch ex As Exception
            sErrors = ex.Message
            ' On failure an opened writer is still closed so the file handle is released; an error
            ' while closing is ignored.
            If sWriter IsNot Nothing Then
                Try
                    sWriter.Close()
                    sWriter.Dispose()
                Catch ex0 As Exception
                End Try
            End If
        End Try

        Return bSuccess
    End Function

    Friend Shared Function HandleMalformedRequest(ByVal sReqID As String, _
        ByVal sErrMsg As String, _
        ByVal sReqAckDir As String, _
        ByVal sRespDir As String, _
        ByRef sErrors As String) As Boolean

    End Function

    Friend Shared Function GetServerStatsFromSessionID(ByVal sSessionID As String, _
        ByVal oHostWorkerType As Type, _
        ByRef oServerStatStruct As LanviTra.Common.ServerStatStruct, _
        ByRef sErrors As String) As Boolean
        'Derives the SIPC uri of a CTS for which the SessionID originates
        ' from, then contacts that CTS process and requests the numWorkThreadsWaiting
        ' property from the instantiated ServerWorker object.  
        'Purpose of this method is prior to routing a request, to determine which 
        ' CTS would be the most available to handle that request.
        'We want to route to CTSes with the highest # of WorkerThreadsWaiting
        Dim bSuccess As Boolean
        Dim sServerStatsStr As String = String.Empty
        Dim sDelimStr() As String
        Dim sUri As String
        Dim oHostWorker As CTSHost.HostWorker

        Try
            oServerStatStruct = Nothing
            sErrors = String.Empty

            If sSessionID Is Nothing Then sSessionID = String.Empty

            If sSessionID.Length > 0 Then
                sUri = String.Empty
                sDelimStr = sSessionID.Split(CChar("+"))
                If sDelimStr.Length = 5 Then
                    'New way to remote to host.  Only case that will work
                    ' with IPC
                    sUri = sDelimStr(1) & "+" & sDelimStr(2) & "+" & sDelimStr(3)

                    'Get a reference to the remote object
                    oHostWorker = CType(Activator.GetObject(oHostWorkerType, "ipc://" & sUri & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)
                    If oHostWorker IsNot Nothing Then
                        oServerStatStruct = oHostWorker.GetServerStats()
                        bSuccess = True
                    End If
                End If 'sDelimStr is correct length
            End If 'sSessionID length is > 0
        Catch ex0 As Exception
            sErrors = ex0.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns field 1 of a five-field plus-separated session ID as an integer, so x+1234+y+z+w
    ''' gives 1234; this is the same field that opens the IPC address built by the remoting helpers.
    ''' Any other shape, a Nothing ID or a non-numeric field returns 0.
    ''' </summary>
    Friend Shared Function GetProcessIDFromSessionID(ByVal sSessionID As String) As Integer
        Dim i As Integer
        Dim sDelimStr() As String

        Try
            If sSessionID Is Nothing Then sSessionID = String.Empty

            If sSessionID.Length > 0 Then
                sDelimStr = sSessionID.Split(CChar("+"))
                If sDelimStr.Length = 5 Then
                    'This is from a new sessionID (not tied to tcp)
                    i = Convert.ToInt32(sDelimStr(1))
                End If 'sDelimStr is correct length
            End If 'sSessionID length is > 0
        Catch ex0 As Exception
        End Try

        Return i
    End Function

    ''' <summary>
    ''' Builds the same IPC address as GetServerStatsFromSessionID and asks that host to release the
    ''' whole session ID. All errors, an unreachable host included, are swallowed, so callers get no
    ''' sign that the release failed.
    ''' </summary>
    Friend Shared Sub LogOffWorkerSession(ByVal sSessionID As String, _
        ByVal oHostWorkerType As Type)
        'Deallocates the workerProcess object
        Dim oHostWorker As CTSHost.HostWorker
        Dim sDelimStr() As String
        Dim sUri As String

        Try
            If sSessionID Is Nothing Then sSessionID = String.Empty

            If sSessionID.Length > 0 Then
                sUri = String.Empty
                sDelimStr = sSessionID.Split(CChar("+"))
                If sDelimStr.Length = 5 Then
                    'New way to remote to host.  Only case that will work
                    ' with IPC
                    sUri = sDelimStr(1) & "+" & sDelimStr(2) & "+" & sDelimStr(3)

                    'Get a reference to the remote object
                    oHostWorker = CType(Activator.GetObject(oHostWorkerType, "ipc://" & sUri & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)
                    If oHostWorker IsNot Nothing Then
                        oHostWorker.ReleaseSession(sSessionID)
                    End If
                End If 'sDelimStr is correct length
            End If 'sSessionID length is > 0
        Catch ex0 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Parses a name of the form epoch_field_seconds with an optional extension and returns, in
    ''' UTC, the epoch plus the estimated seconds plus iPeerClockDiffAllowSecs. Example:
    ''' 5000123_x_60.xml trims the epoch to 5000, reads 60, and with 30 allowed seconds returns 5090
    ''' seconds after the Unix epoch. An estimate of 0 means one day. A Nothing, empty or short
    ''' name, or an epoch CDbl cannot read, returns one second before now, so callers comparing with
    ''' the current time treat it as expired.
    ''' </summary>
    Friend Shared Function AssumedReqProcessFailureTime(ByVal sDelimString As String, _
        ByVal iPeerClockDiffAllowSecs As Integer) As DateTime
        'This is typically called from the Maint package when a new
        ' document file for a request is found in the inq\reqing dir.
        'This method looks at the file name of the new request file
        ' and determines the timeout based on the epoch # on the file,
        ' as well as the adjusted estimated time to process.
        'The point at which this estimated time of failure expires,
        ' CTS will void the request, by placing the file in inq\reqvoid dir
        ' and dropping a response file into outq\resp indicating voidance
        Dim dtUpd As DateTime = DateAdd(DateInterval.Second, -1, Now).ToUniversalTime()  'If no delimeters found, just back a way.
        Dim sDelimStr() As String
        Dim dt1970 As DateTime
        Dim dEpochTimeout As Double
        Dim dEstimProcSecs As Double
        Dim arDelimStr2() As String
        Dim sEpochTimeout As String
        Dim sEstProcSecs As String

        Try
            If sDelimString IsNot Nothing AndAlso sDelimString.Length > 0 Then
                sDelimStr = sDelimString.Split(CChar("_"))
                If sDelimStr.Length >= 3 Then
                    sEpochTimeout = sDelimStr(0)
                    ' Only fields 0 and 2 are read, so a five-field chunk name is parsed the same
                    ' way as a three-field one.
                    sEstProcSecs = sDelimStr(2)
                    ' Anything after the first dot in the third field, such as a file extension,
                    ' is discarded before conversion.
                    arDelimStr2 = sEstProcSecs.Split(CChar("."))
                    sEstProcSecs = arDelimStr2(0)
                    dt1970 = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                    dt1970 = dt1970.ToUniversalTime()
                    ' A value above 3 loses its last three digits, so 5000123 becomes 5000.
                    If CDbl(sEpochTimeout) > 3 Then
                        sEpochTimeout = sEpochTimeout.Substring(0, sEpochTimeout.Length - 3)
                    End If
                    Try
                        ' These inner Try blocks leave a value at 0 when its text will not
                        ' convert, so a bad estimate adds nothing instead of failing the whole
                        ' call.
                        dEpochTimeout = Convert.ToDouble(sEpochTimeout)
                    Catch ex0 As Exception
                    End Try
                    If sEstProcSecs = "0" Then
                        dEstimProcSecs = 86400  'default to 1 day
                    Else
                        Try
                            dEstimProcSecs = Convert.ToDouble(sEstProcSecs)
                        Catch ex1 As Exception
                        End Try
                    End If
                    ' DateAdd counts the combined seconds forward from the UTC Unix epoch set
                    ' above.
                    dtUpd = DateAdd(DateInterval.Second, dEpochTimeout + dEstimProcSecs + iPeerClockDiffAllowSecs, dt1970)
                End If 'delim str is ge 3
            End If 'delimstring is > 0
        Catch ex4 As Exception
        End Try

        Return dtUpd
    End Function

    ''' <summary>
    ''' Builds the plain Resp document for a finished routine, encrypts it with the request's AES
    ''' key and IV, and writes it to outq as one file or as numbered chunks. One piece goes to
    ''' outq\resp\&lt;ReqID&gt;.xml; a longer ciphertext is first saved whole to
    ''' outq\resparch\&lt;ReqID&gt;.tmp, then split into
    ''' outq\resp_chunk\&lt;ReqID&gt;_&lt;n&gt;_&lt;total&gt;.xml plus a &lt;ReqID&gt;.txt count
    ''' file in outq\resp, which MoveReqFilesOnRespPostErr reads back. The request must already hold
    ''' its key bytes and file flags. sStartMsg names the failing step in sErrors.
    ''' </summary>
    Friend Shared Function WriteRoutineRespFile(ByVal sRootDataDirectory As String, _
        ByVal sReqID As String, _
        ByVal oMsgPeerSecureSettingsStruct As LanviTra.Common.MsgPeerSecureSettingsStruct, _
        ByVal iUploadChunkSize As Integer, _
        ByVal oRequestRoutine As RequestRoutine, _
        ByVal bReturn As Boolean, _
        ByVal oOutArgs As ArrayList, _
        ByVal oErrors As ArrayList, _
        ByVal oWarnings As ArrayList, _
        ByRef sErrors As String) As Boolean
        'Called from RoutineWorkerThread, gen. writes a routine response file.
        '---------------------------------------------------------------------------------------------------------
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim iOutputCounter As Integer
        Dim i As Integer
        Dim iMod As Integer
        Dim iOutRemainder As Integer
        Dim iNumChunks As Integer
        Dim oChunkDoc As XmlDocument
        Dim oNode0 As XmlNode
        Dim oSB As StringBuilder
        Dim oSBDoc As XmlDocument
        Dim sEFile As String
        Dim sAESCB As String
        Dim sAESRespEncryptStr As String
        Dim sErrMsg As String
        Dim sOutQRespArchDir As String
        Dim sOutQRespChunkDir As String
        Dim sOutQRespDir As String
        Dim oSBEntries As XmlNodeList
        Dim oErrsNodes As XmlNodeList
        Dim oWarnNodes As XmlNodeList
        Dim sWriter As StreamWriter = Nothing

        Try
            sErrMsg = String.Empty
            oSB = New StringBuilder
            oSBDoc = New XmlDocument
            oChunkDoc = New XmlDocument

            sAESRespEncryptStr = String.Empty
            sAESCB = String.Empty

            ' The root gets a trailing separator so the outq paths can be concatenated; the three
            ' resp folder paths themselves end without one.
            If Not sRootDataDirectory.EndsWith(CStr(Path.DirectorySeparatorChar)) Then
                sRootDataDirectory = sRootDataDirectory & Path.DirectorySeparatorChar
            End If

            sOutQRespDir = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "resp"
            sOutQRespChunkDir = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "resp_chunk"
            sOutQRespArchDir = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "resparch"

            ' EFile starts at 0 and is the value written both inside the encrypted body and in
            ' every outer chunk envelope.
            sEFile = "0"

            sStartMsg = "Encrypting directory information"
            ' The machine code is padded with random spaces and encrypted with the same key and
            ' IV; the resulting ciphertext is stored in every envelope's CBContents element.
            If Not FileCryptUtil.AESEncryptString(RandomPadString(oMsgPeerSecureSettingsStruct.MachineCode), oRequestRoutine.oAESKeyBytes, _
                oRequestRoutine.oAESIVBytes, sAESCB, sErrMsg) Then
                Throw New Exception(sErrMsg)
            End If

            '------------------------------------------------------------------------------------
            ' Need to write out the value of the <OutputArgs> element.  This is going to contain
            ' a dyn # of entries depending on the return values from the current routine, so
            ' a simple template cannot be used as the <Resp> element.
            '------------------------------------------------------------------------------------

            sStartMsg = "Building skeleton XML doc for inner envelope"
            ' The skeleton gets one empty placeholder per output argument, error and warning, so
            ' the values can then be set through InnerText, which has the XML library escape
            ' markup characters in them. The placeholder counts must equal the list counts,
            ' because the fill loops below address the placeholders by index.
            oSB.Append("<Resp><ReqID /><SessionID /><Ret /><Responder /><BFile /><EFile />")
            oSB.Append("<OutputArgs>")
            If oOutArgs IsNot Nothing AndAlso oOutArgs.Count > 0 Then
                i = 0
                Do While i < oOutArgs.Count
                    oSB.Append("<OutArg />")
                    i = i + 1
                Loop
            End If
            oSB.Append("</OutputArgs>")
            oSB.Append("<Errs>")
            If oErrors IsNot Nothing AndAlso oErrors.Count > 0 Then
                i = 0
                Do While i < oErrors.Count
                    oSB.Append("<Err />")
                    i = i + 1
                Loop
            End If
            oSB.Append("</Errs>")
            oSB.Append("<Warns>")
            If oWarnings IsNot Nothing AndAlso oWarnings.Count > 0 Then
                i = 0
                Do While i < oWarnings.Count
                    oSB.Append("<Warn />")
                    i = i + 1
                Loop
            End If
            oSB.Append("</Warns>")
            oSB.Append("</Resp>")

            sStartMsg = "Loading skeleton XML doc and populating attribute values"
            oSBDoc.LoadXml(oSB.ToString)
            oSBDoc.SelectSingleNode("//Resp/ReqID").InnerText = sReqID
            oSBDoc.SelectSingleNode("//Resp/SessionID").InnerText = oRequestRoutine.SessionID
            ' BFile is 1 only when the routine renders a file and the call returned True.
            If oRequestRoutine.RendersFile And bReturn Then
                oSBDoc.SelectSingleNode("//Resp/BFile").InnerText = "1"
            Else
                oSBDoc.SelectSingleNode("//Resp/BFile").InnerText = "0"
            End If
            ' EFile is 1 only for a routine that emails but does not render a file, and only on a
            ' True return; a routine doing both reports just BFile.
            If Not oRequestRoutine.RendersFile And oRequestRoutine.EmailsFile And bReturn Then
                sEFile = "1"
            End If
            oSBDoc.SelectSingleNode("//Resp/EFile").InnerText = sEFile
            If bReturn Then
                oSBDoc.SelectSingleNode("//Resp/Ret").InnerText = "true"
            Else
                oSBDoc.SelectSingleNode("//Resp/Ret").InnerText = "false"
            End If

            ' Each item must convert with CStr; one that cannot throws and fails the whole
            ' response under the skeleton step.
            If oOutArgs IsNot Nothing AndAlso oOutArgs.Count > 0 Then
                oSBEntries = oSBDoc.SelectSingleNode("//Resp/OutputArgs").ChildNodes
                i = 0
                Do While i < oOutArgs.Count
                    oSBEntries(i).InnerText = CStr(oOutArgs(i))
                    i = i + 1
                Loop
            End If
            If oErrors IsNot Nothing AndAlso oErrors.Count > 0 Then
                oErrsNodes = oSBDoc.SelectSingleNode("//Resp/Errs").ChildNodes
                i = 0
                Do While i < oErrors.Count
                    oErrsNodes(i).InnerText = CStr(oErrors(i))
                    i = i + 1
                Loop
            End If
            If oWarnings IsNot Nothing AndAlso oWarnings.Count > 0 Then
                oWarnNodes = oSBDoc.SelectSingleNode("//Resp/Warns").ChildNodes
                i = 0
                Do While i < oWarnings.Count
                    oWarnNodes(i).InnerText = CStr(oWarnings(i))
                    i = i + 1
                Loop
            End If

            'Before proceeding to the AES encryption of the symmetric key, need to evaluate
            ' if the response doc is too large.  If the size is too large, the error msg
            ' is written to the Errs node, and all other elements are removed (OutArgs,
            ' Attachments, BFile, and EFile)
            sStartMsg = "Checking if size of response exceeds allowed max length"
            ' Past about 13 million characters of XML the reply is turned into a failure: Ret
            ' false, both file flags 0, output arguments and errors cleared and one size error
            ' added. Warnings, ReqID and SessionID are kept.
            If oSBDoc.OuterXml.Length > 13000000 Then  'Approx. 13M char
                oSBDoc.SelectSingleNode("//Resp/Ret").InnerText = "false"
                oSBDoc.SelectSingleNode("//Resp/BFile").InnerText = "0"
                oSBDoc.SelectSingleNode("//Resp/EFile").InnerText = "0"
                oSBDoc.SelectSingleNode("//Resp/OutputArgs").RemoveAll()
                oSBDoc.SelectSingleNode("//Resp/Errs").RemoveAll()
                oNode0 = oSBDoc.CreateElement("Err")
                oNode0.InnerText = "Transmission size exceeds limit"
                oSBDoc.SelectSingleNode("//Resp/Errs").AppendChild(oNode0)
            End If

            'Encrypt the response doc with AES
            sStartMsg = "AES Encrypting the response document"
            ' The whole response XML is encrypted as one string; the chunking below splits this
            ' ciphertext, not the XML.
            If Not FileCryptUtil.AESEncryptString(oSBDoc.OuterXml, oRequestRoutine.oAESKeyBytes, oRequestRoutine.oAESIVBytes, _
                sAESRespEncryptStr, sErrMsg) Then
                Throw New Exception(sErrMsg)
            End If

            'Check if chunking is neeed
            If sAESRespEncryptStr.Length <= iUploadChunkSize Then
                ' When the ciphertext fits in one piece iMod holds its full length, which makes
                ' the single loop pass take the last-chunk branch and copy everything.
                iNumChunks = 1
                iMod = sAESRespEncryptStr.Length
            Else
                'Writing the response archive file
                sStartMsg = "Writing response archive file for chunked response"
                ' The archive copy holds the entire ciphertext with ChunkNum and TotalChunks both
                ' 1, and is saved before any chunk file.
                oChunkDoc = New XmlDocument
                oChunkDoc.LoadXml("<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>")
                oChunkDoc.SelectSingleNode("//Resp/Contents").InnerText = sAESRespEncryptStr
                oChunkDoc.SelectSingleNode("//Resp/PLvl").InnerText = oRequestRoutine.PrivacyLevel
                oChunkDoc.SelectSingleNode("//Resp/ReqID").InnerText = sReqID
                oChunkDoc.SelectSingleNode("//Resp/ChunkNum").InnerText = "1"
                oChunkDoc.SelectSingleNode("//Resp/TotalChunks").InnerText = "1"
                oChunkDoc.SelectSingleNode("//Resp/CBDir").InnerText = oRequestRoutine.CallbackDirectory
                oChunkDoc.SelectSingleNode("//Resp/CBContents").InnerText = sAESCB
                oChunkDoc.SelectSingleNode("//Resp/EFile").InnerText = sEFile
                oChunkDoc.SelectSingleNode("//Resp/KeyStr").InnerText = oRequestRoutine.sAESKeyRSAStr
                oChunkDoc.SelectSingleNode("//Resp/IVStr").InnerText = oRequestRoutine.sAESIVRSAStr
                oChunkDoc.Save(sOutQRespArchDir & Path.DirectorySeparatorChar & sReqID & ".tmp")

                ' Example: 25 characters with a chunk size of 10 gives 2 whole chunks and a
                ' remainder of 5, so three chunks of 10, 10 and 5; 30 characters give 3 and iMod
                ' 0, so every chunk takes the full size. iUploadChunkSize must be above zero or
                ' DivRem throws.
                iNumChunks = Math.DivRem(sAESRespEncryptStr.Length, iUploadChunkSize, iMod)
                If iMod > 0 Then
                    iNumChunks = iNumChunks + 1
                End If
            End If

            'Looping through until sAESRespEncryptStr has all been written out
            iOutputCounter = 1
            iOutRemainder = 0
            sStartMsg = "Writing response file(s)"
            ' iOutRemainder is the start offset of the next chunk and advances only on full-size
            ' chunks, since the short remainder chunk is always the last one.
            Do While iOutputCounter <= iNumChunks
                ' A fresh document per chunk keeps values from the previous chunk out of this one.
                oChunkDoc = New XmlDocument
                oChunkDoc.LoadXml("<Resp><Contents /><PLvl /><ReqID /><ChunkNum /><TotalChunks /><CBDir /><CBContents /><EFile /><KeyStr /><IVStr /></Resp>")
                'Chopping the base 64 encoded array into pieces if it's too big; 
                ' if iNumChunks = 1, then just push everything into oUploadEntry.
                If iOutputCounter = iNumChunks And iMod > 0 Then
                    oChunkDoc.SelectSingleNode("//Resp/Contents").InnerText = sAESRespEncryptStr.Substring(iOutRemainder, iMod)
                Else
                    oChunkDoc.SelectSingleNode("//Resp/Contents").InnerText = sAESRespEncryptStr.Substring(iOutRemainder, iUploadChunkSize)
                    iOutRemainder = iOutRemainder + iUploadChunkSize
                End If
                oChunkDoc.SelectSingleNode("//Resp/PLvl").InnerText = oRequestRoutine.PrivacyLevel
                oChunkDoc.SelectSingleNode("//Resp/ReqID").InnerText = sReqID
                oChunkDoc.SelectSingleNode("//Resp/ChunkNum").InnerText = CStr(iOutputCounter)
                oChunkDoc.SelectSingleNode("//Resp/TotalChunks").InnerText = CStr(iNumChunks)
                oChunkDoc.SelectSingleNode("//Resp/CBDir").InnerText = oRequestRoutine.CallbackDirectory
                oChunkDoc.SelectSingleNode("//Resp/CBContents").InnerText = sAESCB
                oChunkDoc.SelectSingleNode("//Resp/EFile").InnerText = sEFile
                oChunkDoc.SelectSingleNode("//Resp/KeyStr").InnerText = oRequestRoutine.sAESKeyRSAStr
                oChunkDoc.SelectSingleNode("//Resp/IVStr").InnerText = oRequestRoutine.sAESIVRSAStr
                ' Multi-chunk output goes only to resp_chunk, with the 1-based chunk number and
                ' the total in each file name.
                If iNumChunks > 1 Then
                    oChunkDoc.Save(sOutQRespChunkDir & Path.DirectorySeparatorChar & sReqID & "_" & CStr(iOutputCounter) & "_" & CStr(iNumChunks) & ".xml")
                Else
                    oChunkDoc.Save(sOutQRespDir & Path.DirectorySeparatorChar & sReqID & ".xml")
                End If
                iOutputCounter = iOutputCounter + 1
            Loop 'more chunks to process

            'Drop the text file with the # of chunks needed to collect if multiple chunks
            If iNumChunks > 1 Then
                Try
                    ' The count file holds just the chunk total as text; if writing it fails the
                    ' error is swallowed and the method still returns True.
                    sWriter = New StreamWriter(sOutQRespDir & Path.DirectorySeparatorChar & sReqID & ".txt")
                    sWriter.Write(iNumChunks)
                    sWriter.Close()
                    sWriter.Dispose()
                Catch exa0 As Exception
                    If sWriter IsNot Nothing Then
                        Try
                            sWriter.Close()
                        Catch exa1 As Exception
                        End Try
                        Try
                            sWriter.Dispose()
                        Catch exa2 As Exception
                        End Try
                    End If
                End Try
            End If

            bSuccess = True

        Catch ex0 As Exception
            sErrors = sStartMsg & "; " & ex0.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Loads an outer msg envelope from disk, reads its PLvl, ciphertext and encrypted AES key and
    ''' IV, decrypts the body into the inner Req document, and fills oRequestRoutine from it. The
    ''' decrypted key and IV bytes are kept in the structure for WriteRoutineRespFile. Inst, App and
    ''' Rtn are required; Stateless defaults to True and the other optional fields to empty strings
    ''' when absent. On any failure sErrors names the step and the file is moved to the reqerr
    ''' folder beside its parent.
    ''' </summary>
    Friend Shared Function LoadRequestRoutineStructFromFile(ByVal sFileName As String, _
        ByRef oRequestRoutine As RequestRoutine, _
        ByRef sErrors As String) As Boolean
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim oXMLDoc As XmlDocument
        Dim oXMLDoc2 As XmlDocument
        Dim sReqText As String
        Dim sEncryptText As String
        Dim iInd As Integer
        Dim oNode0 As XmlNode
        Dim oInputArgsNodes As XmlNodeList
        Dim sErrMesg As String

        Try
            sErrMesg = String.Empty
            ' The structure is reset first so no value from an earlier request survives a partial
            ' load.
            oRequestRoutine = Nothing
            oRequestRoutine.Stateless = True
            oRequestRoutine.SessionID = String.Empty
            oRequestRoutine.InputArgs = New ArrayList
            oXMLDoc = New XmlDocument
            oXMLDoc2 = New XmlDocument
            sReqText = String.Empty
            sEncryptText = String.Empty

            sStartMsg = "Loading XML from " & sFileName
            oXMLDoc.Load(sFileName)
            ' All four envelope elements must exist; a missing one makes SelectSingleNode return
            ' Nothing, the InnerText read throws, and the file is moved to reqerr.
            oRequestRoutine.PrivacyLevel = oXMLDoc.SelectSingleNode("//msg/PLvl").InnerText 'don't use getactivate node
            sEncryptText = oXMLDoc.SelectSingleNode("//msg/encryptstr").InnerText
            oRequestRoutine.sAESKeyRSAStr = oXMLDoc.SelectSingleNode("//msg/aeskey").InnerText
            oRequestRoutine.sAESIVRSAStr = oXMLDoc.SelectSingleNode("//msg/aesiv").InnerText

            sStartMsg = "Decrypting message content"
            ' Besides the plain text, this call hands back the raw key and IV bytes through the
            ' structure's fields.
            If Not FileCryptUtil.DecryptFromEncryptedKey(sEncryptText, oRequestRoutine.sAESKeyRSAStr, oRequestRoutine.sAESIVRSAStr, _
                sReqText, oRequestRoutine.oAESKeyBytes, oRequestRoutine.oAESIVBytes, sErrMesg) Then
                Throw New Exception(sErrMesg)
            End If

            sStartMsg = "Parsing decrypted message text"
            oXMLDoc2.LoadXml(sReqText)

            Try
                ' Only the text false, in any case, clears Stateless; a missing element or any
                ' other value leaves it True.
                If oXMLDoc2.SelectSingleNode("//Req/Stateless").InnerText.ToLower = "false" Then
                    oRequestRoutine.Stateless = False
                End If
            Catch ex0 As Exception
            End Try

            Try
                oRequestRoutine.SessionID = oXMLDoc2.SelectSingleNode("//Req/SessionID").InnerText
            Catch ex1 As Exception
            End Try

            sStartMsg = "Reading instance name from XML"
            ' These three reads sit outside any inner Try, so a missing Inst, App or Rtn fails the
            ' whole load.
            oRequestRoutine.Inst = oXMLDoc2.SelectSingleNode("//Req/Inst").InnerText
            sStartMsg = "Reading app name from XML"
            oRequestRoutine.App = oXMLDoc2.SelectSingleNode("//Req/App").InnerText
            sStartMsg = "Reading routine name from XML"
            oRequestRoutine.Routine = oXMLDoc2.SelectSingleNode("//Req/Rtn").InnerText
            Try
                sStartMsg = "Reading conversation id from XML"
                ' Each optional field is set to empty before its read, so a missing element leaves
                ' an empty string rather than Nothing.
                oRequestRoutine.ConversationID = String.Empty
                oRequestRoutine.ConversationID = oXMLDoc2.SelectSingleNode("//Req/ConvID").InnerText
            Catch ex2 As Exception
            End Try
            Try
                sStartMsg = "Reading PIN from XML"
                oRequestRoutine.PIN = String.Empty
                oRequestRoutine.PIN = oXMLDoc2.SelectSingleNode("//Req/PIN").InnerText
            Catch ex3 As Exception
            End Try
            Try
                sStartMsg = "Reading Callback Directory from XML"
                oRequestRoutine.CallbackDirectory = String.Empty
                oRequestRoutine.CallbackDirectory = oXMLDoc2.SelectSingleNode("//Req/CBDir").InnerText
            Catch ex4 As Exception
            End Try
            Try
                sStartMsg = "Reading invocation source from XML"
                oRequestRoutine.Source = String.Empty
                oRequestRoutine.Source = oXMLDoc2.SelectSingleNode("//Req/Source").InnerText
            Catch ex5 As Exception
            End Try
            Try
                sStartMsg = "Reading destination from XML"
                oRequestRoutine.Destination = String.Empty
                oRequestRoutine.Destination = oXMLDoc2.SelectSingleNode("//Req/Dest").InnerText
            Catch ex6 As Exception
            End Try
            Try
                sStartMsg = "Reading remote user from XML"
                oRequestRoutine.RUser = String.Empty
                oRequestRoutine.RUser = oXMLDoc2.SelectSingleNode("//Req/RUser").InnerText
            Catch ex7 As Exception
            End Try
            Try
                ' Only child elements named InArg, in any case, are collected, in document order;
                ' a missing InArgs element just leaves the list empty.
                oInputArgsNodes = oXMLDoc2.SelectSingleNode("//Req/InArgs").ChildNodes
                Dim iIndEnd As Integer = oInputArgsNodes.Count
                Do While iInd < iIndEnd
                    oNode0 = oInputArgsNodes(iInd)
                    If oNode0.NodeType = XmlNodeType.Element Then
                        If oNode0.Name.ToUpper = "InArg".ToUpper Then
                            oRequestRoutine.InputArgs.Add(oNode0.InnerText)
                        End If
                    End If 'element
                    iInd = iInd + 1
                Loop
            Catch ex9 As Exception
            End Try

            bSuccess = True

        Catch ex10 As Exception
            sErrors = sStartMsg & "; " & ex10.Message
            ' Runs only on failure and moves the file named here, so sFileName needs its folder
            ' path for the reqerr sibling to be found.
            MoveReqToErrDir(sFileName)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Moves a request file into a reqerr folder that is a sibling of its current folder:
    ''' root\inq\req\abc.xml goes to root\inq\reqerr\abc.xml. Any failure, such as a missing reqerr
    ''' folder or a file of that name already there, is swallowed and the file stays where it was.
    ''' </summary>
    Private Shared Sub MoveReqToErrDir(ByVal sFilePath As String)
        'We have an error in the preparation step when first loading the req file
        ' into a reqstruct.  We assume it did not go as planned.  We move the req
        ' file to the reqerr dir that sits beside the directory holding it.
        Dim iSub As Integer
        Dim sFileName As String
        Dim sChunkDestDir As String
        Dim sDataDir As String

        Try
            sFileName = IO.Path.GetFileName(sFilePath)
            sDataDir = IO.Path.GetDirectoryName(sFilePath)
            If sDataDir.EndsWith(Path.DirectorySeparatorChar) Then
                sDataDir = sDataDir.Substring(0, sDataDir.Length - 1)
            End If
            iSub = sDataDir.LastIndexOf(Path.DirectorySeparatorChar)
            sChunkDestDir = sDataDir.Substring(0, iSub) & Path.DirectorySeparatorChar & "reqerr" & Path.DirectorySeparatorChar & sFileName
            System.IO.File.Move(sFilePath, sChunkDestDir)

        Catch ex0 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the routine's configured details, rejects it unless its status is 1, then ranks
    ''' both privacy levels as priv 1, shared 2 and pub 3 and rejects the request when its number is
    ''' higher than the routine's. Example: a shared request (2) calling a priv routine (1) fails,
    ''' while a priv request may call a pub routine. A priv routine also needs the request PIN to
    ''' equal sSystemPIN. On success the routine's file flags are copied into oRequestRoutine.
    ''' </summary>
    Friend Shared Function ValidateRequestPrivacySettings(ByRef oRequestRoutine As RequestRoutine, _
        ByVal sSystemPIN As String, _
        ByRef sErrors As String) As Boolean
        'Validates that the requestor has appropriate permissions to invoke the called function,
        ' based on the req's privacy level.  Privacy level of a specific function is hard coded 
        ' into the cfg file at: /configuration/cts/routing/processor/function/privacy

        'Returns: True if all is well.  False, otherwise (e.g. insufficient privilages)

        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim sMesg As String = String.Empty
        Dim oPublishedRoutine As LanviTra.Common.PublishedRoutineStruct
        Dim reqPrivLvl As Integer
        Dim foundPrivLvl As Integer

        Try
            oPublishedRoutine = Nothing
            ' An unrecognised request level keeps 3 and an unrecognised routine level keeps 1, so
            ' either unknown value gives the strictest outcome.
            reqPrivLvl = 3  '1= "priv", 2 = "shared", 3 = "pub"
            foundPrivLvl = 1
            oPublishedRoutine.Status = String.Empty
            oPublishedRoutine.Privacy = String.Empty

            'Retrieve routine info from cfg file
            sStartMsg = "Retrieving routine details from config file"
            If Not LanviTra.Common.GetPublishedRoutineDetails(oRequestRoutine.Routine, oPublishedRoutine, sMesg) Then
                Throw New Exception(sMesg)
            End If

            'Quick check on whether the routine is even active
            If oPublishedRoutine.Status <> "1" Then
                ' Status is compared as text and must be exactly 1.
                Throw New Exception(oRequestRoutine.Routine & " routine is not available")
            End If

            sStartMsg = "Comparing incoming privacy level to required privacy level"
            ' Both sides are lower-cased, so PRIV and Priv match priv.
            If oRequestRoutine.PrivacyLevel.ToLower = "priv".ToLower Then
                reqPrivLvl = 1
            ElseIf oRequestRoutine.PrivacyLevel.ToLower = "shared".ToLower Then
                reqPrivLvl = 2
            ElseIf oRequestRoutine.PrivacyLevel.ToLower = "pub".ToLower Then
                reqPrivLvl = 3
            End If
            If oPublishedRoutine.Privacy.ToLower = "priv".ToLower Then
                foundPrivLvl = 1
            ElseIf oPublishedRoutine.Privacy.ToLower = "shared".ToLower Then
                foundPrivLvl = 2
            ElseIf oPublishedRoutine.Privacy.ToLower = "pub".ToLower Then
                foundPrivLvl = 3
            End If
            If reqPrivLvl > foundPrivLvl Then
                Throw New Exception("Insufficient privileges to call routine")
            End If

            If foundPrivLvl = 1 Then
                sStartMsg = "Validating incoming PIN"
                ' The PIN is compared case-sensitively and only for priv routines; shared and pub
                ' routines ignore it.
                If oRequestRoutine.PIN <> sSystemPIN Then
                    Throw New Exception("Invalid PIN supplied")
                End If 'valid PIN
            End If 'priv level is 1

            oRequestRoutine.RendersFile = oPublishedRoutine.RendersFile
            oRequestRoutine.EmailsFile = oPublishedRoutine.EmailsFile

            bSuccess = True

        Catch ex0 As Exception
            sErrors = sStartMsg & "; " & ex0.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the group name through the shared registry helper and asks the Windows principal
    ''' whether it belongs to that group qualified by the upper-cased host name, joined with the
    ''' directory separator, which on Windows gives HOST\GroupName. A non-member gets False with
    ''' sErrors untouched; an empty group name or any exception gets False with the step in sErrors.
    ''' </summary>
    Friend Shared Function UserIsInCTCliUsersGrp(ByVal oUser As System.Security.Principal.WindowsPrincipal, _
        ByRef sErrors As String) As Boolean
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim sCTSIPCCliUsersGroup As String
        Dim sResultsText As String
        Dim sUserName As String

        Try
            sResultsText = String.Empty
            sStartMsg = "Reading name of CTSIPC_CliUsers group from registry"
            sCTSIPCCliUsersGroup = LanviTra.Common.GetCTSIPCCliUsersGroup(sResultsText)
            If sCTSIPCCliUsersGroup.Length = 0 Then
                Throw New Exception("Unable to read group name from registry; " & sResultsText)
            End If
            sResultsText = String.Empty

            sStartMsg = "Determining user name"
            sUserName = oUser.Identity.Name
            sStartMsg = "Determining if user " & sUserName & " is in the " & sCTSIPCCliUsersGroup & " group"
            If oUser.IsInRole(Dns.GetHostName.ToUpper & Path.DirectorySeparatorChar & sCTSIPCCliUsersGroup) Then
                bSuccess = True
            End If

        Catch ex0 As Exception
            sErrors = sStartMsg & "; " & ex0.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same check as UserIsInCTCliUsersGrp, but against the actors group name read from the
    ''' registry.
    ''' </summary>
    Friend Shared Function UserIsInCTActorsGrp(ByVal oUser As System.Security.Principal.WindowsPrincipal, _
        ByRef sErrors As String) As Boolean
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim sCTSIPCActorsGroup As String
        Dim sResultsText As String
        Dim sUserName As String

        Try
            sResultsText = String.Empty
            sStartMsg = "Reading name of CTSIPC_Actors group from registry"
            sCTSIPCActorsGroup = LanviTra.Common.GetCTSIPCActorsGroup(sResultsText)
            If sCTSIPCActorsGroup.Length = 0 Then
                Throw New Exception("Unable to read group name from registry; " & sResultsText)
            End If
            sResultsText = String.Empty

            sStartMsg = "Determining user name"
            sUserName = oUser.Identity.Name
            sStartMsg = "Determining if user " & sUserName & " is in the " & sCTSIPCActorsGroup & " group"
            If oUser.IsInRole(Dns.GetHostName.ToUpper & Path.DirectorySeparatorChar & sCTSIPCActorsGroup) Then
                bSuccess = True
            End If

        Catch ex0 As Exception
            sErrors = sStartMsg & "; " & ex0.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Renames destdir\&lt;ReqID&gt;.tmp to &lt;ReqID&gt;.xml, or deletes the .tmp when the .xml
    ''' already exists so the earlier copy is kept, then removes
    ''' srcdir\&lt;ReqID&gt;_&lt;n&gt;_&lt;total&gt;.dat for n from 1 to iTotalChunks. Example: ID
    ''' r1 with 3 chunks deletes r1_1_3.dat, r1_2_3.dat and r1_3_3.dat; missing chunks are skipped
    ''' and delete errors ignored. If neither the .xml nor the .tmp exists the move throws, False is
    ''' returned and the chunk files remain.
    ''' </summary>
    Friend Shared Function RenameTempChunkFile(ByVal sReqID As String, _
        ByVal iTotalChunks As Integer, _
        ByVal sSourceDirName As String, _
        ByVal sDestDirName As String, _
        ByRef sErrors As String) As Boolean
        'After the final chunk file from the peer has been reassembed into the .tmp file,
        ' rename it to .xml, then delete all the chunk files.
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim iCounter As Integer
        Dim sChunkFilePath As String
        Dim sTempFilePath As String
        Dim sXMLFilePath As String

        Try
            sTempFilePath = String.Empty
            sXMLFilePath = String.Empty
            sChunkFilePath = String.Empty
            iCounter = 1
            sStartMsg = "Renaming temporary file"
            If Not sDestDirName.EndsWith(Path.DirectorySeparatorChar) Then
                sDestDirName = sDestDirName & Path.DirectorySeparatorChar
            End If
            sTempFilePath = sDestDirName & sReqID & ".tmp"
            sXMLFilePath = sDestDirName & sReqID & ".xml"
            If Not File.Exists(sXMLFilePath) Then
                File.Move(sTempFilePath, sXMLFilePath)
            Else
                'Remove the .tmp file
                File.Delete(sTempFilePath)
            End If

            sStartMsg = "Deleting obsolete chunk files"
            If Not sSourceDirName.EndsWith(Path.DirectorySeparatorChar) Then
                sSourceDirName = sSourceDirName & Path.DirectorySeparatorChar
            End If
            Do While iCounter <= iTotalChunks
                sChunkFilePath = sSourceDirName & sReqID & "_" & CStr(iCounter) & "_" & CStr(iTotalChunks) & ".dat"
                If File.Exists(sChunkFilePath) Then
                    Try
                        File.Delete(sChunkFilePath)
                    Catch ex0 As Exception
                    End Try
                End If
                iCounter = iCounter + 1
            Loop

            bSuccess = True
        Catch ex As Exception
            sErrors = sStartMsg & "; " & ex.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Clears the response output for sReqID and moves inq\req\&lt;ReqID&gt;.xml to inq\reqerr.
    ''' sRootDataDirectory is joined by plain concatenation, so it must already end with a
    ''' separator. A single outq\resp\&lt;ReqID&gt;.xml marks an unchunked reply; otherwise the
    ''' count file written by WriteRoutineRespFile gives the total from which the chunk names are
    ''' rebuilt. Failures on single files are swallowed.
    ''' </summary>
    Friend Shared Function MoveReqFilesOnRespPostErr(ByVal sReqID As String, _
        ByVal sRootDataDirectory As String, _
        ByRef sErrors As String) As Boolean
        'On response file post error, deletes the response files in outq\resp and outq\resp_chunk
        ' and moves the request file from inq\req to inq\reqerr
        Dim bSuccess As Boolean
        Dim sStartMsg As String = String.Empty
        Dim sReqDir As String
        Dim sReqErrDir As String
        Dim sRespDir As String
        Dim sRespChunkDir As String
        Dim sFilePath As String
        Dim sChunkFilePath As String
        Dim bIsChunked As Boolean
        Dim sChunkCountPath As String
        Dim iMaxChunks As Integer
        Dim iChunkCounter As Integer
        Dim oReader As StreamReader = Nothing
        Dim sTotalNumChunks As String

        Try
            sReqDir = sRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "req"
            sReqErrDir = sRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "reqerr"
            sRespDir = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "resp"
            sRespChunkDir = sRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "resp_chunk"
            sFilePath = sRespDir & Path.DirectorySeparatorChar & sReqID & ".xml"
            sChunkCountPath = sRespDir & Path.DirectorySeparatorChar & sReqID & ".txt"
            sChunkFilePath = String.Empty
            sTotalNumChunks = String.Empty
            iChunkCounter = 1
            sStartMsg = "Cleaning up response files"
            ' The plain response file is checked first; if neither it nor the count file exists,
            ' nothing in outq is deleted.
            If File.Exists(sFilePath) Then
                bIsChunked = False
                iMaxChunks = 1
            ElseIf File.Exists(sChunkCountPath) Then
                bIsChunked = True
                Try
                    oReader = New StreamReader(sChunkCountPath)
                    sTotalNumChunks = oReader.ReadToEnd
                    sTotalNumChunks = sTotalNumChunks.Trim
                    ' A count file that cannot be read or parsed leaves bIsChunked True with
                    ' iMaxChunks 0, so no chunk file is deleted but the count file still is.
                    iMaxChunks = Convert.ToInt32(sTotalNumChunks)
                    oReader.Close()
                    oReader.Dispose()
                Catch ex0 As Exception
                    If oReader IsNot Nothing Then
                        Try
                            oReader.Close()
                        Catch ex1 As Exception
                        End Try
                        Try
                            oReader.Dispose()
                        Catch ex2 As Exception
                        End Try
                    End If
                End Try
            End If

            If bIsChunked Then
                'Delete all chunk files in outq\resp_chunk
                Do While iChunkCounter <= iMaxChunks
                    Try
                        ' Chunk names must match the pattern WriteRoutineRespFile writes, e.g.
                        ' r1_2_3.xml for chunk 2 of 3.
                        sChunkFilePath = sRespChunkDir & Path.DirectorySeparatorChar & sReqID & "_" & CStr(iChunkCounter) & "_" & CStr(iMaxChunks) & ".xml"
                        File.Delete(sChunkFilePath)
                    Catch ex3 As Exception
                    End Try
                    iChunkCounter = iChunkCounter + 1
                Loop
                'Delete the chunk count file
                Try
                    File.Delete(sChunkCountPath)
                Catch ex4 As Exception
                End Try
            Else
                'Delete response file for resp
                Try
                    File.Delete(sFilePath)
                Catch ex5 As Exception
                End Try
            End If

            sStartMsg = "Cleaning up request files"
            Try
                ' If the move fails, for example because reqerr already holds that name, the
                ' delete below still clears the request from inq\req; after a successful move the
                ' delete finds no file and does nothing.
                File.Move(sReqDir & Path.DirectorySeparatorChar & sReqID & ".xml", sReqErrDir & Path.DirectorySeparatorChar & sReqID & ".xml")
            Catch ex6 As Exception
            End Try

            Try
                File.Delete(sReqDir & Path.DirectorySeparatorChar & sReqID & ".xml")
            Catch ex7 As Exception
            End Try

            ' Returns True even when single deletes or the move failed.
            bSuccess = True
        Catch ex As Exception
            sErrors = sStartMsg & "; " & ex.Message
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Surrounds sVal with 0 to 9 random spaces on each side, since Random.Next(10) returns values
    ''' below 10, so the result is up to 18 characters longer. WriteRoutineRespFile pads the machine
    ''' code this way before encrypting it, so that ciphertext can differ in length between
    ''' responses.
    ''' </summary>
    Friend Shared Function RandomPadString(ByVal sVal As String) As String
        Dim i As Integer
        Dim sTemp As String
        Dim oSB As StringBuilder
        Dim oRnd As Random
        Dim iNumSpaces As Integer

        sTemp = sVal
        Try
            oSB = New StringBuilder
            ' A new Random per call is seeded from the system clock, so calls made very close
            ' together can get the same padding.
            oRnd = New Random
            iNumSpaces = oRnd.Next(10)
            i = 0
            Do While i < iNumSpaces
                oSB.Append(" ")
                i = i + 1
            Loop
            oSB.Append(sVal)
            iNumSpaces = oRnd.Next(10)
            i = 0
            Do While i < iNumSpaces
                oSB.Append(" ")
                i = i + 1
            Loop
            sTemp = oSB.ToString
        Catch ex As Exception
        End Try

        Return sTemp
    End Function
#End Region

End Class
