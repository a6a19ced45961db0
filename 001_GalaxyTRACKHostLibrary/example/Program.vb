Imports System.Threading
Imports GalaxyTRACKHostLibrary

''' <summary>
''' Starts CoreUIControl against the endpoint NetTcpBinding_IGalaxyTrackHostService (App.config),
''' prints connection changes, the host's version and its stations, then stops it.
''' </summary>
Module Program

    Sub Main()
        ' Set by the connection handler below, so Main can wait for the first connection instead
        ' of polling IsConnected.
        Dim connected As New ManualResetEvent(False)
        Dim ui As New CoreUIControl("NetTcpBinding_IGalaxyTrackHostService")

        AddHandler ui.ConnectionStatusChanged,
            Sub(sender As CoreUIControl, isConnected As Boolean)
                Console.WriteLine("Connection changed: " & If(isConnected, "connected", "not connected"))
                ' Only a connect sets the event, and nothing resets it, so a later disconnect
                ' leaves it set.
                If isConnected Then connected.Set()
            End Sub
        ' The handler is attached through the type name, not through ui, so this is a shared event
        ' of CoreUICallbackHandler.
        AddHandler CoreUICallbackHandler.StationChanged,
            Sub(eventType As StationEventType, stnInfo As StationInfo)
                Console.WriteLine("Station changed: {0} {1}", eventType, stnInfo.Name)
            End Sub

        ui.Start()
        ' Waits at most 5000 ms and ignores the result. IsConnected is checked below instead, so a
        ' timeout simply takes the else branch.
        connected.WaitOne(5000, False)

        If ui.IsConnected Then
            Console.WriteLine("Host version: " & ui.GetVersion())
            Dim stations = ui.GetAllStations()
            Console.WriteLine("Stations: " & stations.Count)
            For Each stn In stations
                Console.WriteLine("  {0} ({1}) {2} online={3}", stn.Name, stn.Description, stn.IPAddress, stn.IsOnLine)
            Next
        Else
            Console.WriteLine("Not connected to the GalaxyTrack Core UI endpoint.")
        End If

        ui.Shutdown()
        ' Waits at most 10000 ms after Shutdown before "Stopped." is printed.
        ui.WaitForShutdown(10000)
        Console.WriteLine("Stopped.")
    End Sub

End Module
