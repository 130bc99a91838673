Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' Shared helpers for every part: install and data locations, the settings readers, the message
''' peer's HTTP post and string checks. Failures come back as False or "" with text in the ByRef
''' sErrors argument; nothing throws. Nothing here logs through LogUtil, whose constructor calls
''' GetRootDataDirectory.
''' </summary>
Public Class Common

    ''' <summary>
    ''' MsgPeerSettings.config, read by GetMsgPeerConfigSettings. Numbers stay text; callers convert.
    ''' </summary>
    Public Structure MsgPeerSettingsStruct
        Public BaseURL As String
        Public ReqPullTimeout As String
        Public RespPushTimeout As String
        Public UploadChunkSize As String
        Public LocalFileRetentionDays As String
        Public PeerClockDiffAllowanceSecs As String
        Public VerifyPage As String
        Public RoutineSyncPage As String
    End Structure

    ''' <summary>
    ''' The encrypted MsgPeerSecureSettings.config, filled by FileCryptUtil.GetDecryptedMsgPeerSettings.
    ''' </summary>
    Public Structure MsgPeerSecureSettingsStruct
        Public OrgCode As String
        Public MachineCode As String
        Public UserName As String
        Public Password As String
        Public PIN As String
        Public UseProxy As Boolean
        Public ProxyServer As String
        Public ProxyPort As Integer
        Public ProxyUseSSL As Boolean
        Public ProxyUseDefaultCreds As Boolean
        Public ProxyUName As String
        Public ProxyPwd As String
        Public ProxyBypassLocal As Boolean
        Public ProxyRegex1 As String
        Public ProxyRegex2 As String
        Public FTPServer As String
        Public FTPPort As Integer
        Public FTPUseSSL As Boolean
        Public FTPUser As String
        Public FTPPwd As String
        Public FTPUseProxy As Boolean
        Public FTPUploadsDir As String
        Public FTPDownloadsDir As String
    End Structure

    ''' <summary>
    ''' The install folder, from the process environment variable CTSIPC_HOME.
    ''' </summary>
    Public Shared Function GetCTSIPCHome(ByRef sErrors As String) As String
        Dim sHome As String = Environment.GetEnvironmentVariable(Constants.HOMEDIRENVVAR, EnvironmentVariableTarget.Process)
        If sHome Is Nothing OrElse sHome.Trim.Length = 0 Then
            sErrors = "Environment variable " & Constants.HOMEDIRENVVAR & " is not set"
            Return String.Empty
        End If
        Return sHome.Trim
    End Function

    ''' <summary>
    ''' A value under Configuration in &lt;CTSIPC_HOME&gt;\Bin\CTGlobal.config, for example
    ''' ServerShutDownToken.
    ''' </summary>
    Public Shared Function GetGlobalConfigSetting(ByVal sName As String, ByRef sErrors As String) As String
        Dim sHome As String = GetCTSIPCHome(sErrors)
        If sHome.Length = 0 Then Return String.Empty
        Dim sPath As String = Path.Combine(sHome, Constants.BINSUBDIR, Constants.GLOBALSETTINGSCONFIG)
        Try
            Dim oXmlDoc As New XmlDocument
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sPath)
            Dim oNode As XmlNode = oXmlDoc.SelectSingleNode("//Configuration/" & sName)
            If oNode Is Nothing Then
                sErrors = sName & " not found in " & sPath
                Return String.Empty
            End If
            Return oNode.InnerText.Trim
        Catch ex As Exception
            sErrors = "Error reading " & sPath & "; " & ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The data root, CogDataHome in CTGlobal.config, with no trailing separator.
    ''' </summary>
    Public Shared Function GetRootDataDirectory(ByRef sErrors As String) As String
        Return GetGlobalConfigSetting(Constants.XMLCOGDATAHOMEDIRTAG, sErrors).TrimEnd(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' &lt;data root&gt;\Config, with no trailing separator.
    ''' </summary>
    Public Shared Function GetConfigFilePath(ByRef sErrors As String) As String
        Dim sRoot As String = GetRootDataDirectory(sErrors)
        If sRoot.Length = 0 Then Return String.Empty
        Return sRoot & Path.DirectorySeparatorChar & Constants.CONFIGSUBDIR
    End Function

    ''' <summary>
    ''' True for "1" or "true" in any case.
    ''' </summary>
    Public Shared Function StringIsBooleanTrue(ByVal sVal As String) As Boolean
        If sVal Is Nothing Then Return False
        sVal = sVal.Trim.ToLower
        Return sVal = "1" Or sVal = "true"
    End Function

    ''' <summary>
    ''' True when every character is a digit 0-9 (and there is at least one).
    ''' </summary>
    Public Shared Function StringIsNumeric(ByVal sVal As String) As Boolean
        If sVal Is Nothing OrElse sVal.Trim.Length = 0 Then Return False
        For Each c As Char In sVal.Trim
            If c < "0"c Or c > "9"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a WebProxy from separate values. An empty port keeps the server's default.
    ''' </summary>
    Public Shared Function GetNetworkProxy(ByVal sServer As String, ByVal iPort As Integer, ByVal bSSL As Boolean, _
                                           ByVal bDefaultCreds As Boolean, ByVal sUser As String, ByVal sPwd As String, _
                                           ByVal bBypassLocal As Boolean, ByVal sRegex1 As String, ByVal sRegex2 As String, _
                                           ByRef oProxy As WebProxy, ByRef sErrors As String) As Boolean
        Try
            Dim oBuilder As New UriBuilder(If(bSSL, "https", "http"), sServer)
            If iPort > 0 Then oBuilder.Port = iPort
            oProxy = New WebProxy(oBuilder.Uri, bBypassLocal)
            Dim oBypass As New List(Of String)
            If sRegex1 IsNot Nothing AndAlso sRegex1.Trim.Length > 0 Then oBypass.Add(sRegex1.Trim)
            If sRegex2 IsNot Nothing AndAlso sRegex2.Trim.Length > 0 Then oBypass.Add(sRegex2.Trim)
            oProxy.BypassList = oBypass.ToArray
            If bDefaultCreds Then
                oProxy.UseDefaultCredentials = True
            ElseIf sUser IsNot Nothing AndAlso sUser.Length > 0 Then
                oProxy.Credentials = New NetworkCredential(sUser, sPwd)
            End If
            Return True
        Catch ex As Exception
            sErrors = "Error creating network proxy; " & ex.Message
            Return False
        End Try
    End Function

    Public Shared Function GetNetworkProxyFromStruct(ByVal oSettings As MsgPeerSecureSettingsStruct, ByRef oProxy As WebProxy, ByRef sErrors As String) As Boolean
        Return GetNetworkProxy(oSettings.ProxyServer, oSettings.ProxyPort, oSettings.ProxyUseSSL, oSettings.ProxyUseDefaultCreds, _
                               oSettings.ProxyUName, oSettings.ProxyPwd, oSettings.ProxyBypassLocal, _
                               oSettings.ProxyRegex1, oSettings.ProxyRegex2, oProxy, sErrors)
    End Function

    ''' <summary>
    ''' POSTs sBody (UTF-8 XML or text) to sURL with basic credentials and, when bUseProxy is set,
    ''' oProxy. The answer's text comes back in sResponse. bNetworkFailure is set when the request
    ''' failed on the network (no answer, time-out, refused connection).
    ''' </summary>
    Public Shared Function DoPost(ByVal sURL As String, ByVal sUser As String, ByVal sPwd As String, ByVal iTimeoutMs As Integer, _
                                  ByVal sBody As String, ByVal bUseProxy As Boolean, ByVal oProxy As WebProxy, _
                                  ByRef sResponse As String, ByRef bNetworkFailure As Boolean, ByRef sErrors As String) As Boolean
        sResponse = String.Empty
        bNetworkFailure = False
        Try
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            oRequest.Method = "POST"
            oRequest.ContentType = "text/xml; charset=utf-8"
            If iTimeoutMs > 0 Then
                oRequest.Timeout = iTimeoutMs
                oRequest.ReadWriteTimeout = iTimeoutMs
            End If
            If sUser IsNot Nothing AndAlso sUser.Length > 0 Then
                oRequest.Credentials = New NetworkCredential(sUser, sPwd)
                oRequest.PreAuthenticate = True
            End If
            If bUseProxy AndAlso oProxy IsNot Nothing Then
                oRequest.Proxy = oProxy
            Else
                oRequest.Proxy = Nothing
            End If
            Dim oBytes As Byte() = Encoding.UTF8.GetBytes(If(sBody, String.Empty))
            oRequest.ContentLength = oBytes.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(oBytes, 0, oBytes.Length)
            End Using
            Using oResponse As HttpWebResponse = CType(oRequest.GetResponse(), HttpWebResponse)
                Using oReader As New StreamReader(oResponse.GetResponseStream(), Encoding.UTF8)
                    sResponse = oReader.ReadToEnd()
                End Using
            End Using
            Return True
        Catch ex As WebException
            bNetworkFailure = (ex.Response Is Nothing)
            sErrors = "Error posting to " & sURL & "; " & ex.Message
        Catch ex As Exception
            sErrors = "Error posting to " & sURL & "; " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the message peer to e-mail the account's alert address: posts
    ''' &lt;Notify&gt;&lt;Subj/&gt;&lt;Body/&gt;&lt;/Notify&gt; to BaseURL/OrgCode/MachineCode/CTEmailNotifySelf.php.
    ''' </summary>
    Public Shared Function EmailNotifySelf(ByVal oSettings As MsgPeerSettingsStruct, ByVal oSecureSettings As MsgPeerSecureSettingsStruct, _
                                           ByVal sSubject As String, ByVal sBody As String, ByRef sErrors As String) As Boolean
        Try
            Dim sURL As String = If(oSettings.BaseURL, String.Empty)
            If Not sURL.EndsWith("/") Then sURL &= "/"
            sURL = String.Concat(sURL, oSecureSettings.OrgCode, "/", oSecureSettings.MachineCode, "/", Constants.EMAILNOTIFYPAGE)
            Dim oXmlDoc As New XmlDocument
            Dim oRoot As XmlElement = oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYTAG)
            oXmlDoc.AppendChild(oRoot)
            oRoot.AppendChild(oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYSUBJTAG)).InnerText = sSubject
            oRoot.AppendChild(oXmlDoc.CreateElement(Constants.XMLEMAILNOTIFYBODYTAG)).InnerText = sBody
            Dim oProxy As New WebProxy
            If oSecureSettings.UseProxy AndAlso Not GetNetworkProxyFromStruct(oSecureSettings, oProxy, sErrors) Then
                Return False
            End If
            Dim iTimeout As Integer
            If Not Integer.TryParse(oSettings.RespPushTimeout, iTimeout) Then iTimeout = Constants.DEFAULTNETWORKTIMEOUTSECS * 1000
            Return DoPost(sURL, oSecureSettings.UserName, oSecureSettings.Password, iTimeout, oXmlDoc.OuterXml, _
                          oSecureSettings.UseProxy, oProxy, String.Empty, False, sErrors)
        Catch ex As Exception
            sErrors = "Error sending notification; " & ex.Message
            Return False
        End Try
    End Function

End Class
