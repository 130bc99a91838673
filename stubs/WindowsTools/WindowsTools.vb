Imports System.Security.Cryptography

''' <summary>
''' Stand-in for the Windows tools the installers (CTUtils, CTRegCOM) and the console run, chosen by
''' the name it is started under: net.exe (localgroup: create, add a member, list; user /ADD; stop
''' and start a service), dcomperm.exe (-aa / -al AppID set|list, -runas), regtlibv12.exe (type
''' library registration), aspnet_regiis.exe (-pc / -pz create or delete the RSA key container for
''' real, -pa grant it), Schtasks.exe (in %windir%\system32: /create and /query a task),
''' CTOutProcCOMInst1/2.exe (/regserver, /unregserver) and java.exe (in
''' JavaHome/bin: the Java test client, JavaTestClient.vb). Groups, members, permissions and registrations are kept in WindowsTools.state in the
''' SystemRoot folder, so a later call reads back what an earlier one was told. Exit code 0 on
''' success, 2 on failure.
''' </summary>
Module WindowsTools
    Private ReadOnly msState As String = Path.Combine(If(Environment.GetEnvironmentVariable("SystemRoot"), "."), "WindowsTools.state")

    Function Main(ByVal sArgs() As String) As Integer
        Dim oState As List(Of String) = If(File.Exists(msState), File.ReadAllLines(msState).ToList, New List(Of String))
        Dim sTool As String = Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs()(0)).ToLower
        Dim iRet As Integer = 2
        Select Case sTool
            Case "net" : iRet = Net(sArgs, oState)
            Case "dcomperm" : iRet = DComPerm(sArgs, oState)
            Case "regtlibv12"
                ' Only a line is recorded and success is printed; the real regtlibv12 registers
                ' the type library, and this stub never checks that the file exists.
                Record(oState, "typelib", sArgs(0), "registered")
                Console.WriteLine("Registration of " & sArgs(0) & " successful.")
                iRet = 0
            Case "aspnet_regiis" : iRet = AspNetRegIIS(sArgs, oState)
            Case "ctoutproccominst1", "ctoutproccominst2"
                ' The out-of-process COM servers' own registration (/regserver, /unregserver).
                oState.RemoveAll(Function(l) l.StartsWith("comserver" & vbTab & sTool & vbTab))
                Record(oState, "comserver", sTool, If(sArgs.Contains("/unregserver"), "unregistered", "registered"))
                iRet = 0
            Case "java" : iRet = JavaTestClient.Run(sArgs)
            Case "schtasks" : iRet = SchTasks(sArgs, oState)
        End Select
        File.WriteAllLines(msState, oState)
        Return iRet
    End Function

    Private Sub Record(ByVal oState As List(Of String), ByVal sKind As String, ByVal sKey As String, ByVal sValue As String)
        Dim sLine As String = sKind & vbTab & sKey & vbTab & sValue
        If Not oState.Contains(sLine) Then oState.Add(sLine)
    End Sub

    Private Function Values(ByVal oState As List(Of String), ByVal sKind As String, ByVal sKey As String) As IEnumerable(Of String)
        Return oState.Select(Function(l) l.Split(CChar(vbTab))).Where(Function(p) p(0) = sKind AndAlso p(1).ToLower = sKey.ToLower).Select(Function(p) p(2))
    End Function

    ''' <summary>net localgroup "g" [/ADD [/COMMENT:"c"]] | "g" "account" /ADD | "g" (list members); net user "u" "p" /ADD</summary>
    Private Function Net(ByVal sArgs() As String, ByVal oState As List(Of String)) As Integer
        If sArgs.Length = 2 AndAlso (sArgs(0).ToLower = "stop" Or sArgs(0).ToLower = "start") Then
            ' The stub only records the state line; real net stop and net start act on the Windows
            ' service and fail for a name that is not installed.
            oState.RemoveAll(Function(l) l.StartsWith("service" & vbTab & sArgs(1) & vbTab))
            Record(oState, "service", sArgs(1), If(sArgs(0).ToLower = "start", "started", "stopped"))
            Console.WriteLine("The " & sArgs(1) & " service was " & If(sArgs(0).ToLower = "start", "started", "stopped") & " successfully.")
            Return 0
        End If
        If sArgs.Length = 4 AndAlso sArgs(0).ToLower = "user" AndAlso sArgs(3).ToUpper = "/ADD" Then
            ' Only recorded: no account is created, unlike real net user /ADD, and the password
            ' argument is ignored.
            Record(oState, "user", sArgs(1), "created")
            Console.WriteLine("The command completed successfully.")
            Return 0
        End If
        If sArgs.Length < 2 OrElse sArgs(0).ToLower <> "localgroup" Then
            Console.WriteLine("The syntax of this command is: NET LOCALGROUP [groupname [name ...] /ADD]")
            Return 2
        End If
        Dim sGroup As String = sArgs(1)
        Dim bExists As Boolean = Values(oState, "group", sGroup).Any
        If sArgs.Length > 2 AndAlso sArgs(2).ToUpper = "/ADD" Then
            If bExists Then
                Console.WriteLine("The specified local group already exists.")
                Return 2
            End If
            Record(oState, "group", sGroup, If(sArgs.Length > 3, sArgs(3).Substring(sArgs(3).IndexOf(":"c) + 1), String.Empty))
        ElseIf Not bExists Then
            Console.WriteLine("The specified local group does not exist.")
            Return 2
        ElseIf sArgs.Length > 3 AndAlso sArgs(3).ToUpper = "/ADD" Then
            Record(oState, "member", sGroup, sArgs(2))
        Else
            Console.WriteLine("Alias name     " & sGroup)
            Console.WriteLine("Comment        " & Values(oState, "group", sGroup).First)
            Console.WriteLine()
            Console.WriteLine("Members")
            Console.WriteLine()
            Console.WriteLine(New String("-"c, 79))
            For Each sMember In Values(oState, "member", sGroup)
                Console.WriteLine(sMember)
            Next
        End If
        Console.WriteLine("The command completed successfully.")
        Return 0
    End Function

    ''' <summary>dcomperm -aa|-al {AppID} set "name" permit|deny | -aa|-al {AppID} list | -runas {AppID} [user password]</summary>
    Private Function DComPerm(ByVal sArgs() As String, ByVal oState As List(Of String)) As Integer
        If sArgs.Length >= 2 AndAlso sArgs(0) = "-runas" Then
            If sArgs.Length >= 3 Then
                oState.RemoveAll(Function(l) l.StartsWith("runas" & vbTab & sArgs(1) & vbTab))
                Record(oState, "runas", sArgs(1), sArgs(2))
            End If
            Console.WriteLine(If(Values(oState, "runas", sArgs(1)).FirstOrDefault, "Launching User"))
            Return 0
        End If
        If sArgs.Length < 3 OrElse (sArgs(0) <> "-aa" And sArgs(0) <> "-al") Then
            Console.WriteLine("Syntax: dcomperm -aa|-al <AppID> set <name> permit|deny | list")
            Return 2
        End If
        Dim sKey As String = sArgs(0) & " " & sArgs(1)
        If sArgs(2).ToLower = "list" Then
            For Each sValue In Values(oState, "dcom", sKey)
                Console.WriteLine(sValue)
            Next
        ElseIf sArgs.Length >= 5 AndAlso sArgs(2).ToLower = "set" Then
            Record(oState, "dcom", sKey, sArgs(3) & " " & sArgs(4))
            Console.WriteLine("Successfully set the " & If(sArgs(0) = "-aa", "Access", "Launch") & " Control List.")
        Else
            Return 2
        End If
        Return 0
    End Function

    ''' <summary>schtasks /create /tn "name" /tr "program" /sc schedule | /query /tn "name"</summary>
    Private Function SchTasks(ByVal sArgs() As String, ByVal oState As List(Of String)) As Integer
        Dim iName As Integer = Array.IndexOf(sArgs, "/tn") + 1
        If iName = 0 OrElse iName >= sArgs.Length Then Return 2
        Dim sName As String = sArgs(iName)
        If sArgs(0).ToLower = "/create" Then
            Dim iRun As Integer = Array.IndexOf(sArgs, "/tr") + 1, iSchedule As Integer = Array.IndexOf(sArgs, "/sc") + 1
            If iRun = 0 OrElse iSchedule = 0 OrElse Math.Max(iRun, iSchedule) >= sArgs.Length Then Return 2
            oState.RemoveAll(Function(l) l.StartsWith("task" & vbTab & sName & vbTab))
            Record(oState, "task", sName, sArgs(iRun) & " (" & sArgs(iSchedule) & ")")
            Console.WriteLine("SUCCESS: The scheduled task """ & sName & """ has successfully been created.")
            Return 0
        End If
        Dim sTask As String = Values(oState, "task", sName).FirstOrDefault
        If sTask Is Nothing Then
            Console.WriteLine("ERROR: The system cannot find the file specified.")
            Return 1
        End If
        Console.WriteLine("TaskName: " & sName & vbCrLf & "Task To Run: " & sTask)
        Return 0
    End Function

    ''' <summary>aspnet_regiis -pc "container" -exp | -pz "container" | -pa "container" "account"</summary>
    Private Function AspNetRegIIS(ByVal sArgs() As String, ByVal oState As List(Of String)) As Integer
        If sArgs.Length < 2 Then Return 2
        Dim oParams As New CspParameters With {.KeyContainerName = sArgs(1), .Flags = CspProviderFlags.UseMachineKeyStore}
        Select Case sArgs(0).ToLower
            Case "-pc"
                Using oKey As New RSACryptoServiceProvider(2048, oParams)
                End Using
                Console.WriteLine("Creating RSA Key container..." & vbCrLf & "Succeeded!")
            Case "-pz"
                Using oKey As New RSACryptoServiceProvider(2048, oParams) With {.PersistKeyInCsp = False}
                    oKey.Clear()
                End Using
                oState.RemoveAll(Function(l) l.StartsWith("keyaccess" & vbTab & sArgs(1) & vbTab))
                Console.WriteLine("Deleting RSA Key container..." & vbCrLf & "Succeeded!")
            Case "-pa"
                If sArgs.Length < 3 Then Return 2
                ' Only recorded: unlike aspnet_regiis -pa, no access rule is added to the key
                ' container.
                Record(oState, "keyaccess", sArgs(1), sArgs(2))
                Console.WriteLine("Adding ACL for access to the RSA Key container..." & vbCrLf & "Succeeded!")
            Case Else
                Return 2
        End Select
        Return 0
    End Function
End Module
