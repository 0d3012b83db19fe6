Option Strict On
Option Explicit On

Imports System.IO
Imports System.Diagnostics
Public Class LogWriter
    Implements IDisposable

    ''' <summary>
    ''' Created lazily by StartStopWatch and set back to Nothing by Dispose, so the stopwatch
    ''' methods must allow it to be Nothing.
    ''' </summary>
    Private _stopWatch As Stopwatch

    Private Property LogFileFullPath() As String

    Public Sub New()
        InitializeLog()
    End Sub

    Private Sub InitializeLog()
        Dim LogFilePath As String = Path.Combine(My.Application.Info.DirectoryPath, "LogFiles\")

        If Not Directory.Exists(LogFilePath) Then
            Directory.CreateDirectory(LogFilePath)
        End If

        ' Every instance writes to this same file in the LogFiles folder under the application
        ' directory.
        LogFileFullPath = Path.Combine(LogFilePath, "LicensingClient.log")

    End Sub

    Public Sub WriteLogMessage(message As String)

        ' A Nothing message becomes empty, and an empty or whitespace-only message is dropped
        ' without opening the file.
        message = (If(message, "")).Trim()

        If message.Length = 0 Then
            Exit Sub
        End If

        Dim logStreamWriter As StreamWriter = Nothing
        Try
            ' The file is opened in append mode on every call and closed in Finally. The empty
            ' Catch swallows any I/O failure, so a logging call never throws to its caller.
            logStreamWriter = New StreamWriter(New FileStream(LogFileFullPath, FileMode.Append, FileAccess.Write, FileShare.Read))

            ' Local time with a 24-hour clock, so a message "Started" is written as "(<timestamp>)
            ' Started".
            Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

            SyncLock logStreamWriter
                logStreamWriter.WriteLine(String.Format("({0}) {1}", timestamp, message))
                logStreamWriter.Flush()
            End SyncLock
        Catch
        Finally
            If (logStreamWriter IsNot Nothing) Then
                logStreamWriter.Dispose()
            End If
        End Try

    End Sub

#Region "Stop Watch Impl"

    Public Sub StartStopWatch()
        If (Me._stopWatch Is Nothing) Then
            Me._stopWatch = New Stopwatch()
        End If

        ' Reset before Start makes each timing begin at zero rather than adding to the previous
        ' run.
        Me._stopWatch.Reset()
        Me._stopWatch.Start()
    End Sub
    Public Sub StopStopWatch()

        'ignore if the stop watch is not initialized
        If (Not Me._stopWatch Is Nothing) Then
            Me._stopWatch.Stop()
        End If
    End Sub

    Public Function GetElapsedMilliseconds() As Double
        ' A stopped watch still holds the time it measured
        If (Me._stopWatch Is Nothing) Then
            Return 0.0
        End If

        ' Stopping here makes later calls return the same value until StartStopWatch runs again.
        Me._stopWatch.Stop()

        Return Me._stopWatch.Elapsed.TotalMilliseconds
    End Function

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If (Not Me._stopWatch Is Nothing) Then
                    Me._stopWatch = Nothing
                End If
            End If
        End If
        ' Set outside the check, so repeated Dispose calls do nothing further.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
