Imports LanviTra

''' <summary>
''' Facade that hosted logic uses to reach the ServerContext and HostContext singletons. Most
''' members discard exceptions and return a default, such as an empty string, 0, False, Nothing
''' or an empty list, so callers cannot tell a failure from an empty result.
''' </summary>
Public Class ServerContextAccessor
       'reference to ServerContext singleton instance
       Private moServerContext As ServerContext = ServerContext.Instance
       'reference to HostContext singleton instance
       Private moHostContext As HostContext = HostContext.Instance
       'reference to logging utility
       Private moLogUtil As LanviTra.LogUtil = LanviTra.LogUtil.Instance
       'settings from the msgpeer file
       Private moMsgPeerSettingsStruct As Common.MsgPeerSettingsStruct
       Private moMsgPeerSecureSettingsStruct As Common.MsgPeerSecureSettingsStruct


       ''' <summary>
       ''' Each new accessor replaces the process-wide certificate callback with one bound to
       ''' itself. That delegate keeps the latest accessor alive. Any failure while loading the
       ''' message-peer settings is discarded, leaving both settings structures at their defaults.
       ''' </summary>
       Public Sub New()
           Try
               Dim sErrs As String = String.Empty
               'This sets the certificate validation for the entire multihost app domain
               System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate

               Common.GetMsgPeerConfigSettings(moMsgPeerSettingsStruct, sErrs)
               FileCryptUtil.GetDecryptedMsgPeerSettings(moMsgPeerSecureSettingsStruct, sErrs)
           Catch ex As Exception

           End Try
       End Sub

       ''' <summary>
       ''' get a server-instance-specific setting for the logic (OR default setting)
       ''' </summary>
       ''' <param name="sKey"></param>
       ''' <returns></returns>
       Public Function GetLogicSetting(ByVal sKey As String) As String
           ' Keys are looked up upper-cased, so only entries stored under upper-case keys are
           ' found. A null table or a missing key gives an empty string.
           Dim sReturn As String = String.Empty
           'get the setting if present
           If Not moServerContext.LogicSettings Is Nothing Then
               If Not moServerContext.LogicSettings(sKey.ToUpper) Is Nothing Then
                   sReturn = CStr(moServerContext.LogicSettings(sKey.ToUpper))
               End If
           End If
           Return sReturn
       End Function
       ''' <summary>
       ''' A null key changes nothing. The key is stored upper-cased, as GetLogicSetting looks it
       ''' up, and the lock on the ServerContext instance serializes writers. True once stored.
       ''' </summary>
       Public Function SetLogicSetting(ByVal sKey As String, ByVal sValue As String) As Boolean
           'set the setting
           If sKey Is Nothing Then Exit Function
           sKey = sKey.ToUpper
           Try
               SyncLock moServerContext
                   If moServerContext.LogicSettings.ContainsKey(sKey) Then
                       moServerContext.LogicSettings.Item(sKey) = sValue
                   Else
                       moServerContext.LogicSettings.Add(sKey, sValue)
                   End If
               End SyncLock
               Return True
           Catch ex As Exception

           End Try
       End Function

       ''' <summary>
       ''' get a server-instance-specific setting for the server code (OR default setting)
       ''' </summary>
       ''' <param name="sKey"></param>
       ''' <returns></returns>
       Public Function GetServerSetting(ByVal sKey As String) As String
           Dim sReturn As String = String.Empty
           'get the setting if present
           If Not moServerContext.ServerSettings Is Nothing Then
               If Not moServerContext.ServerSettings(sKey.ToUpper) Is Nothing Then
                   sReturn = CStr(moServerContext.ServerSettings(sKey.ToUpper))
               End If
           End If
           Return sReturn
       End Function
       ''' <summary>
       ''' Same rules as SetLogicSetting: a null key is ignored, the key is stored upper-cased,
       ''' writers lock on the ServerContext instance, and True means stored.
       ''' </summary>
       Public Function SetServerSetting(ByVal sKey As String, ByVal sValue As String) As Boolean
           'set the setting
           If sKey Is Nothing Then Exit Function
           sKey = sKey.ToUpper
           Try
               SyncLock moServerContext
                   If moServerContext.ServerSettings.ContainsKey(sKey) Then
                       moServerContext.ServerSettings.Item(sKey) = sValue
                   Else
                       moServerContext.ServerSettings.Add(sKey, sValue)
                   End If
               End SyncLock
               Return True
           Catch ex As Exception

           End Try
       End Function

       ''' <summary>
       ''' Returns a shallow copy, so the caller can enumerate it while other threads add or remove
       ''' keys. The stored objects themselves are still shared.
       ''' </summary>
       Public Function GetServerContextItems() As Hashtable
           If moServerContext.Items Is Nothing Then
               Return New Hashtable
           Else
               Return CType(moServerContext.Items.Clone, Hashtable)
           End If
       End Function
       ''' <summary>
       ''' Returns True only when the value was stored. A null key or a failure gives False.
       ''' Returning inside SyncLock still releases the lock.
       ''' </summary>
       Public Function SetServerContextItem(ByVal sKey As String, ByVal oObjValue As Object) As Boolean
           'This function adds or replaces the specified key to the context item hash table
           If sKey Is Nothing Then Exit Function
           Try
               'set the value
               'NOTE: be sure to threadsafe the context manipulation, as more than one thread can re-enter the 
               ' same context if it the app making the calls happens to be multi-threaded...
               SyncLock moServerContext
                   If moServerContext.Items.ContainsKey(sKey) Then
                       moServerContext.Items.Item(sKey) = oObjValue
                   Else
                       moServerContext.Items.Add(sKey, oObjValue)
                   End If
                   Return True
               End SyncLock
           Catch ex As Exception

           End Try
       End Function
       ''' <summary>
       ''' Returns True whether or not the key was present. Only a null key or a failure gives
       ''' False.
       ''' </summary>
       Public Function RemoveServerContextItem(ByVal sKey As String) As Boolean
           'this function removes the item from the hashtable if it exists, this is safing (doesn't do anything
           ' if the hashtable does not exist
           'NOTE: be sure to threadsafe the context manipulation, as more than one thread can re-enter the 
           ' same context if it the app making the calls happens to be multithreaded...
           If sKey Is Nothing Then Exit Function
           Try
               SyncLock moServerContext
                   If moServerContext.Items.ContainsKey(sKey) Then
                       moServerContext.Items.Remove(sKey)
                   End If
               End SyncLock
               Return True
           Catch ex As Exception

           End Try
       End Function

       ''' <summary>
       ''' Returns 0 when the cumulative count cannot be read.
       ''' </summary>
       Public ReadOnly Property ServerCallCount() As Integer
           'how many times has the server been called, as a function of methods (not object instances)
           Get
               Try
                   Return CInt(moHostContext.SessionCumCounts(moHostContext.SERVERCALLCUMCOUNT))
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property ServerStartTime() As Date
           'the time at which the server was started
           Get
               Try
                   Return moHostContext.ServerStartTime
               Catch ex As Exception
                   ' A fixed date of 1 January 2001 is returned when the start time cannot be
                   ' read.
                   Return New Date(2001, 1, 1)
               End Try
           End Get
       End Property

       ''' <summary>
       ''' Returns 0 when the value cannot be read; the same holds for the limit and state
       ''' properties below.
       ''' </summary>
       Public ReadOnly Property ServerIdleTimeOut() As Integer
           'how long will the server wait - in minutes - after a routine calles "tickle server" 
           Get
               Try
                   Return moHostContext.ServerIdleTimeout
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property SessionIdleTimeOut() As Integer
           'how long will the server wait - in minutes - after a routine calles "tickle server" 
           Get
               Try
                   Return moHostContext.SessionIdleTimeout
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property ServerCallCountLimit() As Integer
           Get
               Try
                   Return moHostContext.ServerMaxCalls
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property CurrentServerState() As Integer
           Get
               'the server's current state
               Try
                   ' The server state is returned as its integer value.
                   Return CInt(moHostContext.ServerState)
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property ServerRunningTimeLimit() As Integer
           Get
               Try
                   Return moHostContext.MaxOperatingTime
               Catch ex As Exception
               End Try
           End Get
       End Property

       Public ReadOnly Property ServerConcurrentClientLimit() As Integer
           Get
               Try
                   Return moHostContext.MaxClients
               Catch ex As Exception
               End Try
           End Get
       End Property

       ''' <summary>
       ''' Creates a named pool with exactly one entry per allowed client. The name is upper-cased,
       ''' the list must be non-empty, and its length must equal MaxClients. An existing pool is
       ''' never replaced; PoolExists is returned instead. Entry i is named "&lt;" &amp;
       ''' msFREEPOOLEDOBJ &amp; i &amp; "&gt;", so with MaxClients = 3 the indexes are 0, 1 and 2.
       ''' GetPooledObject matches an entry only when EntryName equals a session ID, so a freshly
       ''' created entry is returned to no session.
       ''' </summary>
       Public Function SetPooledObjects(ByVal sPoolName As String, ByVal oAL As ArrayList) As Constants.SetPooledObjectsReturn
           'puts the object values in the specified array list into the named pool
           Dim iPtr As Integer
           Dim iLen As Integer
           Dim iRetVal As Constants.SetPooledObjectsReturn = Constants.SetPooledObjectsReturn.UnspecifiedError
           Dim oAL2 As ArrayList
           Dim oValueEntry As ServerContext.PooledObjectEntry

           Try
               'correct inputs to upper case
               If sPoolName Is Nothing Then sPoolName = String.Empty Else sPoolName = sPoolName.ToUpper
               If oAL Is Nothing Then oAL = New ArrayList
               'make sure we have an array list we can iterate
               iLen = oAL.Count
               ' Or evaluates both sides, so a blank name and an empty list are both logged.
               If sPoolName.Length = 0 Or iLen = 0 Then
                   iRetVal = Constants.SetPooledObjectsReturn.InvalidArguments
                   If sPoolName.Length = 0 Then moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, _
                      "ServerContextAccessor.SetPooledObjects(): Pool name cannot be blank")
                   If iLen = 0 Then moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, _
                     "ServerContextAccessor.SetPooledObjects(): Arraylist to assign to pool cannot be empty")
               Else
                   If iLen <> moHostContext.MaxClients Then
                       iRetVal = Constants.SetPooledObjectsReturn.InvalidCollectionLength
                       moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.SetPooledObjects(): " & _
                          "Length of arraylist of objects to assign to pool must match server max clients setting")
                   Else
                       ' Pool operations lock the PooledObjects collection, not the ServerContext
                       ' instance used by the settings methods.
                       SyncLock moServerContext.PooledObjects
                           'do we have the pool already?
                           If moServerContext.PooledObjects.ContainsKey(sPoolName) Then
                               iRetVal = Constants.SetPooledObjectsReturn.PoolAlreadyExists
                               ' Leaving by Exit Try also releases the lock and returns
                               ' PoolExists.
                               Exit Try
                           Else
                               'create the array list
                               oAL2 = New ArrayList
                               'iterate the objects to set for the pool
                               For iPtr = 0 To iLen - 1
                                   'instantiate a new PooledObjectEntry object
                                   oValueEntry = New ServerContext.PooledObjectEntry
                                   'mark the entry as a free pooled object
                                   oValueEntry.EntryName = "<" & moServerContext.msFREEPOOLEDOBJ & iPtr & ">"
                                   ' Each entry holds the caller's object, not a copy of it.
                                   oValueEntry.EntryValue = oAL.Item(iPtr)
                                   oAL2.Add(oValueEntry)
                               Next
                               'add the named pool
                               moServerContext.PooledObjects.Add(sPoolName, oAL2)
                               iRetVal = Constants.SetPooledObjectsReturn.Success
                           End If
                       End SyncLock
                   End If
               End If

           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.SetPooledObjects(): " + ex.Message)
           End Try
           Return iRetVal
       End Function

       Public Function PooledObjsPoolNameExists(ByVal sPoolName As String) As Boolean
           'check to see whether the named pool exists
           Try

               'correct inputs to upper case
               If sPoolName Is Nothing Then sPoolName = String.Empty
               ' Upper-cased to match how SetPooledObjects stores pool names. A null name becomes
               ' the empty name.
               sPoolName = sPoolName.ToUpper
               'get the object pool
               If moServerContext.PooledObjects.ContainsKey(sPoolName) Then
                   Return True
               End If

           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.PooledObjsPoolNameExists(): " & ex.Message)
           End Try
           Return False
       End Function

       ''' <summary>
       ''' Removes the whole pool, including entries currently matched to sessions. A missing pool
       ''' is only logged as a warning.
       ''' </summary>
       Public Function ClearNamedObjectPool(ByVal sPoolName As String) As Boolean
           Try

               If sPoolName Is Nothing Then sPoolName = String.Empty
               sPoolName = sPoolName.ToUpper
               SyncLock moServerContext.PooledObjects
                   If moServerContext.PooledObjects.ContainsKey(sPoolName) Then
                       moServerContext.PooledObjects.Remove(sPoolName)
                       Return True
                   Else
                       moLogUtil.LogOutput(Constants.LogLevel.Warnings, 3, _
                        "ServerContextAccessor.ClearNamedObjectPool(): Pool " & sPoolName & _
                        " does not exist in collection")
                       Return True
                   End If
               End SyncLock


           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.ClearNamedObjectPool(): " & ex.Message)
           End Try
       End Function

       ''' <summary>
       ''' Returns the pool's objects in entry order, or an empty list when the pool does not
       ''' exist.
       ''' </summary>
       Public Function GetAllObjectsFromPool(ByVal sPoolName As String) As ArrayList
           Dim oStoredAL As ArrayList
           Dim oValueEntry As ServerContext.PooledObjectEntry
           Dim oReturnAL As New ArrayList

           Try

               'correct inputs to upper case
               If sPoolName Is Nothing Then sPoolName = String.Empty
               sPoolName = sPoolName.ToUpper
               SyncLock moServerContext.PooledObjects
                   'get the object pool
                   If moServerContext.PooledObjects.ContainsKey(sPoolName) Then
                       oStoredAL = CType(moServerContext.PooledObjects(sPoolName), ArrayList)
                       'iterate the object pool and collect every object
                       For Each oValueEntry In oStoredAL
                           oReturnAL.Add(oValueEntry.EntryValue)
                       Next
                   Else
                       moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetAllObjectsFromPool(): " & _
                         "named pool " & sPoolName & " does not exist")
                   End If
               End SyncLock

           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetAllObjectsFromPool(): " & ex.Message)
           End Try
           Return oReturnAL
       End Function
       ''' <summary>
       ''' The session ID is upper-cased and must equal an entry's EntryName exactly. Blank inputs
       ''' are logged, but the lookup still runs. Returns Nothing when the pool or the session's
       ''' entry is missing.
       ''' </summary>
       Public Function GetPooledObject(ByVal sPoolName As String, ByVal sSessionID As String) As Object
           Dim oStoredAL As ArrayList
           Dim oValueEntry As ServerContext.PooledObjectEntry
           Dim oReturnObj As Object = Nothing
           Dim bFoundObj As Boolean

           Try

               'correct inputs to upper case
               If sPoolName Is Nothing Then sPoolName = String.Empty
               sPoolName = sPoolName.ToUpper
               If sSessionID Is Nothing Then sSessionID = String.Empty
               sSessionID = sSessionID.ToUpper
               'log if either are blank
               If sPoolName.Length = 0 Then
                   moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetPooledObject(): " & _
                      "Pool name cannot be blank")
               End If
               If sSessionID.Length = 0 Then
                   moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetPooledObject(): " & _
                      "Session ID cannot be blank")
               End If
               SyncLock moServerContext.PooledObjects
                   'get the object pool
                   If moServerContext.PooledObjects.ContainsKey(sPoolName) Then
                       oStoredAL = CType(moServerContext.PooledObjects(sPoolName), ArrayList)
                       'iterate the object pool for the session's assigned object
                       For Each oValueEntry In oStoredAL
                           If oValueEntry.EntryName = sSessionID Then
                               'found the object
                               oReturnObj = oValueEntry.EntryValue
                               'exit the loop
                               bFoundObj = True
                               Exit For
                           End If
                       Next

                       If Not bFoundObj Then
                           moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetPooledObject(): " & _
                             "object from named pool " & sPoolName & " assigned to session " & sSessionID & " not found")
                       End If
                   Else
                       moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetPooledObject(): named pool " & sPoolName & " does not exist")
                   End If
               End SyncLock

           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 3, "ServerContextAccessor.GetPooledObject(): " + ex.Message)
           End Try
           Return oReturnObj
       End Function

       ''' <summary>
       ''' Uses the message-peer settings loaded in the constructor. Failures are only logged.
       ''' </summary>
       Public Function EmailNotifySelf(ByVal sSubject As String, ByVal sMsgBody As String) As Boolean
           'notifies the server admin email of information w/in the message to help diagnose why the server may have failed
           Dim sErrors As String = String.Empty
           Try
               If Not Common.EmailNotifySelf(moMsgPeerSettingsStruct, moMsgPeerSecureSettingsStruct, sSubject, sMsgBody, sErrors) Then
                   moLogUtil.LogOutput(Constants.LogLevel.Errors, 5, "Error in EmailNotifySelf: " & sErrors)
               Else
                   EmailNotifySelf = True
               End If
           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 5, "Error in EmailNotifySelf: " & ex.Message)
           End Try
       End Function

       ''' <summary>
       ''' Returns Nothing when compression fails.
       ''' </summary>
       Public Function GetCompressedFileBytes(ByVal sFilePath As String) As Byte()
           'compresses the file and returns the bytes as a gzip file
           Dim oRetVal As Byte() = Nothing
           Dim sErrs As String = String.Empty
           Try
               If Common.GetCompressedFileBytes(sFilePath, oRetVal, sErrs) = False Then
                   moLogUtil.LogOutput(Constants.LogLevel.Errors, 5, "Error in GetCompressedFileBytes: " & sErrs)
               End If
           Catch ex As Exception
               moLogUtil.LogOutput(Constants.LogLevel.Errors, 5, "Error in GetCompressedFileBytes: " & ex.Message)
           End Try
           Return oRetVal
       End Function

       Public Function GetDirectoryTreeXML(ByVal sStartPath As String, ByVal bIcons As Boolean) As BasicRetStruct
           Dim oReturn As New BasicRetStruct
           Dim bStatus As Boolean

           ' Preset to failure so that an exception leaves a failed result with a message.
           oReturn.ReturnCode = False
           oReturn.Errors = "Unspecified error"
           Try
               Dim oReturnVal As String
               Dim sErrs As String = String.Empty
               oReturnVal = String.Empty
               'just call the utility method in LanviTra
               bStatus = Common.GetDirectoryTreeXML(sStartPath, bIcons, oReturnVal, sErrs)
               oReturn.ReturnCode = bStatus
               ' ReturnValue is set only on success; otherwise the utility's error text replaces
               ' the preset message.
               If bStatus And Not oReturnVal Is Nothing Then
                   oReturn.ReturnValue = oReturnVal
               Else
                   oReturn.Errors = sErrs
               End If

           Catch ex As Exception
               oReturn.Errors = ex.Message
           End Try
           Return oReturn
       End Function


       ''' <summary>
       ''' The searcher is a shared singleton holding StartDir and SearchTerm. The whole
       ''' clear-configure-search sequence stays under its lock so concurrent callers cannot mix
       ''' settings or results. On failure an empty list is returned.
       ''' </summary>
       Public Function SearchFileContents(ByVal sStartDirectory As String, ByVal sSearchTerm As String) As ArrayList
           'UNTESTED - do not use in application until testing is done
           Dim oReturnArrlist As New ArrayList

           Try
               Dim oFileSearcher As LanviTra.FileContentsSearcher
               'list needed to collect the filenames for the client
               Dim alSearchResults As List(Of String)
               Dim sSearchResult As String
               Dim sErrs As String = String.Empty

               'instantiate the necessary objects
               alSearchResults = New List(Of String)
               sSearchResult = String.Empty
               oFileSearcher = LanviTra.FileContentsSearcher.Instance
               SyncLock oFileSearcher
                   'clear the file searcher
                   oFileSearcher.ClearAll()
                   'set the start directory
                   oFileSearcher.StartDir = sStartDirectory
                   oFileSearcher.SearchTerm = sSearchTerm
                   If oFileSearcher.SearchFileContents(alSearchResults, sErrs) Then
                       For Each sSearchResult In alSearchResults
                           'add the search results to the arraylist
                           oReturnArrlist.Add(sSearchResult)
                       Next

                   End If
               End SyncLock
           Catch ex As Exception

           End Try

           Return oReturnArrlist
       End Function
       ''' <summary>
       ''' Same locking and ClearAll sequence as SearchFileContents, but matching file names.
       ''' </summary>
       Public Function SearchFileNames(ByVal sStartDirectory As String, ByVal sSearchTerm As String) As ArrayList
           'UNTESTED - do not use in application until testing is done
           Dim oReturnArrlist As New ArrayList

           Try
               Dim oFileSearcher As LanviTra.FileContentsSearcher
               'list needed to collect the filenames for the client
               Dim alSearchResults As List(Of String)
               Dim sSearchResult As String
               Dim sErrs As String = String.Empty

               'instantiate the necessary objects
               alSearchResults = New List(Of String)
               sSearchResult = String.Empty
               oFileSearcher = LanviTra.FileContentsSearcher.Instance
               SyncLock oFileSearcher
                   'clear the file searcher
                   oFileSearcher.ClearAll()
                   'set the start directory
                   oFileSearcher.StartDir = sStartDirectory
                   oFileSearcher.SearchTerm = sSearchTerm
                   If oFileSearcher.SearchFileNames(alSearchResults, sErrs) Then
                       For Each sSearchResult In alSearchResults
                           'add the search results to the arraylist
                           oReturnArrlist.Add(sSearchResult)
                       Next

                   End If
               End SyncLock
           Catch ex As Exception

           End Try

           Return oReturnArrlist
       End Function

       ''' <summary>
       ''' Each call returns a new client built from the decrypted message-peer settings.
       ''' </summary>
       Public Function GetFTPClient() As LanviTra.FTPClient
           Return New LanviTra.FTPClient(Me.moMsgPeerSecureSettingsStruct)
       End Function

       ''' <summary>
       ''' Use instead of the System.Convert method included in the VB.NET library
       ''' so that you don't get burnt by undetected character set translation issues
       ''' </summary>
       ''' <param name="sInputString">String to convert to base 64</param>
       ''' <returns>a base 64 representation of the ansi (not unicode) value of sInputString</returns>
       ''' <remarks></remarks>
       Public Function StringToBase64String(ByVal sInputString As String) As String
           ' Returns an empty string if conversion fails.
           Dim sReturn As String = String.Empty
           Try
               'tell the basic utilities method to convert it
               sReturn = CTCSUtils.BasicUtilities.StringToBase64String(sInputString)

           Catch ex As Exception

           End Try
           Return sReturn
       End Function

       Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
           'in a multihost appdomain this is set as a global for the network security provider
           'accept only certificates that pass the standard validation
           Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
       End Function

   End Class
