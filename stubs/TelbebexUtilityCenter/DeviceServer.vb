' Stand-in for the host program's library: the base class of the servers in the host's server list, with only
' the members that the plug-in uses. The host's settings window, status display and licence check are not
' rebuilt: the host (here example/ and the tests) sets the settings and calls StartWorking and StopWorking.

Public Class DeviceServer
    ' Which settings the host shows for this type of server.
    Protected _FileType, _AutoStart, _BaudRate, _Clients, _DataBits, _Enabled, _Interface, _Parity, _Permission,
        _PortNumber, _RequestInterval, _ServerId, _ServerName, _ServerType, _Started, _StopBit, _SupportedInterfaces,
        _ECRSerialNumber, _Liter, _Partner, _Object, _RecordId, _DecimalPlaces, _ServerEncoding, _ServerObject,
        _ServerPartner, _IPAddress, _IPPort, _Company, _DatabasePath, _DocumentType, _StartDate, _EndDate, _GoodsGroup,
        _GoodsGroupList, _GlobalExchangeFolder, _StringOption9, _SendDataInterval, _GetDataInterval, _StartTypeGetData,
        _StartTypeSendData, _AlternativeUnload, _StartTime, _TimeToGetData, _TimeToSendData, _OnlyTimeToGetData,
        _OnlyTimeToSendData, _BoolOption0 As Boolean

    ' What the server tells the host about itself.
    Public LicenseRequired As Boolean
    Public DocumentTypes As List(Of MIOperation)
    Public SupportedInterfaces As List(Of Interfaces)
    Public FileTypes As List(Of FileTypes)
    Public AssemblyVersion As String
    Public ServerMessage As String = ""
    Public ServerActiveState As ServerActiveState = ServerActiveState.Stopped
    Public Started As Boolean

    ' The settings that the user sets in the host.
    Public StartTypeGetData As StartTypes
    ''' <summary>Minutes between two fetches, for StartTypes.Interval.</summary>
    Public GetDataInterval As Integer
    ''' <summary>The time of day (StartTypes.Daily), or the date and time (StartTypes.Manual), of a fetch.</summary>
    Public TimeToGetData As Date
    Public BoolOption0 As Boolean
    ''' <summary>One of the names in GlobalData.EncodingDictionary.</summary>
    Public ServerEncoding As String = "UTF-8"

    ' The host's own work around a start and a stop is not rebuilt; Started is the server's to set.
    Public Overridable Sub StartWorking()
    End Sub

    Public Overridable Sub StopWorking()
    End Sub

    ''' <summary>
    ''' Gives the calling thread, and the pool threads that the server's timer runs on, the invariant number
    ''' format, so that numbers written into SQL text and the banks' '.' decimals read right. The UI language
    ''' stays as the host set it.
    ''' </summary>
    Public Sub SetCulture()
        Dim culture = CType(CultureInfo.CurrentCulture.Clone(), CultureInfo)
        culture.NumberFormat = CultureInfo.InvariantCulture.NumberFormat
        CultureInfo.CurrentCulture = culture
        CultureInfo.DefaultThreadCurrentCulture = culture
    End Sub

    ''' <summary>Opens GlobalData.WHPro.dbApp on the database that GlobalData.WHPro.config names; again if reopen.</summary>
    Public Sub WHProInit(reopen As Boolean)
        If reopen OrElse GlobalData.WHPro.dbApp Is Nothing Then
            GlobalData.WHPro.dbApp = New DbApp(GlobalData.WHPro.config.DatabaseFile)
        End If
    End Sub
End Class
