' Stand-in for the host program's library: the enumerations that the plug-in uses.

Public Enum MIOperation
    GetCurrencyRates
    ConvertToDB
End Enum

Public Enum Interfaces
    Application
End Enum

Public Enum FileTypes
    PlainText
End Enum

Public Enum StartTypes
    Automatic
    Interval
    Daily
    Manual
End Enum

Public Enum ServerActiveState
    Normal = 0
    ''' <summary>While the server works, as GetCurrencies does.</summary>
    Busy = 1
    Stopped = 2
End Enum

Namespace Common
    Public NotInheritable Class Constants
        Public Enum Country
            Bulgaria
            Russia
            Romania
            Kazakhstan
            Moldova
            Belarus
        End Enum
    End Class
End Namespace
