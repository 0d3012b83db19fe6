Option Strict On
Option Explicit On

Public Class Logger
    Implements IDisposable

#Region " Public Members "

    Public Property IsLogEnabled() As Boolean
        Get
            Return Me._IsLogEnabled
        End Get
        Set(value As Boolean)
            Me._IsLogEnabled = value
        End Set
    End Property

    Public Property LogWriter() As LogWriter
        Get
            Return Me._LogWriter
        End Get
        Set(value As LogWriter)
            Me._LogWriter = value
        End Set
    End Property

#End Region

#Region " Private Members "

    Private _IsLogEnabled As Boolean
    Private _LogWriter As LogWriter

#End Region

#Region " Constructors "
    Public Sub New(logEnabled As Boolean)
        Me.IsLogEnabled = logEnabled
    End Sub
#End Region


    Public Sub WriteToLog(message As String)
        Try
            'Ignore if log is not enabled
            If (Not Me.IsLogEnabled) Then
                Exit Sub
            End If

            'Initialize LogWriter if not initialized
            If (LogWriter Is Nothing) Then
                LogWriter = New LogWriter()
            End If

            'Stop the stopWatch if its running
            Me.StopTimer()

            'Write the message
            Me.LogWriter.WriteLogMessage(message)
        Catch
        End Try
    End Sub

#Region "Stop Watch Impl"

    ''' <summary>
    ''' Starts the timer.
    ''' </summary>
    Public Sub StartTimer()
        If (Me.IsLogEnabled) Then
            If (LogWriter Is Nothing) Then
                LogWriter = New LogWriter()
            End If
            Me.LogWriter.StartStopWatch()
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer.
    ''' </summary>
    Public Sub StopTimer()
        If (Me.IsLogEnabled AndAlso Not Me.LogWriter Is Nothing) Then
            Me.LogWriter.StopStopWatch()
        End If
    End Sub

    ''' <summary>
    ''' Gets the elapsed time since <see cref="StartTimer" /> was called.
    ''' </summary>
    ''' <returns>Time elapsed in milliseconds.</returns>
    Public Function ElapsedTime() As Double
        If Not Me.IsLogEnabled OrElse LogWriter Is Nothing Then
            Return 0
        End If
        Return LogWriter.GetElapsedMilliseconds()
    End Function

#End Region

#Region "IDisposable Impl"

    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If (Me.LogWriter IsNot Nothing) Then
                    Me.LogWriter.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic code added to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

End Class
