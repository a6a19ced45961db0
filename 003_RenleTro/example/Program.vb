Imports System.Configuration
Imports System.Threading
Imports RenleTro.GalaxyTrack.Midalor

''' <summary>
''' Creates a HostControl for the core's station endpoint (first argument, or StationEndpoint in
''' App.config), starts it, logs a tag observation and prints what comes back. Without a licence
''' the licence check refuses, and the example prints that refusal.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim endpoint As String = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("StationEndpoint"))
        Console.WriteLine("Station endpoint: " & endpoint)
        Try
            MIDALOR96Factory.Register()
            MIDALOR96AFactory.Register()
            Dim host As New HostControl(New Uri(endpoint))
            AddHandler host.ConnectionStatusChanged,
                Sub(sender As HostControl, isConnected As Boolean) Console.WriteLine("Connection changed: " & If(isConnected, "connected", "not connected"))
            AddHandler host.TagObservationSent,
                Sub(sender As HostControl, count As Integer) Console.WriteLine("Tag observation sent; stored backlog: {0}", count)
            AddHandler host.TagObservationStored,
                Sub(sender As HostControl, count As Integer) Console.WriteLine("Tag observation stored for later upload; backlog: {0}", count)

            host.Start()
            Dim obs As New TagObservation(DateTime.UtcNow, "urn:mellelio:tag:midalor-96:0.ABC.000042",
                                          Environment.MachineName, 1, 0, TagObservation.ObservationType.Visibility,
                                          "", "", "")
            Console.WriteLine("Logged {0}: {1}", obs, host.LogTagObservation(obs))
            Thread.Sleep(3000)
            Console.WriteLine("Connected: {0}, stored backlog: {1}", host.IsConnected, host.TagObservationCount)
            host.ShutdownWithWait(10000)
            Return 0
        Catch ex As Exception
            ' The licence check runs in the shared constructors, so its refusal arrives wrapped in a
            ' TypeInitializationException.
            Console.WriteLine("{0}: {1}", ex.GetType().Name, ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("  {0}: {1}", ex.InnerException.GetType().Name, ex.InnerException.Message)
            End If
            Return 1
        End Try
    End Function

End Module
