Imports System.Net
Imports System.Xml
Imports System.Threading
Imports LanviTra.Common
Imports LanviTra.Constants
Imports CTSHost
Imports CyleRia
Imports System.IO
Imports System.Text

''' <summary>
''' Main class for the Msg Peer processing imlementation
''' </summary>
''' <remarks></remarks>
Public Class MsgWorker

#Region "Member Variables And Constants"
    ''' <summary>
    ''' Stop flag shared by all four service loops, which read this field directly rather than
    ''' through StopMode. StopProcessing sets it through the property, and ReadRequests and
    ''' AssignRequestProcessors also set it themselves when they cannot create their directories,
    ''' which ends every loop after its current pass and sleep.
    ''' </summary>
    Private mbStopMode As Boolean

    ''' <summary>
    ''' Pause in milliseconds between ReadRequests passes, set to 100 in StartProcessing and taken
    ''' after each post completes or fails.
    ''' </summary>
    Private miReqSvcSleepInterval As Integer
    ''' <summary>
    ''' Pause in milliseconds between AssignRequestProcessors passes (250 in StartProcessing); it
    ''' bounds how soon a newly written request or response file is noticed.
    ''' </summary>
    Private miRespSvcSleepInterval As Integer
    ''' <summary>
    ''' Once ReadRequests has seen three consecutive network errors, further ones are logged at most
    ''' once per this many seconds (900 in StartProcessing).
    ''' </summary>
    Private miIncreasedNetworkLogIntervalSecs As Integer
    ''' <summary>
    ''' The same throttle for errors the remote peer reports inside an otherwise successful reply,
    ''' spaced 20 seconds apart after the third consecutive one.
    ''' </summary>
    Private miIncreasedPeerIssueLogIntervalSecs As Integer
    ''' <summary>
    ''' Milliseconds AssembleChunkedRequests sleeps between scans of the chunk directories (500).
    ''' </summary>
    Private miChunkAssemblerSleepInterval As Integer
    Private miChunkDisassemblerSleepInterval As Integer

    ''' <summary>
    ''' Installation home from GetCTSIPCHome, trimmed, with a trailing directory separator appended
    ''' when it is missing.
    ''' </summary>
    Private msRootDirectory As String
    ''' <summary>
    ''' Root of all queue and log directories, always ending in a directory separator, so the
    ''' workers build paths as this value plus "inq", "outq" or "msgpeerlog" without adding a
    ''' separator in between.
    ''' </summary>
    Private msRootDataDirectory As String

    Private msServiceLogDirectory As String
    ''' <summary>
    ''' Logger from LogUtil.Instance(); the instance calls take a numeric level as their first
    ''' argument, while startup failures go through the shared LogOutputGeneric.
    ''' </summary>
    Private moLogUtil As LogUtil

    Private miDefaultReqPullTimeout As Integer
    Private miDefaultRespPushTimeout As Integer

    ''' <summary>
    ''' Clock allowance in seconds passed to AssumedReqProcessFailureTime and WriteNewRequests;
    ''' taken from PeerClockDiffAllowanceSecs when that converts to an integer, otherwise 360.
    ''' </summary>
    Private miPeerClockDiffAllowSecs As Integer

    ''' <summary>
    ''' Runtime type of CTSHost.HostWorker, captured once in StartProcessing and passed to
    ''' GetServerStatsFromSessionID when deciding whether a session's process should be killed.
    ''' </summary>
    Private moHostWorkerType As Type

    ''' <summary>
    ''' Shared map of requests being processed, keyed by upper-cased request ID.
    ''' AssignRequestProcessors adds entries, ProcessRequestRoutine stores the session ID on them,
    ''' and StopAnyInProgServers reads them to find external processes to kill.
    ''' </summary>
    Private moInProgRequestsAccessor As InProgRequestsAccessor

    ''' <summary>
    ''' Shared set of upper-cased request IDs whose responses are being posted; an entry keeps
    ''' AssignRequestProcessors from queueing a second PostRequestResponse for the same request.
    ''' </summary>
    Private moInProgResponsesAccessor As InProgResponsesAccessor

    ''' <summary>
    ''' Plain settings from GetMsgPeerConfigSettings; the code here reads BaseURL, ReqPullTimeout,
    ''' RespPushTimeout, UploadChunkSize, LocalFileRetentionDays and PeerClockDiffAllowanceSecs from
    ''' it.
    ''' </summary>
    Private moMsgPeerSettingsStruct As MsgPeerSettingsStruct
    ''' <summary>
    ''' Decrypted settings filled by FileCryptUtil.GetDecryptedMsgPeerSettings: user name and
    ''' password for every post, the PIN for the privacy check, proxy details, and the organisation
    ''' and machine codes used in msBaseURL.
    ''' </summary>
    Private moMsgPeerSecureSettingsStruct As MsgPeerSecureSettingsStruct

    ''' <summary>
    ''' Peer endpoint prefix in the form &lt;BaseURL&gt;/&lt;OrgCode&gt;/&lt;MachineCode&gt;/,
    ''' ending in a slash once StartProcessing has built it; page names such as
    ''' CTRetrieveRequests2.php are appended directly.
    ''' </summary>
    Private msBaseURL As String
    ''' <summary>
    ''' Proxy object passed to every DoPost call; it stays a new, empty WebProxy unless UseProxy is
    ''' set, in which case GetNetworkProxyFromStruct fills it.
    ''' </summary>
    Private moProxy As WebProxy

#End Region

    'Message posted if the process cannot write to an operational log
    Public Event PerformStop()

    ''' <summary>
    ''' Wraps mbStopMode; setting it True makes each service loop exit the next time it tests the
    ''' flag, which happens after its current pass and sleep.
    ''' </summary>
    Friend Property StopMode() As Boolean
        Get
            Return mbStopMode
        End Get
        Set(ByVal value As Boolean)
            mbStopMode = value
        End Set
    End Property


#Region "Public Methods"
    'Performs initialization and launches threads for file processing
    Public Sub StartProcessing()
        ' True here means the clock allowance setting was empty or could not be converted, so the
        ' 360-second default must be applied below.
        Dim bSuccess As Boolean = False
        Dim sProcessStatusMsg As String = String.Empty
        Dim iPeerClockDiffAllowSecsDefault As Integer
        Dim oHostWorker As HostWorker
        Dim oPrincipal As System.Security.Principal.WindowsPrincipal

        Dim sErrMsgRequest As String
        Dim sErrMsgResponse As String
        Dim sPrincipalRolesIssueMsg As String

        ' These singletons are fetched before the Try, so they are set even if a later startup
        ' step fails and StopProcessing afterwards calls StopAnyInProgServers.
        moLogUtil = LogUtil.Instance()
        moInProgRequestsAccessor = InProgRequestsAccessor.Instance()
        moInProgResponsesAccessor = InProgResponsesAccessor.Instance()

        Try

            ' sErrMsgRequest is reused for every helper call and cleared after each one, so an
            ' older message is never reported by a later failure.
            sErrMsgRequest = String.Empty
            sErrMsgResponse = String.Empty

            ' Identity of the account running the process, used only for the group-membership
            ' check below.
            oPrincipal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            sPrincipalRolesIssueMsg = String.Empty

            ' Defaults: sleeps in milliseconds, log throttles in seconds, and a 360-second clock
            ' allowance; of these, only the clock allowance can be replaced from the settings file
            ' in this method.
            iPeerClockDiffAllowSecsDefault = 360
            miReqSvcSleepInterval = 100
            miRespSvcSleepInterval = 250
            miChunkAssemblerSleepInterval = 500
            miChunkDisassemblerSleepInterval = 500
            miIncreasedNetworkLogIntervalSecs = 900
            miIncreasedPeerIssueLogIntervalSecs = 20
            miDefaultReqPullTimeout = 60000
            miDefaultRespPushTimeout = 60000

            ' sProcessStatusMsg names the step in progress; the Catch puts it into the log line,
            ' so each step updates it before doing its work.
            sProcessStatusMsg = "Reading setting for base directory"
            'Load base directory setting.  This directory is required to exist.
            msRootDirectory = GetCTSIPCHome(sErrMsgRequest)
            sErrMsgRequest = String.Empty

            msBaseURL = String.Empty

            sProcessStatusMsg = "Determining service directory name"
            'Load settings for root data directory.
            msRootDirectory = msRootDirectory.Trim()
            ' Guarantees a trailing separator on the home directory; the value is trimmed first so
            ' surrounding spaces do not defeat the check.
            If (Not (msRootDirectory.EndsWith(CStr(Path.DirectorySeparatorChar)))) Then
                msRootDirectory = String.Concat(msRootDirectory, Path.DirectorySeparatorChar)
            End If

            sProcessStatusMsg = "Determining root data directory name"
            ' A separator is appended so every worker can concatenate "inq", "outq" or
            ' "msgpeerlog" directly after msRootDataDirectory.
            msRootDataDirectory = String.Concat(GetRootDataDirectory(sErrMsgRequest), Path.DirectorySeparatorChar)
            sErrMsgRequest = String.Empty

            'If the group membership is not correct, then just log errors for each failed call to the Host service.
            'Don't want to log a bunch of messages and prevent the peer from doing its thing, since it is possible
            'that the caller is using trusted RPC to authenticate.  In that case, the values of things such as the
            'SessionID are not important.  If the RPC is an anonymous call, though, then all calls will probably
            'fail and be logged as errors.
            sProcessStatusMsg = "Checking for required group membership for process identity"
            ' A failed membership check only adds text to sPrincipalRolesIssueMsg; startup
            ' continues either way and the collected text is logged once below.
            If Not (UserIsInCTCliUsersGrp(oPrincipal, sErrMsgRequest)) Then
                sPrincipalRolesIssueMsg = String.Concat(sPrincipalRolesIssueMsg, "; user is not a member of the CTSIPC_CliUsers group (", sErrMsgRequest, ")")
            End If

            sErrMsgRequest = String.Empty

            If sPrincipalRolesIssueMsg.Length > 0 Then
                LogUtil.LogOutputGeneric(String.Concat("Group membership problem for process (service) identity ", sPrincipalRolesIssueMsg))
            End If

            sProcessStatusMsg = "Instantiating HostWorker object for classtype information"
            ' A HostWorker is created only to read its runtime type into moHostWorkerType; the
            ' instance itself is not kept.
            oHostWorker = New CTSHost.HostWorker()
            moHostWorkerType = oHostWorker.GetType()

            sProcessStatusMsg = "Reading service configuration file"
            moMsgPeerSettingsStruct = New MsgPeerSettingsStruct()
            moMsgPeerSecureSettingsStruct = New MsgPeerSecureSettingsStruct()

            ' A failure to read either settings source throws with the helper's message, which the
            ' outer Catch logs together with the current step before raising PerformStop.
            If Not (GetMsgPeerConfigSettings(moMsgPeerSettingsStruct, sErrMsgRequest)) Then
                Throw New Exception(sErrMsgRequest)
            End If

            ' A non-empty value that Convert.ToInt32 accepts is kept, e.g. "600" gives 600; an
            ' empty value or one that throws, such as "6m", leaves bSuccess True and the default
            ' 360 is used.
            If (moMsgPeerSettingsStruct.PeerClockDiffAllowanceSecs.Length > 0) Then
                Try
                    miPeerClockDiffAllowSecs = Convert.ToInt32(moMsgPeerSettingsStruct.PeerClockDiffAllowanceSecs)
                Catch ex As Exception
                    bSuccess = True
                End Try
            Else
                bSuccess = True
            End If

            If (bSuccess = True) Then
                miPeerClockDiffAllowSecs = iPeerClockDiffAllowSecsDefault
            End If

            ' Credentials, PIN, proxy data and codes come from a separate encrypted store, and
            ' startup cannot continue without them.
            If Not (FileCryptUtil.GetDecryptedMsgPeerSettings(moMsgPeerSecureSettingsStruct, sErrMsgRequest)) Then
                Throw New Exception(sErrMsgRequest)
            End If

            ' A WebProxy is always created so DoPost receives an object even when no proxy is
            ' configured.
            moProxy = New WebProxy()

            If (moMsgPeerSecureSettingsStruct.UseProxy = True) Then
                GetNetworkProxyFromStruct(moMsgPeerSecureSettingsStruct, moProxy, sErrMsgRequest)
            End If

            ' A BaseURL of "<base>" or "<base>/" both end up as "<base>/<OrgCode>/<MachineCode>/"
            ' after the next two steps.
            msBaseURL = moMsgPeerSettingsStruct.BaseURL
            If Not (msBaseURL.EndsWith("/")) Then
                msBaseURL = String.Concat(msBaseURL, "/")
            End If

            msBaseURL = String.Concat(msBaseURL, moMsgPeerSecureSettingsStruct.OrgCode, "/", moMsgPeerSecureSettingsStruct.MachineCode, "/")

            sProcessStatusMsg = "Stopping any external servers that appear to have started work before this service was restarted"
            ' Runs before any worker is queued, so leftover external server processes tied to
            ' sessions listed in the in-progress accessor are stopped before new work starts.
            StopAnyInProgServers()

            ' The four service loops occupy thread-pool threads for the life of the service.
            ' AssembleChunkedRequests does not create the chunk directories it scans; if it runs
            ' before ReadRequests creates them, its per-directory Catch logs the error and the
            ' next pass tries again.
            ThreadPool.QueueUserWorkItem(AddressOf ReadRequests)
            ThreadPool.QueueUserWorkItem(AddressOf AssignRequestProcessors)
            ThreadPool.QueueUserWorkItem(AddressOf AssembleChunkedRequests)
            ThreadPool.QueueUserWorkItem(AddressOf PurgeLocalFiles)

        Catch ex As Exception
            ' Because the workers are queued last, a failure in any earlier step leaves no loop
            ' running; the step text tells which part failed, and PerformStop asks the owner to
            ' stop the service.
            LogUtil.LogOutputGeneric(String.Concat("Error in CTMsgPeer server start: ", sProcessStatusMsg, "; ", ex.Message))
            RaiseEvent PerformStop()
        End Try

    End Sub

    'Stops file processing operations.  This may not happen immediately and is blocking until all threads
    'have completed their current processing cycle
    Public Sub StopProcessing()

        ' Sets the flag the loops poll and then kills external servers for requests still marked
        ' in progress; this method itself does not wait for the loops, which exit after their
        ' current pass and sleep, up to six hours for PurgeLocalFiles.
        StopMode = True
        StopAnyInProgServers()

    End Sub

#End Region

#Region "Private Methods"
    'Stop any servers that are in progress
    Private Sub StopAnyInProgServers()
        Dim iProcessID As Integer
        Dim oInProgRequestStruct As InProgRequestStruct
        Dim alReqIDs As ArrayList
        Dim oServerStatStruct As ServerStatStruct
        ' Process IDs already killed in this call; several requests can map to the same process,
        ' and each process is killed at most once.
        Dim alProcessIDs As ArrayList
        Dim oInProgressRequests As Hashtable
        Dim sProcessStatusMsg As String = String.Empty
        Dim sReqID As String
        Dim sErrMsg As String = String.Empty
        Dim sSessionID As String
        Dim sMsgPeerName As String = String.Empty

        sSessionID = String.Empty
        alProcessIDs = New ArrayList()
        oInProgressRequests = New Hashtable()
        sReqID = String.Empty
        alReqIDs = New ArrayList()

        Try

            sProcessStatusMsg = String.Concat("Attempting to stop any external servers currently processing requests for msg peer ", sMsgPeerName)
            moLogUtil.LogOutput(4, sProcessStatusMsg)

            oInProgressRequests.Clear()
            alReqIDs.Clear()
            alProcessIDs.Clear()

            ' Snapshot of the in-progress requests keyed by request ID, with InProgRequestStruct
            ' values.
            oInProgressRequests = moInProgRequestsAccessor.GetInProgressRequests()

            ' The keys are copied into alReqIDs first, so the per-request loop below iterates a
            ' separate list rather than the Hashtable's key collection.
            For Each sReqID In oInProgressRequests.Keys
                alReqIDs.Add(sReqID)
            Next

            For Each sReqID In alReqIDs
                ' Each request has its own Try, so one failing lookup or kill is logged and the
                ' remaining requests are still handled.
                Try
                    sProcessStatusMsg = String.Concat("Shutting down external server processing request ", sReqID, " if necessary")
                    moLogUtil.LogOutput(4, sProcessStatusMsg)
                    oInProgRequestStruct = CType(oInProgressRequests(sReqID), InProgRequestStruct)

                    ' A request marked before a session was obtained has an empty or missing
                    ' SessionID and is skipped; Nothing is turned into an empty string so the
                    ' Length test below cannot throw.
                    If oInProgRequestStruct.SessionID Is Nothing Then
                        oInProgRequestStruct.SessionID = String.Empty
                    End If
                    If oInProgRequestStruct.SessionID.Length > 0 Then
                        sSessionID = oInProgRequestStruct.SessionID
                        iProcessID = 0
                        ' A session ID that GetProcessIDFromSessionID maps to 0 is treated as
                        ' having no process and is skipped.
                        iProcessID = GetProcessIDFromSessionID(sSessionID)
                        If iProcessID <> 0 Then
                            If Not (alProcessIDs.Contains(iProcessID)) Then
                                oServerStatStruct = New ServerStatStruct()
                                sProcessStatusMsg = String.Concat("Determining if process handling request is still running; session id = ", sSessionID)
                                ' The process is killed only when the statistics lookup succeeds
                                ' and reports a non-null Application; a failed lookup leaves it
                                ' running. Process.GetProcessById throws if the process has
                                ' already exited, which ends up in the per-request Catch.
                                If GetServerStatsFromSessionID(sSessionID, moHostWorkerType, oServerStatStruct, sErrMsg) Then
                                    If (Not (oServerStatStruct.Application Is Nothing)) Then
                                        sProcessStatusMsg = String.Concat("Stopping process hosting session ", sSessionID)
                                        Process.GetProcessById(iProcessID).Kill()
                                        alProcessIDs.Add(iProcessID)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogUtil.LogOutputGeneric(String.Concat("Error in CTMsgPeer StopAnyInProgServers(): ", sProcessStatusMsg, "; ", ex.Message))
                End Try
            Next

        Catch ex As Exception
            LogUtil.LogOutputGeneric(String.Concat("Error in CTMsgPeer StopAnyInProgServers(): ", sProcessStatusMsg, "; ", ex.Message))
        End Try

    End Sub

    'Loop that continuously reads new request XML files from the remote web server and writes them out to the
    'local file system.
    Private Sub ReadRequests()
        Dim sProcessStatusMsg As String = String.Empty
        Dim oAcks As ArrayList
        Dim oReqResp As XmlDocument
        Dim oReqRet As XmlDocument

        Dim sReqRetData As String = String.Empty
        Dim sErrMsg As String = String.Empty

        Dim sErrsInReqRetData As String
        Dim dtStartFailureWaiting As Date
        Dim iFailureCount As Integer
        ' Consecutive network-failure count that drives the log throttle below; it lives as long
        ' as the loop, so a streak spans passes.
        Dim iErrCount As Integer
        Dim dtStartErrCountWaiting As Date
        Dim sExpiredReqDirectory As String = String.Empty
        Dim sChatDirectory As String = String.Empty
        Dim bWebExceptionOccurred As Boolean

        Dim sReqAckAckDirectory As String = String.Empty
        Dim sReqDupDirectory As String = String.Empty
        Dim sReqDirectory As String = String.Empty
        Dim sChatChunkDirectory As String = String.Empty
        Dim sReqChunkDirectory As String = String.Empty

        Dim sURL As String = String.Empty

        sErrsInReqRetData = String.Empty
        oAcks = New ArrayList()
        sReqRetData = String.Empty
        oReqResp = New XmlDocument()
        oReqRet = New XmlDocument()
        sErrMsg = String.Empty

        sURL = String.Empty
        ' Every pass posts to CTRetrieveRequests2.php under msBaseURL, i.e.
        ' "<base>/<OrgCode>/<MachineCode>/CTRetrieveRequests2.php".
        sURL = String.Concat(msBaseURL, "CTRetrieveRequests2.php")

        Try
            'Get directory information
            sReqDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req")
            If Not (Directory.Exists(sReqDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqDirectory)
                Directory.CreateDirectory(sReqDirectory)
            End If
            sReqDirectory = String.Concat(sReqDirectory, Path.DirectorySeparatorChar)

            sReqChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req_chunk")
            If Not (Directory.Exists(sReqChunkDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqChunkDirectory)
                Directory.CreateDirectory(sReqChunkDirectory)
            End If
            sReqChunkDirectory = String.Concat(sReqChunkDirectory, Path.DirectorySeparatorChar)

            sReqAckAckDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "reqack")
            If Not (Directory.Exists(sReqAckAckDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqAckAckDirectory)
                Directory.CreateDirectory(sReqAckAckDirectory)
            End If
            sReqAckAckDirectory = String.Concat(sReqAckAckDirectory, Path.DirectorySeparatorChar)

            sExpiredReqDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqtimeout")
            If Not (Directory.Exists(sExpiredReqDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sExpiredReqDirectory)
                Directory.CreateDirectory(sExpiredReqDirectory)
            End If
            sExpiredReqDirectory = String.Concat(sExpiredReqDirectory, Path.DirectorySeparatorChar)

            sReqDupDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqdup")
            If Not (Directory.Exists(sReqDupDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqDupDirectory)
                Directory.CreateDirectory(sReqDupDirectory)
            End If
            sReqDupDirectory = String.Concat(sReqDupDirectory, Path.DirectorySeparatorChar)

            sChatDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat")
            If Not (Directory.Exists(sChatDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sChatDirectory)
                Directory.CreateDirectory(sChatDirectory)
            End If
            sChatDirectory = String.Concat(sChatDirectory, Path.DirectorySeparatorChar)

            sChatChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat_chunk")
            If Not (Directory.Exists(sChatChunkDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sChatChunkDirectory)
                Directory.CreateDirectory(sChatChunkDirectory)
            End If
            sChatChunkDirectory = String.Concat(sChatChunkDirectory, Path.DirectorySeparatorChar)

        Catch ex As Exception
            ' A directory that cannot be created stops the whole service: mbStopMode is set, so
            ' neither this loop nor the others run another pass, and PerformStop is raised.
            moLogUtil.LogOutput(1, String.Concat("ReadRequests(): Cannot create required directories: ", sProcessStatusMsg, "; ", ex.Message))
            mbStopMode = True
            RaiseEvent PerformStop()
        End Try

        'Start infinite servicing loop
        While (mbStopMode = False)
            Try
                'Collect the collection of Acks by enumerating the results of the request/response directory
                sProcessStatusMsg = "Collecting outbound request acknowledgements"
                ' Each pass starts by collecting, by file name, the acknowledgement files waiting
                ' in outq/reqack.
                oAcks.Clear()
                oAcks = CollectFileNames(sReqAckAckDirectory, sErrMsg)

                oReqResp = New XmlDocument()
                ' Request body for the pass: <AckMsg><Acks>names joined with
                ' "|"</Acks><Timeout>seconds</Timeout></AckMsg>; Acks stays empty when no files
                ' were found. With a ReqPullTimeout of 60000 the Timeout text becomes "45".
                oReqResp.LoadXml("<AckMsg><Acks /><Timeout /></AckMsg>")

                'Insert the time value to be used as the remote web server's wait time for new messages
                'Subtract 15 seconds from the user-configured value to account for transit time between
                'this server and the remote web server.
                oReqResp.SelectSingleNode("//AckMsg/Timeout").InnerText = CStr((CType(moMsgPeerSettingsStruct.ReqPullTimeout, Double) / 1000) - 15)

                If oAcks.Count > 0 Then
                    oReqResp.SelectSingleNode("//AckMsg/Acks").InnerText = GetDelimitedStringFromAL(oAcks, "|")
                End If

                sProcessStatusMsg = "Posting acknowledgements and retrieving new requests"
                sReqRetData = String.Empty
                sErrMsg = String.Empty
                ' Cleared before each post so that the value DoPost leaves for this post alone
                ' decides whether a failure counts as a network error.
                bWebExceptionOccurred = False
                ' The local post timeout is the full ReqPullTimeout, which is longer than the wait
                ' the server is asked for in Timeout.
                If Not (DoPost(sURL, moMsgPeerSecureSettingsStruct.UserName, moMsgPeerSecureSettingsStruct.Password, moMsgPeerSettingsStruct.ReqPullTimeout, oReqResp.OuterXml, moMsgPeerSecureSettingsStruct.UseProxy, moProxy, sReqRetData, bWebExceptionOccurred, sErrMsg)) Then
                    ' Network failures are counted in iErrCount: the first two are logged, the
                    ' third is logged with a notice and starts a timer, and later ones are logged
                    ' only when more than miIncreasedNetworkLogIntervalSecs have passed since the
                    ' last logged one. With 900 seconds and an error every minute, one line
                    ' appears about every 16 minutes.
                    If bWebExceptionOccurred = True Then
                        iErrCount = iErrCount + 1
                        If iErrCount >= 3 Then
                            If iErrCount = 3 Then
                                moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg, "; several consecutive network errors, so reducing logging frequency"))
                                dtStartErrCountWaiting = Now.ToUniversalTime()
                            Else
                                If DateDiff(DateInterval.Second, dtStartErrCountWaiting, Now.ToUniversalTime()) > miIncreasedNetworkLogIntervalSecs Then
                                    moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                                    dtStartErrCountWaiting = Now.ToUniversalTime()
                                End If
                            End If
                        Else
                            moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                        End If
                    Else
                        ' A failure that is not a network exception is always logged and ends the
                        ' network error streak.
                        iErrCount = 0
                        moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                    End If
                Else
                    ' A successful post ends any network error streak, so the next network error
                    ' is logged at once.
                    iErrCount = 0

                    ' An empty reply body means there is nothing to process on this pass.
                    If sReqRetData.Length > 0 Then

                        oReqRet = New XmlDocument()
                        ' LoadXml throws on a malformed reply; the Catch at the bottom logs it
                        ' with the current step and the loop carries on after the usual sleep.
                        oReqRet.LoadXml(sReqRetData.Trim())
                        sErrMsg = String.Empty

                        sProcessStatusMsg = "Logging any errors"

                        sErrsInReqRetData = String.Empty
                        ' SelectSingleNode returns Nothing when the reply has no ReqRet/Errs
                        ' element, so such a reply fails here and is logged by the outer Catch
                        ' before any acknowledgements or requests in it are handled.
                        sErrsInReqRetData = oReqRet.SelectSingleNode("//ReqRet/Errs").InnerText
                        ' Remote-reported errors use the same three-then-throttle scheme as
                        ' network errors, with miIncreasedPeerIssueLogIntervalSecs (20 seconds); a
                        ' reply with an empty Errs ends the streak.
                        If sErrsInReqRetData.Length > 0 Then
                            iFailureCount = iFailureCount + 1
                            If iFailureCount >= 3 Then
                                If iFailureCount = 3 Then
                                    moLogUtil.LogOutput(1, String.Concat("ReadRequests(): Error returned when querying for new requests: ", sErrsInReqRetData, "; several consecutive errors, so reducing logging frequency"))
                                    dtStartFailureWaiting = Now.ToUniversalTime()
                                ElseIf DateDiff(DateInterval.Second, dtStartFailureWaiting, Now.ToUniversalTime()) > miIncreasedPeerIssueLogIntervalSecs Then
                                    moLogUtil.LogOutput(1, String.Concat("ReadRequests(): Error returned when querying for new requests: ", sErrsInReqRetData))
                                    dtStartFailureWaiting = Now.ToUniversalTime()
                                End If
                            Else
                                moLogUtil.LogOutput(1, String.Concat("ReadRequests(): Error returned when querying for new requests: ", sErrsInReqRetData))
                            End If
                        Else
                            iFailureCount = 0
                        End If

                        sProcessStatusMsg = "Processing returned AckAcks"

                        ' ProcessReqAckAcks gets the reply and the outq/reqack directory; a False
                        ' result is logged as a failure, while True with a non-empty message is
                        ' logged at a different level.
                        If Not (ProcessReqAckAcks(oReqRet, sReqAckAckDirectory, sErrMsg)) Then
                            moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                        Else
                            If sErrMsg.Length > 0 Then 'Issue with writing new AckMsg file
                                moLogUtil.LogOutput(2, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                            End If
                        End If

                        sProcessStatusMsg = "Writing returned requests as files"
                        ' Cleared because WriteNewRequests reports problems only through sErrMsg;
                        ' its return value is not used here.
                        sErrMsg = String.Empty

                        ' Requests from the reply are written under msRootDataDirectory with the
                        ' clock allowance, for the other loops to pick up on their next passes.
                        WriteNewRequests(oReqRet, msRootDataDirectory, miPeerClockDiffAllowSecs, sErrMsg)

                        If sErrMsg.Length > 0 Then
                            moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", sErrMsg))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception in a pass is logged and the loop continues; only mbStopMode ends
                ' it.
                moLogUtil.LogOutput(1, String.Concat("ReadRequests(): ", sProcessStatusMsg, "; ", ex.Message))
            End Try
            'Sleep this thread
            Thread.Sleep(miReqSvcSleepInterval)
        End While
    End Sub

    'Loop that examines the request and response directories to determine if there are new request files for which a thread
    'should be assigned for reading the request file, performing the request (fetching the response data), and writing
    'the response into the appropriate directory.
    Private Sub AssignRequestProcessors()
        Dim bReqArchFileExists As Boolean
        Dim bReqInProg As Boolean
        Dim bRespArchFileExists As Boolean
        Dim bRespFileExists As Boolean
        Dim bRespInProg As Boolean
        Dim oRespFiles As ArrayList
        Dim oInProgRequestStruct As InProgRequestStruct
        Dim oNewReqs As ArrayList
        Dim oNewResps As ArrayList
        Dim arDirectoriesForRequestChunks As List(Of String)
        Dim oReqAssign As RequestAssignment
        Dim oRespAssign As ResponseAssignment
        Dim sProcessStatusMsg As String = String.Empty
        Dim sUnusedError As String
        Dim sReqArchDirectory As String = String.Empty
        Dim sExpectedReqArchFileName As String
        Dim sReqDirectory As String
        Dim sReqErrDirectory As String = String.Empty
        Dim sReqFileWithPath As String
        Dim sReqFileName As String
        Dim sExpectedReqTimeoutFileName As String
        Dim sReqTimeoutDirectory As String
        Dim sRespArchDirectory As String = String.Empty
        Dim sExpectedRespArchFileName As String
        Dim sRespChunkDirectory As String = String.Empty
        Dim sRespDirectory As String = String.Empty
        Dim sExpectedResponseFileName As String
        ' Holds the full URL of CTAcceptResponse2.php that is passed to every response post.
        Dim sResponseIDs As String
        Dim sRespFileName As String
        Dim sRespTxtFileStr As String
        Dim sExpectedRespTimeoutFileName As String
        Dim sRespTimeoutDirectory As String = String.Empty
        Dim sChunkReqDirectoryToExamine As String

        ' These two paths are built with trailing separators, unlike the ones created in the Try
        ' below, which get theirs after their existence check.
        sReqDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req", Path.DirectorySeparatorChar)
        sReqTimeoutDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqtimeout", Path.DirectorySeparatorChar)
        sUnusedError = String.Empty
        oNewReqs = New ArrayList()
        sReqFileName = String.Empty
        sReqFileWithPath = String.Empty
        sExpectedResponseFileName = String.Empty
        sRespTxtFileStr = String.Empty
        sExpectedReqTimeoutFileName = String.Empty
        sExpectedReqArchFileName = String.Empty
        sResponseIDs = String.Empty
        sExpectedRespArchFileName = String.Empty
        sExpectedRespTimeoutFileName = String.Empty

        oRespFiles = New ArrayList()
        oNewResps = New ArrayList()
        sRespFileName = String.Empty
        arDirectoriesForRequestChunks = New List(Of String)()
        sChunkReqDirectoryToExamine = String.Empty

        ' The list holds only inq/req, so the directory loop below runs once per pass.
        arDirectoriesForRequestChunks.Add(sReqDirectory)

        ' msBaseURL already ends in "/" once StartProcessing has built it, so the first branch is
        ' the one taken.
        If msBaseURL.EndsWith("/") Then
            sResponseIDs = String.Concat(msBaseURL, "CTAcceptResponse2.php")
        Else
            sResponseIDs = String.Concat(msBaseURL, "/CTAcceptResponse2.php")
        End If

        Try
            sReqArchDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqarch")
            If Not (Directory.Exists(sReqArchDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqArchDirectory)
                Directory.CreateDirectory(sReqArchDirectory)
            End If
            sReqArchDirectory = String.Concat(sReqArchDirectory, Path.DirectorySeparatorChar)

            sReqErrDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqerr")
            If Not (Directory.Exists(sReqErrDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sReqErrDirectory)
                Directory.CreateDirectory(sReqErrDirectory)
            End If
            sReqErrDirectory = String.Concat(sReqErrDirectory, Path.DirectorySeparatorChar)

            sRespDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp")
            If Not (Directory.Exists(sRespDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sRespDirectory)
                Directory.CreateDirectory(sRespDirectory)
            End If
            sRespDirectory = String.Concat(sRespDirectory, Path.DirectorySeparatorChar)

            sRespChunkDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp_chunk")
            If Not (Directory.Exists(sRespChunkDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sRespChunkDirectory)
                Directory.CreateDirectory(sRespChunkDirectory)
            End If
            sRespChunkDirectory = String.Concat(sRespChunkDirectory, Path.DirectorySeparatorChar)

            sRespArchDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resparch")
            If Not (Directory.Exists(sRespArchDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sRespArchDirectory)
                Directory.CreateDirectory(sRespArchDirectory)
            End If
            sRespArchDirectory = String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar)

            sRespTimeoutDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resptimeout")
            If Not (Directory.Exists(sRespTimeoutDirectory)) Then
                sProcessStatusMsg = String.Concat("Creating directory ", sRespTimeoutDirectory)
                Directory.CreateDirectory(sRespTimeoutDirectory)
            End If
            sRespTimeoutDirectory = String.Concat(sRespTimeoutDirectory, Path.DirectorySeparatorChar)

        Catch ex As Exception
            ' As in ReadRequests, a directory that cannot be created stops the whole service
            ' before the loop starts.
            moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): Cannot create required directories: ", sProcessStatusMsg, "; ", ex.Message))
            mbStopMode = True
            RaiseEvent PerformStop()
        End Try

        'Start infinite servicing loop
        While (mbStopMode = False)
            Try
                For Each sChunkReqDirectoryToExamine In arDirectoriesForRequestChunks
                    sProcessStatusMsg = "Collecting new requests"
                    'Clear the file collection
                    oNewReqs.Clear()
                    ' Request IDs are the file names without extension; the per-ID checks below
                    ' rebuild each path with ".xml".
                    oNewReqs = CollectFileNamesNoExt(sChunkReqDirectoryToExamine, sUnusedError)

                    'Look into the existing set of response files
                    For Each sReqFileName In oNewReqs
                        Try
                            If Not (sChunkReqDirectoryToExamine.EndsWith(CStr(Path.DirectorySeparatorChar))) Then
                                sChunkReqDirectoryToExamine = String.Concat(sChunkReqDirectoryToExamine, Path.DirectorySeparatorChar)
                            End If

                            ' Full path of the request file, e.g. <root>inq\req\ABC.xml for ID ABC
                            ' on a system using backslashes.
                            sReqFileWithPath = String.Concat(sChunkReqDirectoryToExamine, sReqFileName, ".xml")

                            'Assemble expected locations of the 1) response file (the one to be posted back), 2) the archived request and
                            'response files that will be used to shortcircuit the repetitive processing, and any timeout files that should
                            'exist if the request processing has timed out.
                            sExpectedResponseFileName = String.Concat(sRespDirectory, sReqFileName, ".xml")
                            ' A response counts as existing in either form: <id>.xml for a single
                            ' response file, or <id>.txt holding the chunk count of a chunked
                            ' response.
                            sRespTxtFileStr = String.Concat(sRespDirectory, sReqFileName, ".txt")
                            sExpectedReqTimeoutFileName = String.Concat(sReqTimeoutDirectory, sReqFileName, ".xml")
                            sExpectedReqArchFileName = String.Concat(sReqArchDirectory, sReqFileName, ".xml")
                            sExpectedRespArchFileName = String.Concat(sRespArchDirectory, sReqFileName, ".xml")
                            sExpectedRespTimeoutFileName = String.Concat(sRespTimeoutDirectory, sReqFileName, ".xml")

                            ' The flags are reset and read afresh for every ID on every pass; the
                            ' branches below work from these values, not from fresh lookups.
                            bRespFileExists = False
                            bRespArchFileExists = False
                            bReqArchFileExists = False
                            bReqInProg = False
                            bRespInProg = False

                            sProcessStatusMsg = "Determining if the request appears to be in progress in the in-memory collection"
                            oInProgRequestStruct = New InProgRequestStruct()
                            ' In-memory keys are always the upper-cased ID, so file ABC.xml and a
                            ' key written from "abc" refer to the same request.
                            If (moInProgRequestsAccessor.GetInProgressRequest(sReqFileName.ToUpper(), oInProgRequestStruct)) = True Then
                                bReqInProg = True
                            End If

                            sProcessStatusMsg = "Determining if file exists in response directory"
                            'Determine if a response is already sitting in the response directory
                            If (File.Exists(sExpectedResponseFileName)) Or (File.Exists(sRespTxtFileStr)) Then
                                bRespFileExists = True
                            End If

                            sProcessStatusMsg = "Determining if file exists in response archive directory"
                            'Determine if the response has been archived already from the directory
                            If (File.Exists(sExpectedRespArchFileName)) Then
                                bRespArchFileExists = True
                            End If

                            sProcessStatusMsg = "Determining if file exists in request archive directory"
                            'Determine if the request has been archived already from the directory.
                            If (File.Exists(sExpectedReqArchFileName)) Then
                                bReqArchFileExists = True
                            End If

                            sProcessStatusMsg = "Determining if the response posting appears to be in progress in the in-memory collection"
                            'Get the array list of in progresss responses
                            If (moInProgResponsesAccessor.InProgressResponseExists(sReqFileName.ToUpper())) = True Then
                                bRespInProg = True
                            End If

                            'Remove the request record if certain conditions are met (such as the response already existing and
                            'cached in-memory indicator of the request's progress status).  This can occur if the response file
                            'already exists (from a previous run) but the in-memory structures are not aware that the work was
                            'previously performed.
                            If (bRespFileExists = True Or bRespArchFileExists = True) And bReqInProg = True Then
                                ' Clears a processing mark once a response or its archive exists,
                                ' so StopAnyInProgServers no longer targets that request's
                                ' session.
                                moInProgRequestsAccessor.RemoveInProgressRequest(sReqFileName.ToUpper())
                            End If

                            ' Example: a new inq/req/ABC.xml with no resp/ABC.xml, resp/ABC.txt or
                            ' resparch/ABC.xml, and no mark in memory, reaches this branch and is
                            ' either timed out or queued depending on
                            ' AssumedReqProcessFailureTime.
                            If bRespFileExists = False And bRespArchFileExists = False And bReqInProg = False Then

                                'If the thread currently does not appear to be processing the request, and the response file does not exist, then
                                'create a new in progress structure for the file.  This is used as an indicator regarding the
                                'processing state of the request.  If now is later than the expiration time for the request, then
                                'move the request file to the timeout directory and don't process so that the thread doesn't think that
                                'the request is taking too long.
                                oInProgRequestStruct = New InProgRequestStruct()
                                ' The struct is built before the expiry test, but it is stored in
                                ' the accessor only when the request is queued; an expired request
                                ' is never marked.
                                oInProgRequestStruct.RequestID = sReqFileName.ToUpper()
                                oInProgRequestStruct.Expiration = AssumedReqProcessFailureTime(sReqFileName, miPeerClockDiffAllowSecs)
                                oInProgRequestStruct.SessionID = String.Empty

                                If (oInProgRequestStruct.Expiration < Now.ToUniversalTime) Then
                                    sProcessStatusMsg = String.Concat("Request ", sReqFileName, " has timed out, so moving it to the timeout directory")
                                    moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg))

                                    Try
                                        ' File.Move throws when the target already exists, so if
                                        ' reqtimeout already holds a copy the inq/req file is just
                                        ' deleted.
                                        If File.Exists(sExpectedReqTimeoutFileName) Then
                                            'Timeout file already copied, so just delete the request file
                                            sProcessStatusMsg = String.Concat("Request ", sReqFileName, " has timed out, so deleting the request file")
                                            File.Delete(sReqFileWithPath)
                                        Else
                                            'Timeout file does not exist yet, so move request file to timeout directory
                                            sProcessStatusMsg = String.Concat("Request ", sReqFileName, " has timed out, so moving the request file to the timeout directory")
                                            ' Moving the file out of inq/req means later passes no
                                            ' longer list it.
                                            File.Move(sReqFileWithPath, sExpectedReqTimeoutFileName)
                                        End If
                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                Else
                                    'Assign thread to process request file and create response
                                    sProcessStatusMsg = String.Concat("Assigning a thread to process request ", sReqFileName)
                                    moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg))
                                    oReqAssign = New RequestAssignment()
                                    oReqAssign.RequestID = sReqFileName
                                    oReqAssign.RequestFileName = sReqFileWithPath
                                    ' The mark is stored before the work item is queued, so the
                                    ' next pass sees bReqInProg and does not start the same
                                    ' request again.
                                    moInProgRequestsAccessor.SetInProgressRequest(oInProgRequestStruct)
                                    ' ProcessRequestRoutine runs the request and writes its
                                    ' response under msRootDataDirectory; a later pass of this
                                    ' loop finds that response and queues the posting.
                                    ThreadPool.QueueUserWorkItem(AddressOf ProcessRequestRoutine, oReqAssign)
                                End If
                            End If

                            ' CreateArchiveFile True makes PostRequestResponse put the response
                            ' into resparch after a full successful post, and the archive is what
                            ' later passes use to stop posting it and retire the request.
                            If bRespFileExists = True And bRespArchFileExists = False And bRespInProg = False Then
                                'Assign thread to post response file for processing back to the web server
                                sProcessStatusMsg = String.Concat("Assigning a thread to post response for request ", sReqFileName)
                                moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg))
                                oRespAssign = New ResponseAssignment()
                                oRespAssign.RequestID = sReqFileName
                                oRespAssign.ResponseWebPage = sResponseIDs
                                oRespAssign.PostResponseTimeout = moMsgPeerSettingsStruct.RespPushTimeout
                                oRespAssign.CreateArchiveFile = True
                                bRespInProg = True
                                ' Marking the ID keeps the next pass from starting a second post
                                ' while this one runs; PostRequestResponse removes the mark after
                                ' posting every chunk, or after a pause when it throws.
                                moInProgResponsesAccessor.AddInProgressResponse(sReqFileName.ToUpper())
                                ThreadPool.QueueUserWorkItem(AddressOf PostRequestResponse, oRespAssign)
                            End If

                            ' This is also how a request whose ProcessRequestRoutine could not
                            ' obtain a session, and so wrote no response, is finally cleared once
                            ' its failure time passes.
                            If bRespFileExists = False And bRespArchFileExists = False And bReqInProg = True Then
                                'If the assumed request processing failure time has already passed, the server that originally
                                'picked up this request would have timed out.  Move the request to the timeout directory.
                                If (AssumedReqProcessFailureTime(sReqFileName, miPeerClockDiffAllowSecs) < Now.ToUniversalTime()) Then
                                    Try
                                        sProcessStatusMsg = String.Concat("Moving the request file to the timeout directory since the allowed response time has elapsed for request ", sReqFileName)
                                        ' If the move throws, for example because reqtimeout
                                        ' already holds the file, the mark is kept and the move is
                                        ' tried again on the next pass.
                                        File.Move(sReqFileWithPath, sExpectedReqTimeoutFileName)
                                        sProcessStatusMsg = String.Concat("Removing in-progress indicator for request ", sReqFileName, " because the timeout has elapsed")
                                        moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg))
                                        moInProgRequestsAccessor.RemoveInProgressRequest(sReqFileName.ToUpper())
                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                End If
                            End If

                            ' Example: resparch/ABC.xml exists, no post is running and
                            ' reqarch/ABC.xml is missing, so inq/req/ABC.xml is copied to reqarch
                            ' and then deleted.
                            If bRespArchFileExists = True And bRespInProg = False Then
                                'If the response posting is not active, and if the response archive file already exists,
                                'then just copy the request file to the request archive directory and delete the request file.
                                If bReqArchFileExists = False Then
                                    Try
                                        ' The archive copy overwrites any file at the target, and
                                        ' the request file is deleted only if the copy did not
                                        ' throw.
                                        If Not (File.Exists(sExpectedReqArchFileName)) Then
                                            sProcessStatusMsg = String.Concat("Copying the request file to the archive directory since the response archive file already exists for request ", sReqFileName)
                                            File.Copy(sReqFileWithPath, sExpectedReqArchFileName, True)
                                        End If
                                        'Copy is successful -- delete the request from the req directory
                                        sProcessStatusMsg = String.Concat("Deleting the request file since the response archive file already exists for request ", sReqFileName)
                                        File.Delete(sReqFileWithPath)
                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                Else
                                    If (AssumedReqProcessFailureTime(sReqFileName, miPeerClockDiffAllowSecs) > Now.ToUniversalTime()) Then
                                        'If the request file has previously been archived, it is possible that the original process to send back
                                        'a response crashed just before completing its task.  Thus, if now is prior to the AssumedReqProcessFailureTime,
                                        'then the timeout should not have occurred yet, which indicates that the service should attempt to send
                                        'the response still.  Since it already exists, no need to create another archive file.
                                        sProcessStatusMsg = String.Concat("Assigning a thread to post already existing response for request ", sReqFileName)
                                        moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg))
                                        oRespAssign = New ResponseAssignment()
                                        oRespAssign.RequestID = sReqFileName
                                        oRespAssign.ResponseWebPage = sResponseIDs
                                        oRespAssign.PostResponseTimeout = moMsgPeerSettingsStruct.RespPushTimeout
                                        oRespAssign.CreateArchiveFile = False
                                        ThreadPool.QueueUserWorkItem(AddressOf PostRequestResponse, oRespAssign)
                                        bRespInProg = True
                                        moInProgResponsesAccessor.AddInProgressResponse(sReqFileName.ToUpper())
                                    Else 'This condition is logged just in case there are issues that make it necessary to examine the logs
                                        moLogUtil.LogOutput(4, String.Concat("AssignRequestProcessors(): Not processing request ", sReqFileName, " because it has already timed out"))
                                    End If

                                    Try
                                        sProcessStatusMsg = String.Concat("Deleting the request file since the response archive file already exists for request ", sReqFileName)
                                        ' The request file is deleted whether or not a re-post was
                                        ' queued, because its archived copy already exists.
                                        File.Delete(sReqFileWithPath)
                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                End If

                                ' File.Delete on the .xml name does nothing when only the .txt
                                ' form of the response exists.
                                If bRespFileExists = True Then 'If both the response file and the response archive file exist then delete the response file
                                    Try
                                        sProcessStatusMsg = String.Concat("Deleting response file since the response archive file already exists for request ", sReqFileName)
                                        File.Delete(sExpectedResponseFileName)
                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                End If
                            End If

                            'Check for response files that already exist but whose requests have timed out.
                            sProcessStatusMsg = "Collecting set of existing response files"
                            'Clear the collections
                            oRespFiles.Clear()
                            oNewResps.Clear()

                            For Each sRespFileName In oRespFiles
                                If Not (oNewReqs.Contains(sRespFileName)) Then
                                    'The request does not exist for the response file.  If the response timeout file already exists,
                                    'the response file can be deleted; otherwise it is moved to the response timeout directory.
                                    Try
                                        sProcessStatusMsg = String.Concat("Moving completed response file to the response timeout directory since the request seems to have timed out for request ", sReqFileName)
                                        If File.Exists(sExpectedRespTimeoutFileName) Then
                                            File.Delete(sExpectedResponseFileName)
                                        Else
                                            File.Move(sExpectedResponseFileName, sExpectedRespTimeoutFileName)
                                        End If

                                    Catch ex As Exception
                                        moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                                    End Try
                                End If
                            Next

                        Catch ex As Exception
                            ' A failure on one ID is logged and the scan moves on to the next ID.
                            moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
                        End Try

                    Next

                Next

            Catch ex As Exception
                moLogUtil.LogOutput(1, String.Concat("AssignRequestProcessors(): ", sProcessStatusMsg, "; ", ex.Message))
            End Try

            'Sleep this thread
            Thread.Sleep(miRespSvcSleepInterval)
        End While

    End Sub

    'Main processing that actually processes the request file and sends the request to the server.  The response
    'gets written to the outq/resp directory.
    Private Sub ProcessRequestRoutine(ByVal oParams As Object)
        Dim sProcessStatusMsg As String = String.Empty
        Dim sReqID As String = String.Empty
        Dim sErrMsg As String
        Dim bCallSucceeded As Boolean
        Dim bPerformNewSessionReq As Boolean
        Dim iSessionFailureReason As Integer
        Dim iChunkSize As Integer
        Dim alReturnTypes As ArrayList
        Dim oInProgRequestStruct As InProgRequestStruct
        Dim alReturnVals As ArrayList
        Dim alClientInfo As ArrayList
        Dim oRequestAssignment As RequestAssignment
        Dim oRoutineStruct As RequestRoutine
        Dim moSessionEntry As SessionEntry
        Dim alSkipEncrypt As ArrayList
        Dim sReinitializeDetails As String
        Dim sSessionFailureMsg As String
        Dim sErrMsgUnused As String
        Dim sSessionFailureReasonStr As String
        Dim sSessionID As String

        Try

            sErrMsg = String.Empty

            oRoutineStruct = New RequestRoutine()
            ' The state argument is the RequestAssignment queued by AssignRequestProcessors;
            ' RequestID is the file name without extension in its original case.
            oRequestAssignment = CType(oParams, RequestAssignment)
            sReqID = oRequestAssignment.RequestID
            moLogUtil.LogOutput(4, String.Concat("Starting process of processing request ", sReqID, " and preparing response"))

            sProcessStatusMsg = String.Concat("Loading XML from ", oRequestAssignment.RequestFileName)
            'Read request data out of the file -- if the request is valid and applicable, a corresponding response
            'file will be created.  If the request is invalid, then no resultant response file is created.
            If Not (LoadRequestRoutineStructFromFile(oRequestAssignment.RequestFileName, oRoutineStruct, sErrMsg)) Then
                ' Throwing skips the routine call entirely and lands in the Catch at the end,
                ' which logs the step and removes the processing mark, so no response file is
                ' written.
                Throw New Exception(sErrMsg)
            End If


            ' The request must pass ValidateRequestPrivacySettings against the configured PIN
            ' before any routine call is made; failure takes the same path as a load failure.
            If Not (ValidateRequestPrivacySettings(oRoutineStruct, moMsgPeerSecureSettingsStruct.PIN, sErrMsg)) Then
                Throw New Exception(sErrMsg)
            End If

            moSessionEntry = New SessionEntry()

            alReturnVals = New ArrayList()
            alReturnTypes = New ArrayList()
            alSkipEncrypt = New ArrayList()
            sReinitializeDetails = String.Empty
            bPerformNewSessionReq = True
            sSessionID = String.Empty
            sSessionFailureReasonStr = String.Empty
            sSessionFailureMsg = String.Empty
            ' The default of 50000 is kept when Convert.ToInt32 rejects UploadChunkSize, e.g.
            ' "abc" leaves 50000 while "20000" gives 20000; the value is passed on to
            ' WriteRoutineRespFile.
            iChunkSize = 50000
            alClientInfo = New ArrayList()

            Try
                iChunkSize = Convert.ToInt32(moMsgPeerSettingsStruct.UploadChunkSize)
            Catch ex As Exception
                'In this case, simply stick with the default (50000)
            End Try

            ' A fresh struct replaces the mark AssignRequestProcessors stored; it is written back
            ' only once a session ID is known, so StopAnyInProgServers can map the request to a
            ' process.
            oInProgRequestStruct = New InProgRequestStruct()
            oInProgRequestStruct.RequestID = oRequestAssignment.RequestID.ToUpper()
            oInProgRequestStruct.Expiration = AssumedReqProcessFailureTime(oRequestAssignment.RequestID, miPeerClockDiffAllowSecs)
            oInProgRequestStruct.SessionID = String.Empty

            'Add client information to the ArrayList
            alClientInfo.Add(oRoutineStruct.RUser)
            ' Client details go to BasicRoutineCall1 in the order RUser, Source, Destination.
            alClientInfo.Add(oRoutineStruct.Source)
            alClientInfo.Add(oRoutineStruct.Destination)

            ' Chooses between a same-session retry and a new session after the first call on an
            ' existing session fails.
            Dim bDBChangeRequired As Boolean

            'If the request is using a session, try to use it first.
            If oRoutineStruct.Stateless = False And oRoutineStruct.SessionID.Length > 0 Then
                'Attempt to use the same session for the next request/response transaction.
                'If the call fails because a database change is required, a new session is obtained below;
                'otherwise the call is retried once with the same session.
                bPerformNewSessionReq = False
                ' The session is recorded before the call, so a stop that happens during the call
                ' can find and kill its server process.
                oInProgRequestStruct.SessionID = oRoutineStruct.SessionID
                moInProgRequestsAccessor.SetInProgressRequest(oInProgRequestStruct)

                sProcessStatusMsg = String.Concat("Making call to BasicRoutineCall1 for request ", oRequestAssignment.RequestID)
                ' The first attempt uses the session ID carried in the request itself.
                bCallSucceeded = moSessionEntry.BasicRoutineCall1(oRoutineStruct.SessionID, oRoutineStruct.Inst, oRoutineStruct.App, oRoutineStruct.Routine, oRoutineStruct.InputArgs, alClientInfo, alReturnVals, alReturnTypes, alSkipEncrypt)
                ' A failed call whose first error is the string "12001" drops this session
                ' and falls through to ObtainSession below. Any other failure retries once with
                ' the same session.
                If bCallSucceeded = False Then
                    bDBChangeRequired = True
                    If alReturnTypes.Count > 0 AndAlso
                        alReturnTypes(0) = CStr(12001) Then
                        bPerformNewSessionReq = True
                        bDBChangeRequired = False
                    End If
                    If bDBChangeRequired = True Then
                        ' The response file is written from the retry's result whether or not it
                        ' succeeded, and no new session is tried on this path.
                        bCallSucceeded = moSessionEntry.BasicRoutineCall1(oRoutineStruct.SessionID, oRoutineStruct.Inst, oRoutineStruct.App, oRoutineStruct.Routine, oRoutineStruct.InputArgs, alClientInfo, alReturnVals, alReturnTypes, alSkipEncrypt)

                        sProcessStatusMsg = String.Concat("Writing response file for request ", oRequestAssignment.RequestID)
                        If Not (WriteRoutineRespFile(msRootDataDirectory, oRequestAssignment.RequestID, moMsgPeerSecureSettingsStruct, iChunkSize, oRoutineStruct, bCallSucceeded, alReturnVals, alReturnTypes, alSkipEncrypt, sErrMsg)) Then
                            moLogUtil.LogOutput(1, String.Concat("ProcessRequestRoutine(): request ", sReqID, ", ", sProcessStatusMsg, "; ", sErrMsg))
                        End If
                    End If
                Else
                    'Successfully sent request
                    sProcessStatusMsg = String.Concat("Writing response file for request ", oRequestAssignment.RequestID)
                    ' A successful first call writes the response and skips the new-session block,
                    ' because bPerformNewSessionReq stayed False.
                    If Not (WriteRoutineRespFile(msRootDataDirectory, oRequestAssignment.RequestID, moMsgPeerSecureSettingsStruct, iChunkSize, oRoutineStruct, bCallSucceeded, alReturnVals, alReturnTypes, alSkipEncrypt, sErrMsg)) Then
                        moLogUtil.LogOutput(1, String.Concat("ProcessRequestRoutine(): request ", sReqID, ", ", sProcessStatusMsg, "; ", sErrMsg))
                    End If
                End If
            End If

            'Obtain a new session if the first attempt to process the request did not succeed
            If bPerformNewSessionReq = True Then
                ' Reached for stateless requests, requests without a session ID, and a first call
                ' that failed with 12001; ObtainSession gets two attempts.
                sProcessStatusMsg = String.Concat("Attempting to obtain a new session for request ", oRequestAssignment.RequestID)
                bCallSucceeded = moSessionEntry.ObtainSession(sSessionID, oRoutineStruct.Inst, oRoutineStruct.App, iSessionFailureReason)
                If bCallSucceeded = False Then
                    bCallSucceeded = moSessionEntry.ObtainSession(sSessionID, oRoutineStruct.Inst, oRoutineStruct.App, iSessionFailureReason)
                End If
                ' When both attempts fail nothing is written and the processing mark stays, so
                ' AssignRequestProcessors later moves the request to reqtimeout once its failure
                ' time passes.
                If bCallSucceeded = False Then 'Log errors here
                    Try
                        ' The numeric reason is logged by its ObtainSessionRejectReason name; the
                        ' Try keeps any conversion problem from stopping the log line.
                        sSessionFailureReasonStr = CType(iSessionFailureReason, ObtainSessionRejectReason).ToString()
                    Catch ex As Exception
                        'If this conversion fails for some reason, just skip it and keep the string empty.  Not a major deal.
                    End Try
                    sSessionFailureMsg = String.Concat("session failure code is ", sSessionFailureReasonStr, "; request will most likely time out")
                    moLogUtil.LogOutput(1, String.Concat("ProcessRequestRoutine(): request ", sReqID, ", ", sProcessStatusMsg, "; ", sSessionFailureMsg))
                Else
                    ' The new session ID is stored on the mark before the call, for the same
                    ' reason as in the stateful branch.
                    oInProgRequestStruct.SessionID = sSessionID
                    moInProgRequestsAccessor.SetInProgressRequest(oInProgRequestStruct)

                    sProcessStatusMsg = String.Concat("Making call to BasicRoutineCall1 for request ", oRequestAssignment.RequestID)
                    ' This call uses the session just obtained rather than the one carried in the
                    ' request.
                    bCallSucceeded = moSessionEntry.BasicRoutineCall1(sSessionID, oRoutineStruct.Inst, oRoutineStruct.App, oRoutineStruct.Routine, oRoutineStruct.InputArgs, alClientInfo, alReturnVals, alReturnTypes, alSkipEncrypt)
                    ' This check reads alReturnTypes, the list the call fills with its errors, as the
                    ' first attempt does. On 12001, 12004 or 12005 the call is repeated with an empty
                    ' session ID. If the first error is not numeric, CInt throws, the catch swallows
                    ' it, and the first call's result is the one written.
                    If bCallSucceeded = False AndAlso alReturnTypes.Count > 0 Then
                        Try
                            If CInt(alReturnTypes(0)) = 12001 Or CInt(alReturnTypes(0)) = 12004 Or CInt(alReturnTypes(0)) = 12005 Then
                                sSessionID = String.Empty
                                bCallSucceeded = moSessionEntry.BasicRoutineCall1(sSessionID, oRoutineStruct.Inst, oRoutineStruct.App, oRoutineStruct.Routine, oRoutineStruct.InputArgs, alClientInfo, alReturnVals, alReturnTypes, alSkipEncrypt)
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    sProcessStatusMsg = String.Concat("Writing response file for request ", oRequestAssignment.RequestID)
                    ' A response file is written whatever the outcome, carrying bCallSucceeded
                    ' together with the returned values and types.
                    If Not (WriteRoutineRespFile(msRootDataDirectory, oRequestAssignment.RequestID, moMsgPeerSecureSettingsStruct, iChunkSize, oRoutineStruct, bCallSucceeded, alReturnVals, alReturnTypes, alSkipEncrypt, sErrMsg)) Then
                        moLogUtil.LogOutput(1, String.Concat("ProcessRequestRoutine(): request ", sReqID, ", ", sProcessStatusMsg, "; ", sErrMsg))
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception clears the processing mark; if the request file is still in inq/req
            ' and not yet expired, the next AssignRequestProcessors pass queues it again.
            moLogUtil.LogOutput(1, String.Concat("ProcessRequestRoutine(): request ", sReqID, ", ", sProcessStatusMsg, "; ", ex.Message))
            Try
                moInProgRequestsAccessor.RemoveInProgressRequest(sReqID.ToUpper())
            Catch ex1 As Exception
            End Try
        End Try
    End Sub

    'Routine for doing the actual posting of the response data to the remote servers.  After the response is read,
    'it's encrypted by the ProcessRequestRoutine() method above.  This routine just posts the file and processes
    'the results.
    Private Sub PostRequestResponse(ByVal oParams As Object)

        Dim sReqID As String = String.Empty
        Dim sProcessStatusMsg As String = String.Empty
        Dim sErrMsg As String
        Dim bCallSucceeded As Boolean
        Dim bWebExceptionOccurred As Boolean
        Dim iRunningFailureCount As Integer
        Dim iFileNumber As Integer
        Dim iFileTotal As Integer
        Dim iMaxLoopIterations As Integer
        Dim bFilesProcessed As Boolean
        Dim oXMLDoc As XmlDocument
        Dim bDeserializationOccurred As Boolean
        Dim iLoopIndex As Integer
        Dim sRespRet As String
        Dim oNewXMLDoc As Object
        Dim sReturnErrs As String
        Dim dtExpiration As DateTime
        Dim sExpectedRespTextFileName As String
        Dim sExpectedRespFileName As String
        Dim sExpectedRespChunkFileName As String
        Dim sRespArchDirectory As String
        Dim sRespDirectory As String
        Dim sRespChunkDirectory As String
        Dim bSingleFileExists As Boolean
        Dim sTotalLines As String
        Dim oStreamReader As StreamReader
        Dim oResponse As ResponseAssignment
        Dim sSessionKeyToBase64Str As String
        Dim sSessionIVToBase64Str As String

        Try
            sErrMsg = String.Empty
            ' The state argument is the ResponseAssignment built by AssignRequestProcessors;
            ' RequestID keeps the file name's case and only the accessor keys are upper-cased.
            oResponse = CType(oParams, ResponseAssignment)
            sReqID = oResponse.RequestID

            sRespRet = String.Empty
            oXMLDoc = New XmlDocument()
            dtExpiration = DateAdd(DateInterval.Second, 60, Now.ToUniversalTime())
            sReturnErrs = String.Empty
            ' These directory paths have no trailing separator, so every file path below adds one,
            ' e.g. <root>outq\resp\ABC.xml on a system using backslashes.
            sRespDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp")
            sRespChunkDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp_chunk")
            sRespArchDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resparch")
            sExpectedRespFileName = String.Concat(sRespDirectory, Path.DirectorySeparatorChar, sReqID, ".xml")
            sExpectedRespTextFileName = String.Concat(sRespDirectory, Path.DirectorySeparatorChar, sReqID, ".txt")
            sExpectedRespChunkFileName = String.Empty
            sTotalLines = String.Empty
            ' iFileNumber walks the chunks from 1 to iFileTotal; each load and each post gets up
            ' to iMaxLoopIterations (3) attempts.
            iFileNumber = 1
            iMaxLoopIterations = 3
            bFilesProcessed = False
            sSessionKeyToBase64Str = String.Empty
            sSessionIVToBase64Str = String.Empty


            moLogUtil.LogOutput(4, String.Concat("Starting process of posting prepared response to request ", sReqID, " back to the remote peer"))

            sProcessStatusMsg = "Identifying response file"
            'Scope of this method is to post prepared response files.  Either a single response file exists in the
            'outq/resp directory, or a text file there holds the number of response chunk files.
            If File.Exists(sExpectedRespFileName) Then
                ' bSingleFileExists is False for the single-XML layout, with iFileTotal 1, and
                ' True for the chunked layout; the .xml form is checked first, so it wins when
                ' both files exist.
                bSingleFileExists = False
                iFileTotal = 1
            ElseIf File.Exists(sExpectedRespTextFileName) Then

                bSingleFileExists = True
                Try
                    'Attempt to read the chunk file
                    oStreamReader = New StreamReader(sExpectedRespTextFileName)
                    ' The whole text file is read and trimmed; e.g. "3" followed by a line break
                    ' gives iFileTotal 3 and chunks resp_chunk/<id>_1_3.xml through <id>_3_3.xml.
                    sTotalLines = oStreamReader.ReadToEnd()
                    sTotalLines = sTotalLines.Trim()
                    iFileTotal = Convert.ToInt32(sTotalLines)
                    oStreamReader.Close()
                    oStreamReader.Dispose()
                Catch ex As Exception
                    ' A read or conversion failure is swallowed after closing the reader;
                    ' iFileTotal then stays 0 and the check below throws.
                    If Not (oStreamReader Is Nothing) Then
                        Try
                            oStreamReader.Close()
                        Catch inner1 As Exception
                            'Can't do anything about this
                        End Try
                        Try
                            oStreamReader.Dispose()
                        Catch inner2 As Exception
                            'Can't do anything about this
                        End Try
                    End If
                End Try

                If iFileTotal = 0 Then
                    Throw New Exception("Unable to read number of chunks from text file")
                End If
            Else
                ' With neither file present the method throws, the Catch clears the posting mark
                ' after a pause, and AssignRequestProcessors decides again on a later pass.
                Throw New Exception("Unable to identify response file")
            End If

            ' One iteration per chunk, or one in all for the single layout; a chunk that cannot be
            ' posted ends the loop early.
            While iFileNumber <= iFileTotal

                ' Both flags are reset per chunk; bFilesProcessed True at the end of an iteration
                ' means this chunk needs no more work.
                bFilesProcessed = False
                bDeserializationOccurred = False

                If bSingleFileExists = False Then

                    sProcessStatusMsg = String.Concat("Loading XML file ", sExpectedRespFileName)
                    'This section loads our response into an XMLDocument object for posting to the web server
                    iLoopIndex = 0
                    ' A load that throws is retried after 500 ms, three attempts in all; after the
                    ' third failure the exception below ends the whole method.
                    While iLoopIndex < iMaxLoopIterations
                        Try
                            oXMLDoc.Load(sExpectedRespFileName)
                            bDeserializationOccurred = True
                            Exit While
                        Catch ex As Exception
                            sErrMsg = ex.Message
                            Thread.Sleep(500)
                        End Try
                        iLoopIndex = iLoopIndex + 1
                    End While

                    If bDeserializationOccurred = False Then
                        Throw New Exception("Unable to load XML file")
                    End If
                Else
                    ' Chunk file for this iteration, e.g. iFileNumber 2 of 3 gives
                    ' resp_chunk/<id>_2_3.xml.
                    sExpectedRespChunkFileName = String.Concat(sRespChunkDirectory, Path.DirectorySeparatorChar, sReqID, "_", CStr(iFileNumber), "_", CStr(iFileTotal), ".xml")
                    If File.Exists(sExpectedRespChunkFileName) Then
                        sProcessStatusMsg = String.Concat("Reading file ", sExpectedRespChunkFileName)
                        oXMLDoc.Load(sExpectedRespChunkFileName)
                        bDeserializationOccurred = True
                    Else
                        ' A missing chunk counts as already posted: nothing is sent and the loop
                        ' moves to the next number, so a run that finds earlier chunks already
                        ' deleted continues with the remaining ones.
                        bFilesProcessed = True
                    End If
                End If


                If bDeserializationOccurred = True Then

                    If sSessionKeyToBase64Str.Length = 0 Or sSessionIVToBase64Str.Length = 0 Then
                        sProcessStatusMsg = "Decrypting RSA-encrypted AES key information"
                        'RSA decryption of the encrypted AES key information is performed once; the decrypted values
                        'are reused for any further chunks.
                        If Not (FileCryptUtil.RSADecryptStrToBase64Str(oXMLDoc.SelectSingleNode("//Resp/KeyStr").InnerText, sSessionKeyToBase64Str, sErrMsg)) Then
                            Throw New Exception(sErrMsg)
                        End If

                        If Not (FileCryptUtil.RSADecryptStrToBase64Str(oXMLDoc.SelectSingleNode("//Resp/IVStr").InnerText, sSessionIVToBase64Str, sErrMsg)) Then
                            Throw New Exception(sErrMsg)
                        End If
                    End If

                    ' Every document is posted with KeyStr and IVStr holding the decrypted Base64
                    ' values; a document without these elements throws here and ends the method.
                    oXMLDoc.SelectSingleNode("//Resp/KeyStr").InnerText = sSessionKeyToBase64Str
                    oXMLDoc.SelectSingleNode("//Resp/IVStr").InnerText = sSessionIVToBase64Str

                    iLoopIndex = 0

                    While iLoopIndex < iMaxLoopIterations

                        ' PostResponseTimeout is a Double copied from RespPushTimeout and
                        ' converted to Long for DoPost.
                        bCallSucceeded = DoPost(oResponse.ResponseWebPage, moMsgPeerSecureSettingsStruct.UserName, moMsgPeerSecureSettingsStruct.Password, CType(oResponse.PostResponseTimeout, Long), oXMLDoc.OuterXml, moMsgPeerSecureSettingsStruct.UseProxy, moProxy, sRespRet, bWebExceptionOccurred, sErrMsg)

                        If bCallSucceeded = True Then
                            'It's possible that an exception occurs if the call succeeds, but the data returned is invalid.  Therefore
                            'trap any exceptions that occur.

                            Try
                                sProcessStatusMsg = String.Concat("Loading response after completing call to push response for request ", sReqID)
                                oNewXMLDoc = New XmlDocument()
                                oNewXMLDoc.LoadXml(sRespRet.Trim())
                                sReturnErrs = String.Empty

                                ' Success needs AcRespRet/Ret to read "true" in any letter case;
                                ' other text makes the Errs element the logged reason, and a
                                ' missing element or unparsable reply is reported as an
                                ' unspecified error.
                                If oNewXMLDoc.SelectSingleNode("//AcRespRet/Ret").InnerText.ToLower() = "true" Then
                                    bFilesProcessed = True
                                    Exit Try
                                Else
                                    sReturnErrs = oNewXMLDoc.SelectSingleNode("//AcRespRet/Errs").InnerText
                                End If
                            Catch ex As Exception
                                sReturnErrs = "the server returned an unspecified error"
                            End Try

                            ' Leaves the retry loop at once on success, skipping the pause.
                            If bFilesProcessed = True Then
                                Exit While
                            End If

                            ' A rejected post is logged on every attempt and followed by a
                            ' 4-second pause before the next attempt.
                            sProcessStatusMsg = String.Concat("Call to push response for request ", sReqID, " succeeded, but the return value from the remote peer was false; ", sReturnErrs)
                            moLogUtil.LogOutput(1, String.Concat("PostRequestResponse(): request ", sReqID, ", ", sProcessStatusMsg))
                            'Sleep for 4 seconds since a server error occurred and we do not want to saturate the server
                            'with repeated calls in rapid succession.
                            Thread.Sleep(4000)

                        Else
                            ' Network failures are logged only the first time in this call;
                            ' iRunningFailureCount is never reset, so later ones, including those
                            ' on later chunks, are not logged.
                            If iRunningFailureCount = 0 Then
                                moLogUtil.LogOutput(1, String.Concat("PostRequestResponse(): request ", sReqID, ", ", sProcessStatusMsg, "; ", sErrMsg))
                            End If
                            iRunningFailureCount = iRunningFailureCount + 1
                            'Sleep for 4 seconds since a networking error occurred and we do not want to saturate the network
                            'with repeated calls in rapid succession.
                            Thread.Sleep(4000)
                        End If
                        iLoopIndex = iLoopIndex + 1
                    End While
                End If

                ' After three unsuccessful attempts on a chunk, MoveReqFilesOnRespPostErr is
                ' called and no further chunks are tried.
                If bFilesProcessed = False Then
                    MoveReqFilesOnRespPostErr(sReqID, msRootDataDirectory, sErrMsg)
                    Exit While
                Else

                    'Since this chunk was successfully posted, delete the chunk file.
                    If bSingleFileExists = True Then
                        ' Posted chunk files are deleted one by one, which is what lets a later
                        ' run skip them through the missing-chunk case; a failed delete only means
                        ' that chunk would be posted again.
                        Try
                            sProcessStatusMsg = String.Concat("Deleting ", sExpectedRespChunkFileName)
                            File.Delete(sExpectedRespChunkFileName)
                        Catch ex As Exception
                            'Can't do anything about this
                        End Try
                    End If

                    'Process file system movement if all files were processed
                    If iFileNumber = iFileTotal And bFilesProcessed = True Then

                        ' After the last chunk the response is archived if requested, the
                        ' chunk-count file is deleted and the posting mark is cleared; the
                        ' resparch file is what AssignRequestProcessors then uses to retire the
                        ' request.
                        If oResponse.CreateArchiveFile = True Then

                            sProcessStatusMsg = String.Concat("Call to push response for request ", sReqID, " succeeded, so creating file in response archive directory")

                            moLogUtil.LogOutput(4, String.Concat("PostRequestResponse(): ", sProcessStatusMsg))

                            If bSingleFileExists = True Then
                                ' In the chunked layout an existing resparch/<id>.tmp is renamed
                                ' to <id>.xml unless an .xml is already there; without a .tmp
                                ' nothing is archived.
                                If File.Exists(String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".tmp")) And _
                                    Not File.Exists(String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".xml")) Then

                                    File.Move(String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".tmp"), String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".xml"))

                                End If
                            Else
                                ' In the single layout the response file itself is moved into
                                ' resparch, which also removes it from resp; if the archive
                                ' already exists the response stays in resp until
                                ' AssignRequestProcessors deletes it.
                                If Not (File.Exists(String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".xml"))) Then
                                    File.Move(String.Concat(sRespDirectory, Path.DirectorySeparatorChar, sReqID, ".xml"), String.Concat(sRespArchDirectory, Path.DirectorySeparatorChar, sReqID, ".xml"))
                                End If
                            End If
                        End If

                        If bSingleFileExists = True Then
                            sProcessStatusMsg = String.Concat("Deleting ", sExpectedRespTextFileName)
                            ' Deleting the count file removes the last resp entry of a chunked
                            ' response, so AssignRequestProcessors no longer sees a pending
                            ' response.
                            File.Delete(sExpectedRespTextFileName)
                        End If

                        'Since the response was posted successfully, remove response record from in-memory cache
                        moInProgResponsesAccessor.RemoveInProgressResponse(sReqID.ToUpper())

                    End If

                End If

                ' The counter advances whether or not the chunk needed posting; after the last
                ' chunk the While ends.
                iFileNumber = iFileNumber + 1
            End While

        Catch ex As Exception
            ' On any exception the posting mark is removed after a 4-second pause, and until then
            ' AssignRequestProcessors cannot queue a new post for this ID.
            moLogUtil.LogOutput(1, String.Concat("PostRequestResponse(): request ", sReqID, ", ", sProcessStatusMsg, "; ", ex.Message))
            Try
                Thread.Sleep(4000)
                moInProgResponsesAccessor.RemoveInProgressResponse(sReqID.ToUpper())
            Catch ex1 As Exception
                'Nothing can be done about this
            End Try

        End Try

    End Sub

    'Routine for assembling request and chat files that were split by the calling peer into multiple chunk files
    'instead of the normally expected single file.
    Private Sub AssembleChunkedRequests()
        Dim iFileNumber As Integer
        Dim oRequestChunkInputStreamReader As StreamReader
        Dim oRequestChunkStreamWriter As StreamWriter
        Dim sProcessStatusMsg As String = String.Empty
        Dim bAllFilesPresent As Boolean
        Dim iChunkNumber As Integer
        Dim iTotalFiles As Integer
        Dim alDirectoriesToExamine As List(Of String)
        Dim oFileInfoHashtable As Hashtable
        Dim oInputFileContents As StringBuilder
        Dim oSplitFileNameByUnderscore() As String
        Dim sChatChunkDirectory As String
        Dim sSingleFileDir As String
        Dim sReqDir As String
        Dim sReqFileName As String
        Dim oChunkFiles() As String
        Dim sErrMsg As String
        Dim sReqChunkDirectory As String
        Dim sReqDirectory As String
        Dim sReqFileNameBaseID As String
        Dim sReqChunkDir As String

        Try

            sErrMsg = String.Empty
            alDirectoriesToExamine = New List(Of String)
            sReqChunkDir = String.Empty
            sReqDir = String.Empty
            sReqFileName = String.Empty
            sReqFileNameBaseID = String.Empty
            oFileInfoHashtable = New Hashtable()
            oInputFileContents = New StringBuilder()
            sReqDirectory = String.Empty
            sReqChunkDirectory = String.Empty

            ' Chunk directories map to output directories: inq/req_chunk to inq/req and
            ' inq/chat_chunk to inq/chat; none of these paths ends in a separator.
            sReqDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req")
            sReqChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req_chunk")

            sSingleFileDir = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat")
            sChatChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat_chunk")

            alDirectoriesToExamine.Add(sReqChunkDirectory)
            alDirectoriesToExamine.Add(sChatChunkDirectory)

            'Start infinite servicing loop
            While (mbStopMode = False)
                Try
                    For Each sReqChunkDir In alDirectoriesToExamine
                        Try

                            sProcessStatusMsg = String.Concat("Looking for chunked files in ", sReqChunkDir)

                            'Get map of chunked files
                            oFileInfoHashtable.Clear()


                            'Determine the output directory for the chunk directory being examined
                            If (sReqChunkDir = sReqChunkDirectory) Then
                                ' The list holds exactly these two directories, so one of the two
                                ' branches always sets sReqDir.
                                sReqDir = sReqDirectory
                            ElseIf sReqChunkDir = sChatChunkDirectory Then
                                sReqDir = sSingleFileDir
                            End If

                            'Collect the file names
                            oChunkFiles = Directory.GetFiles(sReqChunkDir)
                            ' Directory.GetFiles throws when a chunk directory does not exist yet;
                            ' the per-directory Catch logs it and the next pass tries again.
                            For Each sReqFileName In oChunkFiles
                                'The file name is in the form of:
                                '<id part 1>_<id part 2>_<id part 3>_<chunk number>_<total chunks>.dat
                                Try
                                    ' iTotalFiles is borrowed here as a character index: the path
                                    ' is cut after the last separator and before the last dot.
                                    ' Example: <dir>\A_B_C_2_3.dat becomes A_B_C_2_3, which splits
                                    ' into five parts.
                                    iTotalFiles = sReqFileName.LastIndexOf(Path.DirectorySeparatorChar)
                                    iTotalFiles = iTotalFiles + 1
                                    sReqFileName = sReqFileName.Substring(iTotalFiles, sReqFileName.Length - iTotalFiles)
                                    iTotalFiles = sReqFileName.LastIndexOf(".")
                                    If (iTotalFiles > -1) Then
                                        sReqFileName = sReqFileName.Substring(0, iTotalFiles)
                                    End If
                                    oSplitFileNameByUnderscore = sReqFileName.Split(New Char() {"_"c})

                                    ' Only names with exactly five parts are used; the fifth part
                                    ' is the total chunk count and the first three form the base
                                    ' ID, so A_B_C_2_3 records base A_B_C with total 3. The fourth
                                    ' part, the chunk number, is not read here.
                                    If oSplitFileNameByUnderscore.Length = 5 Then
                                        iFileNumber = 0
                                        Try
                                            iFileNumber = Convert.ToInt32(oSplitFileNameByUnderscore(4))
                                        Catch ex As Exception
                                            'Do nothing -- just leave the FileNumber set to 0
                                        End Try
                                        ' A total that is zero, negative or not a number leaves
                                        ' the file ignored.
                                        If iFileNumber > 0 Then

                                            'Create the base ID of the file
                                            sReqFileNameBaseID = String.Concat(oSplitFileNameByUnderscore(0), "_", oSplitFileNameByUnderscore(1), "_", oSplitFileNameByUnderscore(2))

                                            ' The first file seen for a base ID fixes its total;
                                            ' later files of the same set add nothing.
                                            If Not (oFileInfoHashtable.ContainsKey(sReqFileNameBaseID)) Then
                                                oFileInfoHashtable.Add(sReqFileNameBaseID, iFileNumber)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    'File name not in the expected form
                                End Try
                            Next

                            'Examine the results
                            For Each sReqFileNameBaseID In oFileInfoHashtable.Keys

                                Try
                                    ' Total recorded for this base ID; chunk names below are
                                    ' rebuilt from it, so total 3 expects A_B_C_1_3.dat through
                                    ' A_B_C_3_3.dat in the chunk directory.
                                    iFileNumber = CInt(oFileInfoHashtable(sReqFileNameBaseID))

                                    ' Checked before any chunk is read, so a set whose .tmp
                                    ' survived an earlier failed rename costs only the rename on
                                    ' the next pass.
                                    If File.Exists(String.Concat(sReqDir, Path.DirectorySeparatorChar, sReqFileNameBaseID, ".tmp")) Then
                                        'The chunks had already been aggregated into a temp file, so just rename it.
                                        Call RenameTempChunkFile(sReqFileNameBaseID, iFileNumber, sReqChunkDir, sReqDir, sErrMsg)
                                    Else
                                        'Finally, check if a file "set" exists
                                        oInputFileContents.Remove(0, oInputFileContents.ToString().Length)
                                        bAllFilesPresent = False

                                        'Confirm existence of files
                                        For iChunkNumber = 1 To iFileNumber
                                            ' Chunks are checked in order and the check stops at
                                            ' the first gap; bAllFilesPresent is set only when
                                            ' every number up to the total exists. An incomplete
                                            ' set is simply looked at again on the next pass.
                                            sReqFileName = String.Concat(sReqChunkDir, Path.DirectorySeparatorChar, sReqFileNameBaseID, "_", CStr(iChunkNumber), "_", CStr(iFileNumber), ".dat")
                                            If File.Exists(sReqFileName) Then
                                                If iChunkNumber = iFileNumber Then
                                                    bAllFilesPresent = True
                                                End If
                                            Else
                                                Exit For
                                            End If
                                        Next

                                        'If the files exist, read them and concatenate the contents of the files together into a request file
                                        If bAllFilesPresent = True Then
                                            ' Chunks are appended in numeric order, not
                                            ' directory-listing order, so chunk 10 always follows
                                            ' chunk 9.
                                            For iChunkNumber = 1 To iFileNumber
                                                sReqFileName = String.Concat(sReqChunkDir, Path.DirectorySeparatorChar, sReqFileNameBaseID, "_", CStr(iChunkNumber), "_", CStr(iFileNumber), ".dat")
                                                Try
                                                    oRequestChunkInputStreamReader = New StreamReader(sReqFileName)
                                                    oInputFileContents.Append(oRequestChunkInputStreamReader.ReadToEnd())
                                                    oRequestChunkInputStreamReader.Close()
                                                    oRequestChunkInputStreamReader.Dispose()

                                                    ' After the final chunk is read the joined text is
                                                    ' written to <base>.tmp in the output directory, and
                                                    ' RenameTempChunkFile is called on it.
                                                    If iChunkNumber = iFileNumber Then
                                                        'Create temp file and then rename from temp
                                                        sReqFileName = String.Concat(sReqDir, Path.DirectorySeparatorChar, sReqFileNameBaseID, ".tmp")
                                                        Try
                                                            oRequestChunkStreamWriter = New StreamWriter(sReqFileName)
                                                            'Write the aggregated file into the output directory.
                                                            oRequestChunkStreamWriter.Write(oInputFileContents.ToString())
                                                            oRequestChunkStreamWriter.Close()
                                                            oRequestChunkStreamWriter.Dispose()
                                                        Catch innerEx As Exception
                                                            Try
                                                                oRequestChunkStreamWriter.Close()
                                                            Catch innerEx5 As Exception
                                                                'Nothing can be done about this
                                                            End Try
                                                            Try
                                                                oRequestChunkStreamWriter.Dispose()
                                                            Catch innerEx6 As Exception
                                                                'Nothing can be done about this
                                                            End Try
                                                        End Try

                                                        ' The rename is attempted only when the .tmp exists;
                                                        ' a write that failed before creating the file means
                                                        ' the set is read again on the next pass.
                                                        If File.Exists(sReqFileName) Then
                                                            'Rename the temp file into a request file
                                                            Call RenameTempChunkFile(sReqFileNameBaseID, iFileNumber, sReqChunkDir, sReqDir, sErrMsg)
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    Try
                                                        oRequestChunkInputStreamReader.Close()
                                                    Catch ex1 As Exception
                                                        'Ignore this -- nothing can be done since the opening of the file already failed
                                                    End Try
                                                    Try
                                                        oRequestChunkInputStreamReader.Dispose()
                                                    Catch ex2 As Exception
                                                        'Ignore this -- nothing can be done since the opening of the file already failed
                                                    End Try
                                                    ' A chunk that cannot be read abandons this set for
                                                    ' the pass; nothing is written and the set is tried
                                                    ' again after the next sleep.
                                                    Exit For
                                                End Try
                                            Next
                                        End If
                                    End If
                                Catch ex As Exception
                                    'Errors for an individual file set are ignored here.
                                End Try

                            Next

                        Catch ex As Exception
                            moLogUtil.LogOutput(1, String.Concat("AssembleChunkedRequests(): ", sProcessStatusMsg, "; ", ex.Message))
                        End Try
                    Next

                Catch ex As Exception
                    moLogUtil.LogOutput(1, String.Concat("AssembleChunkedRequests(): ", sProcessStatusMsg, "; ", ex.Message))
                End Try

                ' Errors in one directory were logged without stopping the scan of the other; the
                ' next scan starts after this 500 ms sleep.
                Thread.Sleep(miChunkAssemblerSleepInterval)
            End While

        Catch ex As Exception
            moLogUtil.LogOutput(1, String.Concat("AssembleChunkedRequests(): ", sProcessStatusMsg, "; ", ex.Message))
        End Try

    End Sub

    'Loop that periodically deletes old log directories and old files from the local queue directories,
    'based on the local file retention setting.
    Private Sub PurgeLocalFiles()

        'Log directories under msgpeerlog are named yyyymmdd.  Directories whose names sort before the purge date
        'are deleted; other directories are left alone.  Files in the local queue directories are deleted when
        'their creation time is older than the purge date.

        Dim dtNow As DateTime
        Dim dtStartPurgeDate As DateTime
        Dim alLocalFileDirectories As ArrayList
        Dim oFileInfo As FileInfo
        Dim sChatChunkDirectory As String
        Dim sChatDirectory As String
        Dim sPurgeDate As String
        Dim sCurrentDirectory As String
        Dim oDirList() As String
        Dim sProcessStatusMsg As String = String.Empty
        Dim sFileToProcess As String = String.Empty
        Dim sMsgPeerLogDirectory As String
        Dim sReqDirectory As String
        Dim sReqChunkDirectory As String
        Dim sReqArchDirectory As String
        Dim sReqDupDirectory As String
        Dim sReqErrDirectory As String
        Dim sReqTimeoutDirectory As String
        Dim sReqAckDirectory As String
        Dim sRespDirectory As String
        Dim sRespChunkDirectory As String
        Dim sRespArchDirectory As String
        Dim sRespTimeoutDirectory As String

        sPurgeDate = String.Empty
        sCurrentDirectory = String.Empty

        ' Log sub-directories live under <root>msgpeerlog; the thirteen queue directories listed
        ' below are the ones ReadRequests and AssignRequestProcessors create.
        sMsgPeerLogDirectory = String.Concat(msRootDataDirectory, "msgpeerlog")
        alLocalFileDirectories = New ArrayList()

        sChatDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat")
        alLocalFileDirectories.Add(sChatDirectory)
        sChatChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "chat_chunk")
        alLocalFileDirectories.Add(sChatChunkDirectory)

        sReqDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req")
        alLocalFileDirectories.Add(sReqDirectory)
        sReqChunkDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "req_chunk")
        alLocalFileDirectories.Add(sReqChunkDirectory)
        sReqArchDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqarch")
        alLocalFileDirectories.Add(sReqArchDirectory)
        sReqDupDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqdup")
        alLocalFileDirectories.Add(sReqDupDirectory)
        sReqErrDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqerr")
        alLocalFileDirectories.Add(sReqErrDirectory)
        sReqTimeoutDirectory = String.Concat(msRootDataDirectory, "inq", Path.DirectorySeparatorChar, "reqtimeout")
        alLocalFileDirectories.Add(sReqTimeoutDirectory)

        sReqAckDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "reqack")
        alLocalFileDirectories.Add(sReqAckDirectory)
        sRespDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp")
        alLocalFileDirectories.Add(sRespDirectory)
        sRespChunkDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resp_chunk")
        alLocalFileDirectories.Add(sRespChunkDirectory)
        sRespArchDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resparch")
        alLocalFileDirectories.Add(sRespArchDirectory)
        sRespTimeoutDirectory = String.Concat(msRootDataDirectory, "outq", Path.DirectorySeparatorChar, "resptimeout")
        alLocalFileDirectories.Add(sRespTimeoutDirectory)

        'Start infinite servicing loop
        While (mbStopMode = False)
            Try

                'Subtract the retention days from the current date to get the purge date.
                sProcessStatusMsg = "Performing date addition in accordance with local file retention setting"
                dtNow = Now.ToUniversalTime()
                ' LocalFileRetentionDays is converted with CDbl and subtracted as days, e.g. 30
                ' gives a cutoff 30 days before now in UTC; a value CDbl rejects throws, and the
                ' pass is logged and skipped.
                dtStartPurgeDate = DateAdd(DateInterval.Day, -1 * CDbl(moMsgPeerSettingsStruct.LocalFileRetentionDays), dtNow)

                'Assemble the directory name date in the form YYYYMMDD.
                sProcessStatusMsg = "Constructing directory name from current date"
                ' Builds YYYYMMDD with zero padding, e.g. month 3 and day 7 give a string ending
                ' in "0307", so it compares character by character with the log directory names.
                sPurgeDate = CStr(dtStartPurgeDate.Year)
                If dtStartPurgeDate.Month < 10 Then
                    sPurgeDate = String.Concat(sPurgeDate, "0")
                End If
                sPurgeDate = String.Concat(sPurgeDate, CStr(dtStartPurgeDate.Month))
                If dtStartPurgeDate.Day < 10 Then
                    sPurgeDate = String.Concat(sPurgeDate, "0")
                End If
                sPurgeDate = String.Concat(sPurgeDate, CStr(dtStartPurgeDate.Day))

                sProcessStatusMsg = String.Concat("Cleaning up sub-directories under ", sMsgPeerLogDirectory, " directory")

                ' GetDirectories throws if msgpeerlog is missing; the outer Catch then logs it,
                ' and the queue directories are not cleaned on that pass either.
                oDirList = Directory.GetDirectories(sMsgPeerLogDirectory)
                For Each sCurrentDirectory In oDirList
                    ' String.Compare on equal-length digit strings orders like the dates they
                    ' spell, so with a cutoff ending in 0307 a directory ending in 0306 is removed
                    ' and the cutoff day itself is kept.
                    If String.Compare(ParseCurrentDirectoryFromPath(sCurrentDirectory), sPurgeDate) < 0 Then
                        'First, delete all the files in the current directory
                        Try
                            ' Files are deleted first and then the directory recursively; each
                            ' stage has its own Try, so a locked file does not prevent the
                            ' directory delete attempt or the next directory.
                            For Each sFileToProcess In Directory.GetFiles(sCurrentDirectory)
                                File.Delete(sFileToProcess)
                            Next
                        Catch ex As Exception
                            'Nothing to do about this
                        End Try

                        Try
                            'Then, delete the actual directory
                            Directory.Delete(sCurrentDirectory, True)
                        Catch ex As Exception
                            'Nothing to do about this
                        End Try
                    End If
                Next

                For Each sCurrentDirectory In alLocalFileDirectories
                    ' Queue directories that do not exist are skipped; one Try covers a whole
                    ' directory, so a file that cannot be deleted ends cleanup of that directory
                    ' until the next pass.
                    If Directory.Exists(sCurrentDirectory) Then
                        'Delete all files whose creation time is older than the purge date.
                        sProcessStatusMsg = String.Concat("Cleaning up files under ", sCurrentDirectory, " directory")
                        Try
                            For Each sFileToProcess In Directory.GetFiles(sCurrentDirectory)
                                oFileInfo = New FileInfo(sFileToProcess)
                                ' Both sides are UTC: the creation time is converted because
                                ' dtStartPurgeDate was computed from Now.ToUniversalTime().
                                If oFileInfo.CreationTime.ToUniversalTime() < dtStartPurgeDate Then
                                    File.Delete(sFileToProcess)
                                End If
                            Next
                        Catch ex As Exception
                            'Nothing can be done about this
                        End Try
                    End If

                Next

            Catch ex As Exception
                ' The loop then sleeps six hours, so a stop request is only noticed after that
                ' sleep ends.
                moLogUtil.LogOutput(1, String.Concat("PurgeLocalFiles(): ", sProcessStatusMsg, "; ", ex.Message))
            End Try
            'Sleep for 6 hours
            Thread.Sleep(21600000)
        End While
    End Sub

#End Region

#Region "Private Structures"
    'Reusable parameters for request and response assignment
    Private Structure RequestAssignment
        ''' <summary>
        ''' State object for ProcessRequestRoutine: RequestID is the request file name without
        ''' extension and RequestFileName its full path under inq/req.
        ''' </summary>
        Public RequestID As String
        Public RequestFileName As String
    End Structure

    ''' <summary>
    ''' State object for PostRequestResponse: the request ID, the full URL of CTAcceptResponse2.php,
    ''' the post timeout, and whether a successful post should archive the response.
    ''' </summary>
    Private Structure ResponseAssignment
        Public RequestID As String
        Public ResponseWebPage As String
        ''' <summary>
        ''' Held as a Double because it is copied from RespPushTimeout; PostRequestResponse converts
        ''' it to Long for DoPost.
        ''' </summary>
        Public PostResponseTimeout As Double
        ''' <summary>
        ''' False when re-posting a response whose archive already exists, so the archive files are
        ''' left as they are.
        ''' </summary>
        Public CreateArchiveFile As Boolean
    End Structure

#End Region

End Class
