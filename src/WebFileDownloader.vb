''' <summary>
''' Downloads the file at url to path synchronously, returning only when done.
''' </summary>
Public Class WebFileDownloader

    Public Sub DownloadFileWithProgress(url As String, path As String)
        Using client As New Net.WebClient()
            client.DownloadFile(url, path)
        End Using
    End Sub
End Class
