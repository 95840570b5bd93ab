' Stand-in for the host program's library: its global data, with only the members that the plug-in uses.

Public NotInheritable Class GlobalData
    ''' <summary>The host's encoding names and their code pages.</summary>
    Public Shared ReadOnly EncodingDictionary As New Dictionary(Of String, Integer) From {
        {"UTF-8", 65001}, {"Windows-1251", 1251}, {"Windows-1252", 1252}}
    Public Shared ReadOnly WHPro As New WHProDatabase

    Shared Sub New()
        ' .NET has code pages such as windows-1251, in which two of the banks publish, only through this provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub
End Class

''' <summary>The WHPro database: its settings, and the object that runs SQL on it.</summary>
Public Class WHProDatabase
    Public ReadOnly config As New WHProConfig
    Public dbApp As DbApp
End Class

Public Class WHProConfig
    ''' <summary>The country whose central bank the rates come from.</summary>
    Public Country As Common.Constants.Country
    Public DatabaseFile As String
End Class
