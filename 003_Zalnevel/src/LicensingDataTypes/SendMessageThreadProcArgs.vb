Imports System.Threading
Imports System.Windows.Forms

Namespace LicensingDataTypes
''' <summary>
''' Pairs a message with a one-shot signal: Set runs the optional callback, then releases any thread
''' blocked in Wait.
''' </summary>
Public Structure SendMessageThreadProcArgs
    Private ReadOnly _message As GatekeeperMessage
    Private ReadOnly _threadComplete As ManualResetEvent
    Private ReadOnly _waiter As MethodInvoker

    Public Sub New(message As GatekeeperMessage, waiter As MethodInvoker)
        _threadComplete = New ManualResetEvent(False)
        _message = message
        _waiter = waiter
    End Sub

    Public ReadOnly Property Message As GatekeeperMessage
        Get
            Return _message
        End Get
    End Property

    ''' <summary>
    ''' The waiter runs before the event is set, so Wait returns only after it finishes. Copies of
    ''' this structure share one event.
    ''' </summary>
    Public Sub [Set]()
        _waiter?.Invoke()
        _threadComplete.Set()
    End Sub

    Public Sub Wait()
        _threadComplete.WaitOne()
    End Sub
End Structure
End Namespace
