Imports System.IO

<CLSCompliant(False)> Public Class FileManagement

    Public Function GetListOfClientFilesThatNeedUpdating(serverFileList As ArrayList, clientFileChecksums As Dictionary(Of String, UInteger), InstallationId As String) As List(Of MessageTypes.FileList)
        If serverFileList Is Nothing Then
            Throw New ArgumentException("serverFileList")
        End If
        If clientFileChecksums Is Nothing Then
            Throw New ArgumentException("clientFileChecksums")
        End If

        Dim listOfClientFilesThatMustNotBeUpdatedAndChecksumNeverExposed As New List(Of String)(New String() {"mySpellCheckSettings.xml", "CustomDictionary.dic", "culture.txt",
                                                                      "tx14.dll", "tx14_bmp.flt", "tx14_css.dll",
                                                                      "tx14_doc.dll", "tx14_dox.dll", "tx14_gif.flt",
                                                                      "tx14_htm.dll", "tx14_ic.dll", "tx14_ic.ini",
                                                                      "tx14_jpg.flt", "tx14_pdf.dll", "tx14_png.flt",
                                                                      "tx14_rtf.dll", "tx14_tif.flt", "tx14_tls.dll",
                                                                      "tx14_wmf.flt", "tx14_wnd.dll", "tx14_xml.dll"})


        ' this variable is used for clients with special Installations 
        ' these clients have their own specific files that are zipped with special names
        ' we need InstallationId to search for them
        Dim installationCode As String = String.Empty

        If InstallationId IsNot Nothing Then
            installationCode = InstallationId.Replace("-", "").Substring(0, 8)
        End If

        Dim listOfServerFilesToDownload As New List(Of MessageTypes.FileList)()
        If serverFileList IsNot Nothing Then

            Dim noClientFiles As Boolean = clientFileChecksums Is Nothing OrElse clientFileChecksums.Count = 0

            For Each fileInfo As MessageTypes.FileList In serverFileList
                Dim downloadFile As Boolean = False
                Dim localFileName As String = fileInfo.Filename.Replace(".\ClientInstall\", ".\")

                ' Modified path for clients with special installations 
                ' (They have the installation code in their filename)

                If localFileName.Contains("CenterSpecific") Then
                    localFileName = localFileName.Replace($".\ClientInstallCenterSpecific\{installationCode}\", ".\")
                End If

                If localFileName.EndsWith(".zip") Then
                    localFileName = localFileName.Substring(0, localFileName.Length - 4)
                End If

                If localFileName.Contains("\") Then
                    downloadFile = Not Directory.Exists(Path.GetDirectoryName(localFileName))
                End If


                If Not downloadFile Then
                    If noClientFiles Then
                        'there are situations where you are installing but this procedure is called for some reason
                        'client has no files
                        If Not File.Exists(localFileName) Then 'compare local path filename to serverfilename
                            downloadFile = True 'yes, local file does not exist, do the download
                        Else
                            'see if checksum matches
                            downloadFile = (fileInfo.Checksum <> DownloadHelper.CalculateFileHash(localFileName)) AndAlso Not listOfClientFilesThatMustNotBeUpdatedAndChecksumNeverExposed.Contains(Path.GetFileName(localFileName))
                        End If
                    Else
                        If Not clientFileChecksums.ContainsKey(localFileName) Then
                            downloadFile = True 'not in the list, need to download
                        Else
                            'see if checksum matches
                            downloadFile = (fileInfo.Checksum <> clientFileChecksums(localFileName)) AndAlso Not listOfClientFilesThatMustNotBeUpdatedAndChecksumNeverExposed.Contains(Path.GetFileName(localFileName))
                        End If
                    End If
                End If

                If downloadFile Then
                    listOfServerFilesToDownload.Add(fileInfo)
                End If
            Next

            'cleanup folder
            'delete unused DLLs and EXEs
            CleanupClientDirectory(serverFileList)

            'Make sure we get everything in the folder so we don't try to process that same file again
            'if there are multiple entries for i.e. privatecore.dll
            serverFileList.Clear()
            clientFileChecksums.Clear()
        End If

        'sort the critical files last 
        'this keeps Zalnevel from getting corrupt critical files if the client closes the application during the file processing cycle
        listOfServerFilesToDownload.Sort(AddressOf FileListPrecedenceCompare)
        Return listOfServerFilesToDownload
    End Function

    Public ReadOnly Property CriticalFiles As List(Of String)
        Get
            Return New List(Of String)(
            New String() {"Ionic.Zip.Reduced.dll",
            "Zalnevel.Licensing.dll",
            "Zalnevel.exe",
            "ZalnevelUpdater.exe",
            "Zalnevel.DataTypes.dll",
            "Zalnevel.UI.Images.dll",
            "Zalnevel.UI.dll",
            "Zalnevel.Interfaces.dll",
            "CheckInNet.exe",
            "TimeClockNet.exe"})
        End Get
    End Property

    Public Function FileListPrecedenceCompare(x As MessageTypes.FileList, y As MessageTypes.FileList) As Integer

        'name the flags/flag positions so we can reuse the logic later if necessary
        Dim xIsCriticalFile As Boolean = False
        Dim xCriticalFileIndex As Integer = Int32.MinValue
        Dim yIsCriticalFile As Boolean = False
        Dim yCriticalFileIndex As Integer = Int32.MinValue
        Dim xIsPrimarySource As Boolean
        Dim yIsPrimarySource As Boolean

        'x and y if they are critical files
        'and where they are to make sure the files are checked 
        'in the right order
        For criticalFileListIndex As Integer = 0 To CriticalFiles.Count - 1
            If xIsCriticalFile = False Then
                xIsCriticalFile = x.Filename.Contains(CriticalFiles(criticalFileListIndex))
                If xIsCriticalFile Then
                    xCriticalFileIndex = criticalFileListIndex
                End If
            End If
            If yIsCriticalFile = False Then
                yIsCriticalFile = y.Filename.Contains(CriticalFiles(criticalFileListIndex))
                If yIsCriticalFile Then
                    yCriticalFileIndex = criticalFileListIndex
                End If
            End If
        Next

        'determine position of files or return positions
        If xIsCriticalFile AndAlso yIsCriticalFile Then
            Return xCriticalFileIndex.CompareTo(yCriticalFileIndex)
        ElseIf xIsCriticalFile Then
            Return -1  'x is a critical file and y is not so x gets called first
        ElseIf yIsCriticalFile Then
            Return 1 'y is a critical file and x is not so y gets called first
        Else
            'neither x or y are critical files
            xIsPrimarySource = x.Filename.Contains("\Zalnevel.")
            yIsPrimarySource = y.Filename.Contains("\Zalnevel.")
            If xIsPrimarySource AndAlso yIsPrimarySource Then
                'x and y are critical files(zalnevel .NET files)
                Dim xSegmentCount = x.Filename.Split("."c).Length
                Dim ySegmentCount = y.Filename.Split("."c).Length
                If xSegmentCount = ySegmentCount Then
                    Return String.Compare(x.Filename, y.Filename, StringComparison.Ordinal)
                End If
                Return xSegmentCount.CompareTo(ySegmentCount)
            Else
                'x or y is a critical file(zalnevel .NET file)
                If xIsPrimarySource Then
                    Return -1 'x is a zalnevel file and y is not so x gets called first
                ElseIf yIsPrimarySource Then
                    Return 1 'y is a zalnevel file and x is not so y gets called first
                Else
                    'neither x or y are zalnevel critical files (DLLs, etc.)
                    Dim xSegmentCount = x.Filename.Split("\"c).Length
                    Dim ySegmentCount = y.Filename.Split("\"c).Length
                    If xSegmentCount = ySegmentCount Then
                        Return String.Compare(x.Filename, y.Filename, StringComparison.Ordinal)
                    End If
                    Return xSegmentCount.CompareTo(ySegmentCount)
                End If
            End If
        End If
    End Function

    Public Sub CleanupClientDirectory(serverFileList As ArrayList)
        Try
            'Moves files not on the server list to a temp folder
            'we do this instead of deleting because we can't ever be sure we caught everything
            'whatever's left in this folder can just be deleted later
            'if it's needed later, it'll just get downloaded again anyway
            'Reset DeleteMe folder for next update.
            If Directory.Exists(".\DeleteMe\") Then
                Try
                    Directory.Delete(".\DeleteMe\", True)
                Catch
                End Try
            End If
            If Not Directory.Exists(".\DeleteMe\") Then
                Directory.CreateDirectory(".\DeleteMe\")
            Else
                For Each tempFileToDelete As String In Directory.GetFileSystemEntries(".\DeleteMe\")
                    Try
                        File.Delete(tempFileToDelete)
                    Catch
                    End Try
                Next
            End If

            'find files that don't belong
            Dim basePath = My.Application.Info.DirectoryPath
            Dim filesOnDisk = New List(Of String)()
            ProcessClientFileDirectory(basePath, filesOnDisk)

            Dim criticalFilesThatShouldNeverBeDeleted As New List(Of String)(New String() {
                                                                             "Zalnevel.exe",
                                                                             "Zalnevel.Licensing.dll",
                                                                             "Zalnevel.Licensing.Client.dll",
                                                                             "Zalnevel.UI.Images.dll",
                                                                             "ZalnevelUpdater.exe",
                                                                             "Zalnevel.exe.config",
                                                                             "Ionic.Zip.Reduced.dll",
                                                                             "LicensingErrorLog.txt"})

            For Each clientFile In filesOnDisk
                Dim clientFilePartialName = clientFile.Remove(0, basePath.Length + 1)
                If criticalFilesThatShouldNeverBeDeleted.Contains(Path.GetFileName(clientFilePartialName)) Then
                    Continue For
                End If
                If criticalFilesThatShouldNeverBeDeleted.Contains(Path.GetFileName(clientFilePartialName) & ".zip") Then
                    Continue For
                End If
                If Not ServerListContainsClientFile(clientFilePartialName, serverFileList) Then
                    Dim newFile As String = Path.Combine(".\DeleteMe\", clientFilePartialName)
                    If Directory.Exists(Path.GetDirectoryName(newFile)) = False Then
                        Directory.CreateDirectory(Path.GetDirectoryName(newFile))
                    End If
                    File.Move(clientFilePartialName, newFile)
                End If
            Next

            For Each childDirectory As String In Directory.GetDirectories(".\")
                DeleteDirectoryIfEmpty(childDirectory)
            Next

            '.\DeleteMe needs to be cleared the next time the application runs
        Catch
            'it's cleanup code and doesn't really matter.
        End Try
    End Sub

    Private Sub DeleteDirectoryIfEmpty(directoryToCleanup As String)
        If directoryToCleanup.Contains("SpellCheck") Then Exit Sub
        For Each subDirectory As String In Directory.GetDirectories(directoryToCleanup)
            DeleteDirectoryIfEmpty(subDirectory)
        Next
        If Directory.GetFiles(directoryToCleanup).Length = 0 AndAlso Directory.GetDirectories(directoryToCleanup).Length = 0 Then
            Try
                Directory.Delete(directoryToCleanup, True)
            Catch
            End Try
        End If
    End Sub

    Private Function ServerListContainsClientFile(clientFile As String, serverFileList As ArrayList) As Boolean
        If clientFile.EndsWith(".config") Then
            Return True
        End If
        If clientFile.StartsWith("images\") Then
            Return True
        End If

        'Don't try deleting SpellCheck files, let the .NET app take care of them on startup
        If clientFile.StartsWith("SpellCheck\") OrElse clientFile.Contains("SpellCheck\") Then
            Return True
        End If

        'Don't try deleting Extras files
        If clientFile.StartsWith("Extras\") OrElse clientFile.Contains("Extras\") Then
            Return True
        End If

        'Don't try deleting log files
        If clientFile.StartsWith("LogFiles\") OrElse clientFile.Contains("LogFiles\") Then
            Return True
        End If

        For Each serverFileListing As MessageTypes.FileList In serverFileList
            If serverFileListing.Filename.EndsWith(clientFile) OrElse serverFileListing.Filename.EndsWith(clientFile & ".zip") Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub ProcessClientFileDirectory(directoryToProcess As String, fileList As ICollection(Of String))
        For Each subDirectory As String In Directory.GetDirectories(directoryToProcess)
            ProcessClientFileDirectory(subDirectory, fileList)
        Next

        For Each foundFile As String In Directory.GetFiles(directoryToProcess)
            fileList.Add(foundFile)
        Next
    End Sub

End Class
