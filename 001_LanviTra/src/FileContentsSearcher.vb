' Searches a directory tree either for file names matching a pattern or for files whose contents
' contain a term, and returns the matching paths. The content search is a producer–consumer
' pipeline over shared singleton queues: ListDirs walks the tree into the directory list, and
' ListFiles drains it and sorts each file by extension into Office, PDF or text queues. Worker
' threads drain those queues and add matches to the result list. Each stage runs on its own thread
' and signals completion through a Boolean flag, which downstream stages check once their queue is
' empty, and SearchFileContents polls all six flags before reading the results. StartDir and
' SearchTerm must be set first, and only ClearAll empties the shared queues.
Imports System.IO

Public Class FileContentsSearcher
    ''' <summary>
    ''' Created by Instance on first access and returned on every later access.
    ''' </summary>
    Private Shared moInstance As FileContentsSearcher


    Private msStartDir As String = String.Empty
    Private msSearchTerm As String = String.Empty
    ''' <summary>
    ''' These fields hold the shared SearchFileList singletons, so all threads in this class and all
    ''' callers of Instance work on the same queues. Every access from the worker threads is wrapped
    ''' in SyncLock on the list object itself.
    ''' </summary>
    Private moSearchFileListDir As SearchFileList.SearchFileListDir = SearchFileList.SearchFileListDir.Instance
    Private moSearchFileListText As SearchFileList.SearchFileListText = SearchFileList.SearchFileListText.Instance
    Private moSearchFileListOffice As SearchFileList.SearchFileListOffice = SearchFileList.SearchFileListOffice.Instance
    Private moSearchFileListPDF As SearchFileList.SearchFileListPDF = SearchFileList.SearchFileListPDF.Instance
    Private moSearchFileResultList As SearchFileList.SearchFileResultList = SearchFileList.SearchFileResultList.Instance
    ''' <summary>
    ''' Extensions whose files ListFiles keeps out of the text queue.
    ''' </summary>
    Private moBinaryExtList As List(Of String)

    ''' <summary>
    ''' Completion flags, one per pipeline stage. Each worker sets its own flag after its loop, even
    ''' after an exception, and SearchFileContents waits until all six are True.
    ''' </summary>
    Private mbDirListComplete As Boolean
    Private mbFileListComplete As Boolean
    Private mbOfficeSearchComplete As Boolean
    Private mbTextFile1SearchComplete As Boolean
    Private mbTextFile2SearchComplete As Boolean
    Private mbPDFSearchComplete As Boolean


    Public Shared ReadOnly Property Instance() As FileContentsSearcher
        Get
            If (moInstance Is Nothing) Then
                moInstance = New FileContentsSearcher()
            End If
            Return moInstance
        End Get
    End Property


    ''' <summary>
    ''' Fills the binary extension list; entries must stay lowercase with a leading dot to match
    ''' Path.GetExtension(...).ToLower in ListFiles.
    ''' </summary>
    Sub New()
        moBinaryExtList = New List(Of String)
        moBinaryExtList.Add(".7z")
        moBinaryExtList.Add(".bin")
        moBinaryExtList.Add(".bmp")
        moBinaryExtList.Add(".chm")
        moBinaryExtList.Add(".class")
        moBinaryExtList.Add(".cpl")
        moBinaryExtList.Add(".dll")
        moBinaryExtList.Add(".dmp")
        moBinaryExtList.Add(".drv")
        moBinaryExtList.Add(".ear")
        moBinaryExtList.Add(".evtx")
        moBinaryExtList.Add(".exe")
        moBinaryExtList.Add(".gif")
        moBinaryExtList.Add(".idb")
        moBinaryExtList.Add(".ilk")
        moBinaryExtList.Add(".jar")
        moBinaryExtList.Add(".jpg")
        moBinaryExtList.Add(".msc")
        moBinaryExtList.Add(".msi")
        moBinaryExtList.Add(".ncb")
        moBinaryExtList.Add(".obj")
        moBinaryExtList.Add(".ocx")
        moBinaryExtList.Add(".ost")
        moBinaryExtList.Add(".pch")
        moBinaryExtList.Add(".pdb")
        moBinaryExtList.Add(".png")
        moBinaryExtList.Add(".pst")
        moBinaryExtList.Add(".rar")
        moBinaryExtList.Add(".sys")
        moBinaryExtList.Add(".tif")
        moBinaryExtList.Add(".tlb")
        moBinaryExtList.Add(".tlh")
        moBinaryExtList.Add(".war")
        moBinaryExtList.Add(".zip")
    End Sub

    ''' <summary>
    ''' Starting search dir
    ''' </summary>
    Public Property StartDir() As String
        Get
            If Me.msStartDir Is Nothing Then Return String.Empty
            Return Me.msStartDir
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                Me.msStartDir = String.Empty
            Else
                Me.msStartDir = value.Trim
                ' A bare drive such as "C:" becomes "C:\", so directory listing starts at the
                ' drive root rather than at the current directory on that drive.
                If Me.msStartDir.Length = 2 AndAlso Me.msStartDir.Substring(1, 1) = ":" Then
                    Me.msStartDir &= Path.DirectorySeparatorChar
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The search term.
    ''' </summary>
    Public Property SearchTerm() As String
        Get
            If Me.msSearchTerm Is Nothing Then Return String.Empty
            Return Me.msSearchTerm
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                Me.msSearchTerm = String.Empty
            Else
                ' Trimmed so surrounding spaces never become part of the file pattern or the
                ' content term.
                Me.msSearchTerm = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True and the full paths of files whose names match SearchTerm, used as a GetFiles
    ''' wildcard pattern such as "*.txt", in StartDir and every subdirectory found by ListDirs.
    ''' Returns False with an empty list when either property is empty; sErrors is set only if the
    ''' outer block throws.
    ''' </summary>
    Public Function SearchFileNames(ByRef oFileList As List(Of String), ByRef sErrors As String) As Boolean

        oFileList = New List(Of String)

        If Me.msStartDir.Length > 0 And Me.msSearchTerm.Length > 0 Then
            Try
                Dim folders As List(Of String) = New List(Of String)
                Dim folder As String = String.Empty
                Dim oFile As IO.FileInfo
                Dim dirInfo As IO.DirectoryInfo

                oFileList = New List(Of String)

                ' ListDirs runs synchronously here, so the directory list is complete before it is
                ' read.
                ListDirs()

                For Each folder In moSearchFileListDir.GetAllEntries()
                    Try
                        dirInfo = New IO.DirectoryInfo(folder)
                        ' A folder that cannot be listed is skipped by the inner catch, so the
                        ' remaining folders are still searched.
                        For Each oFile In dirInfo.GetFiles(Me.msSearchTerm)
                            oFileList.Add(oFile.FullName)
                        Next
                    Catch ex As Exception
                    End Try
                Next

                SearchFileNames = True

            Catch ex As Exception
                sErrors = ex.Message
            End Try

        End If

    End Function

    ''' <summary>
    ''' Runs the threaded content search and returns the result list's entries with True, or False
    ''' with an empty list when StartDir or SearchTerm is empty. The call blocks until every worker
    ''' has set its flag.
    ''' </summary>
    Public Function SearchFileContents(ByRef oFileList As List(Of String), ByRef sErrors As String) As Boolean

        oFileList = New List(Of String)

        If Me.msStartDir.Length > 0 And Me.msSearchTerm.Length > 0 Then
            Try
                Dim sFileName As String = String.Empty

                ' Flags must be reset before the threads start; a flag left True by an earlier run
                ' would let consumers stop before their producer finishes.
                Me.mbDirListComplete = False
                Me.mbFileListComplete = False
                Me.mbOfficeSearchComplete = False
                Me.mbTextFile1SearchComplete = False
                Me.mbTextFile2SearchComplete = False
                Me.mbPDFSearchComplete = False

                Dim myThreadList As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.ListDirs)
                ' Apartment state has to be set before Start, so each of the six threads gets STA
                ' here.
                myThreadList.SetApartmentState(Threading.ApartmentState.STA)
                myThreadList.Start()

                Dim myThreadList2 As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.ListFiles)
                myThreadList2.SetApartmentState(Threading.ApartmentState.STA)
                myThreadList2.Start()

                Dim myThreadOffice As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.SearchOfficeFiles)
                myThreadOffice.SetApartmentState(Threading.ApartmentState.STA)
                myThreadOffice.Start()

                Dim myThreadText1 As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.SearchTextFiles)
                myThreadText1.SetApartmentState(Threading.ApartmentState.STA)
                ' The two text workers drain the same text queue; this one gets 1, so it sets
                ' mbTextFile1SearchComplete.
                myThreadText1.Start(1)

                Dim myThreadText2 As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.SearchTextFiles, 2)
                myThreadText2.SetApartmentState(Threading.ApartmentState.STA)
                ' Started without an argument, so SearchTextFiles receives Nothing converted to 0
                ' and its Else branch sets mbTextFile2SearchComplete.
                myThreadText2.Start()

                Dim myThreadPDF As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.SearchPDFFiles)
                myThreadPDF.SetApartmentState(Threading.ApartmentState.STA)
                myThreadPDF.Start()

                ' Polls every 100 ms and ends only once all six flags are True, which each worker
                ' ensures by setting its flag outside its Try.
                While Me.mbDirListComplete = False Or Me.mbFileListComplete = False Or Me.mbOfficeSearchComplete = False Or Me.mbTextFile1SearchComplete = False Or Me.mbTextFile2SearchComplete = False Or Me.mbPDFSearchComplete = False
                    Threading.Thread.Sleep(100)
                End While

                If Me.moSearchFileResultList.GetAllEntries IsNot Nothing Then
                    oFileList = Me.moSearchFileResultList.GetAllEntries()
                End If

                SearchFileContents = True

            Catch ex As Exception
                sErrors = ex.Message
            End Try

        End If

    End Function

    ''' <summary>
    ''' Consumer for the text queue, run by two threads at once; iThreadNum only selects which
    ''' completion flag is set. Each path is tested with SearchFileForString and matches go to the
    ''' result list. On an empty queue it sleeps 50 ms and retries until ListFiles has finished.
    ''' </summary>
    Private Sub SearchTextFiles(ByVal iThreadNum As Integer)
        Try
            Dim bDone As Boolean = True
            Dim sFilePath As String = String.Empty

            While bDone
                ' Read the done flag before taking an entry, so an empty list seen afterwards is final.
                Dim bListComplete As Boolean = Me.mbFileListComplete
                SyncLock Me.moSearchFileListText
                    sFilePath = Me.moSearchFileListText.GetNextEntry()
                End SyncLock
                If sFilePath.Length > 0 Then
                    If SearchFileForString(sFilePath, Me.msSearchTerm) = True Then
                        SyncLock Me.moSearchFileResultList
                            Me.moSearchFileResultList.AddEntry(sFilePath)
                        End SyncLock
                    End If
                Else
                    ' Stop only when the queue was empty and ListFiles had already finished before
                    ' the dequeue; otherwise more files may still arrive.
                    If bListComplete = True Then
                        bDone = False
                    Else
                        Threading.Thread.Sleep(50)
                    End If
                End If
            End While

        Catch ex As Exception

        End Try

        If iThreadNum = 1 Then
            Me.mbTextFile1SearchComplete = True
        Else
            Me.mbTextFile2SearchComplete = True
        End If

    End Sub

    ''' <summary>
    ''' Consumer for the Office queue: a file that passes FilterParser.IsParseable is searched with
    ''' FilterParser.SearchForString, and matches go to the result list. The per-file catch keeps
    ''' one failing file from ending the loop. Here the ListFiles flag is read after an empty
    ''' dequeue, not before it.
    ''' </summary>
    Private Sub SearchOfficeFiles()
        Try
            Dim bDone As Boolean = True
            Dim sFilePath As String = String.Empty

            While bDone
                SyncLock Me.moSearchFileListOffice
                    sFilePath = Me.moSearchFileListOffice.GetNextEntry()
                End SyncLock
                If sFilePath.Length > 0 Then
                    Try
                        If CTCSUtils.FilterParser.IsParseable(sFilePath) Then
                            If CTCSUtils.FilterParser.SearchForString(sFilePath, Me.msSearchTerm) = True Then
                                SyncLock Me.moSearchFileResultList
                                    Me.moSearchFileResultList.AddEntry(sFilePath)
                                End SyncLock
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    If Me.mbFileListComplete = True Then
                        bDone = False
                    Else
                        Threading.Thread.Sleep(50)
                    End If
                End If
            End While

        Catch ex As Exception

        End Try
        Me.mbOfficeSearchComplete = True
    End Sub

    ''' <summary>
    ''' Consumer for the PDF queue, working the same way as SearchOfficeFiles and signalling through
    ''' mbPDFSearchComplete.
    ''' </summary>
    Private Sub SearchPDFFiles()
        Try
            Dim bDone As Boolean = True
            Dim sFilePath As String = String.Empty

            While bDone
                SyncLock Me.moSearchFileListPDF
                    sFilePath = Me.moSearchFileListPDF.GetNextEntry()
                End SyncLock
                If sFilePath.Length > 0 Then
                    Try
                        If CTCSUtils.FilterParser.IsParseable(sFilePath) Then
                            If CTCSUtils.FilterParser.SearchForString(sFilePath, Me.msSearchTerm) = True Then
                                SyncLock Me.moSearchFileResultList
                                    Me.moSearchFileResultList.AddEntry(sFilePath)
                                End SyncLock
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    If Me.mbFileListComplete = True Then
                        bDone = False
                    Else
                        Threading.Thread.Sleep(50)
                    End If
                End If
            End While

        Catch ex As Exception

        End Try
        Me.mbPDFSearchComplete = True
    End Sub


    ''' <summary>
    ''' Middle stage: takes directories from the directory list and routes each file they directly
    ''' contain by lowercase extension. Subdirectories are not recursed here because ListDirs
    ''' already queues every one of them. A directory that cannot be listed is skipped, and the loop
    ''' ends once the list is empty and ListDirs had finished.
    ''' </summary>
    Private Sub ListFiles()
        Try
            Dim bDone As Boolean = True
            Dim sFilePath As String = String.Empty
            Dim sFileName As String = String.Empty
            Dim sExt As String = String.Empty

            While bDone
                ' Read the done flag before taking an entry, so an empty list seen afterwards is final.
                Dim bListComplete As Boolean = Me.mbDirListComplete
                SyncLock Me.moSearchFileListDir
                    sFilePath = Me.moSearchFileListDir.GetNextEntry()
                End SyncLock
                If sFilePath.Length > 0 Then
                    Try
                        For Each sFileName In System.IO.Directory.GetFiles(sFilePath)

                            sExt = System.IO.Path.GetExtension(sFileName).ToLower

                            ' Example: "Report.DOCX" gives ".docx" and goes to the Office queue;
                            ' "image.PNG" gives ".png", which is in the binary list, so it is
                            ' dropped; "notes" with no extension gives "" and goes to the text
                            ' queue.
                            If sExt = ".doc" Or sExt = ".docx" Or sExt = ".dot" Or sExt = ".xls" Or sExt = ".xlsx" Or sExt = ".xlsm" Or sExt = ".ppt" Or sExt = ".pptx" Then
                                'add office files
                                SyncLock Me.moSearchFileListOffice
                                    Me.moSearchFileListOffice.AddEntry(sFileName)
                                End SyncLock
                            ElseIf sExt = ".pdf" Then
                                'add PDF files
                                SyncLock Me.moSearchFileListPDF
                                    Me.moSearchFileListPDF.AddEntry(sFileName)
                                End SyncLock
                            ElseIf Me.moBinaryExtList.Contains(sExt) = False Then
                                'add text files
                                SyncLock Me.moSearchFileListText
                                    Me.moSearchFileListText.AddEntry(sFileName)
                                End SyncLock
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Else
                    If bListComplete = True Then
                        bDone = False
                    Else
                        Threading.Thread.Sleep(50)
                    End If
                End If
            End While

        Catch ex As Exception

        End Try
        Me.mbFileListComplete = True
    End Sub

    ''' <summary>
    ''' Breadth-first walk: StartDir and its immediate subdirectories go to the directory list, and
    ''' the subdirectories also go to the to-do queue. Each directory taken from to-do has its
    ''' children added to both, so directories below StartDir reach the directory list as they are
    ''' discovered. Ends when to-do is empty.
    ''' </summary>
    Private Sub ListDirs()
        Try
            Dim bDone As Boolean = True
            Dim sCurDir As String = String.Empty
            Dim sFilePath As String = String.Empty

            Dim myFoldersToDO As SearchFileList.SearchFileListToDoDir = SearchFileList.SearchFileListToDoDir.Instance

            'just in case
            SyncLock Me.moSearchFileListDir
                ' StartDir itself goes in first so its own files are listed, and ListFiles can
                ' start consuming as soon as this lock is released.
                Me.moSearchFileListDir.AddEntry(Me.msStartDir)
                For Each sFilePath In System.IO.Directory.GetDirectories(Me.msStartDir)
                    Me.moSearchFileListDir.AddEntry(sFilePath)
                Next
            End SyncLock
            SyncLock myFoldersToDO
                For Each sFilePath In System.IO.Directory.GetDirectories(Me.msStartDir)
                    myFoldersToDO.AddEntry(sFilePath)
                Next
            End SyncLock

            While bDone
                sCurDir = String.Empty
                SyncLock myFoldersToDO
                    sCurDir = myFoldersToDO.GetNextEntry
                End SyncLock
                ' An empty to-do queue means every discovered directory has been expanded, since
                ' only this method adds to that queue.
                If sCurDir.Length = 0 Then
                    bDone = False
                Else
                    SyncLock Me.moSearchFileListDir
                        Try
                            ' Children are listed once per target list; an unreadable directory
                            ' throws inside either block and is simply not expanded.
                            For Each sFilePath In System.IO.Directory.GetDirectories(sCurDir)
                                Me.moSearchFileListDir.AddEntry(sFilePath)
                            Next
                        Catch ex As Exception
                        End Try
                    End SyncLock
                    SyncLock myFoldersToDO
                        Try
                            For Each sFilePath In System.IO.Directory.GetDirectories(sCurDir)
                                myFoldersToDO.AddEntry(sFilePath)
                            Next
                        Catch ex As Exception
                        End Try
                    End SyncLock
                End If
            End While

        Catch ex As Exception

        End Try
        ' Set even after an exception so ListFiles does not wait forever.
        Me.mbDirListComplete = True
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test over the file read as text in blocks of 4097 chars (array
    ''' bounds 0 To 4096). Returns False for an empty or blank term, on any read error, or when no
    ''' block matches.
    ''' </summary>
    Private Function SearchFileForString(ByVal sPath As String, ByVal sSearchString As String) As Boolean
        If sSearchString Is Nothing Then sSearchString = String.Empty
        If sSearchString.Trim.Length = 0 Then Return False
        sSearchString = sSearchString.ToLower
        Dim iReadLen As Integer
        Dim iBuffSize As Integer = 512
        Dim oBuffer(0 To (iBuffSize * 8)) As Char
        Dim strCur As String = String.Empty
        Dim strPrev As String = String.Empty
        Dim strSearch As String = String.Empty
        Try
            Using oStreamReader As StreamReader = New StreamReader(sPath)
                While oStreamReader.EndOfStream = False
                    ' ReadBlock fills the whole buffer unless the stream ends, so only the last
                    ' block can be shorter.
                    iReadLen = oStreamReader.ReadBlock(oBuffer, 0, oBuffer.Length)
                    strCur = New String(oBuffer, 0, iReadLen)
                    strCur = strCur.ToLower
                    If strCur.IndexOf(sSearchString) > -1 Then
                        Return True
                    End If
                    'search the the 1024 bytes across the blocks
                    If strPrev.Length > iBuffSize Then
                        strSearch = strPrev.Substring((strPrev.Length - iBuffSize), iBuffSize)
                    Else
                        strSearch = strPrev
                    End If
                    If strCur.Length > iBuffSize Then
                        strSearch &= strCur.Substring(0, iBuffSize)
                    Else
                        strSearch &= strCur
                    End If
                    If strSearch.IndexOf(sSearchString) > -1 Then
                        Return True
                    End If
                    ' Keeping only the previous block holds memory to two blocks whatever the file
                    ' size.
                    strPrev = strCur
                End While
            End Using
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Empties five shared lists; neither search method clears them, so queued entries and results
    ''' from an earlier run persist unless this is called first.
    ''' </summary>
    Public Sub ClearAll()
        Me.moSearchFileListDir.ClearAll()
        Me.moSearchFileListText.ClearAll()
        Me.moSearchFileListOffice.ClearAll()
        Me.moSearchFileListPDF.ClearAll()
        Me.moSearchFileResultList.ClearAll()
    End Sub


End Class
