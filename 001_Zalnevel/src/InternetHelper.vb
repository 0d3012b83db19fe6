Imports System.IO
Imports System.Reflection
Imports System.Net
Imports System.Security
Imports System.Collections.Specialized
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Shared helpers for web response bodies, online service URLs, version text, error headers and
''' server certificates.
''' </summary>
Friend NotInheritable Class InternetHelper

    ''' <summary>
    ''' Decodes the whole body with StreamReader defaults; disposing the reader also closes the
    ''' response stream.
    ''' </summary>
    Friend Shared Function GetResponseBody(ByVal response As WebResponse) As String
        Using reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Friend Shared Function GetResponseBytes(ByVal response As WebResponse) As Byte()
        ' A positive ContentLength pre-sizes the buffer; -1 (length unknown) or 0 starts an empty
        ' stream that grows as chunks are written.
        Using responseStream As Stream = response.GetResponseStream(), _
                stream As New MemoryStream(If(response.ContentLength > 0, CType(response.ContentLength, Integer), 0))
            Dim buffer As Byte() = New Byte(32768) {}
            Do
                Dim bytesRead As Integer = responseStream.Read(buffer, 0, buffer.Length)
                ' Read returns 0 only at the end of the stream, so chunks are copied until the
                ' body is exhausted.
                If bytesRead <= 0 Then
                    Exit Do
                End If
                stream.Write(buffer, 0, bytesRead)
            Loop
            Return stream.ToArray()
        End Using
    End Function

#Region " Url and Version Helpers "

    Friend Shared Function GetZalnevelOnlineServerAddress() As String
        Return "www.vendor-online.example"
    End Function

    Friend Shared Function GetZalnevelOnlineUrl() As String
        ' Yields an http root URL for the host, with the scheme's default port and an empty path.
        Return New UriBuilder(Uri.UriSchemeHttp, GetZalnevelOnlineServerAddress()).ToString()
    End Function

    Friend Shared Function GetProgramVersionDetail() As String
        Dim version As Version = [Assembly].GetExecutingAssembly().GetName().Version
        Return [String].Format("{0}.{1}.{2}", version.Major, version.Minor, version.Build)
    End Function

#End Region

#Region " Response Validation "

    ''' <summary>
    ''' A missing or empty Err header, or one equal to 0, means success; any other integer throws,
    ''' e.g. Err 4100 with ErrMsg "x" gives an exception whose message is "x". Non-numeric text
    ''' makes Int32.Parse throw FormatException.
    ''' </summary>
    Friend Shared Sub CheckResponseHeaders(ByVal headers As NameValueCollection)
        Dim errCode As String = headers("Err")
        If Not String.IsNullOrEmpty(errCode) Then
            Dim code As Integer = Int32.Parse(errCode)
            If code <> 0 Then
                Throw New ZalnevelOnlineException(code, headers("ErrMsg"))
            End If
        End If
    End Sub

#End Region

#Region " SSL Certificate Handling "

    Public Shared Function GetSslCertificate(ByVal rootUrl As Uri, ByVal doNotValidate As Boolean) As X509Certificate2
        ' The ServicePoint for the URL records the certificate seen during the TLS handshake, and
        ' it is read back after the request.
        Dim servicePoint As ServicePoint = ServicePointManager.FindServicePoint(rootUrl)

        ' We don't want other pooled connections to get this one so generate a unique name
        Dim connectionGroupName As String = Guid.NewGuid().ToString()

        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(rootUrl), HttpWebRequest)
            ' No redirects, no keep-alive and a fresh group name force a new connection, so the
            ' handshake and its certificate come from rootUrl itself.
            request.AllowAutoRedirect = False
            request.ConnectionGroupName = connectionGroupName
            request.KeepAlive = False
            If doNotValidate Then
                ' prevent cert validation for this request only
                request.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
            End If

            ' Send the request to establish the connection and force retrieval of the certificate
            Using response As WebResponse = request.GetResponse()
                response.Close()
            End Using

            ' Stays Nothing when no TLS handshake took place, for example with an http URL.
            If servicePoint.Certificate Is Nothing Then
                Throw New InvalidOperationException(String.Format("No certificate found in ServicePointManager for '{0}'", rootUrl.DnsSafeHost))
            End If
            Return New X509Certificate2(servicePoint.Certificate)

        Finally
            ' force the connection to close in case something ever needs to re-fetch the cert afterwards
            servicePoint.CloseConnectionGroup(connectionGroupName)

        End Try
    End Function

    ''' <summary>
    ''' Accepts every certificate regardless of policy errors; it is attached only when
    ''' doNotValidate is set.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function

#End Region

End Class
