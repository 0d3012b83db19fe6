Imports System.Runtime.InteropServices
''' <summary>
''' Helper class that handles showing/hiding the hourglass cursor.
''' </summary>
''' <remarks>
''' CodeProject: Handling the Hourglass (WaitCursor) in .Net
''' https://www.codeproject.com/Articles/2286/Handling-the-Hourglass-WaitCursor-in-Net
''' </remarks>
Public NotInheritable Class HourglassHelper
    Implements IDisposable

    Private _disposedValue As Boolean = False

    ''' <summary>
    ''' Constructing an instance turns the wait cursor on. Dispose turns it off, so wrap the
    ''' instance in a Using block.
    ''' </summary>
    Public Sub New()
        Me.Enabled = True
    End Sub

    Public Property Enabled As Boolean
        Get
            Return System.Windows.Forms.Application.UseWaitCursor()
        End Get
        Set(value As Boolean)
            If (value <> System.Windows.Forms.Application.UseWaitCursor) Then
                ' Assigning same value to UseWaitCursor will create flickering effect.
                System.Windows.Forms.Application.UseWaitCursor = value
                ' No form may be active while the last window closes, so the first open form is
                ' used instead.
                Dim f As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
                ' Edge cases - it is possible that the last window is closing, thus
                ' there is no ActiveForm; also there are no Form objects in OpenForms
                ' collection. If value is true, then there is goingto be wait cursor shown
                ' Normally IE process will continue to run.
                If (f Is Nothing AndAlso System.Windows.Forms.Application.OpenForms.Count > 0) Then
                    f = System.Windows.Forms.Application.OpenForms(0)
                End If
                ' The message is only sent from the thread that owns the form, and only when a
                ' window handle exists.
                If (Not f Is Nothing AndAlso Not f.InvokeRequired AndAlso f.Handle <> System.IntPtr.Zero) Then
                    Const WM_SETCURSOR As Integer = &H20
                    ' WM_SETCURSOR makes the cursor change at once instead of waiting for the
                    ' mouse to move. An lParam of 1 is the HTCLIENT hit-test code.
                    SendMessage(f.Handle, WM_SETCURSOR, f.Handle, New System.IntPtr(1))
                End If
            End If
        End Set
    End Property

    Private Sub Dispose(disposing As Boolean)
        ' Only the first Dispose resets the cursor. Later calls do nothing.
        If Not Me._disposedValue Then
            Me.Enabled = False
        End If
        Me._disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#Region "Win32 API"
    <DllImport("user32", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wp As IntPtr, lp As IntPtr) As Integer
    End Function
#End Region

End Class
