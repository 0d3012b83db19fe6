Imports System.IO

Public Class FileTransfer
    Public Shared TargetDirectory As String

    ''' <summary>
    ''' Reads one frame written by Write: a length-prefixed path string, a UInt32 byte count, then
    ''' that many raw bytes. The bytes are stored at a locally rewritten path, which is returned. A
    ''' zero count returns the received path as is, with no file created.
    ''' </summary>
    Public Shared Function Read(inputStream As Stream, Optional isCalledFromClient As Boolean = False) As String
        If inputStream Is Nothing OrElse Not inputStream.CanRead Then Throw New ArgumentException("Input stream is invalid", NameOf(inputStream))
        If Not String.IsNullOrEmpty(TargetDirectory) AndAlso Not Directory.Exists(TargetDirectory) Then Directory.CreateDirectory(TargetDirectory)

        Dim reader = New BinaryReader(inputStream)
        Dim filePath = reader.ReadString()
        Dim fileLength = reader.ReadUInt32()

        If fileLength = 0 Then Return filePath

        ' Detect if the reading is done by DBB Utility or CDK. Since their backup path is different.
        If isCalledFromClient Then
            ' Example: ".\Backups\db.pcd" becomes "db.pcd".
            If filePath.EndsWith(".pcd") AndAlso filePath.StartsWith(".\Backups\") Then
                filePath = filePath.Replace(".\Backups\", String.Empty)
            ElseIf filePath.Contains("ClientInstallCenterSpecific\") Then
                Dim index = filePath.IndexOf("ClientInstallCenterSpecific\", StringComparison.Ordinal)
                ' Cuts a fixed-length span at a fixed offset from the start of the marker.
                filePath = filePath.Remove(index + 13, 23)
            End If
        ElseIf filePath.EndsWith(".pcd") AndAlso String.IsNullOrEmpty(TargetDirectory) Then
            ' Example: "C:\Data\db.pcd" becomes ".\Backups\db.pcd.new", which the next step
            ' anchors under the application directory.
            filePath = ".\Backups\" + Path.GetFileName(filePath) + ".new"
        End If

        ' If path begins with period, get the target directory, or else the application directory, and prepend it
        If filePath.StartsWith(".") Then
            ' Only the period is dropped, so ".\Backups\x" with base "C:\App" becomes
            ' "C:\App\Backups\x".
            filePath = If(String.IsNullOrEmpty(TargetDirectory), My.Application.Info.DirectoryPath, TargetDirectory) & filePath.Remove(0, 1)
        End If

        ' Path.Combine keeps a rooted second path unchanged, so only relative paths are placed
        ' under TargetDirectory.
        If Not String.IsNullOrEmpty(TargetDirectory) Then filePath = Path.Combine(TargetDirectory, filePath)

        Dim baseDirectory = If(String.IsNullOrEmpty(TargetDirectory), My.Application.Info.DirectoryPath, TargetDirectory)
        ' This check runs before anything is created, so a path escaping the base, for example
        ' through "..", leaves nothing on disk.
        If Not IsInsideDirectory(filePath, baseDirectory) Then Throw New InvalidDataException("File path is outside the target directory")

        Dim directoryPath = Path.GetDirectoryName(filePath)
        If Not Directory.Exists(directoryPath) Then Directory.CreateDirectory(directoryPath)

        ' CreateNew throws if the file exists, so an existing file is never overwritten.
        Using fs = New FileStream(filePath, FileMode.CreateNew, FileAccess.Write)
            StreamHelper.ProcessStreamInChunks(inputStream, fs, fileLength)
        End Using

        Return filePath
    End Function

    Private Shared Function IsInsideDirectory(filePath As String, baseDirectory As String) As Boolean
        ' The appended separator stops "C:\App" from matching "C:\AppData\x". GetFullPath resolves
        ' ".." segments, and the comparison ignores case.
        Dim basePath = Path.GetFullPath(baseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sends the frame Read expects, with the application directory replaced by "." so the receiver
    ''' can re-anchor the path. A missing file goes out as size 0 with no body.
    ''' </summary>
    Public Shared Sub Write(outputStream As Stream, inputFilePath As String)
        If outputStream Is Nothing OrElse Not outputStream.CanWrite Then Throw New ArgumentException("Output stream is invalid", NameOf(outputStream))
        If String.IsNullOrEmpty(inputFilePath) Then Throw New ArgumentNullException(NameOf(inputFilePath))

        Dim fileSize As UInteger = 0
        If File.Exists(inputFilePath) Then
            Using fs = New FileStream(inputFilePath, FileMode.Open, FileAccess.Read)
                ' Convert.ToUInt32 throws OverflowException for files of 4 GiB or more.
                fileSize = Convert.ToUInt32(fs.Length)
            End Using
        End If
        Dim applicationOutputDirectory = My.Application.Info.DirectoryPath

        Dim writer = New BinaryWriter(outputStream)
        writer.Write(inputFilePath.Replace(applicationOutputDirectory, "."))
        writer.Write(fileSize)

        If fileSize <= 0 Then Return

        Using fs = New FileStream(inputFilePath, FileMode.Open, FileAccess.Read)
            StreamHelper.ProcessStreamInChunks(fs, outputStream, fileSize)
        End Using
    End Sub

End Class
