' Joins the plug-in as the host does (see example/): the central banks' stand-in behind the proxy setting, the WHPro
' config on a new database, and a server made under a UI language. The tests share GlobalData, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Host
    Public ReadOnly Banks As New CentralBanksServer()

    Function NewServer(country As Country, Optional uiCulture As String = "en-US") As Global.WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates
        HttpClient.DefaultProxy = New WebProxy(Banks.Address)
        CultureInfo.CurrentUICulture = New CultureInfo(uiCulture)
        GlobalData.WHPro.config.Country = country
        GlobalData.WHPro.config.DatabaseFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Return New Global.WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates.WarehouseProGetCurrencyRates()
    End Function

    ''' <summary>The rates in currencies, by currency code.</summary>
    Function Rates() As Dictionary(Of String, Double)
        Return Rows("SELECT Code, ExchangeRate FROM currencies").ToDictionary(Function(row) CStr(row(0)), Function(row) CDbl(row(1)))
    End Function

    ''' <summary>The rows of currencieshistory as (currency code, rate).</summary>
    Function History() As List(Of (Code As String, Rate As Double))
        Return Rows("SELECT c.Code, h.ExchangeRate FROM currencieshistory h JOIN currencies c ON c.ID = h.CurrencyID") _
            .Select(Function(row) (CStr(row(0)), CDbl(row(1)))).ToList()
    End Function

    Private Function Rows(sql As String) As IEnumerable(Of DataRow)
        Return GlobalData.WHPro.dbApp.ExecuteDataset(sql).Tables(0).Rows.Cast(Of DataRow)()
    End Function

    ''' <summary>Whether the rates are fetched within that many seconds.</summary>
    Function FetchedWithin(seconds As Double) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until Rates()("USD") <> 1
            If Date.Now > deadline Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function
End Module
