Imports System.Net


''' <summary>
''' Carries a numeric server error code plus a user-facing message built by ProcessErrorCode.
''' InternetHelper.CheckResponseHeaders raises it for a nonzero Err header.
''' </summary>
Friend NotInheritable Class ZalnevelOnlineException : Inherits WebException
    Private ReadOnly _errorCode As Integer
    Friend ReadOnly Property ErrorCode() As Integer
        Get
            Return _errorCode
        End Get
    End Property

    Friend Sub New(ByVal errorCode As Integer, ByVal message As String)
        ' ProcessErrorCode has to be Shared to be called in the MyBase.New argument, before the
        ' instance exists.
        MyBase.New(ProcessErrorCode(errorCode, message))
        Me._errorCode = errorCode
    End Sub

    Friend Shared Function ProcessErrorCode(ByVal errorCode As Integer, ByVal message As String) As String
        Select Case errorCode
            ' Code -4 ignores the server text and always reports an unknown error.
            Case -4
                Return "The following online error occurred: " & Environment.NewLine & errorCode & ", Unknown error." & Environment.NewLine &
                       "Please call Zalnevel Technical Support for additional assistance."
            ' Code 4100 returns the server text unchanged, even when it is empty. This is the only
            ' case that can return an empty or Nothing string.
            Case 4100 ' Passwords do not match
                ' message is OK as-is
                Return message
            Case 5000 ' Generic message, "Invalid Username or Password"
                If String.IsNullOrEmpty(message) Then
                    Return "The following online error occurred: " & Environment.NewLine & errorCode &
                           ". Please call Zalnevel Technical Support for additional assistance."
                Else
                    ' No additional processing necessary
                    Return message
                End If
            Case Else
                ' Checks run in order: empty text, then an "Error #" marker, then the patch page
                ' address, then a generic wrapper. For example, "Write failed Error #5" becomes
                ' "Write failed ", a newline, "Error #5", a newline and the support line.
                If String.IsNullOrEmpty(message) Then
                    Return "The following online error occurred: " & errorCode &
                           "." & Environment.NewLine & "Please call Zalnevel Technical Support for additional assistance."
                ElseIf message.Contains("Error #") Then
                    ' This is an OS error
                    Return message.Insert(message.IndexOf("Error #", StringComparison.OrdinalIgnoreCase),
                                        Environment.NewLine) & Environment.NewLine &
                        "Please call Zalnevel Technical Support for additional assistance."
                ElseIf message.Contains("http://www.vendor.example/patch") Then
                    ' Puts every "Apply" on a new line and tells the user the patch page opens on
                    ' OK.
                    Return (message.Replace("Apply", Environment.NewLine & "Apply")) & Environment.NewLine & Environment.NewLine &
                        "You will be automatically directed to the patch web page when you click OK."
                Else
                    Return "The following online error occurred: " & errorCode & ", " & message & Environment.NewLine &
                           "Please call Zalnevel Technical Support for additional assistance."
                End If
        End Select
    End Function

    Public Overrides Function ToString() As String
        ' Renders as code; message, for example 4100; Passwords do not match. When Message is
        ' empty it renders as the bare code.
        If String.IsNullOrEmpty(Message) Then Return ErrorCode.ToString()
        Return String.Format("{0}; {1}", ErrorCode, Message)
    End Function
End Class
