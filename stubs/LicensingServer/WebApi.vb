' Part of the stand-in for the Zalnevel licensing server (see Program.vb): its licensing web API,
' which refuses every request, and a sign-in stand-in for the token endpoint.

Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' The licensing web API part of the stand-in: every POST /v1/... is refused with 403 and a short
''' JSON reason. /oauth2/token stands in for the sign-in service: it issues a bearer token for the
''' OAuth2 client-credentials grant, so that the client's token code runs.
''' </summary>
Module WebApi

    Sub Start(address As IPAddress, port As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://{address}:{port}/")
        listener.Start()
        Dim thread As New Thread(Sub() Listen(listener)) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Listen(listener As HttpListener)
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine("HTTP request failed: " & ex.Message)
            Finally
                context.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim path = request.Url.AbsolutePath.TrimStart("/"c)

        If request.HttpMethod = "POST" AndAlso path = "oauth2/token" Then
            Dim form = Web.HttpUtility.ParseQueryString(body)
            Dim authorization = If(request.Headers("Authorization"), "")
            If form("grant_type") <> "client_credentials" OrElse Not authorization.StartsWith("Basic ") Then
                Reply(context, 400, "{""error"":""unsupported_grant_type""}")
            Else
                Reply(context, 200, $"{{""access_token"":""{Guid.NewGuid():N}"",""token_type"":""Bearer"",""expires_in"":3600}}")
            End If
        ElseIf request.HttpMethod = "POST" AndAlso path.StartsWith("v1/") Then
            Reply(context, 403, $"{{""message"":""Refused: this licensing server grants nothing ({path}).""}}")
        Else
            Reply(context, 404, "{""message"":""Not found.""}")
        End If
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, json As String)
        Dim bytes = Encoding.UTF8.GetBytes(json)
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
