''' <summary>
''' Saves one URL to a local path, blocking; errors propagate.
''' </summary>
Public Class DownloadFile

    Public Sub GetFile(url As String, localfile As String)
        Using web As New System.Net.WebClient
            web.DownloadFile(url, localfile)
        End Using
    End Sub

End Class
