' Stand-in for the host program's library: its managers, with only the logger that the plug-in uses. The host
' keeps a log of its servers; this one writes a dated line with the server's name on the console.

Public NotInheritable Class Managers
    Public NotInheritable Class Logger
        Public Shared Sub RegisterMessage(server As DeviceServer, message As String)
            Console.WriteLine($"{Date.Now:yyyy-MM-dd HH:mm:ss} [{server}] {message}")
        End Sub

        Public Shared Sub RegisterMessage(server As DeviceServer, ex As Exception)
            RegisterMessage(server, ex.GetType().Name & ": " & ex.Message)
        End Sub
    End Class
End Class
