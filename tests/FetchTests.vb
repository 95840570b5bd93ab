' Started with StartTypeGetData = Automatic, the server fetches the day's rates once and stops.
Public Class FetchTests
    ''' <summary>
    ''' Each country runs twice, once with the bank's rates as they are and once with BoolOption0
    ''' (the 1/x option) set. The three numbers are the rates the test expects for USD, for one yen
    ''' and for EUR, and the test's name says rates are written per unit.
    ''' </summary>
    <Theory>
    <InlineData(Country.Bulgaria, False, 1.7893, 0.0115, 1.95583)>
    <InlineData(Country.Bulgaria, True, 1.7893, 0.0115, 1.95583)>
    <InlineData(Country.Russia, False, 92.5, 0.612, 99.1)>
    <InlineData(Country.Russia, True, 92.5, 0.612, 99.1)>
    <InlineData(Country.Romania, False, 4.305, 0.02952, 4.971)>
    <InlineData(Country.Romania, True, 4.305, 0.02952, 4.971)>
    <InlineData(Country.Kazakhstan, False, 470.5, 3.112, 504.1)>
    <InlineData(Country.Kazakhstan, True, 470.5, 3.112, 504.1)>
    <InlineData(Country.Moldova, False, 17.8, 0.119, 19.25)>
    <InlineData(Country.Moldova, True, 17.8, 0.119, 19.25)>
    <InlineData(Country.Belarus, False, 3.2637, 0.021734, 3.5301)>
    <InlineData(Country.Belarus, True, 3.2637, 0.021734, 3.5301)>
    Public Sub Automatic_WritesTheBanksRatesPerUnitAndStops(country As Country, inverse As Boolean, usd As Double, jpyPerUnit As Double, eur As Double)
        Dim server = NewServer(country)
        ' The culture is set after NewServer and before StartWorking, so the server starts on a
        ' thread whose number format writes a decimal comma. The asserts then check that the rates
        ' still come out as the banks' '.' decimals give them.
        CultureInfo.CurrentCulture = New CultureInfo("bg-BG") ' the host starts it on a thread that writes a decimal comma
        server.StartTypeGetData = StartTypes.Automatic
        server.BoolOption0 = inverse
        server.StartWorking()

        ' With 1/x on, each rate is expected inverted: Bulgaria's USD 1.7893 becomes 1 / 1.7893 ≈
        ' 0.55888.
        Dim expected = Function(rate As Double) If(inverse, 1 / rate, rate)
        ' The rates are read right after StartWorking returns, so an Automatic start is expected
        ' to finish its fetch before the call returns.
        Dim rates = Host.Rates()
        Assert.Equal(1, rates("BGN"))
        ' The precision argument rounds both values to 9 decimal places before comparing.
        Assert.Equal(expected(usd), rates("USD"), 9)
        Assert.Equal(expected(jpyPerUnit), rates("JPY"), 9)
        Assert.Equal(expected(eur), rates("EUR"), 9)
        ' The fetch must also leave a currencieshistory row for USD with the same rate, to within
        ' 1e-9.
        Assert.Contains(History(), Function(row) row.Code = "USD" AndAlso Math.Abs(row.Rate - expected(usd)) < 0.000000001)
        Assert.Equal("Successful update of exchange rates", server.ServerMessage)
        ' After the single Automatic fetch, the server is expected to be both Stopped and not
        ' Started.
        Assert.Equal(ServerActiveState.Stopped, server.ServerActiveState)
        Assert.False(server.Started)
    End Sub

    <Theory>
    <InlineData(Country.Bulgaria, False)>
    <InlineData(Country.Bulgaria, True)>
    <InlineData(Country.Russia, False)>
    <InlineData(Country.Russia, True)>
    <InlineData(Country.Romania, True)>
    <InlineData(Country.Kazakhstan, True)>
    <InlineData(Country.Moldova, False)>
    <InlineData(Country.Moldova, True)>
    <InlineData(Country.Belarus, True)>
    Public Sub Automatic_SameRatesAgain_RecordsNoHistory(country As Country, inverse As Boolean)
        Dim server = NewServer(country)
        server.StartTypeGetData = StartTypes.Automatic
        server.BoolOption0 = inverse
        server.StartWorking()
        ' The second StartWorking fetches the same documents again, so every rate is unchanged.
        Dim recorded = History().Count

        server.StartWorking()

        ' The first fetch is expected to record three history rows, and the repeat fetch is
        ' expected to add none.
        Assert.Equal(3, recorded)
        Assert.Equal(recorded, History().Count)
    End Sub

    <Fact>
    Public Sub Automatic_BanksDocumentMissing_LeavesTheRatesAndSaysSo()
        Dim server = NewServer(Country.Russia)
        server.StartTypeGetData = StartTypes.Automatic
        ' This server serves an empty new folder, so it answers 404 to every request. It replaces
        ' the shared Banks proxy for this test only, and the next NewServer points the proxy back
        ' at Banks.
        Dim emptyBank As New CentralBanksServer(Directory.CreateTempSubdirectory().FullName)
        HttpClient.DefaultProxy = New WebProxy(emptyBank.Address)

        server.StartWorking()
        emptyBank.Stop()

        ' On a failed download, every rate keeps the 1 that a new database has.
        Assert.All(Rates().Values, Sub(rate) Assert.Equal(1, rate))
        Assert.Equal("There was an error downloading exchange rates from the Central Bank", server.ServerMessage)
    End Sub

    <Fact>
    Public Sub Automatic_UpdateFails_SaysWhy()
        Dim server = NewServer(Country.Romania)
        server.StartTypeGetData = StartTypes.Automatic
        ' Dropping the history table lets the download succeed but makes the update step fail. The
        ' message is then expected to carry SQLite's own error text after a CRLF.
        GlobalData.WHPro.dbApp.ExecuteNonQuery("DROP TABLE currencieshistory")

        server.StartWorking()

        Assert.StartsWith("There was an error when updating currencies Warehouse Pro. Error description:" & vbCrLf, server.ServerMessage)
        Assert.Contains("no such table: currencieshistory", server.ServerMessage)
    End Sub
End Class
