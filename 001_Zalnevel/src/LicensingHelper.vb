Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Friend NotInheritable Class LicensingHelper

#Region " Functions "

    ''' <summary>
    ''' Deserializes message content.
    ''' </summary>
    ''' <typeparam name="T">The generics type.</typeparam>
    ''' <param name="serializedContent">The serialized content array.</param>
    ''' <returns>The deserialized object of specified type.</returns>
    ''' <exception cref="ArgumentNullException">
    ''' <paramref name="serializedContent" /> is a null reference or zero length array.
    ''' </exception>
    ''' <exception cref="SerializationException">
    ''' An error has occurred during deserialization, such as if the stream does not contain a valid formatted root object, a type load error
    ''' or a type that message content may not hold.
    ''' </exception>
    Friend Shared Function DeserializeMessageContent(Of T)(ByVal serializedContent As Byte()) As T
        ' Validate parameters
        If ((serializedContent Is Nothing) OrElse (serializedContent.Length = 0)) Then
            Throw New ArgumentNullException("serializedContent")
        End If

        ' Deserialize into object
        Try
            Using contentStream As New MemoryStream(serializedContent)
                Dim formatter As New BinaryFormatter() With {.AssemblyFormat = Formatters.FormatterAssemblyStyle.Simple, .Binder = New MessageContentBinder()}
                Return DirectCast(formatter.Deserialize(contentStream), T)
            End Using
        Catch ex As Exception
            Throw New SerializationException("An unexpected error occurred during deserialization", ex)
        End Try
    End Function

    ''' <summary>
    ''' Serializes the message content.
    ''' </summary>
    ''' <param name="serializableObject">The object to be serialized as a byte array.</param>
    ''' <returns>An array of serialized data.</returns>
    ''' <exception cref="SerializationException">
    ''' An error has occurred during serialization, such as if an object in the <paramref name="serializableObject" /> is incompatible
    ''' with serialization.
    ''' </exception>
    Friend Shared Function SerializeMessageContent(ByVal serializableObject As Object) As Byte()
        ' Serialize data and return byte array
        Try
            Using contentStream As New MemoryStream
                Dim formatter As New BinaryFormatter() With {.AssemblyFormat = Formatters.FormatterAssemblyStyle.Simple}
                formatter.Serialize(contentStream, serializableObject)
                Return contentStream.ToArray()
            End Using
        Catch ex As Exception
            Throw New SerializationException("An unexpected error occurred during serialization", ex)
        End Try
    End Function

    ''' <summary>
    ''' Sanitizes the file attributes of all files installed in the current working directory
    ''' </summary>
    Friend Shared Sub SanitizeFileAttributes()
        SanitizeFileAttributes(Directory.GetCurrentDirectory())
    End Sub

    ''' <summary>
    ''' Sanitizes the file attributes of all files installed in the specified folder and its sub-folders.
    ''' </summary>
    ''' <param name="directoryPath">The directory path.</param>
    Friend Shared Sub SanitizeFileAttributes(ByVal directoryPath As String)
        Try
            If (Directory.Exists(directoryPath)) Then
                ' Process sub folders
                Dim subFolderArray As String() = Directory.GetDirectories(directoryPath)
                For index As Integer = 0 To subFolderArray.Length - 1
                    SanitizeFileAttributes(subFolderArray(index))
                Next

                ' Remove the read-only attribute from all files
                Dim fileArray As String() = Directory.GetFiles(directoryPath)
                For Each filePath As String In fileArray
                    Try
                        ' Verify if the file is not read-only and update if necessary
                        Dim attributes As FileAttributes = File.GetAttributes(filePath)
                        If ((attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly) Then
                            File.SetAttributes(filePath, attributes Xor FileAttributes.ReadOnly)
                        End If
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try
    End Sub

#End Region

End Class
