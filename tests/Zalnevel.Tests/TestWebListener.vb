Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' A web listener of the tests' own on 127.0.0.1: records each request and answers with the reply
''' that the test sets for its path.
''' </summary>
Public NotInheritable Class TestWebListener
    Implements IDisposable

    ''' <summary>
    ''' The record of one request: its path without the leading slash, its headers and its body read
    ''' as text.
    ''' </summary>
    Public Class Recorded
        Public Path As String
        Public Headers As WebHeaderCollection
        Public Body As String
    End Class

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Requests As New ConcurrentQueue(Of Recorded)
    ''' <summary>
    ''' Keyed by path without the leading slash, and each value holds a status code and a body; a
    ''' path with no entry gets 404 and "{}".
    ''' </summary>
    Public ReadOnly Replies As New ConcurrentDictionary(Of String, Tuple(Of Integer, String))

    Public Sub New(port As Integer)
        Url = $"http://127.0.0.1:{port}"
        ' HttpListener needs each prefix to end with a slash.
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        ' A background thread does not keep the test process alive, and it serves requests one at
        ' a time.
        Dim thread As New Thread(AddressOf Listen) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public ReadOnly Property Url As String

    Private Sub Listen()
        Try
            Do
                Dim context = _listener.GetContext()
                ' The leading slash is trimmed so that keys in Replies are plain paths;
                ' AbsolutePath holds no query string.
                Dim path = context.Request.Url.AbsolutePath.TrimStart("/"c)
                Using reader As New StreamReader(context.Request.InputStream)
                    ' The request is queued before the reply is sent, so once a client has its
                    ' response, the request is already in Requests.
                    Requests.Enqueue(New Recorded With {.Path = path, .Headers = DirectCast(context.Request.Headers, WebHeaderCollection), .Body = reader.ReadToEnd()})
                End Using
                Dim reply As Tuple(Of Integer, String) = Nothing
                If Not Replies.TryGetValue(path, reply) Then reply = Tuple.Create(404, "{}")
                Dim bytes = Encoding.UTF8.GetBytes(reply.Item2)
                context.Response.StatusCode = reply.Item1
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ' Close ends the response, and with it the client's wait.
                context.Response.Close()
            Loop
        Catch ex As HttpListenerException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener stops the thread's loop and frees the port.
        _listener.Close()
    End Sub

End Class
