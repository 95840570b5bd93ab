Imports System.Text
Imports TelbebexUtilityCenter

''' <summary>
''' Polls a central-bank rate feed picked by the configured country and writes the rates into the
''' currencies table, adding a currencieshistory row whenever a stored rate changes. StartWorking
''' chooses the schedule, the timer's Elapsed handler decides when a fetch is due, and GetCurrencies
''' pauses the timer, calls one country's Load method and resumes the timer. BoolOption0 makes every
''' Load method store the reciprocal of the feed's rate instead of the rate itself.
''' </summary>
Public Class WarehouseProGetCurrencyRates
    Inherits DeviceServer
    ''' <summary>
    ''' ToString returns this name, so it is also the key the constructor uses to reach this
    ''' server's entries in GlobalTranslateManager.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Get Currency Rates"
    ''' <summary>
    ''' Shared by all instances and reassigned on every StartWorking from the ServerEncoding
    ''' setting, so the last server started decides its value.
    ''' </summary>
    Private Shared defEncoding As Encoding
    ''' <summary>
    ''' WithEvents lets the Handles clause bind myTimer_Tick to Elapsed; a System.Timers.Timer
    ''' raises Elapsed on a thread-pool thread, not on the thread that started the server.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' These message fields start empty, and the constructor fills them only for four UI languages;
    ''' for any other language they stay empty and the ServerMessage values built from them carry no
    ''' text.
    ''' </summary>
    Private Culture As String = ""
    Private Errormsg As String = ""
    Private ErrorReadingFromCentralBank As String = ""
    Private ErrorWhileUpdatePro As String = ""
    Private SuccessfullUpdate As String = ""
    ''' <summary>
    ''' Holds the instant of the previous tick, or of StartWorking before the first tick; the Daily
    ''' and Manual checks look for the target time between this value and the current tick.
    ''' </summary>
    Private LastTick As Date


    ''' <summary>
    ''' Sets the base-class flags that go with each named setting, picks the message language, and
    ''' registers this server's document types, interface, file type and BoolOption0 label.
    ''' </summary>
    Sub New()
        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = False
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = False
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _StringOption9 = False
        _SendDataInterval = False
        _GetDataInterval = True
        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False
        _BoolOption0 = True
        ' The server asks for a licence, and that check is handled through the base-class
        ' property.
        Me.LicenseRequired = True

        ' Compares the parent of the current UI culture, so a specific culture such as bg-BG
        ' matches "bg"; a neutral UI culture such as "bg" has the invariant culture as its parent,
        ' whose name is empty, and then none of the four blocks match.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            ErrorReadingFromCentralBank = "Настъпила е грешка при изтегляне на валутните курсове от централната банка."
            ErrorWhileUpdatePro = "Настъпила е грешка при обновяване на валутите в Склад Pro. Описание на грешката:"
            SuccessfullUpdate = "Успешна актуализация на валутните курсове"
        End If

        ' Each block tests the same parent name separately; at most one can match, because the
        ' name is a single value.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"
            Errormsg = "An error has occurred, a description of the error: "
            ErrorReadingFromCentralBank = "There was an error downloading exchange rates from the Central Bank"
            ErrorWhileUpdatePro = "There was an error when updating currencies Warehouse Pro. Error description:"
            SuccessfullUpdate = "Successful update of exchange rates"
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Culture = "RU"
            Errormsg = "Произошла ошибка, описание ошибки:"
            ErrorReadingFromCentralBank = "Ошибка при обновлении курсов валют с центрального банка"
            ErrorWhileUpdatePro = "Oшибка при обновление курсов валют в Склад Pro. Описание ошибки: "
            SuccessfullUpdate = "Успешное обновление курсов валют"
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"
            Errormsg = "A apărut o eroare, descriere eroare: "
            ErrorReadingFromCentralBank = "A apărut o eroare la descărcarea ratele de schimb de la Banca Centrală."
            ErrorWhileUpdatePro = "A apărut o eroare la actualizarea ratelor de schimb. Descrierea erorii:"
            SuccessfullUpdate = "Actualizare cu succes a cursurilor de schimb"
        End If

        ' These two operations are the document types this server type reports.
        Me.DocumentTypes = New List(Of MIOperation)() From {MIOperation.GetCurrencyRates, _
                                                            MIOperation.ConvertToDB}
        Me.SupportedInterfaces = New List(Of Interfaces)() From {Interfaces.Application}
        ' The base culture setup runs before WHProInit, and both run before the translation
        ' entries below are changed.
        MyBase.SetCulture()
        WHProInit(True)
        ' GetName.ToString gives the assembly's full display name, which includes its version, so
        ' the stored value is more than a bare version number.
        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        Me.FileTypes = New List(Of FileTypes)() From {TelbebexUtilityCenter.FileTypes.PlainText}

        ' Each language entry is removed before it is added, so the Add does not meet an existing
        ' BoolOption0 key that the base class may already have registered.
        GlobalTranslateManager(ToString).en.Remove("BoolOption0")
        ' The "1/x" label tells the user that turning BoolOption0 on stores the reciprocal of each
        ' feed rate.
        GlobalTranslateManager(ToString).en.Add("BoolOption0", "1/x")
        GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
        GlobalTranslateManager(ToString).ru.Add("BoolOption0", "1/x")
        GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
        GlobalTranslateManager(ToString).ro.Add("BoolOption0", "1/x")
        GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
        ' The Bulgarian label is worded text rather than "1/x", but it stands for the same option.
        GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Обратен курс")
    End Sub

    ''' <summary>
    ''' Runs on every Elapsed event and decides whether to fetch, based on StartTypeGetData:
    ''' Interval fetches every time, while Daily and Manual fetch only when their target instant has
    ''' passed since the last tick.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        ' The time is read once, so the due check and the new LastTick use the same instant, and
        ' no gap is left between two ticks.
        Dim TickTime As Date = Date.Now
        Try

            ' Daily and Manual fetch at the first tick since the time set (for Daily, its next time of day after the last
            ' tick), as a tick may skip the second of that time.
            Select Case StartTypeGetData
                ' Here the timer interval itself is the schedule, since StartWorking set it to
                ' GetDataInterval minutes, so each tick fetches.
                Case StartTypes.Interval
                    Call GetCurrencies()
                Case StartTypes.Daily
                    ' The target is today at TimeToGetData if LastTick's time of day is still
                    ' before it, otherwise tomorrow at that time. Example: target 10:00, LastTick
                    ' 09:59:59.6, tick at 10:00:00.6 gives today 10:00, which is not after the
                    ' tick, so it fetches. On the next tick LastTick is 10:00:00.6, past 10:00, so
                    ' the target moves to tomorrow.
                    If LastTick.Date.AddDays(If(LastTick.TimeOfDay < TimeToGetData.TimeOfDay, 0, 1)).Add(TimeToGetData.TimeOfDay) <= TickTime Then
                        Call GetCurrencies()
                    End If
                Case StartTypes.Manual
                    ' Fires once, on the tick whose interval contains the full date and time
                    ' TimeToGetData. Example: target 14:30 on one date, LastTick 14:29:59.8, tick
                    ' 14:30:00.8 fetches; later ticks have LastTick past the target and never
                    ' fetch again. A target that was already past when StartWorking set LastTick
                    ' never fires.
                    If LastTick < TimeToGetData And TimeToGetData <= TickTime Then
                        Call GetCurrencies()
                    End If
            End Select
            ' LastTick moves forward on every tick, fetch or not; otherwise the Daily and Manual
            ' windows would keep growing and would trigger again.
            LastTick = TickTime

            GC.Collect()
        Catch ex As Exception
            ' Any exception stops the timer and marks the server Stopped. This path calls only the
            ' base StopWorking, not this class's override.
            Managers.Logger.RegisterMessage(Me, ex.Message)
            Me.ServerMessage = "Error:" & vbNewLine & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            Me.ServerActiveState = ServerActiveState.Stopped
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Reads the currencies table and the Russian daily XML feed, matches each local row to feed
    ''' rows by code, and stores column 4 divided by column 2 of the feed row, or its reciprocal
    ''' when BoolOption0 is on. A currencieshistory row is written only when the stored rate differs
    ''' from the new one.
    ''' </summary>
    Private Sub LoadRussia()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        Dim sql As String
        Dim sql1 As String
        ' The local table is read before the feed, so a failed download leaves the database
        ' untouched and only sets the error message.
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' DataSet.ReadXml with a URL downloads the document and infers tables from its
            ' elements; nested repeating elements become a child table, which is why the rate rows
            ' are taken from Tables(1) and not Tables(0).
            Central_Bank.ReadXml("http://www.cbr.ru/scripts/XML_daily.asp")
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' With exactly one local row there is nothing at index 1 or above to update, so the method
        ' returns without changing ServerMessage. With zero rows the loops below do not run, and
        ' the success message is set.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                ' The outer loop starts at index 1, so the first row returned by the select is
                ' never updated. Every local row is compared against every feed row.
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        ' Matches column 1 of the local row against column 1 of the feed row. The
                        ' comparison is late-bound on Object values, so both sides are compared as
                        ' their converted values.
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' The current rate is read again from the database instead of from
                            ' Currency_From_Pro, so a row already changed earlier in this run is
                            ' compared against its new value. Example: feed column 4 "92,5" and
                            ' column 2 "1" give 92.5, and the reciprocal is about 0.0108108.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                ' Str always writes the number with a period as decimal separator,
                                ' whatever the current culture, so the value forms a valid numeric
                                ' SQL literal. The Date column gets a dd.MM.yyyy text literal, and
                                ' UserID is fixed at 1.
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            ' The UPDATE runs even when the rate is unchanged; only the history
                            ' insert depends on the difference.
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                ' An exception stops processing of the remaining rows. Rows already written stay
                ' written, and the success message is not set.
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                ' Direct branch: the same matching, but the feed value divided by column 2 is
                ' stored as is. Example: "92,5" over "1" is stored as 92.5.
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' Reached only when every matching pass finished without an exception.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Same flow as LoadRussia, but against the Moldovan feed. The rate again comes from column 4
    ''' divided by column 2 of Tables(1), matched on column 1.
    ''' </summary>
    Private Sub LoadMoldova()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        Dim sql As String
        Dim sql1 As String
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' The request carries today's date in dd.MM.yyyy form; in a custom .NET format the
            ' periods are literal, so the text does not depend on the culture's date separator.
            Central_Bank.ReadXml("http://www.bnm.org/en/official_exchange_rates?get_xml=1&date=" & Now.ToString("dd.MM.yyyy"))
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' A single local row means only index 0 exists, which the loops skip, so the method
        ' returns without setting a message.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        ' Each matching feed row overwrites the local rate; if several feed rows
                        ' share a code, the last one wins.
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' The comma is replaced before parsing with the invariant culture, so
                            ' "17,85" and "17.85" both parse as 17.85; divided by a column 2 value
                            ' of 1, the inverse stored is about 0.05602.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' Direct branch: "17,85" over "1" is stored as 17.85, and a history
                            ' row is added only if the current stored rate differs.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                ' Failure part-way leaves earlier updates in place and reports the exception text
                ' after the localized prefix.
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' On success this message replaces any earlier error shown for the server.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Bulgarian version: reads rate rows from Tables(0), matches local column 1 against feed
    ''' column 2, and stores column 5 divided by column 3. A local row coded EUR first gets a fixed
    ''' constant rate before the feed loop runs.
    ''' </summary>
    Private Sub LoadBulgaria()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        Dim sql As String
        Dim sql1 As String
        Dim sql2 As String
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' The BNB feed is requested in its XML download form; here the rate rows sit directly
            ' in Tables(0).
            Central_Bank.ReadXml("http://www.bnb.bg/Statistics/StExternalSector/StExchangeRates/StERForeignCurrencies/index.htm?download=xml&search=&lang=BG")
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' Same single-row exit as the other countries, leaving ServerMessage unchanged.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    ' The EUR row is written from a constant, not from the feed. The inverse
                    ' branch uses the reciprocal of the direct branch's 1.95583, since 1 / 1.95583
                    ' is about 0.5112918811962185.
                    If Currency_From_Pro.Tables(0).Rows(i).Item(1) = "EUR" Then
                        If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 0.5112918811962185 Then
                            sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(0.5112918811962185) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                        End If
                        ' As elsewhere, the UPDATE runs even when the constant already matches;
                        ' only the history row is conditional.
                        sql = "UPDATE currencies SET ExchangeRate = " & Str(0.5112918811962185) & _
                        "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                        GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                    End If
                    ' This loop also runs for the EUR row, so a feed row whose column 2 is EUR
                    ' would overwrite the constant just written.
                    For y As Integer = 0 To Central_Bank.Tables(0).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(0).Rows(y).Item(2) Then
                            ' Column 5 is parsed with the invariant culture and no comma
                            ' replacement, so it must use a period. Example: "1.7" over a column 3
                            ' value of "1" gives 1.7, and the inverse is about 0.58824.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3))) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3))) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    If Currency_From_Pro.Tables(0).Rows(i).Item(1) = "EUR" Then
                        ' Direct branch: EUR gets 1.95583 as is. sql2 holds the history insert
                        ' here, while the inverse branch uses sql1 for the same statement.
                        If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1.95583 Then
                            sql2 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1.95583) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql2)
                        End If
                        sql = "UPDATE currencies SET ExchangeRate = " & Str(1.95583) & _
                        "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                        GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                    End If
                    For y As Integer = 0 To Central_Bank.Tables(0).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(0).Rows(y).Item(2) Then
                            ' Direct feed rate: column 5 divided by column 3. Example: "25.5" over
                            ' "100" is stored as 0.255.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3)) Then
                                sql2 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql2)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Central_Bank.Tables(0).Rows(y).Item(5).ToString, CultureInfo.InvariantCulture) / Central_Bank.Tables(0).Rows(y).Item(3)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' Reached only when both the EUR step and the feed loop finish for every row without an
        ' exception.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Romanian version: rate rows come from Tables(3), the code is in column 0, the rate in column
    ''' 2, and an optional multiplier in column 1 divides the rate.
    ''' </summary>
    Private Sub LoadRomania()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        ' Declared once but reset for every matched feed row, so a multiplier from one currency
        ' never carries over to the next.
        Dim Multiplier As Short = 1
        Dim sql As String
        Dim sql1 As String
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' ReadXml infers several tables from this feed's nesting; the code takes the fourth
            ' inferred table as the one holding the rate rows.
            Central_Bank.ReadXml("http://www.bnr.ro/nbrfxrates.xml")
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' Same early return for a single local row, with no message change.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    ' Every feed row in Tables(3) is scanned for each local row, so the work grows
                    ' with local rows times feed rows.
                    For y As Integer = 0 To Central_Bank.Tables(3).Rows.Count - 1

                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(3).Rows(y).Item(0) Then

                            ' A blank or single-space multiplier counts as 1; any other text goes
                            ' through CShort, so a value that is not a whole number in Short range
                            ' throws and lands in the Catch below.
                            If Central_Bank.Tables(3).Rows(y).Item(1).ToString = "" Or Central_Bank.Tables(3).Rows(y).Item(1).ToString = " " Then
                                Multiplier = 1
                            Else
                                Multiplier = CShort(Central_Bank.Tables(3).Rows(y).Item(1))
                            End If
                            ' Example: rate "2.5" with multiplier 100 gives 0.025 per unit, and
                            ' the inverse stored is 40. With no multiplier, "4.97" gives an
                            ' inverse of about 0.20121.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)

                            End If

                            ' The stored value uses the same expression as the comparison, so the
                            ' next run finds no difference and writes no new history row.
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(3).Rows.Count - 1

                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(3).Rows(y).Item(0) Then

                            ' Same multiplier rule in the direct branch, so the stored value is
                            ' the rate per single unit.
                            If Central_Bank.Tables(3).Rows(y).Item(1).ToString = "" Or Central_Bank.Tables(3).Rows(y).Item(1).ToString = " " Then
                                Multiplier = 1
                            Else
                                Multiplier = CShort(Central_Bank.Tables(3).Rows(y).Item(1))
                            End If
                            ' Direct example: "2.5" over 100 stores 0.025; "4.97" with a blank
                            ' multiplier stores 4.97.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)

                            End If

                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Central_Bank.Tables(3).Rows(y).Item(2).ToString, CultureInfo.InvariantCulture) / Multiplier) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                ' Errors here include a bad multiplier conversion or a failed database call;
                ' remaining rows are not processed.
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' Success is reported even if no feed code matched any local row.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Belarusian version: same columns as LoadRussia, Tables(1) with code in column 1, value in
    ''' column 4 and divisor in column 2, fetched for today's date.
    ''' </summary>
    Private Sub LoadBelarus()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        Dim sql As String
        Dim sql1 As String
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' The date uses the invariant culture because "/" in a custom format is replaced by
            ' the culture's date separator; with invariant it stays "/", as in 03/15/2024-style
            ' MM/dd/yyyy text.
            Central_Bank.ReadXml("http://www.nbrb.by/Services/XmlExRates.aspx?ondate=" & Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' Returns early for a single local row without changing ServerMessage.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' Example: column 4 "3,2" over column 2 "1" gives 3.2, so the inverse
                            ' branch stores 0.3125.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2))) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' Direct branch: "3,2" over "1" stores 3.2, and the history row
                            ' appears only if the stored rate was different.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(4).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(2)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                ' On failure the message combines the localized prefix with the exception text;
                ' earlier updates remain.
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' Set only after both loops finish without an exception.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Kazakh version: matches on column 1 of Tables(1) like the others, but the rate is column 2
    ''' and the divisor column 3.
    ''' </summary>
    Private Sub LoadKazakhstan()
        Dim Central_Bank As New DataSet
        Dim Currency_From_Pro As New DataSet
        Dim sql As String
        Dim sql1 As String
        Currency_From_Pro = GlobalData.WHPro.dbApp.ExecuteDataset("select * from currencies")
        Try
            ' Today's date goes into the query in dd.MM.yyyy form, with the periods kept literal.
            Central_Bank.ReadXml("http://www.nationalbank.kz/rss/get_rates.cfm?fdate=" & Now.ToString("dd.MM.yyyy") & "&switch=kazakh")
        Catch ex As Exception
            Me.ServerMessage = ErrorReadingFromCentralBank
            Exit Sub
        End Try

        ' Same single-row early exit, with no message change.
        If Currency_From_Pro.Tables(0).Rows.Count = 1 Then
            Exit Sub
        End If

        If BoolOption0 = True Then
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' Example: column 2 "5,12" over column 3 "1" gives 5.12, and the
                            ' inverse stored is about 0.19531.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> 1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3))) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(1 / (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3))) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        Else
            Try
                For i As Integer = 1 To Currency_From_Pro.Tables(0).Rows.Count - 1
                    For y As Integer = 0 To Central_Bank.Tables(1).Rows.Count - 1
                        If Currency_From_Pro.Tables(0).Rows(i).Item(1) = Central_Bank.Tables(1).Rows(y).Item(1) Then
                            ' Direct branch: "5,12" over "1" stores 5.12; a column 3 value of 10
                            ' with "51,2" gives the same 5.12.
                            If CDbl(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ExchangeRate FROM currencies WHERE ID=" & Currency_From_Pro.Tables(0).Rows(i).Item(0))) <> (Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3)) Then
                                sql1 = "INSERT INTO currencieshistory (CurrencyID,ExchangeRate,[Date],UserID) VALUES (" & Currency_From_Pro.Tables(0).Rows(i).Item(0) & "," & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3)) & ",'" & Format(Now(), "dd.MM.yyyy") & "',1)"
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(sql1)
                            End If
                            sql = "UPDATE currencies SET ExchangeRate = " & Str(Double.Parse(Replace(Central_Bank.Tables(1).Rows(y).Item(2).ToString, ",", "."), CultureInfo.InvariantCulture) / Central_Bank.Tables(1).Rows(y).Item(3)) & _
                            "  WHERE ID = " & Currency_From_Pro.Tables(0).Rows(i).Item(0).ToString & ""
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(sql)
                        End If
                    Next y
                Next i
            Catch ex As Exception
                ' Remaining rows are skipped after an exception, and the error text replaces the
                ' status message.
                Me.ServerMessage = ErrorWhileUpdatePro & vbNewLine & ex.Message
                Exit Sub
            End Try
        End If
        ' Reached only when no exception was thrown in the chosen branch.
        Me.ServerMessage = SuccessfullUpdate

    End Sub

    ''' <summary>
    ''' Runs one fetch for the configured country. The timer is stopped for the whole fetch, so no
    ''' further Elapsed events arrive while a slow download or database update is running.
    ''' </summary>
    Private Sub GetCurrencies()
        Try
            Me.myTimer.Stop()
            ' The busy state value is set here and reset to 0 after the fetch; the meaning of the
            ' numbers is defined by the base class.
            Me.ServerActiveState = 1

            ' A country with no Case here does no fetch at all; the timer is simply restarted and
            ' the state reset.
            Select Case GlobalData.WHPro.config.Country
                Case Common.Constants.Country.Bulgaria
                    Call LoadBulgaria()
                Case Common.Constants.Country.Russia
                    Call LoadRussia()
                Case Common.Constants.Country.Romania
                    Call LoadRomania()
                Case Common.Constants.Country.Kazakhstan
                    Call LoadKazakhstan()
                Case Common.Constants.Country.Moldova
                    Call LoadMoldova()
                Case Common.Constants.Country.Belarus
                    Call LoadBelarus()
            End Select

            ' The timer restarts only after the Load method returns, so the next interval counts
            ' from the end of this fetch, not from its start.
            Me.myTimer.Start()
            Me.ServerActiveState = 0
            GC.Collect()
        Catch ex As Exception
            ' Each Load method handles its own download and update errors, so this handler sees
            ' only failures outside those Try blocks, such as reading the currencies table; it
            ' stops the server instead of restarting the timer.
            Managers.Logger.RegisterMessage(Me, ex)
            Me.ServerMessage = Errormsg & vbNewLine & ex.Message
            MyBase.StopWorking()
            StopWorking()
            Me.myTimer.Stop()
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Starts the server once: runs base start-up, sets the encoding, initialises, records LastTick
    ''' and then either fetches once (Automatic) or starts the timer for Interval, Daily or Manual.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' A ServerEncoding value with no key in EncodingDictionary throws here and is caught
            ' only by the outermost handler, which just logs it.
            defEncoding = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

            Try
                ' The Started guard makes repeated calls do nothing while the server is already
                ' running.
                If Not Started Then

                    ' Started is set before the fetch below, so the StopWorking call in the
                    ' Automatic case sees it as True and really stops.
                    Started = True
                    WHProInit(True)
                    ' Sets the baseline before any timer starts, so the first Daily or Manual
                    ' check measures from the start time rather than from the default Date value.
                    LastTick = Date.Now
                    Try
                        Select Case StartTypeGetData
                            ' Automatic runs a single fetch and then stops the server; the
                            ' GetCurrencies call restarts the timer, so it is stopped again here.
                            ' Exit Sub skips the Started log entry and the Normal state.
                            Case StartTypes.Automatic
                                Call GetCurrencies()
                                Me.myTimer.Stop()
                                MyBase.StopWorking()
                                StopWorking()
                                Me.ServerActiveState = ServerActiveState.Stopped
                                Exit Sub

                            Case StartTypes.Interval

                                ' In this case the condition is always met, so the interval is
                                ' GetDataInterval minutes in milliseconds; for example, 15 gives
                                ' 900000 ms.
                                myTimer.Interval = If(StartTypeGetData = StartTypes.Interval, _
                                                 GetDataInterval * 60000, 60000)
                                Me.myTimer.Enabled = True
                                Me.myTimer.Start()

                            Case StartTypes.Daily

                                ' Daily polls once a second, and the tick handler decides when the
                                ' time of day has been reached.
                                Me.myTimer.Interval = 1000
                                Me.myTimer.Enabled = True
                                Me.myTimer.Start()
                            ' Manual also polls every second, waiting for the single date and time
                            ' in TimeToGetData.
                            Case StartTypes.Manual
                                Me.myTimer.Interval = 1000
                                Me.myTimer.Enabled = True
                                Me.myTimer.Start()
                        End Select

                        ' Logged only for the timer-based modes, after the timer has been started.
                        Managers.Logger.RegisterMessage(Me, "Started")
                        GC.Collect()
                    Catch ex As Exception
                        Managers.Logger.RegisterMessage(Me, ex)
                        Me.ServerMessage = "Error:" & vbNewLine & ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        Me.ServerActiveState = ServerActiveState.Stopped
                        Started = False
                        Exit Sub
                    End Try
                    ' Normal is set only when the inner block finished without an exception; the
                    ' failure path returns before this line.
                    Me.ServerActiveState = ServerActiveState.Normal
                End If
            Catch ex As Exception
                ' Catches failures outside the inner Try, such as in WHProInit, and leaves the
                ' server stopped with Started reset so a later start can try again.
                Managers.Logger.RegisterMessage(Me, ex)
                Me.ServerActiveState = ServerActiveState.Stopped
                StopWorking()
                Started = False
            End Try
        Catch ex As Exception
            ' Catches only errors from base start-up and the encoding lookup, which are logged
            ' without changing the server state.
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer and the base server once; the Started check makes a second call do nothing.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                ' Started is cleared first, so a nested call made during the base stop finds it
                ' False and returns.
                Started = False
                Me.myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        ' Runs whether or not the server was running.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the fixed type name, which the constructor also uses as the translation key.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
