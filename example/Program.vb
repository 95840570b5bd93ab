' Does the host program's part, and no more: the host's server list creates the server, applies the settings that
' the user set, starts it and later stops it. The central banks and the WHPro database are the stand-ins in stubs/.
' Arguments: database-file country start-type [minutes | time | "date time"] [1/x]

Module Program
    Sub Main(args As String())
        Dim banks As New CentralBanksServer()
        HttpClient.DefaultProxy = New WebProxy(banks.Address)
        GlobalData.WHPro.config.DatabaseFile = args(0)
        GlobalData.WHPro.config.Country = [Enum].Parse(Of Common.Constants.Country)(args(1), True)

        Dim server As New WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates()
        Dim labels As Dictionary(Of String, String) = Nothing
        Dim label As String = Nothing
        If GlobalTranslateManager(server.ToString()).TryGetValue(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, labels) Then
            labels.TryGetValue("BoolOption0", label)
        End If
        Console.WriteLine($"{server}; the 1/x option: {label}")

        Dim settings = args.Skip(3).ToList()
        server.BoolOption0 = settings.Remove("1/x")
        server.StartTypeGetData = [Enum].Parse(Of StartTypes)(args(2), True)
        Select Case server.StartTypeGetData
            Case StartTypes.Interval
                server.GetDataInterval = CInt(settings(0))
            Case StartTypes.Daily, StartTypes.Manual
                server.TimeToGetData = Date.Parse(settings(0))
        End Select
        server.StartWorking()
        If server.StartTypeGetData <> StartTypes.Automatic Then
            Console.WriteLine("Started; press Enter to stop.")
            Console.ReadLine()
            server.StopWorking()
        End If

        Console.WriteLine(server.ServerMessage)
        For Each row As DataRow In GlobalData.WHPro.dbApp.ExecuteDataset("SELECT * FROM currencies").Tables(0).Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
        banks.Stop()
    End Sub
End Module
