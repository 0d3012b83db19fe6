' Carries a message to a sending thread, together with an event that another thread can block on.
' Wait blocks until Set is called. Set first runs the optional callback and then releases the
' event.
Imports System.Threading
Imports System.Windows.Forms

Namespace DataTypes
Friend Structure SendMessageThreadProcArgs
    Private ReadOnly _message As GatekeeperMessage
    Private ReadOnly _threadComplete As ManualResetEvent
    Private ReadOnly _waiter As MethodInvoker

    Friend Sub New(ByVal message As GatekeeperMessage, ByVal waiter As MethodInvoker)
        ' The event starts unsignaled. Copies of this structure share the same event object, so
        ' Set on one copy releases Wait on any other copy.
        _threadComplete = New ManualResetEvent(False)
        _message = message
        _waiter = waiter
    End Sub

    Friend ReadOnly Property Message() As GatekeeperMessage
        Get
            Return _message
        End Get
    End Property


    ''' <summary>
    ''' The callback runs before the event is signaled, so Wait returns only after the callback has
    ''' finished.
    ''' </summary>
    Friend Sub [Set]()
        If Not _waiter Is Nothing Then
            _waiter.Invoke()
        End If
        _threadComplete.Set()
    End Sub

    Friend Sub Wait()
        _threadComplete.WaitOne()
    End Sub

End Structure
End Namespace
