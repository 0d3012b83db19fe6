Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class InternetHelper

    Friend Shared Function GetResponseBody(ByVal response As WebResponse) As String
        ' StreamReader decodes as UTF-8 unless the body starts with a byte order mark. Disposing
        ' the reader also closes the response stream.
        Using reader As New StreamReader(response.GetResponseStream)
            Return reader.ReadToEnd
        End Using
    End Function

    Friend Shared Function GetResponseBytes(ByVal response As WebResponse) As Byte()
        Using responseStream As Stream = response.GetResponseStream
            ' ContentLength is -1 when the server sends none, so capacity then starts at 0 and
            ' grows. A length above Integer.MaxValue makes CInt throw OverflowException.
            Using memoryStream As New MemoryStream(If(response.ContentLength > 0, CInt(response.ContentLength), 0))
                ' Read and write 32K at a time, to avoid the memory churn of 50MB files later 
                ' to be downloaded
                Dim buffer(32768) As Byte
                Dim read As Integer
                Do
                    ' VB array bounds are inclusive, so buffer holds 32769 bytes. Read may return
                    ' fewer bytes than asked, and only a return of 0 or less ends the loop.
                    read = responseStream.Read(buffer, 0, buffer.Length)
                    If read <= 0 Then
                        Exit Do
                    End If
                    memoryStream.Write(buffer, 0, read)
                Loop
                ' ToArray copies only the bytes written, not the spare capacity.
                Return memoryStream.ToArray
            End Using
        End Using
    End Function

    Friend Shared Function GetZalnevelOnlineServerAddress() As String
        Return "www.portal.example"
    End Function

    Friend Shared Function GetZalnevelOnlineUrl() As String
        Return New UriBuilder(Uri.UriSchemeHttp, GetZalnevelOnlineServerAddress).ToString
    End Function

    Friend Shared Function GetProgramVersionDetail() As String
        Dim assemblyVersion As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Return $"{assemblyVersion.Major}.{assemblyVersion.Minor}.{assemblyVersion.Build}"
    End Function

    Friend Shared Sub CheckResponseHeaders(ByVal headers As Specialized.NameValueCollection)
        ' An absent or empty Err header means success. Integer.Parse throws FormatException on a
        ' non-numeric value. Only a nonzero code raises ZalnevelOnlineException, carrying the
        ' ErrMsg header, which may be Nothing.
        Dim errCode As String = headers.Item("Err")
        If Not String.IsNullOrEmpty(errCode) Then
            Dim intErrCode As Integer = Integer.Parse(errCode)
            If intErrCode <> 0 Then
                Throw New ZalnevelOnlineException(intErrCode, headers.Item("ErrMsg"))
            End If
        End If
    End Sub

    Public Shared Function GetSslCertificate(ByVal rootUrl As Uri, ByVal doNotValidate As Boolean) As X509Certificate2
        Dim servicePoint As ServicePoint = ServicePointManager.FindServicePoint(rootUrl)

        ' A fresh connection group name forces a new connection rather than a pooled one. That
        ' means a TLS handshake takes place and the service point records the server certificate.
        Dim newGroupName As String = Guid.NewGuid().ToString()

        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(rootUrl), HttpWebRequest)
            ' With redirects off, the certificate comes from rootUrl's own host. With keep-alive
            ' off, the connection is not held for reuse.
            request.AllowAutoRedirect = False
            request.ConnectionGroupName = newGroupName
            request.KeepAlive = False
            If doNotValidate Then
                request.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            End If
            ' Only the handshake matters and the body is discarded. GetResponse throws
            ' WebException for error status codes, which propagates after the Finally runs.
            Using resp As WebResponse = request.GetResponse()
                resp.Close()
            End Using
            If servicePoint.Certificate Is Nothing Then
                Throw New InvalidOperationException($"No certificate found in ServicePointManager for '{rootUrl.DnsSafeHost}'")
            End If

            ' Copies the certificate recorded by the service point into an X509Certificate2 for
            ' the caller.
            Return New X509Certificate2(servicePoint.Certificate)

        Finally
            ' Closes the one-off connection group whether the request succeeded or threw.
            servicePoint.CloseConnectionGroup(newGroupName)
        End Try

    End Function

    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function

End Class
