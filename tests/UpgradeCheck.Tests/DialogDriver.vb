Imports System.Net
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Shows a form modally (under Xvfb), runs the test's steps once it is shown, and answers every
''' message box it raises with the button the test names, recording "caption: text".
''' </summary>
Public NotInheritable Class DialogDriver

    ''' <summary>
    ''' Gets one "caption: text" entry for each answered message box, in the order the timer finds
    ''' them. A driver reused across dialogs keeps adding to it, so tests clear it in between.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Compared exactly with each message box button's text. When no button matches, the box is
    ''' closed instead.
    ''' </summary>
    Public Property Answer As String = "OK"
    ''' <summary>
    ''' Stops a box from being recorded twice when it is still open on the next 100 ms tick because
    ''' its click has not been processed yet.
    ''' </summary>
    Private ReadOnly _answered As New HashSet(Of Form)

    ''' <summary>A failure in the steps closes the form and is thrown once ShowDialog returns.</summary>
    Public Sub ShowDialog(form As Form, Optional onShown As Action = Nothing)
        Dim failure As Exception = Nothing
        ' This Windows Forms timer ticks on the UI thread and keeps ticking inside nested modal
        ' loops. So it also answers boxes raised by the form's own load code or from inside
        ' onShown, where a blocking message box would otherwise hang the test.
        Using timer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf AnswerMessageBoxes
            If onShown IsNot Nothing Then
                AddHandler form.Shown, Sub()
                                           Try
                                               onShown()
                                           Catch ex As Exception
                                               failure = ex
                                               ' Closing ends the modal loop, so a failed step
                                               ' cannot leave ShowDialog waiting forever.
                                               form.Close()
                                           End Try
                                       End Sub
            End If
            timer.Start()
            ' Returns only when the form closes, so the steps, a button or a key must close it.
            form.ShowDialog()
        End Using
        If failure IsNot Nothing Then Throw New Exception("The steps failed while the dialog was shown.", failure)
    End Sub

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' Boxes are found by type name because their class is not public. ToList takes a snapshot,
        ' because clicking a box changes OpenForms during the loop.
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not _answered.Contains(f)).ToList()
            _answered.Add(box)
            ' Reads the text through a non-public field. If that field is absent, GetField gives
            ' Nothing and this line throws.
            Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
            Messages.Add($"{box.Text}: {text}")
            Dim button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = Answer)
            If button Is Nothing Then box.Close() Else button.PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Searches all descendants. Single throws when no control, or more than one, has the name, and
    ''' DirectCast throws on a wrong type.
    ''' </summary>
    Public Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Calls a control's protected event method, as the window system would.</summary>
    Public Shared Sub Raise(control As Control, method As String, e As EventArgs)
        ' Finds the non-public instance method whose only parameter is exactly e's runtime type,
        ' for example OnKeyDown with KeyEventArgs.
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(control, {e})
    End Sub

End Class

''' <summary>Serves one file over HTTP on 127.0.0.1 and counts the requests for it.</summary>
Public NotInheritable Class FileServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _content As Byte()
    ''' <summary>
    ''' Incremented atomically on the serving thread and read by tests once their requests have
    ''' finished.
    ''' </summary>
    Public Requests As Integer

    Public Sub New(port As Integer, content As Byte())
        _content = content
        ' Url has no trailing slash. The prefix adds one, so any path under /updates/, such as
        ' /updates/file.exe, is answered.
        Url = $"http://127.0.0.1:{port}/updates"
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public ReadOnly Property Url As String

    Private Sub Serve()
        ' Ends when Dispose closes the listener: GetContext then throws one of the two caught
        ' exception types, and the empty handler lets the thread finish.
        Try
            Do
                Dim context = _listener.GetContext()
                Interlocked.Increment(Requests)
                context.Response.ContentLength64 = _content.Length
                ' Every request gets the same full content whatever its path, with the default
                ' status 200.
                context.Response.OutputStream.Write(_content, 0, _content.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

End Class
