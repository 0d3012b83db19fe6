Imports Ionic.Zip

Friend NotInheritable Class DownloadHelper

    ' Public methods

    Friend Shared Sub ProcessFileHashesInDirectory(ByVal targetDirectory As String, ByVal fileHashes As IDictionary(Of String, UInt32), ByVal originalBaseDirectory As String)
        ' Returns quietly for an empty or missing directory, so callers can pass a path that may
        ' not exist.
        If (String.IsNullOrEmpty(targetDirectory) OrElse Not IO.Directory.Exists(targetDirectory)) Then Return

        Dim catalogRecords As String() = IO.Directory.GetFileSystemEntries(targetDirectory)
        ' Files and subdirectories are walked together. Subdirectories recurse with the same
        ' dictionary and base, so every file below targetDirectory lands in one flat map. Each key
        ' is the file's path relative to originalBaseDirectory: base C:\App and file
        ' C:\App\bin\a.dll give .\bin\a.dll. The base must be a prefix of every path, and Add
        ' throws on a duplicate key.
        For Each fileOrSubDirectory As String In catalogRecords
            ' The folder test is a case-insensitive suffix match, so a folder such as OldExtras is
            ' skipped as well as Extras.
            If IO.Directory.Exists(fileOrSubDirectory) Then
                ' Ignore the Extras and LogFiles folders
                If Not fileOrSubDirectory.EndsWith("Extras", StringComparison.OrdinalIgnoreCase) _
                   And Not fileOrSubDirectory.EndsWith("LogFiles", StringComparison.OrdinalIgnoreCase) Then
                    ProcessFileHashesInDirectory(fileOrSubDirectory, fileHashes, originalBaseDirectory)
                End If
            Else
                ' Calculate its hash
                Dim relativeFilePath As String = "." & fileOrSubDirectory.Remove(0, originalBaseDirectory.Length)
                ' Add it to the dictionary
                fileHashes.Add(relativeFilePath, CalculateFileHash(fileOrSubDirectory))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A zip is hashed by the stored CRC of the inner entry named like the archive without its
    ''' .zip. For example, Tool.exe.zip looks for an entry whose file name is tool.exe, in any case.
    ''' Any other file gets a CRC-32 over its bytes from ChecksumHelper.
    ''' </summary>
    Friend Shared Function CalculateFileHash(ByVal filePath As String) As UInt32
        ' The extension test is case-sensitive, so a name ending in ZIP is hashed as a plain file.
        If filePath.EndsWith("zip") Then
            Try
                Using zip As ZipFile = ZipFile.Read(filePath)
                    For Each entry As String In zip.EntryFileNames
                        If (entry.Length < 5) Then
                            Continue For
                        End If
                        If IO.Path.GetFileName(entry).ToLower() = IO.Path.GetFileNameWithoutExtension(filePath).ToLower() Then
                            Return ReverseEndianCrc(zip(entry).Crc)
                        End If
                    Next
                End Using
            Catch
                ' Any failure while opening or reading the archive yields 0. The throw below sits
                ' outside the Try, so an archive with no matching entry still reaches the caller
                ' as InvalidOperationException.
                Return 0
            End Try
            ' Looks like we have a bogus zip file
            Throw New InvalidOperationException("Unexpected archive content in '" & filePath & "'")
        Else
            ' The file is opened read-only. Using closes it even though Return exits from inside
            ' the block.
            Using stream As New System.IO.FileStream(filePath, System.IO.FileMode.Open, IO.FileAccess.Read)
                Return ChecksumHelper.CalculateCrc32(stream)
            End Using
        End If
    End Function

    ''' <summary>
    ''' Finds the exe or dll entry whose base name equals the archive's base name, compared
    ''' case-sensitively. For example, Tool.zip matches bin/Tool.exe and returns the full entry name
    ''' bin/Tool.exe.
    ''' </summary>
    Friend Shared Function GetMainFilenameFromZipArchive(ByVal filePath As String) As String
        If filePath.EndsWith("zip") AndAlso ZipFile.IsZipFile(filePath) Then
            Using zip As ZipFile = ZipFile.Read(filePath)
                For Each entry As String In zip.EntryFileNames
                    If (entry.Length < 5) Then
                        Continue For
                    End If

                    If entry.EndsWith("dll") OrElse entry.EndsWith("exe") Then
                        If (IO.Path.GetFileNameWithoutExtension(entry) = IO.Path.GetFileNameWithoutExtension(filePath)) Then
                            ' Found it
                            Return zip(entry).FileName
                        End If
                    End If
                Next
            End Using
        End If
        ' Reached when the path does not end in zip, is not a zip archive, or has no matching
        ' entry.
        Throw New InvalidOperationException
    End Function

    ' Private methods

    Private Shared Function ReverseEndianCrc(ByVal crc32 As Integer) As UInt32
        ' BitConverter follows the machine's byte order, and reversing the array flips it, so a
        ' CRC of &H12345678 comes back as &H78563412.
        Dim crcBytes As Byte() = BitConverter.GetBytes(crc32)
        Array.Reverse(crcBytes)
        Return BitConverter.ToUInt32(crcBytes, 0)
    End Function

End Class
