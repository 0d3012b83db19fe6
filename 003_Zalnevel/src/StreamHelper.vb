' Copies one stream to another in 4096-byte chunks and reports progress through a delegate. The
' delegate is one shared field, so every copy in the process reports to the same handler.
Imports System.IO

Public Delegate Sub FileTransferProgressChangedDelegate(bytesSoFar As Long, bytesTotal As Long)

Public Class StreamHelper

	Public Shared TransferProgressDelegate As FileTransferProgressChangedDelegate = Nothing

	Public Shared Sub ProcessStreamInChunks(inputStream As Stream, outputStream As Stream, length As Long)

		If inputStream Is Nothing OrElse inputStream.CanRead = False Then Throw New ArgumentException("Input stream is invalid")
		If outputStream Is Nothing OrElse outputStream.CanWrite = False Then Throw New ArgumentException("Output stream is invalid")

		Dim totalBytesTransferred As Long = 0

		' Stops when the running total equals length exactly or Read returns 0. A total that steps
		' past length without equalling it keeps reading to the end of input.
		Do
			Dim chunk(4095) As Byte
			Dim bytesRead As Integer = inputStream.Read(chunk, 0, chunk.Length)
			If bytesRead = 0 Then Exit Do

			outputStream.Write(chunk, 0, bytesRead)

			totalBytesTransferred += bytesRead

			' Progress is reported only when length exceeds 1024. For a length of 10000 the calls
			' carry 4096, 8192 and 10000, and the call after the loop repeats 10000.
			If TransferProgressDelegate IsNot Nothing AndAlso length > 1024 Then
				TransferProgressDelegate(totalBytesTransferred, length)
			End If

		Loop Until totalBytesTransferred = length

		If TransferProgressDelegate IsNot Nothing AndAlso length > 1024 Then
			TransferProgressDelegate(totalBytesTransferred, length)
		End If

	End Sub

End Class
