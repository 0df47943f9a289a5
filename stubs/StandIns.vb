'Starts this machine's stand-ins for the hosts that Star Comm talks to and can't be had here:
'SQL Server with its SQL Browser, and the CARFAX VIN decode service. Not a product part.
'Usage: StandIns.exe SCHEMA_FOLDER DATA_FOLDER
Module StandIns
    Sub Main(ByVal args As String())
        Dim sqlServer As New SqlServerStandIn(args(0), args(1), 1800)
        sqlServer.Start()
        Dim carfax As New CarfaxVinDecodeStandIn(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vehicles.txt"), 8080)
        carfax.Start()
        Console.WriteLine("ready")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    'Runs work on a thread that ends with the program.
    Public Sub Background(ByVal work As Threading.ThreadStart)
        Dim thread As New Threading.Thread(work)
        thread.IsBackground = True
        thread.Start()
    End Sub
End Module
