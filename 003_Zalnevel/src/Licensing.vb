''' <summary>
''' Keeps one shared LicensingClient: the first CreateClient call builds it with defaults or a host
''' and port, later calls change nothing, and GetClient returns Nothing until then.
''' </summary>
Public NotInheritable Class Licensing
    Private Shared _client As LicensingClient = Nothing

    Public Shared Sub CreateClient()
        If _client Is Nothing Then
            _client = New LicensingClient()
        End If
    End Sub

    Public Shared Sub CreateClient(ByVal host As String, ByVal port As Integer)
        If _client Is Nothing Then
            _client = New LicensingClient(host, port)
        End If
    End Sub

    Public Shared Function GetClient() As LicensingClient
        Return _client
    End Function
End Class
