Imports System.Net
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Stand-in for the ASP.NET web server (IIS) that hosts the web service; Mono's xsp4 does not
''' start here. Serves the folder holding CTWebSvc.asmx, web.config and bin/ through ASP.NET on
''' 127.0.0.1.   CTWebSvcHost &lt;folder&gt; [port]   (default port 8080)
''' </summary>
Module CTWebSvcHost
    Sub Main(ByVal sArgs() As String)
        Dim sFolder As String = IO.Path.GetFullPath(If(sArgs.Length > 0, sArgs(0), "."))
        Dim sPrefix As String = "http://127.0.0.1:" & If(sArgs.Length > 1, sArgs(1), "8080") & "/"
        Dim oApp = CType(ApplicationHost.CreateApplicationHost(GetType(AppHost), "/", sFolder), AppHost)
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(sPrefix)
        oListener.Start()
        Console.WriteLine("Serving " & sFolder & " at " & sPrefix & "CTWebSvc.asmx")
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(oApp, oContext))
        Loop
    End Sub

    Private Sub Serve(ByVal oApp As AppHost, ByVal oContext As HttpListenerContext)
        Try
            Dim oRequest As HttpListenerRequest = oContext.Request
            Dim oBody As New IO.MemoryStream
            oRequest.InputStream.CopyTo(oBody)
            Dim sHeaders = oRequest.Headers.AllKeys.Select(Function(k) k & ":" & oRequest.Headers(k)).ToArray
            Dim iStatus As Integer, sContentType As String = Nothing
            Dim oOut As Byte() = oApp.Run(oRequest.LocalEndPoint.Port, oRequest.HttpMethod, oRequest.Url.AbsolutePath.TrimStart("/"c), oRequest.Url.Query.TrimStart("?"c), sHeaders, oBody.ToArray, iStatus, sContentType)
            oContext.Response.StatusCode = iStatus
            If sContentType IsNot Nothing Then oContext.Response.ContentType = sContentType
            oContext.Response.OutputStream.Write(oOut, 0, oOut.Length)
        Catch ex As Exception
            oContext.Response.StatusCode = 500
        End Try
        oContext.Response.Close()
    End Sub
End Module

''' <summary>Lives in the web application's domain and runs one request through ASP.NET.</summary>
Public Class AppHost
    Inherits MarshalByRefObject

    Public Function Run(ByVal iPort As Integer, ByVal sVerb As String, ByVal sPage As String, ByVal sQuery As String, ByVal sHeaders() As String, ByVal oBody() As Byte, _
                        ByRef iStatus As Integer, ByRef sContentType As String) As Byte()
        Dim oRequest As New ListenerWorkerRequest(iPort, sVerb, sPage, sQuery, sHeaders, oBody)
        HttpRuntime.ProcessRequest(oRequest)
        oRequest.Done.WaitOne()
        iStatus = oRequest.Status
        sContentType = oRequest.ContentType
        Return oRequest.Output.ToArray
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly miPort As Integer
    Private ReadOnly msVerb As String
    Private ReadOnly moHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly moBody() As Byte
    Public ReadOnly Output As New IO.MemoryStream
    Public ReadOnly Done As New Threading.ManualResetEvent(False)
    Public Status As Integer = 200
    Public ContentType As String

    Public Sub New(ByVal iPort As Integer, ByVal sVerb As String, ByVal sPage As String, ByVal sQuery As String, ByVal sHeaders() As String, ByVal oBody() As Byte)
        MyBase.New(sPage, sQuery, New IO.StringWriter)
        miPort = iPort
        msVerb = sVerb
        moBody = oBody
        For Each sHeader In sHeaders
            moHeaders(sHeader.Substring(0, sHeader.IndexOf(":"c))) = sHeader.Substring(sHeader.IndexOf(":"c) + 1)
        Next
    End Sub

    ''' <summary>The port listened on: ASP.NET builds the request's URL, and the WSDL's address, from it.</summary>
    Public Overrides Function GetLocalPort() As Integer
        Return miPort
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return msVerb
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal iIndex As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(iIndex))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal sName As String) As String
        Dim sValue As String = Nothing
        moHeaders.TryGetValue(sName, sValue)
        Return sValue
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return moBody
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal iStatusCode As Integer, ByVal sDescription As String)
        Status = iStatusCode
    End Sub

    ''' <summary>
    ''' Only Content-Type is kept of the response headers ASP.NET sends here, so any other header,
    ''' such as Set-Cookie or Location, never reaches the client, unlike IIS, which sends every
    ''' response header on.
    ''' </summary>
    Public Overrides Sub SendKnownResponseHeader(ByVal iIndex As Integer, ByVal sValue As String)
        If iIndex = HeaderContentType Then ContentType = sValue
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal sName As String, ByVal sValue As String)
        If String.Equals(sName, "Content-Type", StringComparison.OrdinalIgnoreCase) Then ContentType = sValue
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal oData() As Byte, ByVal iLength As Integer)
        Output.Write(oData, 0, iLength)
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
