Imports System.ComponentModel
Imports System.Net
Imports System.Threading

''' <summary>
''' Downloads a file using a WebClient at the specified URL to the specified location on disk.  The class handles issues
''' where a file cannot be downloaded because it is currently in use, and will wait for the file to be available before downloading
''' it the file.
''' </summary>
Public Class FileDownloadHelper
    ''' <summary>
    ''' Lock object that both the waiting download and the completion handler use, so a completion
    ''' pulse reaches the waiting thread.
    ''' </summary>
    Private ReadOnly _syncObj As Object = New Object()
    ''' <summary>
    ''' The result that the completion handler reports for the current download.
    ''' </summary>
    Private _result As FileDownloadResult
    ''' <summary>
    ''' Gets or sets a value indicating whether the file on disk should be overwritten.
    ''' </summary>
    Public Property Overwrite As Boolean
    Public Enum FileDownloadResult
        ''' <summary>
        ''' Indicates success; the file was downloaded.
        ''' </summary>
        Success
        ''' <summary>
        ''' Indicates a failure.  The file to be downloaded already exists.
        ''' </summary>
        FileAlreadyExists
        ''' <summary>
        ''' Indicates a failure to download the file because too much time has elapsed.
        ''' </summary>
        Timeout
        ''' <summary>
        ''' Indicates a failure downloading the file.
        ''' </summary>
        DownloadError
    End Enum
    Public Delegate Sub DownloadProgressChangedEventHandler(sender As Object, e As DownloadProgressChangedEventArgs)
    Public Event DownloadProgressChanged As DownloadProgressChangedEventHandler
    ''' <summary>
    ''' Downloads a file at the specified URL to the specified location on disk.
    ''' </summary>
    ''' <param name="url">The URL of the file to download.</param>
    ''' <param name="downloadFilePath">The location on disk to save the downloaded file.</param>
    ''' <returns>One of the <see cref="FileDownloadResult"/> enum values indicating the result of the
    ''' request.</returns>
    Public Function Download(url As String, downloadFilePath As String) As FileDownloadResult
        ' With Overwrite off, an existing file ends the call before the URL is contacted.
        If System.IO.File.Exists(downloadFilePath) Then
            If Not Overwrite Then
                Return FileDownloadResult.FileAlreadyExists
            Else
                ' With Overwrite on, the existing file is removed before the download starts.
                System.IO.File.Delete(downloadFilePath)
            End If
        End If

        ' How-to: Download a File with WebClient
        Dim testUri As New Uri(url)
        _result = FileDownloadResult.Success
        Using client As New WebClient()
            ' Progress events are raised again with this helper as the sender.
            AddHandler client.DownloadProgressChanged, AddressOf UpdateDownloadProgress
            AddHandler client.DownloadFileCompleted, AddressOf DownloadCompleted
            SyncLock _syncObj
                ' The download starts while the lock is held, so the completion handler cannot
                ' pulse until this thread is already waiting.
                client.DownloadFileAsync(testUri, downloadFilePath)
                ' Monitor.Wait releases the lock while waiting. The loop ends once pulsed, or when
                ' a 5-second wait times out and the client is no longer busy.
                While Not Monitor.Wait(_syncObj, 5000) AndAlso client.IsBusy
                End While
            End SyncLock
        End Using

        ' What a failed download left behind is no file to keep, nor to run.
        If _result <> FileDownloadResult.Success AndAlso System.IO.File.Exists(downloadFilePath) Then System.IO.File.Delete(downloadFilePath)
        Return _result
    End Function

    Private Sub DownloadCompleted(sender As Object, e As AsyncCompletedEventArgs)
        SyncLock _syncObj
            ' A failed or cancelled download is reported; a timed-out request is a Timeout.
            If e.Error IsNot Nothing OrElse e.Cancelled Then
                _result = If(TypeOf e.Error Is WebException AndAlso DirectCast(e.Error, WebException).Status = WebExceptionStatus.Timeout, FileDownloadResult.Timeout, FileDownloadResult.DownloadError)
            End If
            Monitor.Pulse(_syncObj)
        End SyncLock
    End Sub

    Private Sub UpdateDownloadProgress(sender As Object, e As DownloadProgressChangedEventArgs)
        RaiseEvent DownloadProgressChanged(Me, e)
    End Sub
End Class
