' Wraps FTP operations on top of FtpWebRequest: checking whether a server file exists, listing a
' directory, deleting, downloading, uploading, and uploading a file zipped in memory. All of them
' draw server, port, SSL, proxy and credentials from the one settings value passed to the
' constructor. Each operation builds its URI with GetFTPFileAddr or GetFTPDirectoryAddr and
' prepares every request through SetFTPReqProps. ServerFileExists is the hub: delete, download and
' both uploads call it before acting, and the uploads call it again afterwards to confirm the
' result. Public methods report through a BasicRetStruct of ReturnCode, ReturnValue and Errors,
' turning caught exceptions into Errors text instead of throwing.
Imports System.IO
Imports System.Management
Imports System.IO.Compression
Imports System.IO.Packaging
Imports System.Net

Public Class FTPClient
    ''' <summary>
    ''' Settings read on every request by the URI builders and SetFTPReqProps; it is assigned only
    ''' in the constructor.
    ''' </summary>
    Private moSecureSettingsStruct As Common.MsgPeerSecureSettingsStruct
    ''' <summary>
    ''' Handed to requests by SetFTPReqProps only when UseProxy is set; otherwise this WebProxy is
    ''' never attached.
    ''' </summary>
    Private moProxy As New System.Net.WebProxy


    ''' <summary>
    ''' Stores the settings, prepares the proxy when the UseProxy flag asks for one, and installs
    ''' the certificate check used by SSL connections.
    ''' </summary>
    Public Sub New(oSecureSettingsStruct As Common.MsgPeerSecureSettingsStruct)
        Dim sErrStr As String = String.Empty
        moSecureSettingsStruct = oSecureSettingsStruct
        If moSecureSettingsStruct.UseProxy Then
            ' Receives the settings, moProxy and an error string; the error string is not examined
            ' afterwards.
            Common.GetNetworkProxyFromStruct(moSecureSettingsStruct, moProxy, sErrStr)

        End If
        ' ServicePointManager.ServerCertificateValidationCallback is process-wide, so each new
        ' FTPClient replaces the callback for every SSL connection in the application with this
        ' instance's ValidateCertificate.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate

    End Sub

    ''' <summary>
    ''' This and the other string properties return String.Empty in place of Nothing, so callers can
    ''' test Length without a null check.
    ''' </summary>
    Public ReadOnly Property FTPServer() As String
        Get
            If moSecureSettingsStruct.FTPServer Is Nothing Then Return String.Empty
            Return moSecureSettingsStruct.FTPServer
        End Get
    End Property

    ''' <summary>
    ''' A value of 0 or below leaves the port out of built URIs, so the scheme's default port
    ''' applies.
    ''' </summary>
    Public ReadOnly Property FTPPort() As Integer
        Get
            Return moSecureSettingsStruct.FTPPort
        End Get
    End Property
    Public ReadOnly Property FTPUseSSL() As Boolean
        Get
            Return moSecureSettingsStruct.FTPUseSSL
        End Get
    End Property
    Public ReadOnly Property FTPUser() As String
        Get
            If moSecureSettingsStruct.FTPUser Is Nothing Then Return String.Empty
            Return moSecureSettingsStruct.FTPUser
        End Get
    End Property

    ''' <summary>
    ''' Exposes FTPUseProxy, while SetFTPReqProps decides whether to attach the proxy from the
    ''' UseProxy field.
    ''' </summary>
    Public ReadOnly Property FTPUseProxy() As Boolean
        Get
            Return moSecureSettingsStruct.FTPUseProxy
        End Get
    End Property

    Public ReadOnly Property FTPUploadsDir() As String
        Get
            If moSecureSettingsStruct.FTPUploadsDir Is Nothing Then Return String.Empty
            Return moSecureSettingsStruct.FTPUploadsDir
        End Get
    End Property

    Public ReadOnly Property FTPDownloadsDir() As String
        Get
            If moSecureSettingsStruct.FTPDownloadsDir Is Nothing Then Return String.Empty
            Return moSecureSettingsStruct.FTPDownloadsDir
        End Get
    End Property

    ''' <summary>
    ''' ReturnCode is True when the file is found. ReturnValue holds the first numeric listing token
    ''' above 2100 if one exists, otherwise "0". It stays "-1" only when an exception escapes before
    ''' the listing is examined, for example when sDirectoryName or sFileName is Nothing.
    ''' </summary>
    Public Function ServerFileExists(ByVal sDirectoryName As String, ByVal sFileName As String) As BasicRetStruct
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = "-1"
        baseRet.Errors = String.Empty


        Try
            Dim sURI As String = GetFTPFileAddr(sDirectoryName, sFileName)
            Dim FTPReq As FtpWebRequest
            Dim sFTPContents As String = String.Empty
            Dim sFTPContentsSplit() As String

            Dim sFTPCurLine As String = String.Empty

            Dim fileTimeNum As Integer

            'First attempt to retrieve specific file listing (only to save on bandwidth - this is reported to work better in certain firewall configs)
            'If that doesn't work then attempt to retrieve the whole directory listing
            sFTPContents = String.Empty
            sFTPCurLine = String.Empty
            Try
                sErrStr = "Attempting connection to " & sURI

                ' The first attempt lists the file's own URI, and only the first response line is
                ' read.
                FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.ListDirectoryDetails

                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                    Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                        sFTPContents = sr.ReadLine()
                    End Using
                End Using 'oFTPResp
            Catch ex As Exception

            End Try

            'if file exists, file contents should lead with file name 
            baseRet.ReturnValue = "0"
            If sFTPContents Is Nothing Then sFTPContents = String.Empty
            sFTPContents = sFTPContents.Trim.ToLower
            ' Suffix test of the whole trimmed, lowercased first line against the lowercased name,
            ' so case differences between client and server are ignored.
            If sFTPContents.EndsWith(sFileName.ToLower) Then
                baseRet.ReturnCode = True
                ' Example: "-rw-r--r-- 1 user group 52341 a.txt" splits on single spaces. Empty
                ' tokens from repeated spaces are skipped, "1" does not exceed 2100, so "52341"
                ' becomes ReturnValue.
                sFTPContentsSplit = sFTPContents.Split(" ")
                For Each sFTPCurLine In sFTPContentsSplit
                    If sFTPCurLine.Trim.Length > 0 AndAlso Common.StringIsNumeric(sFTPCurLine) Then
                        Try
                            ' A token too large for Int32 makes Convert.ToInt32 throw; the empty
                            ' Catch skips it and scanning moves on to the next token.
                            fileTimeNum = Convert.ToInt32(sFTPCurLine)
                            If fileTimeNum > 2100 Then
                                baseRet.ReturnValue = sFTPCurLine
                                Exit For
                            End If

                        Catch ex As Exception
                        End Try

                    End If

                Next

            End If

            'File was not explicitly returned by dirList command - ReturnCode will be false at this time 
            If sFTPContents.Length = 0 Then

                ' This fallback runs only when the first attempt produced an empty line. A
                ' non-empty first line that failed to match leaves ReturnCode False without
                ' listing the directory.
                Try
                    'Second attempt to retrieve full dir contents
                    sURI = GetFTPDirectoryAddr(sDirectoryName)
                    sErrStr = "Attempting connection to " & sURI

                    FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                    SetFTPReqProps(FTPReq)
                    FTPReq.Method = WebRequestMethods.Ftp.ListDirectoryDetails

                    Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                        Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                            ' Reads the whole directory listing so it can be scanned line by line
                            ' below.
                            sFTPContents = sr.ReadToEnd()
                        End Using
                    End Using 'oFTPResp

                    If sFTPContents Is Nothing Then sFTPContents = String.Empty
                    If sFTPContents.Length > 0 Then
                        Using sRdr As System.IO.StringReader = New System.IO.StringReader(sFTPContents)
                            Do
                                sFTPContents = sRdr.ReadLine()
                                If sFTPContents Is Nothing Then Exit Do

                                sFTPContents = sFTPContents.Trim.ToLower
                                ' A line matches when it is exactly the name, as in name-only
                                ' listings, or ends with a space plus the name, as in detailed
                                ' listings. Both sides are compared in lowercase.
                                If sFTPContents = sFileName.ToLower OrElse sFTPContents.EndsWith(" " & sFileName.ToLower) Then
                                    baseRet.ReturnCode = True
                                    sFTPContentsSplit = sFTPContents.Split(" ")
                                    For Each sFTPCurLine In sFTPContentsSplit
                                        If sFTPCurLine.Trim.Length > 0 AndAlso Common.StringIsNumeric(sFTPCurLine) Then
                                            Try
                                                fileTimeNum = Convert.ToInt32(sFTPCurLine)
                                                If fileTimeNum > 2100 Then
                                                    baseRet.ReturnValue = sFTPCurLine
                                                    ' Exit Do leaves the For and the Do together as soon
                                                    ' as a qualifying token is found.
                                                    Exit Do
                                                End If

                                            Catch ex As Exception
                                            End Try

                                        End If

                                    Next
                                    ' Stops at the first matching line even when no token
                                    ' qualified, leaving ReturnValue at "0".
                                    Exit Do
                                End If
                            Loop
                        End Using 'sRdr
                    End If

                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try


        Return baseRet

    End Function

    'Test method only - do not use to return entire directory listing in production
    Public Function GetServerDirListAsStr(ByVal sDirectoryName As String) As BasicRetStruct
        ' Returns the raw detailed listing text of the directory. Because the inner Catch swallows
        ' request failures, a failed listing still yields ReturnCode True with an empty
        ' ReturnValue. Only failures outside it, such as a Nothing directory name, reach Errors
        ' with ReturnCode False.
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = String.Empty

        Try
            Dim sURI As String = GetFTPDirectoryAddr(sDirectoryName)
            Dim FTPReq As FtpWebRequest
            Dim sFTPContents As String = String.Empty

            'Attempt to retrieve full dir contents
            Try
                sErrStr = "Attempting connection to " & sURI

                FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.ListDirectoryDetails

                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                    Using oResStream As Object = oFTPResp.GetResponseStream(), sRdr As Object = New StreamReader(CType(oResStream, Stream))
                        sFTPContents = sRdr.ReadToEnd()
                    End Using
                End Using 'oFTPResp
            Catch ex As Exception

            End Try

            If sFTPContents Is Nothing Then sFTPContents = String.Empty
            baseRet.ReturnCode = True
            baseRet.ReturnValue = sFTPContents

        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try

        Return baseRet

    End Function

    Public Function DeleteServerFile(ByVal sDirectoryName As String, ByVal sFileName As String) As BasicRetStruct
        ' Deletes only after ServerFileExists reports the file present. A missing file counts as
        ' success with an explanatory ReturnValue, and an existing one is re-checked after the
        ' delete request.
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = String.Empty
        baseRet.Errors = String.Empty


        Try
            Dim sURI As String = GetFTPFileAddr(sDirectoryName, sFileName)
            Dim FTPReq As FtpWebRequest
            Dim sFTPContents As String = String.Empty

            Dim fileDeleted As Boolean
            Dim fileExistChk As BasicRetStruct
            fileExistChk = ServerFileExists(sDirectoryName, sFileName)
            If fileExistChk.ReturnCode Then
                'Attempt to delete file on server
                fileDeleted = True
                FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.DeleteFile
                ' A failing delete request is not caught locally, so it lands in the outer Catch
                ' with ReturnCode False and the message in Errors.
                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                    Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                        sFTPContents = sr.ReadLine()
                    End Using
                End Using 'oFTPResp
            Else
                'if file does not exist then no need to proceed further
                baseRet.ReturnCode = True
                baseRet.ReturnValue = "Server file did not exist - no action necessary"
            End If 'fileExistChk.ReturnCode

            If fileDeleted Then
                'Now confirm file was successfully deleted
                sFTPContents = String.Empty
                ' Re-lists the file URI and reads one line. A failed listing is swallowed, leaves
                ' the line empty, and therefore counts as deleted.
                Try
                    FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                    SetFTPReqProps(FTPReq)
                    FTPReq.Method = WebRequestMethods.Ftp.ListDirectoryDetails
                    Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                        Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                            sFTPContents = sr.ReadLine()
                        End Using
                    End Using 'oFTPResp
                Catch ex As Exception

                End Try

                'if file exists, file contents should lead with file name 
                If sFTPContents Is Nothing Then sFTPContents = String.Empty
                sFTPContents = sFTPContents.Trim.ToLower
                ' Uses the same suffix test as the first attempt in ServerFileExists.
                If sFTPContents.EndsWith(sFileName.ToLower) Then
                    baseRet.Errors = "Unable to delete file - file still exists"
                Else
                    baseRet.ReturnCode = True
                End If

            End If


        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try


        Return baseRet

    End Function

    Public Function DownloadFile(ByVal sServerDirectoryName As String, ByVal sServerFileName As String, ByVal sLocalFilePath As String) As BasicRetStruct
        ' Downloads only after ServerFileExists confirms the file. On success ReturnValue is the
        ' local file's size in bytes as text: a 5000-byte download gives "5000". Otherwise it
        ' stays "-1".
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = "-1"
        baseRet.Errors = String.Empty

        Try
            Dim sURI As String = GetFTPFileAddr(sServerDirectoryName, sServerFileName)
            Dim sFTPContents As String = String.Empty
            ' Dim buffer(2048) declares upper bound 2048, giving 2049 bytes; every read and clear
            ' uses buffer.Length, so the chunk size stays consistent.
            Dim buffer(2048) As Byte
            Dim Read As Boolean = True 'true if reader is active and has more data to read, false when EOF
            Dim bytes As Integer
            Dim fileExistChk As BasicRetStruct
            Dim result As Boolean
            Dim FTPReq As FtpWebRequest

            fileExistChk = ServerFileExists(sServerDirectoryName, sServerFileName)
            If fileExistChk.ReturnCode Then
                'Attempt to retrieve file on server
                result = True
                FTPReq = CType(WebRequest.Create(sURI), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.DownloadFile
                ' FileMode.Create truncates any existing local file. The Using block disposes
                ' writer, file, reader and response, so the file is flushed and closed before the
                ' File.Exists check.
                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse), oResStream As Object = oFTPResp.GetResponseStream(), oBinRdr As Object = New BinaryReader(CType(oResStream, Stream)), wFileStream As FileStream = File.Open(sLocalFilePath, FileMode.Create), oBinWtr As BinaryWriter = New BinaryWriter(wFileStream)
                    Do While Read
                        Array.Clear(buffer, 0, buffer.Length)
                        ' Read returns 0 only at end of stream, which ends the loop; shorter reads
                        ' are written as they are.
                        bytes = oBinRdr.Read(buffer, 0, buffer.Length)
                        If bytes > 0 Then
                            oBinWtr.Write(buffer, 0, bytes)
                        Else
                            Read = False
                        End If
                    Loop
                End Using 'oFTPResp

            Else
                'if file does not exist then no need to proceed further
                baseRet.Errors = "Server file does not exist to be downloaded"
            End If 'fileExistChk.ReturnCode

            ' result is set only on the path that attempted the download, and a failed transfer
            ' throws before reaching this check.
            If result AndAlso File.Exists(sLocalFilePath) Then
                baseRet.ReturnCode = True
                Dim fInfo As New FileInfo(sLocalFilePath)
                baseRet.ReturnValue = Convert.ToString(fInfo.Length)
            End If

        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try

        Return baseRet

    End Function


    'Notes about FTP operations
    '- Ultimately when testing it was difficult to get FTP over SSL working with .Net 4.  Better success was had with an SSL only (no PSK) connection using ProFTPD
    '- Under certain firewall configurations a regular FTP connection may work better than an SSL connection.  FileZilla was found to be particularly effective in establishing connections under these constraints

    Public Function UploadFile(ByVal sLocalFilePath As String, ByVal sServerDirectoryName As String, ByVal sServerFileName As String) As BasicRetStruct
        ' Uploads a local file, replacing any existing server copy, then confirms the upload with
        ' ServerFileExists. The confirmation's result becomes the return value.
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = String.Empty
        baseRet.Errors = String.Empty

        Try
            Dim sURIDir As String = GetFTPDirectoryAddr(sServerDirectoryName)
            Dim FTPReq As FtpWebRequest
            Dim sFTPContents As String = String.Empty
            Dim sServerFileNameTrimmed As String = String.Empty
            Dim buffer(2048) As Byte
            Dim Read As Boolean = True 'true if reader is active and has more data to read, false when EOF
            Dim bytes As Integer

            ' Thrown into the outer Catch, where Errors becomes "; Specified local file does not
            ' exist" because sErrStr is still empty.
            If Not File.Exists(sLocalFilePath) Then Throw New Exception("Specified local file does not exist")

            If sServerFileName Is Nothing Then sServerFileName = String.Empty
            ' An empty or Nothing server name falls back to the local file's name, so
            ' "C:\out\a.txt" uploads as "a.txt".
            If sServerFileName.Length > 0 Then
                sServerFileNameTrimmed = sServerFileName
            Else
                sServerFileNameTrimmed = System.IO.Path.GetFileName(sLocalFilePath)
            End If

            'Delete file on server if it exists
            'Test Result: The ability to delete files on the server may require a certain permissions level
            Dim fileExistChk As BasicRetStruct
            

            ' The existing server copy is deleted first. A refused delete, for example for lack of
            ' permission, throws to the outer Catch and the upload never starts.
            fileExistChk = ServerFileExists(sServerDirectoryName, sServerFileNameTrimmed)
            If fileExistChk.ReturnCode Then
                FTPReq = CType(WebRequest.Create(sURIDir & "/" & sServerFileNameTrimmed), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.DeleteFile

                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                    Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                        sFTPContents = sr.ReadToEnd()
                    End Using
                End Using 'oFTPResp
            End If

            'Upload file to server
            FTPReq = CType(WebRequest.Create(sURIDir & "/" & sServerFileNameTrimmed), FtpWebRequest)
            SetFTPReqProps(FTPReq)
            FTPReq.Method = WebRequestMethods.Ftp.UploadFile

            ' The request stream must be fully written and closed by End Using before GetResponse,
            ' which then completes the transfer and returns the server's final status.
            Using oReqStream As Stream = FTPReq.GetRequestStream(), rFileStream As FileStream = File.Open(sLocalFilePath, FileMode.Open), oBinRdr As BinaryReader = New BinaryReader(rFileStream), oBinWtr As BinaryWriter = New BinaryWriter(oReqStream)

                Do While Read
                    Array.Clear(buffer, 0, buffer.Length) 'empty buffer
                    bytes = oBinRdr.Read(buffer, 0, buffer.Length)

                    If bytes > 0 Then
                        oBinWtr.Write(buffer, 0, bytes)
                    Else
                        Read = False
                    End If
                Loop
            End Using

            'Below functionality may be useful as part of a future publishing process that needs to receive confirmation of receipt from remote site
            Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                Using oResStream As Object = oFTPResp.GetResponseStream(), sRdr As Object = New StreamReader(CType(oResStream, Stream))
                    sFTPContents = sRdr.ReadToEnd()
                End Using
            End Using

            'Confirm that file actually did get uploaded to server
            baseRet = ServerFileExists(sServerDirectoryName, sServerFileNameTrimmed)
            ' baseRet has been replaced by the confirmation check, so on success ReturnValue is
            ' the listing token or "0" rather than empty.
            If Not baseRet.ReturnCode Then baseRet.Errors = "Unable to write file to server"


        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try

        Return baseRet

    End Function

    Public Function CompressAndUploadFile(ByVal sLocalFilePath As String, ByVal sServerDirectoryName As String, ByVal sServerFileName As String) As BasicRetStruct
        ' Zips the local file into an in-memory package and uploads the package bytes. It deletes
        ' any existing server copy first and confirms afterwards with ServerFileExists, as
        ' UploadFile does.
        Dim baseRet As New BasicRetStruct
        Dim sErrStr As String = String.Empty

        baseRet.ReturnCode = False
        baseRet.ReturnValue = String.Empty
        baseRet.Errors = String.Empty

        Try
            Dim sURIDir As String = GetFTPDirectoryAddr(sServerDirectoryName)
            Dim FTPReq As FtpWebRequest
            Dim sFTPContents As String = String.Empty
            Dim sServerFileNameTrimmed As String = String.Empty
            Dim sLocalFileName As String = String.Empty
            Dim buffer(2048) As Byte
            Dim Read As Boolean = True 'true if reader is active and has more data to read, false when EOF
            Dim bytes As Integer, iSplitPos As Integer

            If Not File.Exists(sLocalFilePath) Then Throw New Exception("Specified local file does not exist")

            If sServerFileName Is Nothing Then sServerFileName = String.Empty
            sLocalFileName = System.IO.Path.GetFileName(sLocalFilePath)

            If sServerFileName.Length > 0 Then
                sServerFileNameTrimmed = sServerFileName
            Else
                sServerFileNameTrimmed = System.IO.Path.GetFileName(sLocalFilePath)
                ' The default name cuts at the first dot: "report.final.txt" becomes "report.zip",
                ' and "readme" with no dot becomes "readme.zip".
                iSplitPos = sServerFileNameTrimmed.IndexOf(".")
                If iSplitPos > -1 Then
                    sServerFileNameTrimmed = sServerFileNameTrimmed.Substring(0, iSplitPos) & ".zip"
                Else
                    sServerFileNameTrimmed &= ".zip"
                End If

            End If

            'Delete file on server if it exists
            'Test Result: The ability to delete files on the server may require a certain permissions level
            Dim fileExistChk As BasicRetStruct


            ' Removes an existing server copy first; a refused delete aborts through the outer
            ' Catch.
            fileExistChk = ServerFileExists(sServerDirectoryName, sServerFileNameTrimmed)
            If fileExistChk.ReturnCode Then
                FTPReq = CType(WebRequest.Create(sURIDir & "/" & sServerFileNameTrimmed), FtpWebRequest)
                SetFTPReqProps(FTPReq)
                FTPReq.Method = WebRequestMethods.Ftp.DeleteFile

                Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                    Using oResStream As Object = oFTPResp.GetResponseStream(), sr As Object = New StreamReader(CType(oResStream, Stream))
                        sFTPContents = sr.ReadToEnd()
                    End Using
                End Using 'oFTPResp
            End If


            'Upload file to server
            FTPReq = CType(WebRequest.Create(sURIDir & "/" & sServerFileNameTrimmed), FtpWebRequest)
            SetFTPReqProps(FTPReq)
            FTPReq.Method = WebRequestMethods.Ftp.UploadFile


            ' The request stream is opened before compression starts, so the data connection stays
            ' open while the package is built.
            Using oReqStream As Stream = FTPReq.GetRequestStream()

                'Add local file to zip package in memory
                Using ms As New MemoryStream()
                    ' Disposing the Package at its End Using completes the zip contents in ms.
                    ' Reading ms before that point would yield an incomplete archive, which is why
                    ' the copy below comes after this block.
                    Using pkg As Package = Package.Open(ms, FileMode.Create, FileAccess.ReadWrite)

                        ' The single part is named after the local file's name inside the package.
                        Dim relUri As Uri = New Uri(".\" & sLocalFileName, UriKind.Relative)
                        Dim partUri As Uri = PackUriHelper.CreatePartUri(relUri)
                        ' The part has an empty content type and Normal compression; Package adds
                        ' its own content-types entry alongside it.
                        Dim pkgPart As PackagePart = pkg.CreatePart(partUri, "", CompressionOption.Normal)

                        Using fileStream As New FileStream(sLocalFilePath, FileMode.Open, FileAccess.Read)
                            Using destination As Stream = pkgPart.GetStream()
                                CopyStream(fileStream, destination)
                            End Using
                        End Using
                    End Using

                    ' Writing left the position at the end of ms. Without rewinding, the first
                    ' Read returns 0 and an empty file is uploaded.
                    ms.Position = 0
                    Using oBinRdr As BinaryReader = New BinaryReader(ms), oBinWtr As BinaryWriter = New BinaryWriter(oReqStream)
                        Do While Read
                            Array.Clear(buffer, 0, buffer.Length) 'empty buffer
                            bytes = oBinRdr.Read(buffer, 0, buffer.Length)

                            If bytes > 0 Then
                                oBinWtr.Write(buffer, 0, bytes)
                            Else
                                Read = False
                            End If
                        Loop
                    End Using
                End Using
            End Using

            'Below functionality may be useful as part of a future publishing process that needs to receive confirmation of receipt from remote site
            Using oFTPResp As Object = CType(FTPReq.GetResponse(), FtpWebResponse)
                Using oResStream As Object = oFTPResp.GetResponseStream(), sRdr As Object = New StreamReader(CType(oResStream, Stream))
                    sFTPContents = sRdr.ReadToEnd()
                End Using
            End Using

            'Confirm that file actually did get uploaded to server
            baseRet = ServerFileExists(sServerDirectoryName, sServerFileNameTrimmed)
            ' As in UploadFile, the confirmation check's result replaces baseRet entirely.
            If Not baseRet.ReturnCode Then baseRet.Errors = "Unable to write file to server"


        Catch ex As Exception
            baseRet.Errors = sErrStr & "; " & ex.Message
        End Try

        Return baseRet

    End Function

    ''' <summary>
    ''' Copies in 4096-byte chunks until Read returns 0, writing only the bytes actually read each
    ''' time.
    ''' </summary>
    Private Shared Sub CopyStream(source As Stream, target As Stream)
        Dim buf(4095) As Byte
        Dim bytesRead As Integer = 0
        bytesRead = source.Read(buf, 0, 4096)
        While bytesRead > 0
            target.Write(buf, 0, bytesRead)
            bytesRead = source.Read(buf, 0, 4096)
        End While
    End Sub

    Private Function GetFTPDirectoryAddr(sDirectoryName As String) As String
        Dim sURI As String

        sURI = "ftp://" & moSecureSettingsStruct.FTPServer
        ' Only one trailing slash is removed from the server value.
        If sURI.EndsWith("/") Then sURI = sURI.Substring(0, sURI.Length - 1)
        If moSecureSettingsStruct.FTPPort > 0 Then sURI &= ":" & moSecureSettingsStruct.FTPPort
        ' A Nothing directory name throws here, and each public caller turns that into Errors.
        If sDirectoryName.Length > 0 Then sURI &= "/" & sDirectoryName

        Return sURI

    End Function

    Private Function GetFTPFileAddr(ByVal sDirectoryName As String, ByVal sFileName As String) As String
        Dim sURI As String

        sURI = "ftp://" & moSecureSettingsStruct.FTPServer
        If sURI.EndsWith("/") Then sURI = sURI.Substring(0, sURI.Length - 1)
        If moSecureSettingsStruct.FTPPort > 0 Then sURI &= ":" & moSecureSettingsStruct.FTPPort
        sURI &= "/"
        If sDirectoryName.Length > 0 Then sURI &= sDirectoryName & "/"
        sURI &= sFileName

        Return sURI

    End Function

    ''' <summary>
    ''' Applies the shared settings to each new request; every public method calls it before setting
    ''' Method.
    ''' </summary>
    Private Sub SetFTPReqProps(ByRef oFTPReq As FtpWebRequest)
        If moSecureSettingsStruct.UseProxy Then oFTPReq.Proxy = moProxy
        If moSecureSettingsStruct.FTPUseSSL Then oFTPReq.EnableSsl = True
        ' Closes the control connection after each request, so every call logs in afresh and no
        ' connection state carries over between calls.
        oFTPReq.KeepAlive = False
        ' Credentials are set only for a non-empty user; otherwise FtpWebRequest falls back to its
        ' default anonymous login. The raw FTPUser field is read here, so it must not be Nothing.
        If moSecureSettingsStruct.FTPUser.Length > 0 Then oFTPReq.Credentials = New System.Net.NetworkCredential(moSecureSettingsStruct.FTPUser, moSecureSettingsStruct.FTPPwd)
    End Sub


    ''' <summary>
    ''' Accepts a server certificate only when SslPolicyErrors is None. Any name mismatch, chain
    ''' error or missing certificate makes the SSL connection fail.
    ''' </summary>
    Private Function ValidateCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function



End Class
