' The Interval, Daily and Manual starts fetch on the server's timer, StopWorking ends them, and the UI
' language picks the messages and the label of the 1/x option.
Public Class ScheduleTests
    <Fact>
    Public Sub Interval_FetchesOnceTheMinutesHavePassed()
        Dim server = NewServer(Country.Romania)
        server.StartTypeGetData = StartTypes.Interval
        server.GetDataInterval = 1
        ' GetDataInterval is in minutes, so the first fetch is due about 60 seconds after the
        ' start.
        server.StartWorking()

        ' No fetch may happen in the first 55 seconds, and one must happen in the 10 seconds after
        ' that, between about 55 and 65 seconds.
        Dim early = FetchedWithin(55)
        Dim onTime = FetchedWithin(10)
        server.StopWorking()

        Assert.False(early)
        Assert.True(onTime)
    End Sub

    <Fact>
    Public Sub Daily_FetchesAtTheTimeOfDayWhateverTheDate()
        Dim server = NewServer(Country.Kazakhstan)
        server.StartTypeGetData = StartTypes.Daily
        ' The time is yesterday plus 2 seconds. A Daily start uses only the time of day, so a
        ' fetch is still due 2 seconds from now.
        server.TimeToGetData = Date.Now.AddDays(-1).AddSeconds(2)
        server.StartWorking()

        Dim fetched = FetchedWithin(5)
        server.StopWorking()

        Assert.True(fetched)
    End Sub

    <Fact>
    Public Sub Manual_FetchesAtTheDateAndTime()
        Dim server = NewServer(Country.Belarus)
        server.StartTypeGetData = StartTypes.Manual
        server.TimeToGetData = Date.Now.AddDays(-1).AddSeconds(2)
        server.StartWorking()

        ' A Manual start also compares the date, so yesterday's time must not trigger a fetch.
        Dim onAnotherDay = FetchedWithin(4)
        ' TimeToGetData is changed while the server runs, and the new value is expected to take
        ' effect without a restart.
        server.TimeToGetData = Date.Now.AddSeconds(2)
        Dim onTime = FetchedWithin(5)
        server.StopWorking()

        Assert.False(onAnotherDay)
        Assert.True(onTime)
    End Sub

    <Theory>
    <InlineData(StartTypes.Daily)>
    <InlineData(StartTypes.Manual)>
    Public Sub DailyAndManual_TimeBetweenTwoTicks_StillFetches(startType As StartTypes)
        Dim server = NewServer(Country.Russia)
        server.StartTypeGetData = startType
        server.StartWorking()
        ' The time is set after the start. For example, with a start at 10:00:00.3, the first tick
        ' at 10:00:01.3 already falls in a later second than the time set, yet a fetch is still
        ' expected.
        server.TimeToGetData = Date.Now ' the first tick comes a second after the start, in a later second

        Dim fetched = FetchedWithin(3)
        server.StopWorking()

        Assert.True(fetched)
    End Sub

    <Fact>
    Public Sub StopWorking_EndsTheSchedule()
        Dim server = NewServer(Country.Moldova)
        server.StartTypeGetData = StartTypes.Daily
        server.TimeToGetData = Date.Now.AddSeconds(2)
        server.StartWorking()
        ' The logger writes to the console, so the output is captured while StopWorking runs.
        Dim console = System.Console.Out, log As New StringWriter
        System.Console.SetOut(log)
        Try
            server.StopWorking()
        Finally
            ' The console is restored in Finally, so that a throwing StopWorking does not leave
            ' later output going into the StringWriter.
            System.Console.SetOut(console)
        End Try

        ' The fetch was due 2 seconds after the start, so no fetch within 4 seconds shows that the
        ' schedule has ended.
        Assert.False(FetchedWithin(4))
        ' The logger puts the server's ToString in brackets, so the last line must name the server
        ' and say Stopped.
        Assert.EndsWith("[WarehousePro Get Currency Rates] Stopped" & Environment.NewLine, log.ToString())
        Assert.Equal(ServerActiveState.Stopped, server.ServerActiveState)
    End Sub

    <Theory>
    <InlineData("bg-BG", "Успешна актуализация на валутните курсове", "Обратен курс")>
    <InlineData("ru-RU", "Успешное обновление курсов валют", "1/x")>
    <InlineData("ro-RO", "Actualizare cu succes a cursurilor de schimb", "1/x")>
    <InlineData("en-US", "Successful update of exchange rates", "1/x")>
    Public Sub UiLanguage_PicksTheMessageAndTheOptionLabel(uiCulture As String, message As String, label As String)
        Dim server = NewServer(Country.Russia, uiCulture)
        server.StartTypeGetData = StartTypes.Automatic
        server.StartWorking()

        ' The labels are looked up as example/ does: by the server's ToString, then by the UI
        ' language's two-letter name, which NewServer set.
        Dim labels = GlobalTranslateManager(server.ToString())(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
        Assert.Equal(message, server.ServerMessage)
        Assert.Equal(label, labels("BoolOption0"))
    End Sub
End Class
