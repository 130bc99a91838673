' Three process-wide singletons: a table of in-progress request records keyed by request ID, a
' list of request IDs whose responses are in progress, and a logger. Callers store, look up and
' remove entries through the two accessors. Writes lock on the accessor instance, but reads and
' the existence checks before removal take no lock. LogOutput builds a pipe-separated line and
' writes it to the console and to a per-day, per-process file, then raises LoggedMsg.
' LogOutputGeneric is shared and writes to a per-second file in another directory, and the LogUtil
' constructor uses it to report its own setup failures.
Imports System.IO
Imports LanviTra

''' <summary>
''' Only Instance can create this class because the constructor is private, so every caller shares
''' one request table.
''' </summary>
Friend Class InProgRequestsAccessor
    Private Sub New()

    End Sub 'New

    ''' <summary>
    ''' moInstance is already created by its field initializer, so this check only creates an
    ''' instance if that field were cleared.
    ''' </summary>
    Friend Shared ReadOnly Property Instance() As InProgRequestsAccessor
        Get
            If moInstance Is Nothing Then moInstance = New InProgRequestsAccessor
            Return moInstance
        End Get
    End Property


    ''' <summary>
    ''' Returns the same Hashtable the accessor writes to, not a snapshot, so callers see entries
    ''' added later and can change the table without taking the lock.
    ''' </summary>
    Friend Function GetInProgressRequests() As Hashtable
        Return moInProgressRequestsHT
    End Function '[GetInProgressRequests]

    ''' <summary>
    ''' Returns True with the stored record when the ID is present. Otherwise it returns False with
    ''' a freshly constructed default record, so the ByRef argument is always assigned.
    ''' </summary>
    Friend Function GetInProgressRequest(ByVal sReqID As String, ByRef oInProgRequestStruct As Common.InProgRequestStruct) As Boolean
        Dim bRetVal As Boolean
        oInProgRequestStruct = New Common.InProgRequestStruct
        If moInProgressRequestsHT(sReqID) IsNot Nothing Then
            oInProgRequestStruct = CType(moInProgressRequestsHT(sReqID), Common.InProgRequestStruct)
            bRetVal = True
        End If
        Return bRetVal
    End Function


    ''' <summary>
    ''' The Hashtable indexer adds or replaces, so storing a second record with the same RequestID
    ''' overwrites the first. Errors such as a Nothing key are swallowed.
    ''' </summary>
    Friend Sub SetInProgressRequest(ByVal oVal As Common.InProgRequestStruct)
        Try
            SyncLock (Me)
                moInProgressRequestsHT(oVal.RequestID) = oVal
            End SyncLock
        Catch ex As Exception
            'dont care
        End Try
    End Sub '[SetInProgressRequest]

    ''' <summary>
    ''' An ID that is not present is ignored. The ContainsKey check runs before the lock is taken.
    ''' </summary>
    Friend Sub RemoveInProgressRequest(ByVal sReqID As String)
        Try
            If moInProgressRequestsHT.ContainsKey(sReqID) Then
                SyncLock (Me)
                    moInProgressRequestsHT.Remove(sReqID)
                End SyncLock
            End If

        Catch ex As Exception
            'dont care
        End Try
    End Sub '[RemoveInProgressRequest]

    ''' <summary>
    ''' Created when the type initializes, so Instance returns this object from its first call.
    ''' </summary>
    Private Shared moInstance As New InProgRequestsAccessor
    Private moInProgressRequestsHT As New Hashtable
End Class 'InProgRequestsAccessor

''' <summary>
''' Singleton set of request IDs. Add keeps the list free of duplicates.
''' </summary>
Friend Class InProgResponsesAccessor
    Private Sub New()

    End Sub 'New

    Friend Shared ReadOnly Property Instance() As InProgResponsesAccessor
        Get
            ' This field has no initializer, so the instance is created on the first Instance
            ' access.
            If moInstance Is Nothing Then moInstance = New InProgResponsesAccessor
            Return moInstance
        End Get
    End Property

    ''' <summary>
    ''' Hands out the live list, so enumerating it while another thread adds or removes can fail.
    ''' </summary>
    Friend Function GetInProgressResponses() As List(Of String)
        Return moInProgRespList
    End Function '[GetInProgressResponses]

    ''' <summary>
    ''' The list matches strings by value, so any copy of the same ID counts as present.
    ''' </summary>
    Friend Function InProgressResponseExists(ByVal sReqID As String) As Boolean
        Dim bRetVal As Boolean
        If moInProgRespList.Contains(sReqID) Then
            bRetVal = True
        End If
        Return bRetVal
    End Function


    ''' <summary>
    ''' The duplicate check and the Add run under the same lock, so two threads adding the same ID
    ''' leave a single entry.
    ''' </summary>
    Friend Sub AddInProgressResponse(ByVal sVal As String)
        Try
            SyncLock (Me)
                If Not moInProgRespList.Contains(sVal) Then
                    moInProgRespList.Add(sVal)
                End If
            End SyncLock
        Catch ex As Exception
            'dont care
        End Try
    End Sub '[AddInProgressResponse]

    ''' <summary>
    ''' Remove deletes the first match. Because AddInProgressResponse never stores duplicates, that
    ''' is the only match.
    ''' </summary>
    Friend Sub RemoveInProgressResponse(ByVal sVal As String)
        Try
            If moInProgRespList.Contains(sVal) Then
                SyncLock (Me)
                    moInProgRespList.Remove(sVal)
                End SyncLock
            End If
        Catch ex As Exception
            'dont care
        End Try
    End Sub '[RemoveInProgressResponse]

    Private Shared moInstance As InProgResponsesAccessor
    Private moInProgRespList As New List(Of String)
End Class 'InProgResponsesAccessor

Public Class LogUtil
    ''' <summary>
    ''' Raised once per LogOutput call that gets past the level check, with the clamped level, the
    ''' process ID and the fully formatted line.
    ''' </summary>
    Public Event LoggedMsg(ByVal iLevel As Integer, ByVal iProcessID As Integer, ByVal sMessage As String)

    ''' <summary>
    ''' Both directory fields end up as the root data directory plus a trailing separator. If
    ''' reading it throws, the failure goes to the shared file log and both fields stay Nothing.
    ''' </summary>
    Private Sub New()
        Dim sStep As String = String.Empty
        Try
            sStep = "Reading config file for base settings"
            Dim sError As String = String.Empty
            msRootDataDirectory = LanviTra.Common.GetRootDataDirectory(sError) & Path.DirectorySeparatorChar
            msBaseDirectoryName = msRootDataDirectory
        Catch ex As Exception
            LogOutputGeneric("Error instantiating LogUtil: " & sStep & "; " & ex.Message)
        End Try
    End Sub


    Public Shared ReadOnly Property Instance() As LogUtil
        Get
            If moInstance Is Nothing Then moInstance = New LogUtil
            Return moInstance
        End Get
    End Property

    ''' <summary>
    ''' The setter clamps the value into 1 to 4, so 7 is stored as 4 and 0 as 1. Assignments are
    ''' made under the instance lock.
    ''' </summary>
    Public Property LogLevel() As Integer
        Get
            Return miLogLevel
        End Get
        Set(ByVal iVal As Integer)
            If iVal > 4 Then iVal = 4
            If iVal < 1 Then iVal = 1

            If iVal <> 2 And
              iVal <> 3 And
              iVal <> 4 Then
                iVal = 1
            End If

            SyncLock Me
                miLogLevel = iVal
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Levels above 4 return at once without logging. Levels below 1 are kept and written as Error,
    ''' so 0 is logged the same as 1.
    ''' </summary>
    Public Sub LogOutput(ByVal iLevel As Integer, ByVal sMessage As String)
        Dim iMaxLevel As Integer = 4
        If iLevel > iMaxLevel Then Exit Sub

        Dim sStep As String = String.Empty
        Try
            Dim sDirectory As String = String.Empty
            Dim sFile As String

            Dim oDateTime As DateTime
            Dim oStringBuilder As System.Text.StringBuilder

            sStep = "Constructing directory name from current date"
            oDateTime = Now.ToUniversalTime
            ' Builds the day folder name from the UTC date as the four-digit year, then a
            ' two-digit month and day. A month of 3 and a day of 7 append 03 and 07.
            sFile = oDateTime.Year
            If oDateTime.Month < 10 Then sFile += "0"
            sFile &= oDateTime.Month
            If oDateTime.Day < 10 Then sFile += "0"
            sFile &= oDateTime.Day

            ' Each day gets its own msgpeerlog subfolder under the base directory. Only the file
            ' name changes per process.
            sDirectory = msBaseDirectoryName _
                    & Path.DirectorySeparatorChar _
                    & "msgpeerlog" _
                    & Path.DirectorySeparatorChar _
                    & sFile _
                    & Path.DirectorySeparatorChar
            'log file name is constructed further down

            sStep = "Assembling message to be logged"
            Dim sFullMessage As String = String.Empty

            If iLevel >= 4 Then
                iLevel = 4
            End If
            If iLevel <= 1 Then
                iLevel = 1
            End If

            Dim sLevel As String = String.Empty
            Select Case iLevel
                Case 4
                    sLevel = "Verbose"
                Case 3
                    sLevel = "Info"
                Case 2
                    sLevel = "Warn"
                Case Else
                    sLevel = "Error"
            End Select

            oStringBuilder = New System.Text.StringBuilder
            ' The date and time strings follow the current culture's formats, applied to UTC time.
            oStringBuilder.Append(oDateTime.ToShortDateString & " " & oDateTime.ToLongTimeString)
            oStringBuilder.Append("|")
            oStringBuilder.Append(sLevel)
            oStringBuilder.Append("|")
            oStringBuilder.Append(Process.GetCurrentProcess.Id) 'entire log file is for a single EXE
            oStringBuilder.Append("|")
            ' The thread ID tells apart lines from concurrent callers in the same process's file.
            oStringBuilder.Append(Threading.Thread.CurrentThread.ManagedThreadId)
            oStringBuilder.Append("|")
            oStringBuilder.Append(sMessage)

            sFullMessage = oStringBuilder.ToString

            sStep = "Confirming that the current day's log directory has been created"
            Try
                ' A failure here is only reported through the generic log. The file write below
                ' then fails and is silently skipped.
                If Not IO.Directory.Exists(sDirectory) Then
                    IO.Directory.CreateDirectory(sDirectory)
                End If
            Catch ex As Exception
                LanviTra.LogUtil.LogOutputGeneric("Error creating directory: " & sDirectory & "; " & ex.Message)
            End Try

            ' The console write, file append and event run under one lock, so lines from different
            ' threads do not interleave and event order matches file order. Event handlers run
            ' while this lock is held.
            SyncLock Me
                sStep = "Logging the message to the console"
                Try
                    Console.WriteLine(sFullMessage)
                Catch ex As Exception
                    'dont care - may be running as service
                End Try

                sStep = "Logging the message to the log file"
                Dim oStreamWriter As StreamWriter = Nothing
                Try
                    ' The file is opened in append mode and closed for each message, named Server_
                    ' plus the process ID inside the day folder.
                    oStreamWriter = New StreamWriter(sDirectory _
                            & "Server_" & Process.GetCurrentProcess.Id _
                            & ".log", True)
                    oStreamWriter.WriteLine(sFullMessage)
                    oStreamWriter.Close()
                    oStreamWriter.Dispose()
                Catch ex As Exception
                    If oStreamWriter IsNot Nothing Then
                        Try
                            oStreamWriter.Close()
                            oStreamWriter.Dispose()
                        Catch exi As Exception
                            'dont care - closing the file failed...common error..see if it happens often
                        End Try
                    End If
                End Try

                sStep = "Raising the log event"
                Try
                    ' If one handler throws, the exception is swallowed and any later handlers are
                    ' not called for this message.
                    RaiseEvent LoggedMsg(iLevel, Process.GetCurrentProcess.Id, sFullMessage)
                Catch ex As Exception
                    'dont care
                End Try
            End SyncLock
        Catch ex As Exception
            'dont care
        End Try
    End Sub

    ''' <summary>
    ''' A shared method that works without an instance. It has no level filtering, no lock and no
    ''' event, and it looks up the root directory again on every call.
    ''' </summary>
    Public Shared Sub LogOutputGeneric(ByVal sMessage As String)
        Dim sStep As String = String.Empty
        Try
            Dim sDirectory As String = String.Empty
            Dim sError As String = String.Empty
            Dim sFile As String

            Dim sLogDir As String
            sStep = "Determining log directory name"
            sLogDir = LanviTra.Common.GetRootDataDirectory(sError) & Path.DirectorySeparatorChar


            Dim oDateTime As DateTime
            Dim oStringBuilder As System.Text.StringBuilder

            sStep = "Constructing directory name from current date"
            ' The timestamp in the line is UTC, but the folder and file names below come from
            ' local Now.
            oDateTime = Now.ToUniversalTime
            sFile = Now.Year
            If Now.Month < 10 Then sFile += "0"
            sFile &= Now.Month
            If Now.Day < 10 Then sFile += "0"
            sFile &= Now.Day

            ' Goes under a Log subfolder of the root rather than the msgpeerlog folder used by
            ' LogOutput.
            sDirectory = sLogDir _
                    & "Log" _
                    & Path.DirectorySeparatorChar _
                    & sFile _
                    & Path.DirectorySeparatorChar
            'log file name is constructed further down

            sStep = "Assembling message to be logged"
            Dim sFullMessage As String = String.Empty

            oStringBuilder = New System.Text.StringBuilder
            oStringBuilder.Append(oDateTime.ToShortDateString & " " & oDateTime.ToLongTimeString)
            oStringBuilder.Append("|")
            oStringBuilder.Append(Process.GetCurrentProcess.Id) 'entire log file is for a single EXE
            oStringBuilder.Append("|")
            oStringBuilder.Append(Threading.Thread.CurrentThread.ManagedThreadId)
            oStringBuilder.Append("|")
            oStringBuilder.Append(sMessage)

            sFullMessage = oStringBuilder.ToString

            sStep = "Constructing file name from current date"
            ' The file name extends the date with hour, minute and second plus _ and the process
            ' ID. Calls from one process within the same second append to one file, and a new file
            ' starts each second.
            oDateTime = Now.ToUniversalTime
            sFile = Now.Year
            If Now.Month < 10 Then sFile += "0"
            sFile &= Now.Month
            If Now.Day < 10 Then sFile += "0"
            sFile &= Now.Day
            If Now.Hour < 10 Then sFile += "0"
            sFile &= Now.Hour
            If Now.Minute < 10 Then sFile += "0"
            sFile &= Now.Minute
            If Now.Second < 10 Then sFile += "0"
            sFile &= Now.Second
            sFile += "_" & Process.GetCurrentProcess.Id

            sStep = "Confirming that the current day's log directory has been created"
            Try
                ' Creation failures are ignored here, unlike in LogOutput, because reporting them
                ' would route back into this same method.
                If Not IO.Directory.Exists(sDirectory) Then
                    IO.Directory.CreateDirectory(sDirectory)
                End If
            Catch ex As Exception
                'dont care
            End Try

            sStep = "Logging the message to the console"
            Try
                Console.WriteLine(sFullMessage)
            Catch ex As Exception
                'dont care - may be running as service
            End Try

            sStep = "Logging the message to the log file"
            Dim oStreamWriter As StreamWriter = Nothing
            Try
                ' Opened in append mode so that several messages in the same second share the
                ' file.
                oStreamWriter = New StreamWriter(sDirectory _
                        & sFile _
                        & ".log", True)
                oStreamWriter.WriteLine(sFullMessage)
                oStreamWriter.Close()
                oStreamWriter.Dispose()
            Catch ex As Exception
                If oStreamWriter IsNot Nothing Then
                    Try
                        oStreamWriter.Close()
                        oStreamWriter.Dispose()
                    Catch exi As Exception
                        'dont care - closing the file failed...common error..see if it happens often
                    End Try
                End If
            End Try

        Catch ex As Exception
            'dont care
        End Try
    End Sub

    Private Shared moInstance As New LogUtil
    ''' <summary>
    ''' Starts at 1, the lowest value the LogLevel setter allows.
    ''' </summary>
    Private miLogLevel As Integer = 1
    Private msRootDataDirectory As String
    Private msBaseDirectoryName As String
End Class 'LogUtil
