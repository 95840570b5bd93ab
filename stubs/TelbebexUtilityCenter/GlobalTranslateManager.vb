' Stand-in for the host program's library: the labels that the host's settings window shows for the settings of
' each type of server, in each UI language.

Public Module Translations
    Private ReadOnly labels As New Dictionary(Of String, ServerLabels)

    ''' <summary>The setting labels of the server type of that name, made when first asked for.</summary>
    Public Function GlobalTranslateManager(serverTypeName As String) As ServerLabels
        SyncLock labels
            If Not labels.ContainsKey(serverTypeName) Then labels.Add(serverTypeName, New ServerLabels)
            Return labels(serverTypeName)
        End SyncLock
    End Function
End Module

''' <summary>A server type's setting labels (setting name to label), keyed by the UI language's two-letter name.</summary>
Public Class ServerLabels
    Inherits Dictionary(Of String, Dictionary(Of String, String))

    Public ReadOnly en, ru, ro, bg As New Dictionary(Of String, String)

    Sub New()
        Add("en", en)
        Add("ru", ru)
        Add("ro", ro)
        Add("bg", bg)
    End Sub
End Class
