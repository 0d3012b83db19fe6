Imports System.IO
Imports System.Net
Imports System.Collections.Specialized

Friend Class InternetSessionHelper

    Protected ReadOnly _cookieJar As New CookieContainer
    Public Sub New()
    End Sub

    Friend Overridable Function MakeWebRequest(ByVal requestUrl As String, Optional ByVal timeout As Integer = 30000) As WebResponse
        Return MakeWebRequest(requestUrl, Nothing, timeout)
    End Function

    Friend Overridable Function MakeWebRequest(ByVal requestUrl As String, ByVal formData As NameValueCollection, Optional ByVal timeout As Integer = 30000) As WebResponse
        ' Bypass all authentication caching in ASP.NET via 100-continue headers - otherwises session/auth cache expires
        ' before the request is sent, and this results in a "request timed out". 
        ServicePointManager.Expect100Continue = False

        Dim request As HttpWebRequest = CType(WebRequest.Create(requestUrl), HttpWebRequest)
        request.ContentType = "application/x-www-form-urlencoded"
        request.KeepAlive = True
        request.Method = "POST"
        request.Proxy = Nothing
        request.UserAgent = "Zalnevel_v" & InternetHelper.GetProgramVersionDetail()

        request.Timeout = timeout
        request.CookieContainer = _cookieJar

        If formData Is Nothing Then
            request.ContentLength = 0
        Else
            ' Encode our data
            Dim requestData As Byte() = GetFormDataBytes(formData)
            ' Declare the request length
            request.ContentLength = requestData.Length
            ' And write to the stream
            Using stream As IO.Stream = request.GetRequestStream()
                stream.Write(requestData, 0, requestData.Length)
            End Using
        End If

        Dim response As WebResponse = request.GetResponse()

        ' Retrieve the cookie that ASP.net has set
        Dim setCookies As String = _cookieJar.GetCookieHeader(request.RequestUri)
        If Not String.IsNullOrEmpty(setCookies) Then
            Try
                ' Build a URL that doesn't include the last path and query path segments.
                Dim targetUrl As String = request.RequestUri.AbsoluteUri
                If Not request.RequestUri.AbsolutePath.EndsWith("/") Then
                    targetUrl = targetUrl.Substring(0, targetUrl.LastIndexOf("/"c) + 1)
                End If
                ' Modify the cookie container in the session to contain the ASP.net cookies created so far
                _cookieJar.SetCookies(New Uri(targetUrl), setCookies)
            Catch
            End Try
        End If

        ' A refused response is closed before the error is thrown, so its connection is freed.
        Try
            InternetHelper.CheckResponseHeaders(response.Headers)
        Catch
            response.Close()
            Throw
        End Try

        Return response

    End Function

    Public Overridable Function GetFormDataBytes(ByVal formData As NameValueCollection) As Byte()
        ' Build our form data based on the input
        Dim formDataString As String = String.Empty
        For Each key As String In formData.AllKeys
            formDataString &= WebUtility.UrlEncode(key) & "=" & WebUtility.UrlEncode(formData.Item(key)) & "&"
        Next
        ' Remove the last "&" and convert to bytes
        Return Text.Encoding.UTF8.GetBytes(formDataString.TrimEnd("&"c))
    End Function

End Class
