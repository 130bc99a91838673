Imports LanviTra
Imports LanviTra.Constants
Imports LanviTra.Common
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Collections
Imports System.Security.Cryptography


''' <summary>
''' 	Remoting object that is instantiated within the application domain of worker processes.
''' </summary>
''' <remarks>
'''     This object is instantiated on activation within a new worker process, and runs its constructor.
''' 	If the environment variable indicates that initialization needs to be performed, the constructor
'''     calls server initialization code.
''' </remarks>
Public Class HostWorker
    Inherits MarshalByRefObject

    Private moHostContext As HostContext
    Private moLogUtil As LogUtil
    Private moServerContext As ServerContext

    Public Sub New()
        'This is the constructor for the remoting activation of the remoting object
        'Since it is being instantiated in a child appdomain, it has to perform
        'global initialization of the server context (this was already done already
        'in the launching thread's appdomain)
        Dim sMsg As String = String.Empty
        Dim sEnvValue As String = String.Empty
        Try
            sMsg = "Reading flag to perform initialization from process-wide environmental variable"
            sEnvValue = String.Empty
            ' GetEnvironmentVariable returns Nothing for an unset variable. sEnvValue then stays
            ' empty and no initialization is done.
            If System.Environment.GetEnvironmentVariable("CT_InitWorker", EnvironmentVariableTarget.Process) IsNot Nothing Then
                sEnvValue = System.Environment.GetEnvironmentVariable("CT_InitWorker", EnvironmentVariableTarget.Process)
            End If
            ' Only the first instance activated in a process with CT_InitWorker set to "1"
            ' initializes. The flag is cleared before Initialize runs, so later activations in the
            ' same process skip initialization, and so does a retry after Initialize throws. When
            ' the flag is not "1", the three context fields stay Nothing until another method
            ' assigns them.
            If sEnvValue = "1" Then
                sMsg = "Re-setting process-wide environmental variable indicating that initialization is no longer needed"
                System.Environment.SetEnvironmentVariable("CT_InitWorker", "0", EnvironmentVariableTarget.Process)

                'Obtain references to global objects
                moHostContext = HostContext.Instance
                moLogUtil = LogUtil.Instance
                moServerContext = ServerContext.Instance

                'Perform initialization of context objects
                sMsg = "Invoking server initialization routine"
                moLogUtil.LogOutput(LogLevel.Info, LogOpType.ServerOperation, "Remoting object calling server initialization")
                moHostContext.Initialize()
            End If
        Catch ex As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.ServerOperation, "Remoting Object Instantiation: " & sMsg & "; " & ex.Message)
        End Try  'We are blindly swallowing exceptions here
    End Sub

    'Set to null so that the object lives forever as long as process is alive
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces 16 bytes from the cryptographic RNG as 32 upper-case hex characters. BitConverter
    ''' gives "0A-FF" for {&amp;H0A, &amp;HFF}, and removing the dashes yields "0AFF". A new
    ''' provider is created and disposed on each call.
    ''' </summary>
    Private Shared Function CreateSessionRandomPart() As String
        Dim abBytes(15) As Byte
        Using oRng As New RNGCryptoServiceProvider()
            oRng.GetBytes(abBytes)
        End Using
        Return BitConverter.ToString(abBytes).Replace("-", String.Empty)
    End Function

    ''' <summary>
    '''     Inner routine to iterate through pooled objects and assign them to a session
    ''' </summary>
    ''' <param name="sSessionID"></param>
    ''' <param name="sErrors"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AssignPooledObjsToNewSession(ByVal sSessionID As String, _
                                                  ByRef sErrors As String) As Boolean

        ' Keeps going after a failed assignment so every pooled object is tried. Messages are
        ' joined with "; ", and the result is False if any assignment failed. An empty pool
        ' returns True with an empty sErrors. An exception replaces the collected messages with
        ' its own message.
        Try
            Dim sMsg As String = String.Empty
            Dim sObjectID As String = String.Empty
            sErrors = String.Empty
            AssignPooledObjsToNewSession = True
            For Each sObjectID In moServerContext.PooledObjects.Keys()
                If moServerContext.AssignPooledObject(sObjectID, sSessionID, sMsg) = False Then
                    sErrors += sMsg & "; "
                    AssignPooledObjsToNewSession = False
                End If
            Next
        Catch ex As System.Exception
            AssignPooledObjsToNewSession = False
            sErrors = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' 	Initializes a new session with the requesting routines and components
    ''' </summary>
    ''' <param name="sSessionID">[Output] Initialized by the call to this method; if set to Nothing, no session initialized</param>
    ''' <param name="iRejectionCode">[Output] If a session-request is denied, contains a constant value indicating why</param>
    ''' <returns>Boolean value indicating whether session has been successfully initialized</returns>
    ''' <remarks>
    ''' 	Creates a new instance of the client session.  Checks to verify whether the server can accept additional clients, 
    ''' 	and also ensures that the server initialization process has completed.  
    ''' </remarks>
    Public Function ObtainSession(ByRef sSessionID As String, _
                                  ByRef iRejectionCode As Integer) As Boolean

        Dim sMsg As String = String.Empty
        Dim bResult As Boolean
        Dim bLockSet As Boolean
        Dim lSessionCount As Integer
        Dim sErrors As String

        Try
            'Make sure params are initialized
            sErrors = String.Empty

            'Get the host context object to obtain access to global variables
            moHostContext = HostContext.Instance
            moLogUtil = LogUtil.Instance
            moServerContext = ServerContext.Instance

            'First make sure that the server is initialized (wait up to the obtain-session timeout)
            'Poll for initialization every 0.5 second
            Dim dtWaitUntil As Date = Date.Now.ToUniversalTime
            ' The timeout is in seconds, and both sides of the comparison use UTC, so a
            ' daylight-saving change does not alter the wait. With 30 the loop polls about 60
            ' times. With zero or a negative value it does not run at all, and only the check
            ' below decides.
            dtWaitUntil = DateAdd(DateInterval.Second, moHostContext.ObtainSessionTimeout, dtWaitUntil)
            sMsg = "Determining if server initialization is complete, and entering wait loop if not"
            moLogUtil.LogOutput(LogLevel.Info, LogOpType.SessionMgmt, "ObtainSession: " & sMsg)
            While Date.Now.ToUniversalTime < dtWaitUntil
                If moHostContext.IsInitialized Then
                    Exit While
                Else
                    System.Threading.Thread.Sleep(500)
                End If
            End While

            'If still not initialized after the timeout, reject the session
            If moHostContext.IsInitialized = False Then
                moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: server initialization apparently did not complete in the allotted time so not accepting session")
                iRejectionCode = 10006
                ObtainSession = False
                Exit Function
            End If

            sMsg = "Server initialization status checked - complete; determining if the server can accept another connection"
            moLogUtil.LogOutput(LogLevel.Info, LogOpType.SessionMgmt, "ObtainSession: " & sMsg)

            'Obtain a lock on the sessions collection in preparation for inserting 
            'another entry
            iRejectionCode = 10001
            ' Lock order: SessionCumCounts is taken while SessionHT is held, so any code that
            ' needs both must take SessionHT first. Everything up to End SyncLock runs with
            ' SessionHT held, including the session init routine. The lock is re-entrant for this
            ' thread, but other threads touching the session table wait until it is released. Exit
            ' Function inside the block still releases the lock.
            SyncLock moHostContext.SessionHT

                Try
                    'Reject the new session if we already have the 
                    'max # of allowable clients connected
                    If moHostContext.SessionHT.Count >= moHostContext.MaxClients Then
                        moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: max number of sessions are already active, so request for new session cannot be granted")
                        iRejectionCode = 10002
                        sMsg = "Setting server state to not accepting connections"
                        moHostContext.SetServerState(ServerState.NotAcceptingConnections)
                        ObtainSession = False
                        Exit Try
                    End If

                    'Reject the new session if the server is due to recycle
                    If moHostContext.miServerState = ServerState.DueToRecycle Then
                        moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: server status is due to recycle, so request for new session cannot be granted")
                        iRejectionCode = 10003
                        sMsg = "Setting server state to due to recycle"
                        moHostContext.SetServerState(ServerState.DueToRecycle)
                        ObtainSession = False
                        Exit Try
                    End If

                    'Create the new session context object (placed within this try-catch block
                    'so that we can report the message if its constructor throws an exception)
                    sMsg = "Server can accept a new session, so constructing session id and adding new session to collection"
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.SessionMgmt, "ObtainSession: " & sMsg)

                    'Increment the sequential cumulative count of connections hosted by this server
                    sMsg = "Incrementing cumulative count of sessions hosted by this server"
                    SyncLock moHostContext.SessionCumCounts
                        ' CInt of a missing entry gives 0, so the first session on a server gets
                        ' sequence 1. The count is read and written under its own lock because
                        ' BasicRoutineCall1 updates the same table.
                        lSessionCount = CInt(moHostContext.SessionCumCounts(moHostContext.SESSIONSEQCUMCOUNT))
                        lSessionCount += 1
                        moHostContext.SessionCumCounts(moHostContext.SESSIONSEQCUMCOUNT) = lSessionCount
                    End SyncLock

                    'Construct the session id from the machine name, current process id and AppDomain, the unique
                    'server sequence # (the sequence portion is held stationary during this lock section), and a
                    'random part so that one session id cannot be derived from another
                    sMsg = "Constructing multi-part session id"
                    ' The id has the shape host+pid+instance+app+<prefix><count><32 hex
                    ' characters>. Because the parts are joined with "+", code that splits an id
                    ' depends on the host, instance and app names not containing "+". The count
                    ' alone keeps ids distinct within this server.
                    sSessionID = Dns.GetHostName & "+" & System.Diagnostics.Process.GetCurrentProcess.Id & "+" & _
                    moHostContext.InstanceName & "+" & moHostContext.AppName & "+" & _
                    GetAlphaSequence1() & lSessionCount & CreateSessionRandomPart()

                    'Create a new session entry in the session collection
                    sMsg = "Creating new session object and adding it to the server's session collection"
                    Dim oNewSession As New SessionContext

                    Dim dStartTimeUTC As DateTime = Date.Now.ToUniversalTime
                    oNewSession.StartTime = dStartTimeUTC
                    oNewSession.LastInvocation = dStartTimeUTC
                    oNewSession.SessionID = sSessionID
                    ' A duplicate id replaces the existing entry instead of making Add throw.
                    If moHostContext.SessionHT.ContainsKey(sSessionID) Then
                        moHostContext.SessionHT(sSessionID) = oNewSession
                    Else
                        moHostContext.SessionHT.Add(sSessionID, oNewSession)
                    End If

                    'Need to initialize pooled objects with the new session
                    sErrors = String.Empty
                    ' A pooled-object failure is only logged; the session is still granted.
                    If AssignPooledObjsToNewSession(sSessionID, sErrors) = False Then
                        moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, _
                                            "ObtainSession: Error allocating pooled objects to new session " & sSessionID & "; " & sErrors)
                    End If

                    'If there is a session-enter routine, invoke it now
                    If moHostContext.SessionInitRoutine.Length > 0 Then
                        sMsg = "Calling session init routine"
                        moLogUtil.LogOutput(LogLevel.Info, LogOpType.SessionMgmt, "RemoveSession: preparing to call on-session-enter routine " & moHostContext.SessionInitRoutine)
                        ' A False result removes the session again and rejects the request with
                        ' 10007.
                        bResult = moHostContext.BasicRoutineCallSession1(sSessionID, moHostContext.SessionInitRoutine)
                        If bResult = False Then
                            moHostContext.RemoveSession(sSessionID)
                            iRejectionCode = 10007
                            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: session init routine failed ")
                            ObtainSession = False
                            Exit Function
                        End If
                    End If

                    'Recheck the session capacity, and if the max limit has been reached, then we need to let the
                    'loadbalancer know that no more sessions are currently being accepted
                    If moHostContext.SessionHT.Count >= moHostContext.MaxClients Then
                        sMsg = "Setting server state to not accepting connections"
                        moHostContext.SetServerState(ServerState.NotAcceptingConnections)
                    End If

                    ' bLockSet marks the success path, so the success message is logged after the
                    ' lock has been released.
                    bLockSet = True
                    ObtainSession = True
                    Exit Try
                Catch ex As System.Exception
                    moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: " & sMsg & "; " & ex.Message)
                    'We need to alert host administrator that this is an error condition that needs to be resolved
                    'At this point, there is not much to do other than to reset the thread manager and log parameters
                    'to their default states
                    'Have already gotten out of the session add step, so just assume that a new session was not added
                    'to the collection
                    'Catch Exception for lock body
                End Try


            End SyncLock  'SessionHT

            If bLockSet = True Then
                moLogUtil.LogOutput(LogLevel.Info, LogOpType.SessionMgmt, "ObtainSession: session " & sSessionID & " added to server's session collection")
            End If
        Catch exOuter As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ObtainSession: " & sMsg & "; " & exOuter.Message)
            'We need to alert host administrator that this is an error condition that needs to be resolved
            'At this point, there is not much to do other than to reset the thread manager and log parameters
            'to their default states
        End Try
    End Function

    ''' <summary>
    '''     Invoked directly after session is initialized to perform any post-session-creation processing
    ''' </summary>
    ''' <param name="sSessionID"></param>
    ''' <remarks></remarks>
    Public Sub RunSessionInitRoutine(ByVal sSessionID As String)
        ' moHostContext and moLogUtil must already have been set by the constructor or an earlier
        ' call. ObtainSession already runs the same routine, so calling this as well runs it a
        ' second time for the session.
        Dim sMsg As String = String.Empty
        Try
            sMsg = "Checking if a session init routine has been specified"
            If moHostContext.SessionInitRoutine.Length > 0 Then
                sMsg = "Beginning process of running session init routine " & moHostContext.SessionInitRoutine
                moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "RunSessionInitRoutine: Beginning procedure of evaluating and executing session initialization routine " & moHostContext.SessionInitRoutine)
                Dim bResult As Boolean = moHostContext.BasicRoutineCallSession1(sSessionID, moHostContext.SessionInitRoutine)
                If bResult = False Then
                    moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "RunSessionInitRoutine: Server initialization routine " & moHostContext.SessionInitRoutine & " returned false")
                Else
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "RunSessionInitRoutine: Server initialization routine " & moHostContext.SessionInitRoutine & " successfully completed")
                End If
            End If
        Catch ex As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "RunSessionInitRoutine: Exception thrown: " & sMsg & "; " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' 	Informs the worker process of another request on an existing session
    ''' </summary>
    ''' <param name="sSessionID">Unique object reference to specific session</param>
    ''' <returns>True if the session is active and was resumed</returns>
    ''' <remarks>
    ''' 	Session is checked and validated; performs clean-up functions.
    ''' </remarks>
    Public Function ResumeSession(ByVal sSessionID As String) As Boolean
        ' Returns False for a Nothing id, an unknown id or an expiring session. Only a live
        ' session gets its LastInvocation refreshed.
        Try
            'Use HostContext accessor which exposes specific routines as well as properties
            If sSessionID Is Nothing Then
                Exit Function
            End If

            moHostContext = HostContext.Instance
            SyncLock moHostContext.SessionHT
                'Obtain a reference to the session object
                If moHostContext.SessionHT.ContainsKey(sSessionID) = True Then
                    Dim oSession As SessionContext = CType(moHostContext.SessionHT.Item(sSessionID), SessionContext)
                    'Process the session only if it is not expiring
                    If oSession.Expiring = False Then
                        'Update the last invocation time before starting routine execution
                        'Note that the session object is modified outside the hashtable, so unless
                        'it gets re-written back, the change will not be reflected in the hashtable
                        Dim dLastInvocationUTC As Date = Date.Now.ToUniversalTime
                        oSession.LastInvocation = dLastInvocationUTC
                        moHostContext.SessionHT(sSessionID) = oSession
                        ResumeSession = True
                        Exit Function
                    End If
                End If
            End SyncLock 'SessionHT
        Catch ex As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ResumeSession: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 	Performs necessary cleanup and completes processing of session
    ''' </summary>
    ''' <param name="sSessionID">Unique object reference to specific session</param>
    ''' <remarks>
    ''' 	Session is removed
    ''' </remarks>
    Public Sub ReleaseSession(ByVal sSessionID As String)
        ' A Nothing id is ignored. moHostContext must already have been set by an earlier call on
        ' this instance.
        Try
            If sSessionID Is Nothing Then
                Exit Sub
            End If
            moHostContext.RemoveSession(sSessionID)
        Catch ex As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.SessionMgmt, "ReleaseSession: " & ex.Message)
        End Try
    End Sub

    Public Shared Function ReturnString(ByVal sVal As String) As Object

        'Method used for trial purposes to validate object instantiation in remote worker hosts
        Dim sReturn As String = String.Empty
        sReturn = "String received by remote object is " & sVal
        Return sReturn

    End Function

    ''' <summary>
    '''     This is a overloaded, legacy method that takes an ArrayList as input, and is public
    '''     because we want to allow remoting of this object
    ''' </summary>
    ''' <param name="sSessionID"></param>
    ''' <param name="sRoutine"></param>
    ''' <param name="oInputAL"></param>
    ''' <param name="oReqOriginAL"></param>
    ''' <param name="oOutputAL"></param>
    ''' <param name="oErrorsAL"></param>
    ''' <param name="oWarningsAL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BasicRoutineCall1(ByVal sSessionID As String, _
                                     ByVal sRoutine As String, _
                                     ByVal oInputAL As ArrayList, _
                                     ByVal oReqOriginAL As ArrayList, _
                                     ByRef oOutputAL As ArrayList, _
                                     ByRef oErrorsAL As ArrayList, _
                                     ByRef oWarningsAL As ArrayList) As Boolean
        Dim sMsg As String = String.Empty
        Dim oSession As SessionContext = Nothing
        Try
            moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "BasicRoutineCall1: Beginning procedure of evaluating and executing routine " & sRoutine)
            Dim sTemp1 As String = String.Empty
            Dim sTemp2 As String = String.Empty
            Dim sRoutineErrors As String = String.Empty
            Dim bLockSet, bResult As Boolean
            Dim i As Integer
            Dim iCount As Integer

            'Make sure that method parameters are not null
            sMsg = "Making sure the method parameters are not null"
            ' Nothing inputs are replaced so the rest of the method needs no null checks. The
            ' ByRef output lists are created when Nothing and handed back to the caller.
            If sSessionID Is Nothing Then sSessionID = String.Empty
            If sRoutine Is Nothing Then sRoutine = String.Empty
            If oInputAL Is Nothing Then oInputAL = New ArrayList
            If oOutputAL Is Nothing Then oOutputAL = New ArrayList
            If oErrorsAL Is Nothing Then oErrorsAL = New ArrayList
            If oWarningsAL Is Nothing Then oWarningsAL = New ArrayList
            If oReqOriginAL Is Nothing Then oReqOriginAL = New ArrayList

            'Use HostContext accessor which exposes specific routines as well as properties
            moHostContext = HostContext.Instance

            'Note that when we grab the session from the collection (which creates a copy of a struct)
            'we cannot preserve a reference to it that we expect to get copied back into the collection,
            'we need to modify the con

            sMsg = "Validating the specified session"
            Dim dLastInvocation As Date = Date.Now
            Dim dLastInvocationUTC As Date = dLastInvocation.ToUniversalTime
            ' Only the validation and the LastInvocation update happen under SessionHT. The
            ' routine itself runs after the lock is released, so a long routine does not block
            ' other sessions. bLockSet here means the session exists and is not expiring.
            SyncLock moHostContext.SessionHT
                'Obtain a reference to the session object
                If moHostContext.SessionHT.ContainsKey(sSessionID) = True Then
                    oSession = CType(moHostContext.SessionHT.Item(sSessionID), SessionContext)
                    'Process the session only if it is not expiring
                    If oSession.Expiring = False Then
                        bLockSet = True
                        'Update the last invocation time before starting routine execution
                        'Note that the session object is modified outside the hashtable, so unless
                        'it gets re-written back, the change will not be reflected in the hashtable
                        oSession.LastInvocation = dLastInvocationUTC
                        moHostContext.SessionHT(sSessionID) = oSession
                    End If
                End If
            End SyncLock 'SessionHT

            If bLockSet Then

                'Instantiate a session context accessor to support the session data methods
                'This accessor and associated session context/server context objects
                'are passed by reference to the run routine method
                sMsg = "Instantiating session context accessor for session " & sSessionID
                Dim oSessionAccessor As New SessionContextAccessor(sSessionID)

                'Update last server invocation timestamp
                'Update call count
                sMsg = "Updating the server latest invocation time"
                moHostContext.mdLastServerInvocation = dLastInvocationUTC

                sMsg = "Updating the call count for the server"
                ' This is the same lock as the session sequence counter. It is taken here without
                ' SessionHT held, which keeps to the SessionHT-first lock order.
                SyncLock moHostContext.SessionCumCounts
                    iCount = CInt(moHostContext.SessionCumCounts(moHostContext.SERVERCALLCUMCOUNT))
                    iCount += 1
                    moHostContext.SessionCumCounts(moHostContext.SERVERCALLCUMCOUNT) = iCount
                End SyncLock

                sMsg = "Looking up the definition of the specified routine"
                '5.3.3 - use dynamically linked assemblies rather than statically
                'linked held in memory
                'Check to see if specific routine has already been loaded; try to load if not
                Dim iErrCode As Integer 'The Byref parameters don't allow direct assignment of enum members
                ' On failure the loader's code and message are added first. The throw then makes
                ' the outer handler add 12002 and the step message, so the caller sees two
                ' code/message pairs.
                If moHostContext.LoadInterfaceType(sRoutine, iErrCode, sRoutineErrors) = False Then
                    oErrorsAL.Add(CStr(iErrCode))
                    oErrorsAL.Add(sRoutineErrors)
                    Throw New System.Exception("Unable to load assembly/class/interface for specified routine")
                End If

                ' The lookup key is the upper-cased routine name, so the entry LoadInterfaceType
                ' registers must use that form.
                Dim oRoutineInterface As HostContext.RoutineInterfaceStruct = moHostContext.RoutineInterfaceClasses.Item(sRoutine.ToUpper)

                'Make the standard method call using the CallParams object to hold the call parameters
                sMsg = "Copying input arraylist for call into CallParams object"
                Dim oCallParams As New CallParams
                oCallParams.InputArgs = oInputAL
                oCallParams.ReqOriginArgs = oReqOriginAL

                'Check if there is a pre-run routine; if so invoke it before proceeding
                If moHostContext.PreRunRoutine.Length > 0 Then
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, _
                    "BasicRoutineCall1: Beginning procedure of evaluating and executing pre-run-routine " & moHostContext.PreRunRoutine)
                    ' The Output* members are passed ByRef, so lists created in
                    ' BasicRoutineCall1Internal end up in oCallParams. The pre-run, main and
                    ' post-run routines therefore share the same input, output, error and warning
                    ' lists. The pre-run routine sees, and may change, the inputs the main routine
                    ' gets, and its outputs and messages are returned along with the main
                    ' routine's.
                    sMsg = "Calling pre-routine-run-routine"
                    'Here we make a call to the same method with the preroutine name as the target routine
                    'We do not call a method which invokes pre and post-run routines
                    bResult = BasicRoutineCall1Internal(sSessionID, moHostContext.PreRunRoutine, _
                                                     oCallParams.InputArgs, oCallParams.ReqOriginArgs, _
                                                     oCallParams.OutputArgs, oCallParams.OutputErrors, oCallParams.OutputWarnings)
                    If bResult = False Then
                        oErrorsAL.Add(CStr(12003))
                        sTemp2 = "Pre-run routine " & moHostContext.PreRunRoutine & " returned false before invoking routine " & sRoutine
                        oErrorsAL.Add(sTemp2)
                        moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "BasicRoutineCall1: " & sTemp2)
                        'Copy call parameters over to the return arraylists and exit out
                        sMsg = "Adding errors and warnings to return arrays"
                        ' The pre-run routine's errors and warnings are returned the same way as
                        ' the main routine's. Nothing becomes an empty string, and values CStr
                        ' cannot convert are dropped.
                        i = 0
                        While i < oCallParams.OutputErrors.Count
                            Try
                                If oCallParams.OutputErrors(i) Is Nothing Then
                                    sTemp1 = String.Empty
                                Else
                                    sTemp1 = CStr(oCallParams.OutputErrors(i))
                                End If
                                oErrorsAL.Add(sTemp1)
                            Catch ex As System.Exception
                            End Try
                            i += 1
                        End While
                        i = 0
                        While i < oCallParams.OutputWarnings.Count
                            Try
                                If oCallParams.OutputWarnings(i) Is Nothing Then
                                    sTemp1 = String.Empty
                                Else
                                    sTemp1 = CStr(oCallParams.OutputWarnings(i))
                                End If
                                oWarningsAL.Add(sTemp1)
                            Catch ex As System.Exception
                            End Try
                            i += 1
                        End While
                        BasicRoutineCall1 = False
                        Exit Function
                    End If
                End If

                sMsg = "Creating instance of " & oRoutineInterface.ClassName & " class"
                ' CType throws if the created class does not implement IBasicRoutineRun1, and the
                ' outer handler reports that as 12002. The Nothing check below covers only a
                ' Nothing result. Unlike BasicRoutineCall1Internal, the interface category is not
                ' checked here.
                Dim oRoutineRef As IBasicRoutineRun1 = CType(oRoutineInterface.ClassType.InvokeMember(Nothing, BindingFlags.CreateInstance, Nothing, Nothing, New Object() {}), IBasicRoutineRun1)

                If oRoutineRef Is Nothing Then
                    oErrorsAL.Add(CStr(11005))
                    Throw New System.Exception("Unable to create instance of class")
                End If

                sMsg = "Invoking the interface method of the " & oRoutineInterface.ClassName & " class"
                moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "BasicRoutineCall1: Executing routine " & sRoutine)
                Try
                    Dim oCallParamsAccessor As New CallParamsAccessor(oCallParams)
                    bResult = oRoutineRef.RunRoutine(moHostContext.ServerContextAccessor, oSessionAccessor, oCallParamsAccessor)
                Catch ex As System.Exception
                    moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "BasicRoutineCall1: Exception thrown in routine " & sRoutine & "; " & ex.Message)
                End Try

                'Check if there is a post-run routine; if so invoke it before completing processing
                If moHostContext.PostRunRoutine.Length > 0 And bResult = True Then
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, _
                    "BasicRoutineCall1: Beginning procedure of evaluating and executing post-run-routine " & moHostContext.PostRunRoutine)
                    sMsg = "Calling post-routine-run-routine"
                    bResult = BasicRoutineCall1Internal(sSessionID, moHostContext.PostRunRoutine, _
                                                    oCallParams.InputArgs, oCallParams.ReqOriginArgs, _
                                                    oCallParams.OutputArgs, oCallParams.OutputErrors, oCallParams.OutputWarnings)
                    If bResult = False Then
                        oErrorsAL.Add(CStr(12003))
                        sTemp2 = "Post-run routine " & moHostContext.PostRunRoutine & " returned false after invoking routine " & sRoutine
                        oErrorsAL.Add(sTemp2)
                        moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "BasicRoutineCall1: " & sTemp2)
                    End If
                End If

                If bResult = False Then
                    oErrorsAL.Add(CStr(12003))
                    sTemp2 = "Routine " & sRoutine & " returned false"
                    oErrorsAL.Add(sTemp2)
                    moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "BasicRoutineCall1: " & sTemp2)
                End If

                sMsg = "Adding errors and warnings and output values to return arrays"
                ' Nothing entries become empty strings, and entries CStr cannot convert are
                ' dropped without any message.
                i = 0
                While i < oCallParams.OutputErrors.Count
                    Try
                        If oCallParams.OutputErrors(i) Is Nothing Then
                            sTemp1 = String.Empty
                        Else
                            sTemp1 = CStr(oCallParams.OutputErrors(i))
                        End If
                        oErrorsAL.Add(sTemp1)
                    Catch ex As System.Exception
                    End Try
                    i += 1
                End While
                i = 0
                While i < oCallParams.OutputWarnings.Count
                    Try
                        If oCallParams.OutputWarnings(i) Is Nothing Then
                            sTemp1 = String.Empty
                        Else
                            sTemp1 = CStr(oCallParams.OutputWarnings(i))
                        End If
                        oWarningsAL.Add(sTemp1)
                    Catch ex As System.Exception
                    End Try
                    i += 1
                End While
                ' Nothing becomes an empty string and keeps its position. A value CStr cannot
                ' convert is skipped with a warning, so later outputs move down one position in
                ' oOutputAL.
                i = 0
                While i < oCallParams.OutputArgs.Count
                    Try
                        If oCallParams.OutputArgs(i) Is Nothing Then
                            sTemp1 = String.Empty
                        Else
                            sTemp1 = CStr(oCallParams.OutputArgs(i))
                        End If
                        oOutputAL.Add(sTemp1)
                    Catch ex As System.Exception
                        sTemp2 = "Output arg " & i & " could not be added to the return array after calling routine " & sRoutine
                        oWarningsAL.Add(sTemp2)
                        moLogUtil.LogOutput(LogLevel.Warnings, LogOpType.RoutineExecution, "BasicRoutineCall1: " & sTemp2)
                    End Try
                    i += 1
                End While

                BasicRoutineCall1 = bResult
            Else
                ' Reached alike for an unknown id, a Nothing id (turned into an empty string
                ' above) and an expiring session, and all of them report 12001.
                BasicRoutineCall1 = False
                oErrorsAL.Add(CStr(12001))
                oErrorsAL.Add("The specified session was not found in the server's session cache.  " & _
                "The session may have timed out.")
                moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, _
                    "BasicRoutineCall1: Session " & sSessionID & " was not found in the server's session cache.  " & _
                    "The session may have timed out.")
            End If
        Catch ex As System.Exception
            oErrorsAL.Add(CStr(12002))
            oErrorsAL.Add(sMsg & "; " & ex.Message)
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, _
                "BasicRoutineCall1: Session " & sSessionID & ", Routine " & sRoutine & "; " & sMsg & "; " & ex.Message)
        Finally
            Try
                'We still have to pass the hashtable entry backwards as we fetched a copy
                'of the struct in the GetSession call, and may have modified if (in-transaction flag)
                If oSession IsNot Nothing Then
                    sMsg = "Applying any changes to the session context back to the session context collection"
                    Dim dLastInvocation As Date = Date.Now
                    Dim dLastInvocationUTC As Date = dLastInvocation.ToUniversalTime
                    dLastInvocation = Date.Now
                    dLastInvocationUTC = dLastInvocation.ToUniversalTime
                    SyncLock moHostContext.SessionHT
                        ' The entry is written back only while the session is still in the table
                        ' and not expiring (oSession is the table's own object), so a session
                        ' released or marked expiring while the routine ran is left as it is.
                        If moHostContext.SessionHT.ContainsKey(sSessionID) AndAlso oSession.Expiring = False Then
                            oSession.LastInvocation = dLastInvocationUTC
                            moHostContext.SessionHT(sSessionID) = oSession
                        End If
                    End SyncLock
                    'Update last server invocation timestamp
                    sMsg = "Updating the server latest invocation time"
                    moHostContext.mdLastServerInvocation = dLastInvocationUTC
                End If
            Catch ex As System.Exception
                moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, _
                    "BasicRoutineCall1: Session " & sSessionID & ", Routine " & sRoutine & "; " & sMsg & "; " & ex.Message)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs a single routine without the pre- or post-run routines, so those routines never trigger
    ''' themselves. The session is not validated here; the caller must already have done so. The
    ''' ByRef lists are created when Nothing and wired into a CallParams, so results reach the
    ''' caller's lists.
    ''' </summary>
    Private Function BasicRoutineCall1Internal(ByVal sSessionID As String, _
                                     ByVal sRoutine As String, _
                                     ByRef oInputAL As ArrayList, _
                                     ByRef oReqOriginAL As ArrayList, _
                                     ByRef oOutputAL As ArrayList, _
                                     ByRef oErrorsAL As ArrayList, _
                                     ByRef oWarningsAL As ArrayList) As Boolean
        Dim oSession As SessionContext
        Dim sMsg As String = String.Empty
        Dim sRoutineErrors As String = String.Empty
        Dim dLastInvocation As Date = Date.Now
        Dim dLastInvocationUTC As Date = dLastInvocation.ToUniversalTime
        Try
            moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "BasicRoutineCall1Internal: Beginning procedure of evaluating and executing routine " & sRoutine)
            Dim bResult As Boolean
            Dim oCallParams As CallParams

            'Update last server invocation timestamp
            'Update call count
            sMsg = "Updating the server latest invocation time"
            moHostContext.mdLastServerInvocation = dLastInvocationUTC

            sMsg = "Making sure the method parameters are not null"

            'Make sure that output collection are prepared since adding uninitialized collections to a CallParams
            'object instance can result in an exception
            If oOutputAL Is Nothing Then oOutputAL = New ArrayList
            If oErrorsAL Is Nothing Then oErrorsAL = New ArrayList
            If oWarningsAL Is Nothing Then oWarningsAL = New ArrayList
            oCallParams = New CallParams
            oCallParams.InputArgs = oInputAL
            oCallParams.ReqOriginArgs = oReqOriginAL
            oCallParams.OutputArgs = oOutputAL
            oCallParams.OutputErrors = oErrorsAL
            oCallParams.OutputWarnings = oWarningsAL

            'Instantiate a session context accessor to support the session data methods
            'This accessor and associated session context/server context objects
            'are passed by reference to the run routine method
            sMsg = "Instantiating session context accessor for session " & sSessionID
            Dim oSessionAccessor As New SessionContextAccessor(sSessionID)

            sMsg = "Looking up the definition of the specified routine"
            '5.3.3 - use dynamically linked assemblies rather than statically
            'linked held in memory
            'Check to see if specific routine has already been loaded; try to load if not
            Dim iErrCode As Integer 'The Byref parameters don't allow direct assignment of enum members
            If moHostContext.LoadInterfaceType(sRoutine, iErrCode, sRoutineErrors) = False Then
                oErrorsAL.Add(CStr(iErrCode))
                oErrorsAL.Add(sRoutineErrors)
                Throw New System.Exception("Unable to load assembly/class/interface for specified routine")
            End If

            Dim oRoutineInterface As HostContext.RoutineInterfaceStruct = moHostContext.RoutineInterfaceClasses.Item(sRoutine.ToUpper)

            ' Only the BasicRoutineRun1 interface category is accepted. Any other category throws
            ' and is reported as 12002.
            If oRoutineInterface.InterfaceCategory = HostContext.InterfaceCategory.BasicRoutineRun1 Then
                sMsg = "Creating instance of " & oRoutineInterface.ClassName & " class"
                Dim oRoutineRef As IBasicRoutineRun1 = CType(oRoutineInterface.ClassType.InvokeMember(Nothing, BindingFlags.CreateInstance, Nothing, Nothing, New Object() {}), IBasicRoutineRun1)

                If oRoutineRef Is Nothing Then
                    oErrorsAL.Add(CStr(11005))
                    Throw New System.Exception("Unable to create instance of class")
                End If

                sMsg = "Invoking the interface method of the " & oRoutineInterface.ClassName & " class"

                moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "BasicRoutineCall1Internal: Executing routine " & sRoutine)
                ' An exception from the routine is logged but not added to oErrorsAL. bResult is
                ' then still False, so the method returns False.
                Try
                    Dim oCallParamsAccessor As New CallParamsAccessor(oCallParams)
                    bResult = oRoutineRef.RunRoutine(moHostContext.ServerContextAccessor, oSessionAccessor, oCallParamsAccessor)
                Catch ex As System.Exception
                    moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, "BasicRoutineCall1Internal: Exception thrown in routine " & sRoutine & "; " & ex.Message)
                End Try
            Else
                'Currently, we throw an exception here; for older deprecated interfaces, however we could
                'invoke the old routine run methods here
                Throw New System.Exception("No appropriate interface found for routine")
            End If

            BasicRoutineCall1Internal = bResult
        Catch ex As System.Exception
            oErrorsAL.Add(CStr(12002))
            oErrorsAL.Add(sMsg & "; " & ex.Message)
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, _
                "BasicRoutineCall1Internal: Session " & sSessionID & ", Routine " & sRoutine & "; " & sMsg & "; " & ex.Message)
        Finally
            Try
                If oSession IsNot Nothing Then
                    sMsg = "Applying any changes to the session context back to the session context collection"
                    dLastInvocation = Date.Now
                    dLastInvocationUTC = dLastInvocation.ToUniversalTime
                    oSession.LastInvocation = dLastInvocationUTC
                    SyncLock moHostContext.SessionHT
                        moHostContext.SessionHT(sSessionID) = oSession
                    End SyncLock
                    'Update last server invocation timestamp
                    sMsg = "Updating the server latest invocation time"
                    moHostContext.mdLastServerInvocation = dLastInvocationUTC
                End If
            Catch ex As System.Exception
                moLogUtil.LogOutput(LogLevel.Errors, LogOpType.RoutineExecution, _
                    "BasicRoutineCall1Internal: Session " & sSessionID & ", Routine " & sRoutine & "; " & sMsg & "; " & ex.Message)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' 	Retrieves server statistics 
    ''' </summary>
    ''' <returns>Stuctured object with server statistics</returns>
    ''' <remarks>
    ''' 	One use of this method is to make information available to support recycle decision criteria.
    ''' </remarks>
    Public Function GetServerStats() As ServerStatStruct
        ' Each field is read in turn. An exception returns whatever was filled so far, with
        ' defaults for the rest, and the failure is logged at Info level. SessionCount is read
        ' without the SessionHT lock, so it is only a snapshot.
        Dim uStatus As ServerStatStruct
        Dim sMsg As String = String.Empty
        Dim sErrors As String = String.Empty
        moLogUtil = LogUtil.Instance
        moHostContext = HostContext.Instance
        Try
            sMsg = "Getting server's application name"
            If moHostContext.AppName Is Nothing Then
                uStatus.Application = String.Empty
            Else
                uStatus.Application = moHostContext.AppName
            End If

            sMsg = "Getting server's status"
            uStatus.Status = moHostContext.ServerState

            sMsg = "Getting server's start time"
            uStatus.StartTimeUTC = moHostContext.mdServerStartTime

            sMsg = "Getting number of active sessions"
            If moHostContext.SessionHT Is Nothing Then
                uStatus.SessionCount = 0
            Else
                uStatus.SessionCount = moHostContext.SessionHT.Count
            End If

            sMsg = "Getting server's last invocation time"
            uStatus.LastInvocationUTC = moHostContext.mdLastServerInvocation

            sMsg = "Getting server's call count"
            Dim iCount As Integer
            ' A missing or Nothing call-count entry is reported as 0.
            If moHostContext.SessionCumCounts Is Nothing = False AndAlso moHostContext.SessionCumCounts(moHostContext.SERVERCALLCUMCOUNT) Is Nothing = False Then
                iCount = CInt(moHostContext.SessionCumCounts(moHostContext.SERVERCALLCUMCOUNT))
            End If
            uStatus.CallCount = iCount
        Catch exOuter As System.Exception
            moLogUtil.LogOutput(LogLevel.Info, LogOpType.RoutineExecution, "Error getting server statistics: " & sMsg & "; " & exOuter.Message)
        End Try
        Return uStatus
    End Function
    Friend Shared Function GetServerShutdownToken(ByRef sErrors As String) As String
        Dim sToken As String = String.Empty
        sToken = LanviTra.Common.GetGlobalConfigSetting("ServerShutDownToken", sErrors)
        Return sToken
    End Function

    ''' <summary>
    '''     Configures server shut down
    ''' </summary>
    ''' <param name="sToken"></param>
    ''' <returns></returns>
    ''' <remarks>
    '''     Note that the exception handler does not return a value, otherwise we may be returning the
    ''' return value boolean buried deep in a stack frame
    ''' </remarks>
    Public Function InitShutdown(ByVal sToken As String) As Boolean
        Dim sMsg As String = String.Empty
        Dim sErrors As String = String.Empty
        ' Returns True only when the tokens match, and False on every other path, including
        ' exceptions. Shutdown is only signalled through CT_ShutDownWorker in the process
        ' environment; this method does not stop anything itself.
        Try
            sMsg = "Getting shutdown token from registry"
            Dim sInternalToken As String = GetServerShutdownToken(sErrors)
            If sInternalToken Is Nothing Then sInternalToken = String.Empty

            moLogUtil = LogUtil.Instance
            sMsg = "Examining received shutdown token"
            ' An empty configured token refuses every request, so an empty or Nothing sToken can
            ' never trigger a shutdown.
            If sInternalToken.Length = 0 Then
                moLogUtil.LogOutput(LogLevel.Info, LogOpType.ServerOperation, "Unable to obtain server shutdown token from registry: " & sErrors)
            Else
                If sToken Is Nothing Then sToken = String.Empty
                If sToken = sInternalToken Then
                    sMsg = "Initiating server shutdown"
                    System.Environment.SetEnvironmentVariable("CT_ShutDownWorker", "1", EnvironmentVariableTarget.Process)
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.ServerOperation, "Received valid shutdown request via remoting call to InitShutdown()")
                    Return True
                Else
                    moLogUtil.LogOutput(LogLevel.Info, LogOpType.ServerOperation, _
                        "The received token does not match the server shutdown token from the registry, so ignoring request to shut down")
                End If
            End If
        Catch ex As System.Exception
            moLogUtil.LogOutput(LogLevel.Errors, LogOpType.ServerOperation, _
                "Error processing server shutdown request: " & sMsg & "; " & ex.Message)
        End Try
    End Function

End Class
