Imports System.Runtime.InteropServices
Imports CTSHost

''' <summary>
''' The server program CTRServer&lt;instance&gt;.exe, built once per instance (CTRServerInst1.exe,
''' CTRServerInst2.exe): the instance is the part of the program's name after "CTRServer", the app
''' is the only argument or else DefaultApp in the program's .exe.config. It serves HostWorker over
''' IPC until InitShutdown, recycling, or a line typed at its console.
''' </summary>
Module CTRServer
    <DllImport("libc", SetLastError:=True)> Private Function open(ByVal sPath As String, ByVal iFlags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function dup2(ByVal iOldFD As Integer, ByVal iNewFD As Integer) As Integer
    End Function

    Sub Main()
        Environment.SetEnvironmentVariable("CT_Instance", Reflection.Assembly.GetEntryAssembly.GetName.Name.Substring("CTRServer".Length))
        ' A server that a client started has no console of its own (Windows gives it a hidden one):
        ' its input never ends, and its output goes nowhere rather than holding the client's open.
        If Console.IsInputRedirected Then
            Console.SetIn(New IO.StreamReader(New IO.Pipes.AnonymousPipeServerStream(IO.Pipes.PipeDirection.In)))
            Dim iNull As Integer = open("/dev/null", 1)
            dup2(iNull, 1)
            dup2(iNull, 2)
        End If
        HostContext.Instance.OnProcessStart(Environment.GetCommandLineArgs())
    End Sub
End Module
