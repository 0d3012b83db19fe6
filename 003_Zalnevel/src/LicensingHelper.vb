''' <summary>
''' Some shared functionality withing the licensing server
''' </summary>
Friend NotInheritable Class LicensingHelper

#Region "Internal Methods"

    ''' <summary>
    ''' Null or empty input throws ArgumentNullException before the Try. Every later failure,
    ''' including a cast to the wrong T, is rethrown as a SerializationException with the cause as
    ''' its inner exception.
    ''' </summary>
    Friend Shared Function DeserializeMessageContent(Of T)(serializedContent As Byte()) As T
        If serializedContent Is Nothing OrElse serializedContent.Length = 0 Then Throw New ArgumentNullException("serializedContent")
        Try
            Using mstream As New System.IO.MemoryStream(serializedContent)
                Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' The Simple style matches assemblies by name without their version. Type
                ' resolution goes through MessageContentBinder.
                formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                formatter.Binder = New MessageContentBinder()
                Return DirectCast(formatter.Deserialize(mstream), T)
            End Using
        Catch ex As System.Exception
            Throw New System.Runtime.Serialization.SerializationException("An unexpected error occurred during deserialization", ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same Simple assembly style as DeserializeMessageContent, so the two can round-trip.
    ''' The buffered stream comes back as a new array, and any failure is rewrapped as
    ''' SerializationException.
    ''' </summary>
    Friend Shared Function SerializeMessageContent(serializableObject As Object) As Byte()
        Try
            Using mstream As New System.IO.MemoryStream()
                Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                formatter.Serialize(mstream, serializableObject)
                Return mstream.ToArray()
            End Using
        Catch ex As System.Exception
            Throw New System.Runtime.Serialization.SerializationException("An unexpected error occurred during serialization", ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses whatever the current working directory is at the moment of the call.
    ''' </summary>
    Friend Shared Sub SanitizeFileAttributes()
        SanitizeFileAttributes(System.IO.Directory.GetCurrentDirectory())
    End Sub

    ''' <summary>
    ''' Runs depth-first, clearing subdirectories before this directory's files. Errors are
    ''' swallowed per file and per directory, so a failure skips only that file or the rest of that
    ''' directory and never reaches the caller.
    ''' </summary>
    Friend Shared Sub SanitizeFileAttributes(directoryPath As String)
        Try
            If Not System.IO.Directory.Exists(directoryPath) Then Return
            For Each childDirectory As String In System.IO.Directory.GetDirectories(directoryPath)
                SanitizeFileAttributes(childDirectory)
            Next
            For Each filePath As String In System.IO.Directory.GetFiles(directoryPath)
                Try
                    Dim attribs As IO.FileAttributes = IO.File.GetAttributes(filePath)
                    If (attribs And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                        ' The check above proved the bit is set, so Xor clears only ReadOnly. For
                        ' example, ReadOnly|Archive (33) Xor ReadOnly (1) gives Archive (32), and
                        ' other attributes are kept.
                        IO.File.SetAttributes(filePath, attribs Xor IO.FileAttributes.ReadOnly)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

#End Region

End Class
