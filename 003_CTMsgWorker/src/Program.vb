Imports Mono.Unix
Imports Mono.Unix.Native

''' <summary>
''' The message worker's start (on Windows it runs as the "HomeWeb Service"): starts MsgWorker and
''' runs until Ctrl-C, SIGTERM or the worker's own PerformStop, then stops it. Exit code 1 when the
''' worker stopped itself.
''' </summary>
Module Program
    Function Main() As Integer
        Dim oStopped As New Threading.ManualResetEvent(False)
        Dim bWorkerStopped As Boolean = False
        Dim oWorker As New MsgWorker
        AddHandler oWorker.PerformStop, Sub()
                                            bWorkerStopped = True
                                            oStopped.Set()
                                        End Sub
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               oStopped.Set()
                                           End Sub
        Dim oTerm As New UnixSignal(Signum.SIGTERM)
        Dim oTermWatch As New Threading.Thread(Sub()
                                                   oTerm.WaitOne()
                                                   oStopped.Set()
                                               End Sub) With {.IsBackground = True}
        oTermWatch.Start()
        oWorker.StartProcessing()
        oStopped.WaitOne()
        oWorker.StopProcessing()
        Return If(bWorkerStopped, 1, 0)
    End Function
End Module
