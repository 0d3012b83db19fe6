Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized

Friend Class InternetSessionHelper
    Protected ReadOnly _cookieJar As CookieContainer

    Public Sub New()
        _cookieJar = New CookieContainer()
    End Sub

    Friend Overridable Function MakeWebRequest(ByVal requestUrl As String, Optional ByVal timeout As Integer = 30000) As WebResponse
        Return MakeWebRequest(requestUrl, Nothing, timeout)
    End Function

    Friend Overridable Function MakeWebRequest(ByVal requestUrl As String, ByVal formData As NameValueCollection, Optional ByVal timeout As Integer = 30000) As WebResponse

        ServicePointManager.Expect100Continue = False
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(requestUrl), HttpWebRequest)
        request.ContentType = "application/x-www-form-urlencoded"
        request.KeepAlive = True
        request.Method = "POST"
        request.Proxy = Nothing
        request.UserAgent = "Zalnevel_v" + Zalnevel.InternetHelper.GetProgramVersionDetail()
        request.Timeout = timeout

        'Pass cookie(s) we sent previously into the new request - restores our session(s).
        request.CookieContainer = _cookieJar

        If formData Is Nothing Then
            'this is a get request so set content to 0
            request.ContentLength = 0
        Else
            Dim formDataBytes As Byte() = GetFormDataBytes(formData)
            request.ContentLength = formDataBytes.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(formDataBytes, 0, formDataBytes.Length)
            End Using
        End If

        Dim response As WebResponse = request.GetResponse() ' actually issues the request

        'Get cookie header(s) from response - used to detect expired session(s).
        Dim cookieHeader As String = _cookieJar.GetCookieHeader(request.RequestUri)
        If Not String.IsNullOrEmpty(cookieHeader) Then
            Try
                ' fix up the cookie path so the built-in cookie container accepts the cookie
                ' for the folder of the requested url (path ending in '/')
                Dim fixUpPath As String = request.RequestUri.AbsoluteUri
                If Not request.RequestUri.AbsolutePath.EndsWith("/") Then
                    fixUpPath = fixUpPath.Substring(0, fixUpPath.LastIndexOf("/"c) + 1)
                End If
                _cookieJar.SetCookies(New Uri(fixUpPath), cookieHeader)
            Catch
                '   no action is necessary on the exception
                '   we are just trying to catch and handle cookies
                '   this will enable the session to keep the last cookie received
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
        Dim postData As String = String.Empty
        For Each key As String In formData.AllKeys
            postData += WebUtility.UrlEncode(key) & "=" & WebUtility.UrlEncode(formData(key)) & "&"
        Next
        Return Encoding.UTF8.GetBytes(postData.TrimEnd("&"c))
    End Function

End Class
