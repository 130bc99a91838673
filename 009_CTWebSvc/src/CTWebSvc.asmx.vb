' Exposes three SOAP web methods that obtain a session, run a named routine inside a session, and
' release a session. Each one forwards either to an out-of-process COM server or to an in-process
' CyleRia.SessionEntry, and a per-method appSettings flag chooses the route. On the COM route the
' instance name picks between the two COM server types; for release, that name is a field parsed
' from the session id. Each COM object is created per call, used, and then released by a loop that
' drains its runtime callable wrapper, while the bInstance flags tell the catch block whether a
' wrapper still needs draining. Failures are logged with the last recorded step text, and the
' routine call can renew a lost session once and retry.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=System.Web.Services.WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class CTWebSvc
  Inherits System.Web.Services.WebService

  ''' <summary>
  ''' Returns the new session id, the reject code and a success flag. On an exception it logs and
  ''' returns whatever cRet holds at that moment, so ReturnValue stays False when the ObtainSession
  ''' call itself throws.
  ''' </summary>
  <WebMethod()> _
  Public Function WSJSObtainSession( _
      ByVal sInstanceName As String, _
      ByVal sAppName As String) _
    As LanviTra.WSJSSessionReturnStruct
    '--------
    Dim bUseCOM, bInstance1, bInstance2 As Boolean
    Dim oSession As CTOutProcCOMInst1Lib.CTSessionComp1
    Dim oSession2 As CTOutProcCOMInst2Lib.CTSessionComp2
    Dim cRet As New LanviTra.WSJSSessionReturnStruct
    Dim oLN As LanviTra.LogUtil = LanviTra.LogUtil.Instance
    ' sStep is overwritten before each risky stage so that the catch block's log line names the
    ' stage that threw.
    Dim sStep As String = String.Empty
    Try
      sStep = "Reading config file to determine if we should use the COM object"
      ' A missing key makes GetValue throw, so the request ends in the catch and is logged instead
      ' of falling back to SessionEntry.
      Dim appReader = New System.Configuration.AppSettingsReader
      Dim sUseCOM As String = CStr(appReader.GetValue("ObtainSessionViaCOM", GetType(String)))
      If sUseCOM Is Nothing Then sUseCOM = String.Empty
      ' Upper-casing makes the match case-insensitive: "yes" becomes "YES" and enables COM, while
      ' any other text, including an empty value, leaves bUseCOM False.
      sUseCOM = sUseCOM.ToUpper
      Select Case sUseCOM
        Case "T", "TRUE", "ON", "1", "YES", "Y"
          bUseCOM = True
      End Select

      sStep = "Initializing variables"
      Dim oSE As New CyleRia.SessionEntry
      cRet.SessionID = String.Empty
      ' These defaults are what the caller sees if the chosen ObtainSession call throws, because
      ' the assignment to ReturnValue then never happens.
      cRet.RejectCode = 10001
      cRet.ReturnValue = False
      If (bUseCOM = True) Then
        ' The instance name is compared without regard to case, and every other name goes to the
        ' instance 2 server.
        If (sInstanceName.ToUpper = "Inst1".ToUpper) Then
          sStep = "Instantiating out-of-proc COM object for instance 1"
          ' The interop type of the instance 1 out-of-process server, created directly (no COM
          ' activation by CLSID here).
          oSession = New CTOutProcCOMInst1Lib.CTSessionComp1
          ' The flag is set right after creation so that a throw from ObtainSession still lets the
          ' catch block drain this wrapper.
          bInstance1 = True
          sStep = "Making call to ObtainSession"
          ' The session id and reject code are passed as arguments alongside the app name, and the
          ' Boolean result becomes ReturnValue.
          cRet.ReturnValue = oSession.ObtainSession( _
            cRet.SessionID, sAppName, cRet.RejectCode)
          sStep = "Releasing COM object"
          ' The empty loop body is deliberate: the condition calls ReleaseComObject until the
          ' wrapper's reference count reaches zero, dropping the hold on the out-of-process server
          ' now rather than at garbage collection.
          Do
          Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
          ' Clearing the flag keeps the catch block from draining this wrapper a second time.
          bInstance1 = False
        Else
          sStep = "Instantiating out-of-proc COM object for instance 2"
          oSession2 = New CTOutProcCOMInst2Lib.CTSessionComp2
          bInstance2 = True
          sStep = "Making call to ObtainSession"
          cRet.ReturnValue = oSession2.ObtainSession( _
            cRet.SessionID, sAppName, cRet.RejectCode)
          sStep = "Releasing COM object"
          Do
          Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
          bInstance2 = False
        End If
      Else
        sStep = "Making call to ObtainSession"
        ' On the in-process route SessionEntry also receives the instance name, which the COM
        ' calls never get.
        cRet.ReturnValue = oSE.ObtainSession( _
          cRet.SessionID, sInstanceName, sAppName, cRet.RejectCode)
      End If
    Catch erexcep As Exception
      ' The catch only logs; cRet is still returned below, and any wrapper whose flag is still set
      ' is drained so the server reference is not left open.
      oLN.LogOutput(1, 6, "WSJSObtainSession: " & sStep & "; " & erexcep.Message)
      If bInstance1 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
      End If
      If bInstance2 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
      End If
    End Try
    Return cRet
    '--------
  End Function

  ''' <summary>
  ''' Runs sRoutine with oInputAL inside sSessionID and returns output, error and warning string
  ''' arrays. Exceptions are not thrown to the client; they are appended to Errors after the entry
  ''' 12006.
  ''' </summary>
  <WebMethod()> _
  Public Function WSJSBasicRoutineCall1( _
        ByVal sSessionID As String, _
        ByVal sInstanceName As String, _
        ByVal sAppName As String, _
        ByVal sRoutine As String, _
        ByVal oInputAL As ArrayList, _
        ByVal bReTryOnLostSession As Boolean) _
        As LanviTra.WSJSBasicCall1RetStruct
    '--------
    Dim bUseCOM, bObtainViaCOM, bInstance1, bInstance2 As Boolean
    Dim oSession As CTOutProcCOMInst1Lib.CTSessionComp1
    Dim oSession2 As CTOutProcCOMInst2Lib.CTSessionComp2
    Dim cRet As New LanviTra.WSJSBasicCall1RetStruct
    Dim oLN As LanviTra.LogUtil = LanviTra.LogUtil.Instance
    ' oOutputAL, oErrorsAL and oWarningsAL carry results on the in-process route, serve as sources
    ' of empty arrays on the COM route, and collect errors in the catch.
    Dim oOutputAL As New ArrayList
    Dim oErrorsAL As New ArrayList()
    Dim oWarningsAL As New ArrayList
    Dim oSessionClientInfo As New ArrayList
    Dim sStep As String = String.Empty
    Dim sUsername As String = String.Empty
    Try
      ' The empty Catch means that with no HTTP context or identity the user name stays empty
      ' instead of failing the call.
      If (System.Web.HttpContext.Current.User.Identity.Name IsNot Nothing) Then
        sUsername = System.Web.HttpContext.Current.User.Identity.Name
      End If
    Catch
    End Try
    Try
      sStep = "Reading config file to determine if we should use the COM object"
      Dim appReader = New System.Configuration.AppSettingsReader
      Dim sUseCOM As String = CStr(appReader.GetValue("CallRoutineViaCOM", GetType(String)))
      If sUseCOM Is Nothing Then sUseCOM = String.Empty
      sUseCOM = sUseCOM.ToUpper
      Select Case sUseCOM
        Case "T", "TRUE", "ON", "1", "YES", "Y"
          bUseCOM = True
      End Select
      ' This flag is read separately from CallRoutineViaCOM, so a lost session can be renewed
      ' through a different route from the one that runs the routine.
      Dim sObtainViaCOM As String = CStr(appReader.GetValue("ObtainSessionViaCOM", GetType(String)))
      If sObtainViaCOM Is Nothing Then sObtainViaCOM = String.Empty
      sObtainViaCOM = sObtainViaCOM.ToUpper
      Select Case sObtainViaCOM
        Case "T", "TRUE", "ON", "1", "YES", "Y"
          bObtainViaCOM = True
      End Select

      sStep = "Initializing variables"
      Dim oSE As New CyleRia.SessionEntry
      ' The three arrays start empty before they are handed to the COM call or returned.
      cRet.OutputArgs = CType(oOutputAL.ToArray(GetType(String)), String())
      cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
      cRet.Warnings = CType(oWarningsAL.ToArray(GetType(String)), String())
      cRet.ReturnValue = False
      ' Every routine call receives this client info: the caller's user name, the literal "WS",
      ' and an empty third entry.
      oSessionClientInfo.Add(sUsername)
      oSessionClientInfo.Add("WS")
      oSessionClientInfo.Add(String.Empty)
      If (bUseCOM = True) Then
        If (sInstanceName.ToUpper = "Inst1".ToUpper) Then
          sStep = "Instantiating out-of-proc COM object for instance 1"
          oSession = New CTOutProcCOMInst1Lib.CTSessionComp1
          bInstance1 = True
          sStep = "Making call to BasicRoutineCall1"
          cRet.ReturnValue = oSession.BasicRoutineCall1( _
            sSessionID, _
            sAppName, _
            sRoutine, _
            oInputAL, _
            oSessionClientInfo, _
            cRet.OutputArgs, _
            cRet.Errors, _
            cRet.Warnings)
          ' A COM server may hand back Nothing for Errors; an empty array keeps the Length test
          ' below working and gives the client an array.
          If (cRet.Errors Is Nothing) Then
            cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
          End If
          ' The retry happens at most once, and only when the caller asked for it, the call
          ' failed, and the first error parses as 12001, 12004 or 12005.
          If (bReTryOnLostSession = True) Then
            If (cRet.ReturnValue = False) Then
              If (cRet.Errors IsNot Nothing) Then
                If (cRet.Errors.Length > 0) Then
                  Try
                    ' A non-numeric first error makes CInt throw; the empty Catch below swallows
                    ' it, so the first attempt's result is returned unchanged.
                    Dim x As Integer = CInt(cRet.Errors(0))
                    If ((x = 12001) OrElse (x = 12004) OrElse (x = 12005)) Then
                      Dim cSessionRet As New LanviTra.WSJSSessionReturnStruct
                      sStep = "Lost session, so making call to ObtainSession"
                      Dim bDoCall As Boolean
                      If (bObtainViaCOM = True) Then
                        ' When ObtainSessionViaCOM is set, renewal reuses the COM object already
                        ' open for the routine call; otherwise SessionEntry supplies the new
                        ' session.
                        If (oSession.ObtainSession( _
                          cSessionRet.SessionID, sAppName, cSessionRet.RejectCode) = True) Then
                          bDoCall = True
                        End If
                      Else
                        If (oSE.ObtainSession( _
                          cSessionRet.SessionID, sInstanceName, sAppName, cSessionRet.RejectCode) = True) Then
                          bDoCall = True
                        End If
                      End If
                      If (bDoCall = True) Then
                        ' The new id goes back in ReplacedSessionID so the client can use it
                        ' later; ReplacedSessionID is left untouched when renewal fails.
                        cRet.ReplacedSessionID = cSessionRet.SessionID
                        ' The arrays are reset so the retry's results are not mixed with the
                        ' failed attempt's.
                        cRet.OutputArgs = CType(oOutputAL.ToArray(GetType(String)), String())
                        cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
                        cRet.Warnings = CType(oWarningsAL.ToArray(GetType(String)), String())
                        sStep = "Making call to BasicRoutineCall1"
                        cRet.ReturnValue = oSession.BasicRoutineCall1( _
                          cSessionRet.SessionID, _
                          sAppName, _
                          sRoutine, _
                          oInputAL, _
                          oSessionClientInfo, _
                          cRet.OutputArgs, _
                          cRet.Errors, _
                          cRet.Warnings)
                      End If
                    End If
                  Catch
                  End Try
                End If
              End If
            End If
          End If
          ' This point is reached after success, after a failed first attempt and after a failed
          ' retry, because errors inside the retry block are swallowed there.
          sStep = "Releasing COM object"
          Do
          Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
          bInstance1 = False
        Else
          ' Same flow as instance 1, run against the instance 2 server, including reuse of this
          ' object for renewal.
          sStep = "Instantiating out-of-proc COM object for instance 2"
          oSession2 = New CTOutProcCOMInst2Lib.CTSessionComp2
          bInstance2 = True
          sStep = "Making call to BasicRoutineCall1"
          cRet.ReturnValue = oSession2.BasicRoutineCall1( _
            sSessionID, _
            sAppName, _
            sRoutine, _
            oInputAL, _
            oSessionClientInfo, _
            cRet.OutputArgs, _
            cRet.Errors, _
            cRet.Warnings)
          If (cRet.Errors Is Nothing) Then
            cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
          End If
          If (bReTryOnLostSession = True) Then
            If (cRet.ReturnValue = False) Then
              If (cRet.Errors IsNot Nothing) Then
                If (cRet.Errors.Length > 0) Then
                  Try
                    Dim x As Integer = CInt(cRet.Errors(0))
                    If ((x = 12001) OrElse (x = 12004) OrElse (x = 12005)) Then
                      Dim cSessionRet As New LanviTra.WSJSSessionReturnStruct
                      sStep = "Lost session, so making call to ObtainSession"
                      Dim bDoCall As Boolean
                      If (bObtainViaCOM = True) Then
                        If (oSession2.ObtainSession( _
                          cSessionRet.SessionID, sAppName, cSessionRet.RejectCode) = True) Then
                          bDoCall = True
                        End If
                      Else
                        If (oSE.ObtainSession( _
                          cSessionRet.SessionID, sInstanceName, sAppName, cSessionRet.RejectCode) = True) Then
                          bDoCall = True
                        End If
                      End If
                      If (bDoCall = True) Then
                        cRet.ReplacedSessionID = cSessionRet.SessionID
                        cRet.OutputArgs = CType(oOutputAL.ToArray(GetType(String)), String())
                        cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
                        cRet.Warnings = CType(oWarningsAL.ToArray(GetType(String)), String())
                        sStep = "Making call to BasicRoutineCall1"
                        cRet.ReturnValue = oSession2.BasicRoutineCall1( _
                          cSessionRet.SessionID, _
                          sAppName, _
                          sRoutine, _
                          oInputAL, _
                          oSessionClientInfo, _
                          cRet.OutputArgs, _
                          cRet.Errors, _
                          cRet.Warnings)
                      End If
                    End If
                  Catch
                  End Try
                End If
              End If
            End If
          End If
          sStep = "Releasing COM object"
          Do
          Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
          bInstance2 = False
        End If
      Else
        sStep = "Making call to BasicRoutineCall1"
        ' The in-process route fills the ArrayLists directly; they are copied into cRet's arrays
        ' only after any retry.
        cRet.ReturnValue = oSE.BasicRoutineCall1( _
          sSessionID, _
          sInstanceName, _
          sAppName, _
          sRoutine, _
          oInputAL, _
          oSessionClientInfo, _
          oOutputAL, _
          oErrorsAL, _
          oWarningsAL)
        If (bReTryOnLostSession = True) Then
          If (cRet.ReturnValue = False) Then
            If (oErrorsAL.Count > 0) Then
              Try
                ' Same lost-session test as the COM branches, but read from the ArrayList that
                ' SessionEntry filled.
                Dim x As Integer = CInt(oErrorsAL.Item(0))
                If ((x = 12001) OrElse (x = 12004) OrElse (x = 12005)) Then
                  Dim cSessionRet As New LanviTra.WSJSSessionReturnStruct
                  sStep = "Lost session, so making call to ObtainSession"
                  Dim bDoCall As Boolean
                  If (bObtainViaCOM = True) Then
                    ' No COM object exists on this path, so one is created only to obtain the
                    ' session and drained at once; the retry itself still goes through
                    ' SessionEntry.
                    If (sInstanceName.ToUpper = "Inst1".ToUpper) Then
                      sStep = "Instantiating out-of-proc COM object for instance 1"
                      oSession = New CTOutProcCOMInst1Lib.CTSessionComp1
                      bInstance1 = True
                      If (oSession.ObtainSession( _
                        cSessionRet.SessionID, sAppName, cSessionRet.RejectCode) = True) Then
                        bDoCall = True
                      End If
                      sStep = "Releasing COM object"
                      Do
                      Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
                      bInstance1 = False
                    Else
                      sStep = "Instantiating out-of-proc COM object for instance 2"
                      oSession2 = New CTOutProcCOMInst2Lib.CTSessionComp2
                      bInstance2 = True
                      If (oSession2.ObtainSession( _
                        cSessionRet.SessionID, sAppName, cSessionRet.RejectCode) = True) Then
                        bDoCall = True
                      End If
                      sStep = "Releasing COM object"
                      Do
                      Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
                      bInstance2 = False
                    End If
                  Else
                    If (oSE.ObtainSession( _
                      cSessionRet.SessionID, sInstanceName, sAppName, cSessionRet.RejectCode) = True) Then
                      bDoCall = True
                    End If
                  End If
                  If (bDoCall = True) Then
                    cRet.ReplacedSessionID = cSessionRet.SessionID
                    ' The lists are cleared so the retry's results replace the first attempt's
                    ' instead of being appended to them.
                    oOutputAL.Clear()
                    oErrorsAL.Clear()
                    oWarningsAL.Clear()
                    sStep = "Making call to BasicRoutineCall1"
                    cRet.ReturnValue = oSE.BasicRoutineCall1( _
                      cSessionRet.SessionID, _
                      sInstanceName, _
                      sAppName, _
                      sRoutine, _
                      oInputAL, _
                      oSessionClientInfo, _
                      oOutputAL, _
                      oErrorsAL, _
                      oWarningsAL)
                  End If
                End If
              Catch
              End Try
            End If
          End If
        End If
        ' Copies the final lists into the response arrays, taken from the retry if it ran.
        cRet.OutputArgs = CType(oOutputAL.ToArray(GetType(String)), String())
        cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
        cRet.Warnings = CType(oWarningsAL.ToArray(GetType(String)), String())
      End If
    Catch erexcep As Exception
      ' Errors already in cRet are placed ahead of the new entries. For example, a COM result of
      ' {"12001","msg"} followed by an exception becomes {"12001","msg","12006","<step>;
      ' <message>"}. On the COM route oErrorsAL is still empty at this point.
      If (Not cRet.Errors Is Nothing) Then
        If (cRet.Errors.Length > 0) Then
          Dim dummy2 As String = String.Empty
          For Each dummy2 In cRet.Errors
            oErrorsAL.Add(dummy2)
          Next
        End If
      End If
      oErrorsAL.Add(CStr(12006))
      oErrorsAL.Add(sStep & "; " & erexcep.Message)
      ' Errors is rebuilt from the merged list, so the client receives the earlier errors, the
      ' 12006 marker and the step text together.
      cRet.Errors = CType(oErrorsAL.ToArray(GetType(String)), String())
      oLN.LogOutput(1, 6, "WSJSBasicRoutineCall1: " & sStep & "; " & erexcep.Message)
      If bInstance1 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
      End If
      If bInstance2 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
      End If
    End Try
    Return cRet
    '--------
  End Function

  ''' <summary>
  ''' Ends a session. A Nothing or empty id does nothing, and failures are only logged, because the
  ''' method returns nothing to the caller.
  ''' </summary>
  <WebMethod()> _
  Public Sub WSReleaseSession( _
        ByVal sSessionID As String)
    '--------
    Dim bUseCOM, bInstance1, bInstance2 As Boolean
    Dim oLN As LanviTra.LogUtil = LanviTra.LogUtil.Instance
    Dim oSession As CTOutProcCOMInst1Lib.CTSessionComp1
    Dim oSession2 As CTOutProcCOMInst2Lib.CTSessionComp2
    Dim sStep As String = String.Empty
    Try
      Dim sInstanceName As String = String.Empty
      If sSessionID Is Nothing Then sSessionID = String.Empty
      If (sSessionID.Length > 0) Then
        sStep = "Reading config file to determine if we should use the COM object"
        Dim appReader = New System.Configuration.AppSettingsReader
        ' This route flag has its own key, independent of the two flags the other methods read.
        Dim sUseCOM As String = CStr(appReader.GetValue("ReleaseSessionViaCOM", GetType(String)))
        If sUseCOM Is Nothing Then sUseCOM = String.Empty
        sUseCOM = sUseCOM.ToUpper
        Select Case sUseCOM
          Case "T", "TRUE", "ON", "1", "YES", "Y"
            bUseCOM = True
        End Select

        sStep = "Initializing variables"
        Dim oSE As New CyleRia.SessionEntry
        If (bUseCOM = True) Then
          sStep = "Parsing session id to get the instance name"
          ' The instance name is the third '+'-separated field. "a+b+Inst1" splits into three
          ' parts and routes to instance 1, while an id with fewer than three parts leaves the
          ' name empty and routes to instance 2.
          Dim sParts() As String = sSessionID.Split(CType("+", Char))
          If (sParts.Length >= 3) Then
            sInstanceName = sParts(2)
          End If
          If (sInstanceName.ToUpper = "Inst1".ToUpper) Then
            sStep = "Instantiating out-of-proc COM object for instance 1"
            oSession = New CTOutProcCOMInst1Lib.CTSessionComp1
            bInstance1 = True
            sStep = "Making call to ReleaseSession"
            oSession.ReleaseSession(sSessionID)
            sStep = "Releasing COM object"
            Do
            Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
            bInstance1 = False
          Else
            sStep = "Instantiating out-of-proc COM object for instance 2"
            oSession2 = New CTOutProcCOMInst2Lib.CTSessionComp2
            bInstance2 = True
            sStep = "Making call to ReleaseSession"
            oSession2.ReleaseSession(sSessionID)
            sStep = "Releasing COM object"
            Do
            Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
            bInstance2 = False
          End If
        Else
          ' SessionEntry receives only the id here, with no instance name.
          sStep = "Making call to ReleaseSession"
          oSE.ReleaseSession(sSessionID)
        End If
      End If
    Catch erexcep As Exception
      ' Logs and drains any wrapper whose flag is still set; nothing is reported to the caller.
      oLN.LogOutput(1, 6, "WSReleaseSession: " & sStep & "; " & erexcep.Message)
      If bInstance1 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession) > 0
      End If
      If bInstance2 = True Then
        Do
        Loop While System.Runtime.InteropServices.Marshal.IsComObject(oSession2) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession2) > 0
      End If
    End Try
    '--------
  End Sub

End Class
