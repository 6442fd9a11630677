''' <summary>
''' One asynchronous download: DownloadData starts it, busy stays True until it ends, and data then
''' holds the bytes, or Nothing when it failed or was cancelled.
''' </summary>
Friend Class MyWebDownloadFile
    Public busy As Boolean = False
    Public data() As Byte = Nothing
    Private WithEvents Client As New System.Net.WebClient

    Public Sub DownloadData(ByVal url As String)
        busy = True
        Client.DownloadDataAsync(New Uri(url))
    End Sub

    Public Sub Cancel()
        Client.CancelAsync()
    End Sub

    Private Sub Client_DownloadDataCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs) Handles Client.DownloadDataCompleted
        If e.Error Is Nothing AndAlso Not e.Cancelled Then data = e.Result
        busy = False
    End Sub
End Class

''' <summary>
''' An image downloaded for a panel: the panel's address, the url, when it came and its Base64 data.
''' </summary>
Friend Class image_item
    Public ip As String
    Public url As String
    Public timer As Date
    Public image_base64_data As String
End Class
