Imports System.Net

''' <summary>
''' WebException carrying the service's numeric error code, with a user-facing message built from
''' the code and the server text.
''' </summary>
Friend NotInheritable Class ZalnevelOnlineException
    Inherits WebException

    Private ReadOnly _errorCode As Integer
    Friend ReadOnly Property ErrorCode() As Integer
        Get
            Return _errorCode
        End Get
    End Property

    Friend Sub New(errorCode As Integer, message As String)
        ' ProcessErrorCode is Shared because the base constructor call must come first, before any
        ' instance state exists.
        MyBase.New(ProcessErrorCode(errorCode, message))
        _errorCode = errorCode
    End Sub

    Friend Shared Function ProcessErrorCode(errorCode As Integer, message As String) As String
        Select Case errorCode
            ' -4 ignores the server text and gives a generic support message; 4100 passes the text
            ' through unchanged.
            Case -4
                Return "The following online error occurred: " & Environment.NewLine _
                    & errorCode & ", Unknown error." & Environment.NewLine _
                    & "Please call Zalnevel Technical Support for additional assistance."
            Case 4100
                Return message
            Case 5000
                ' For 5000, empty text falls back to a generic message naming the code.
                If String.IsNullOrEmpty(message) Then
                    Return "The following online error occurred: " & Environment.NewLine _
                        & errorCode & ". Please call Zalnevel Technical Support for additional assistance."
                End If
                Return message
            Case Else
                If String.IsNullOrEmpty(message) Then
                    Return "The following online error occurred: " & errorCode & "." & Environment.NewLine _
                        & "Please call Zalnevel Technical Support for additional assistance."
                ElseIf message.Contains("Error #") Then
                    Return message.Insert(message.IndexOf("Error #", StringComparison.OrdinalIgnoreCase), Environment.NewLine) & Environment.NewLine _
                        & "Please call Zalnevel Technical Support for additional assistance."
                ElseIf message.Contains("http://www.vendor-software.example/patch") Then
                    ' Each case-sensitive "Apply" is moved onto its own line before the redirect
                    ' note is appended.
                    Return message.Replace("Apply", Environment.NewLine & "Apply") & Environment.NewLine & Environment.NewLine _
                        & "You will be automatically directed to the patch web page when you click OK."
                Else
                    ' Example: code 7 with "Timeout" gives "The following online error occurred:
                    ' 7, Timeout" followed by the support line.
                    Return "The following online error occurred: " & errorCode & ", " & message & Environment.NewLine _
                        & "Please call Zalnevel Technical Support for additional assistance."
                End If
        End Select
    End Function

    Public Overrides Function ToString() As String
        ' Formats as "code; message", e.g. "7; text", or just the code when the message is empty.
        If [String].IsNullOrEmpty(Me.Message) Then
            Return ErrorCode.ToString()
        Else
            Return [String].Format("{0}; {1}", ErrorCode, Me.Message)
        End If
    End Function

End Class
