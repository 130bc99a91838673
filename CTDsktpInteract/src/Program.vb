Imports System.Runtime.Remoting

''' <summary>
''' The desktop-interaction program CTDsktpInteract.exe, run in the signed-in user's session (at
''' logon, or started by the console when an app's ServerDesktopInteract is first turned on):
''' publishes DsktpWorker at ipc://CTDsktpInteract&lt;pid&gt;/CTREMOTEOBJLOC, where SessionEntry looks
''' for it, and runs until it is ended.
''' </summary>
Module Program
    Sub Main()
        Channels.ChannelServices.RegisterChannel(New Channels.Ipc.IpcServerChannel("CTDsktpInteract" & Process.GetCurrentProcess.Id), False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(DsktpWorker), "CTREMOTEOBJLOC", WellKnownObjectMode.Singleton)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
