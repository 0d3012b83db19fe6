' Runs a given method on a background worker while a small window shows a caption and message, and
' keeps the caller's thread pumping messages until the work ends. ShowDialog puts the method and
' window in shared fields. DoWork runs the method and records any exception. The completion
' handler closes the window, and then ShowDialog rethrows that exception. The worker and fields
' are shared, so a second ShowDialog while the worker is busy fails in RunWorkerAsync.
Imports System.Threading

Namespace Forms

Public NotInheritable Class WaitForm
    Implements IDisposable

    Private Shared _continue As Boolean = True
    Private Shared _waitForm As WaitProgressForm
    Private Shared _longRunningMethod As System.Windows.Forms.MethodInvoker
    Private Shared _longRunningMethodError As Exception
    Private Shared WithEvents _waitWorker As New System.ComponentModel.BackgroundWorker
    Private disposedValue As Boolean

    Public Shared Sub ShowDialog(ByVal [message] As String, ByVal [caption] As String, ByVal [longRunningMethod] As System.Windows.Forms.MethodInvoker)
        _waitForm = New WaitProgressForm([message], [caption])
        _longRunningMethod = [longRunningMethod]
        ' Cleared so that an error from an earlier call is not rethrown.
        _longRunningMethodError = Nothing
        ' The window is modeless, and the loop below supplies the blocking; ActiveForm may be
        ' Nothing, which leaves the window without an owner.
        _waitForm.Show(System.Windows.Forms.Form.ActiveForm)
        _waitWorker.RunWorkerAsync()
        ' Polls every 100 ms and pumps messages, so the window repaints and the completion handler
        ' that closes it can run on this thread.
        While _waitWorker.IsBusy
            Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        End While
        ' The task's exception reaches the caller once the window has closed.
        If _longRunningMethodError IsNot Nothing Then Throw _longRunningMethodError
    End Sub

    Private Shared Sub _waitWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) _
        Handles _waitWorker.DoWork

        Try
            ' Because the exception is caught here, a failing task still ends the wait and closes
            ' the window; ShowDialog then throws it.
            _longRunningMethod.Invoke()
        Catch ex As Exception
            ' ShowDialog reads this only after IsBusy has turned false.
            _longRunningMethodError = ex
        End Try
    End Sub

    Private Shared Sub _waitWorker_RunWorkerCompleted(sender As Object,
                                                      e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles _waitWorker.RunWorkerCompleted

        ' Runs on the thread that started the worker, so the window can be closed directly.
        _waitForm.Close()
    End Sub

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _continue = False
                _waitWorker.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Partial Friend NotInheritable Class WaitProgressForm
    Inherits DevExpress.XtraEditors.XtraForm
    Dim _hourglass As HourglassHelper

    Private Delegate Sub UpdateMessageTextDelegate([message] As String)

    Private Sub WaitProgressForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Stops the hourglass before releasing it when the window is disposed.
        If (_hourglass IsNot Nothing) Then _hourglass.Enabled = False : _hourglass.Dispose()
    End Sub

    Private Sub WaitProgressForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New System.Drawing.Size(418, 90)
        Me.CenterToParent()
        _hourglass = New HourglassHelper()
    End Sub

    Private Sub UpdateMessageText(ByVal [message] As String)
        ' Marshals calls from other threads onto the window's thread; Update repaints the label at
        ' once instead of waiting for the next paint message.
        If (InvokeRequired) Then
            Dim d As New UpdateMessageTextDelegate(AddressOf UpdateMessageText)
            Invoke(d, New Object() {[message]})
        Else
            Me._statusFileLabel.Text = [message]
            Me._statusFileLabel.Update()
        End If
    End Sub

    Public Sub New(ByVal [message] As String, ByVal [caption] As String)
        MyBase.New()
        InitializeComponent()
        Me.Text = [caption]
        UpdateMessageText([message])
    End Sub
End Class


End Namespace
