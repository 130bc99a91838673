' Writes client-side log lines to a per-process, per-day file under a root data directory that is
' read once, when the single shared instance is built. Callers go through Instance and then
' LogOutput. LogOutput first asks GetLogLevel, which looks up the instance and application in
' AppSettingsHT, and drops the message if its level number is above the configured one. A message
' that passes becomes one pipe-separated line, appended under a lock that serializes writers
' within the process. Failures are reported through LogUtil.LogOutputGeneric and never thrown to
' the caller.
Option Strict On
Option Explicit On

Imports LanviTra

Public Class ClientLogUtil

    Private Shared moInstance As ClientLogUtil

    ''' <summary>
    ''' Root of every log path, ending with a directory separator so the instance name can be
    ''' appended directly. If the constructor's lookup throws, it stays Nothing, and VB string
    ''' concatenation in LogOutput treats that as an empty string.
    ''' </summary>
    Private msRootDataDirectory As String

    ''' <summary>
    ''' Keyed by upper-cased "INSTANCE|APP" and holding the SessionEntry.AppSettingsStruct values
    ''' that GetLogLevel reads.
    ''' </summary>
    Private moAppSettingsHT As Hashtable
    ''' <summary>
    ''' Never hands out or stores Nothing: a missing or Nothing table is replaced by an empty one,
    ''' so lookups need no null check.
    ''' </summary>
    Friend Property AppSettingsHT() As Hashtable
        Get
            If moAppSettingsHT Is Nothing Then moAppSettingsHT = New Hashtable
            Return moAppSettingsHT
        End Get
        Set(ByVal Value As Hashtable)
            If Value Is Nothing Then
                moAppSettingsHT = New Hashtable
            Else
                moAppSettingsHT = Value
            End If
        End Set
    End Property

    Private Sub New()

        Dim sProc As String = String.Empty

        Try
            sProc = "Reading registry for base settings"

            Dim sStatus As String = String.Empty
            msRootDataDirectory = LanviTra.Common.GetRootDataDirectory(sStatus) & System.IO.Path.DirectorySeparatorChar

        Catch ex As Exception
            LogUtil.LogOutputGeneric(String.Concat("Error instantiating client logger: ", sProc, "; ", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Checks and creates under a lock on the type, so concurrent first calls still produce one
    ''' object; the private constructor makes this the only way in.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As ClientLogUtil
        Get
            SyncLock GetType(ClientLogUtil)
                If (moInstance Is Nothing) Then
                    moInstance = New ClientLogUtil
                End If
            End SyncLock
            Return moInstance
        End Get
    End Property

    Public Event LoggedMsg(ByVal iLevel As Integer, ByVal iOpType As Integer, ByVal sInstanceName As String, ByVal sAppName As String, ByVal iProcessID As Integer, ByVal sSessionID As String, ByVal sMessage As String)

    ''' <summary>
    ''' Returns Errors unless a settings entry exists for the pair. Names are upper-cased, so
    ''' lookups ignore case, and Nothing names become empty strings, so a call with no names looks
    ''' up the key "|".
    ''' </summary>
    Private Function GetLogLevel(ByVal sInstanceName As String, ByVal sAppName As String) As Constants.LogLevel

        GetLogLevel = Constants.LogLevel.Errors

        Dim oAppSettingsStruct As SessionEntry.AppSettingsStruct

        If moAppSettingsHT Is Nothing Then moAppSettingsHT = New Hashtable
        If sInstanceName Is Nothing Then sInstanceName = String.Empty
        If sAppName Is Nothing Then sAppName = String.Empty

        If moAppSettingsHT(sInstanceName.ToUpper & "|" & sAppName.ToUpper) IsNot Nothing Then

            oAppSettingsStruct = CType(moAppSettingsHT(sInstanceName.ToUpper & "|" & sAppName.ToUpper), SessionEntry.AppSettingsStruct)
            GetLogLevel = CType(oAppSettingsStruct.ClientLogLevel, Constants.LogLevel)

            If oAppSettingsStruct.ClientLogLevel > Constants.LogLevel.Verbose Then
                GetLogLevel = Constants.LogLevel.Verbose
            End If
            If oAppSettingsStruct.ClientLogLevel < Constants.LogLevel.Errors Then
                GetLogLevel = Constants.LogLevel.Errors
            End If
            ' Net effect: only Warnings, Info and Verbose pass through as stored, and any other
            ' stored value, including one out of range, yields Errors.
            If oAppSettingsStruct.ClientLogLevel <> Constants.LogLevel.Warnings And oAppSettingsStruct.ClientLogLevel <> Constants.LogLevel.Info And oAppSettingsStruct.ClientLogLevel <> Constants.LogLevel.Verbose Then
                GetLogLevel = Constants.LogLevel.Errors
            End If

        End If

    End Function

    Public Sub LogOutput(ByVal iLevel As Integer, ByVal iOpType As Integer, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sSessionID As String, ByVal sMessage As String)

        ' Filtering happens before any string or file work, so a suppressed message costs only the
        ' settings lookup. For example, a message at level 4 is dropped whenever the configured
        ' level's value is below 4.
        If iLevel > GetLogLevel(sInstanceName, sAppName) Then Exit Sub

        Dim sProc As String = String.Empty
        Dim oNow As DateTime
        Dim sTmStamp As String
        Dim sDirectory As String
        Dim sLevel As String
        Dim sOperationType As String
        Dim sLogLine As String
        Dim ex As Exception
        Dim oStrBuilder As System.Text.StringBuilder
        Dim oFileStream As IO.StreamWriter = Nothing

        Try
            sLogLine = String.Empty
            If sInstanceName Is Nothing Then sInstanceName = String.Empty
            If sAppName Is Nothing Then sAppName = String.Empty
            If sSessionID Is Nothing Then sSessionID = String.Empty
            ' Names are taken from the session ID only when one of them is empty and a session ID
            ' was given.
            If sInstanceName.Length = 0 Or sAppName.Length = 0 Then
                If sSessionID.Length > 0 Then
                    sProc = "Attempting to get instance name and app name from session ID"
                    LanviTra.Common.GetInstAndAppFromSessionID(sSessionID, sInstanceName, sAppName)
                End If
            End If

            sProc = "Constructing directory name from current date"
            oNow = Now
            ' The day folder and the line's timestamp both come from this one UTC moment, so they
            ' always agree.
            oNow = oNow.ToUniversalTime
            sTmStamp = CStr(oNow.Year)
            ' Pads month and day to two digits: month 3 and day 7 append "0307" to the four-digit
            ' year, so day folders sort by date.
            If oNow.Month < 10 Then sTmStamp &= "0"
            sTmStamp &= CStr(oNow.Month)
            If oNow.Day < 10 Then sTmStamp &= "0"
            sTmStamp &= CStr(oNow.Day)
            sDirectory = Me.msRootDataDirectory & sInstanceName & System.IO.Path.DirectorySeparatorChar & "ServerState" _
             & System.IO.Path.DirectorySeparatorChar & sAppName & System.IO.Path.DirectorySeparatorChar _
             & "Log" & System.IO.Path.DirectorySeparatorChar & sTmStamp & System.IO.Path.DirectorySeparatorChar

            sProc = "Assembling message to be logged"
            sLevel = String.Empty
            ' Clamps the level into the Errors..Verbose range before naming it. Values 4, 3 and 2
            ' become Verbose, Info and Warn, and anything else is written as Error.
            If iLevel >= Constants.LogLevel.Verbose Then iLevel = Constants.LogLevel.Verbose
            If iLevel <= Constants.LogLevel.Errors Then iLevel = Constants.LogLevel.Errors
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

            sOperationType = String.Empty
            ' Unknown operation types, including 0 and 1, are labelled Unspecified rather than
            ' rejected.
            Select Case iOpType
                Case 2
                    sOperationType = "ServerStartUp"
                Case 3
                    sOperationType = "ServerOperation"
                Case 4
                    sOperationType = "SessionMgmt"
                Case 5
                    sOperationType = "RoutineExecution"
                Case Else
                    sOperationType = "Unspecified"
            End Select

            oStrBuilder = New System.Text.StringBuilder
            ' Date and time text follow the current culture's formats, so the first field's layout
            ' depends on machine settings. After it come level, operation, process id, thread id,
            ' instance, app, session and message.
            oStrBuilder.Append(oNow.ToShortDateString & " " & oNow.ToLongTimeString)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sLevel)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sOperationType)
            oStrBuilder.Append("|")
            oStrBuilder.Append(System.Diagnostics.Process.GetCurrentProcess.Id)
            oStrBuilder.Append("|")
            oStrBuilder.Append(System.Threading.Thread.CurrentThread.ManagedThreadId)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sInstanceName)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sAppName)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sSessionID)
            oStrBuilder.Append("|")
            oStrBuilder.Append(sMessage)
            sLogLine = oStrBuilder.ToString

            sProc = "Confirming that the current day's log directory has been created"
            Try
                ' A failure here is reported and execution continues; the write below then fails
                ' inside its own handler.
                If Not System.IO.Directory.Exists(sDirectory) Then System.IO.Directory.CreateDirectory(sDirectory)
            Catch ex
                LogUtil.LogOutputGeneric(String.Concat("Error creating directory: ", sDirectory, "; ", ex.Message))
            End Try

            ' The lock serializes open, write and close among threads of this process. Other
            ' processes never share the file, because its name carries the process id.
            SyncLock Me
                sProc = "Logging the message to the log file"
                Try
                    oFileStream = New IO.StreamWriter(sDirectory & "Client_" & System.Diagnostics.Process.GetCurrentProcess.Id & ".log", True)
                    oFileStream.WriteLine(sLogLine)
                    oFileStream.Close()
                    oFileStream.Dispose()

                Catch ex2 As Exception
                    ' A write failure is dropped after the stream is closed, so logging problems
                    ' never reach the caller.
                    If oFileStream IsNot Nothing Then
                        Try
                            oFileStream.Close()
                            oFileStream.Dispose()
                        Catch ex3 As Exception
                        End Try
                    End If
                End Try


            End SyncLock

        Catch ex4 As Exception
            LogUtil.LogOutputGeneric(String.Concat("Error logging client message: ", sProc, "; ", ex4.Message))
        End Try

    End Sub

End Class
