' Compresses and decompresses data with Deflate, copying it in 4096-byte chunks. The two file
' methods check a path, open a FileStream, and pass it to the matching stream method, which runs
' the copy loop. Each stream method wraps one of its streams in a DeflateStream, so that stream is
' closed when the method returns.
Imports System.IO
Imports System.IO.Compression

Friend NotInheritable Class CompressionHelper

    Friend Shared Sub CompressToStream(ByVal inputStream As Stream, ByVal outputStream As Stream)
        If inputStream Is Nothing OrElse Not inputStream.CanRead Then Throw New ArgumentException("inputStream")
        If outputStream Is Nothing OrElse Not outputStream.CanWrite Then Throw New ArgumentException("outputStream")
        ' With no leaveOpen argument, disposing the compressor also closes outputStream. The final
        ' compressed block is only written at disposal, so the output is complete only after this
        ' Using block ends.
        Using compressor As New DeflateStream(outputStream, CompressionMode.Compress)
            Dim buffer(4095) As Byte
            Do
                ' Read may return fewer than 4096 bytes, so only bytesRead bytes are written. A
                ' return of 0 means the end of the input.
                Dim bytesRead As Integer = inputStream.Read(buffer, 0, buffer.Length)
                If bytesRead = 0 Then
                    Exit Do
                End If
                compressor.Write(buffer, 0, bytesRead)
            Loop
        End Using
    End Sub

    Friend Shared Sub CompressFileToStream(ByVal outputStream As Stream, ByVal sourceFilePath As String)
        If String.IsNullOrEmpty(sourceFilePath) Then Throw New ArgumentNullException("sourceFilePath")
        If Not File.Exists(sourceFilePath) Then Throw New FileNotFoundException("Source file to compress does not exist", sourceFilePath)
        If outputStream Is Nothing Then Throw New ArgumentNullException("outputStream")
        If Not outputStream.CanWrite Then Throw New ArgumentException("Output stream is not able to be written to", "outputStream")
        ' The source file is closed once CompressToStream returns. By then outputStream has also
        ' been closed by the compressor.
        Using sourceStream As New FileStream(sourceFilePath, FileMode.Open, FileAccess.Read)
            CompressToStream(sourceStream, outputStream)
        End Using
    End Sub

    Friend Shared Sub DecompressStream(ByVal inputStream As Stream, ByVal outputStream As Stream)
        If inputStream Is Nothing OrElse Not inputStream.CanRead Then Throw New ArgumentException("inputStream")
        If outputStream Is Nothing OrElse Not outputStream.CanWrite Then Throw New ArgumentException("outputStream")
        ' Disposing the decompressor closes inputStream. outputStream stays open for the caller.
        Using decompressor As New DeflateStream(inputStream, CompressionMode.Decompress)
            Dim buffer(4095) As Byte
            Do
                Dim bytesRead As Integer = decompressor.Read(buffer, 0, buffer.Length)
                If bytesRead = 0 Then
                    Exit Do
                End If
                outputStream.Write(buffer, 0, bytesRead)
            Loop
        End Using
    End Sub

    Friend Shared Sub DecompressStreamToFile(ByVal inputStream As Stream, ByVal targetFilePath As String)
        If String.IsNullOrEmpty(targetFilePath) Then Throw New ArgumentNullException("targetFilePath")
        ' The missing parent folder is created before the other checks run.
        If Not Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(targetFilePath))) Then Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(targetFilePath)))
        If File.Exists(targetFilePath) Then Throw New ArgumentException("Target file already exists", "targetFilePath")
        If inputStream Is Nothing Then Throw New ArgumentNullException("inputStream")
        If Not inputStream.CanRead Then Throw New ArgumentException("Input stream is not able to be read from", "inputStream")
        ' FileMode.Create would overwrite an existing file, but the Exists check above has already
        ' rejected that case.
        Using targetStream As New FileStream(targetFilePath, FileMode.Create, FileAccess.Write)
            DecompressStream(inputStream, targetStream)
        End Using
    End Sub

End Class
