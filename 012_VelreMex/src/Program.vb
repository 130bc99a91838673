''' <summary>
''' Starts the ticker: its main window is the vehicle-parts form.
''' </summary>
Module Program

    <STAThread()> _
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New TickerGUIVehicle())
    End Sub

End Module
