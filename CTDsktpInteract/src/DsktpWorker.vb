Imports LanviTra

''' <summary>
''' Starts servers in the signed-in user's desktop session for clients whose instance and app
''' allow desktop interaction (ServerDesktopInteract). Clients reach it over IPC at
''' ipc://CTDsktpInteract&lt;pid&gt;/CTREMOTEOBJLOC.
''' </summary>
Public Class DsktpWorker
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Starts &lt;CTSIPC_HOME&gt;\Bin\CTRServer&lt;instance&gt;.exe for the app and gives back its process id.
    ''' </summary>
    Public Function StartNewServer(ByVal sInstanceName As String, ByVal sAppName As String, ByRef iPID As Integer, ByRef sErrors As String) As Boolean
        Try
            Dim sHome As String = Common.GetCTSIPCHome(sErrors)
            If sHome.Length = 0 Then Return False
            Dim oStartInfo As New ProcessStartInfo(IO.Path.Combine(sHome, Constants.BINSUBDIR, "CTRServer" & sInstanceName & ".exe"), sAppName)
            oStartInfo.UseShellExecute = False
            iPID = Process.Start(oStartInfo).Id
            Return True
        Catch ex As Exception
            sErrors = "Error starting a server for " & sInstanceName & "/" & sAppName & "; " & ex.Message
            Return False
        End Try
    End Function
End Class
