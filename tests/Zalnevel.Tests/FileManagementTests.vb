Imports Zalnevel
Imports Zalnevel.MessageTypes

''' <summary>
''' Runs FileManagement in the test's own domain, with the working folder set to a fresh temporary
''' folder so relative names resolve there.
''' </summary>
Public Class FileManagementTests

    Private Shared Function Listed(name As String, checksum As UInteger) As FileList
        ' A server list entry carrying only a name and a checksum.
        Return New FileList With {.Filename = name, .Checksum = checksum}
    End Function

    ''' <summary>
    ''' The path is relative to the folder set by InFolder. The CRC comes from the same helper
    ''' FileManagement is given, so Same.dll matches exactly.
    ''' </summary>
    Private Shared Function Crc(path As String) As UInteger
        Using stream = File.OpenRead(path)
            Return ChecksumHelper.CalculateCrc32(stream)
        End Using
    End Function

    <Fact>
    Public Sub ChangedAndMissingFilesNeedUpdating()
        Dim folder = Isolated.NewFolder()
        File.WriteAllText(Path.Combine(folder, "Same.dll"), "same")
        File.WriteAllText(Path.Combine(folder, "Changed.dll"), "old")
        File.WriteAllText(Path.Combine(folder, "culture.txt"), "local")
        Isolated.InFolder(folder,
            Sub()
                ' Same.dll matches its disk CRC and culture.txt exists locally despite a different
                ' checksum; neither is expected in the result. Changed.dll.zip and the missing
                ' New.dll are expected.
                Dim serverList As New ArrayList From {
                    Listed(".\ClientInstall\Same.dll", Crc("Same.dll")),
                    Listed(".\ClientInstall\Changed.dll.zip", 1UI),
                    Listed(".\ClientInstall\New.dll", 2UI),
                    Listed(".\ClientInstall\culture.txt", 3UI)}
                ' With no client checksums, the files on disk are compared.
                Dim result = New FileManagement().GetListOfClientFilesThatNeedUpdating(serverList, New Dictionary(Of String, UInteger), Nothing)
                ' The result is sorted before comparing, since its order is not asserted.
                Assert.Equal({".\ClientInstall\Changed.dll.zip", ".\ClientInstall\New.dll"}, result.Select(Function(f) f.Filename).OrderBy(Function(f) f))
                ' The call empties the list it is given.
                Assert.Empty(serverList)
            End Sub)
    End Sub

    <Fact>
    Public Sub ClientChecksumsDecideWhenGiven()
        Dim folder = Isolated.NewFolder()
        Isolated.InFolder(folder,
            Sub()
                Dim serverList As New ArrayList From {
                    Listed(".\ClientInstall\A.dll", 10UI),
                    Listed(".\ClientInstall\B.dll", 20UI),
                    Listed(".\ClientInstallCenterSpecific\ABCDEF12\C.dll", 30UI)}
                ' Client keys omit the server folder, so .\A.dll stands for .\ClientInstall\A.dll.
                ' The center folder ABCDEF12 equals the first two groups of the key
                ' "ABCD-EF12-3456" without dashes.
                Dim client As New Dictionary(Of String, UInteger) From {{".\A.dll", 10UI}, {".\B.dll", 21UI}, {".\C.dll", 30UI}}
                Dim result = New FileManagement().GetListOfClientFilesThatNeedUpdating(serverList, client, "ABCD-EF12-3456")
                ' Only B.dll differs (20 on the server, 21 on the client).
                Assert.Equal({".\ClientInstall\B.dll"}, result.Select(Function(f) f.Filename))
                ' The client dictionary is emptied too.
                Assert.Empty(client)
            End Sub)
        ' A missing server list is an ArgumentException, not an empty result.
        Assert.Throws(Of ArgumentException)(Function() New FileManagement().GetListOfClientFilesThatNeedUpdating(Nothing, New Dictionary(Of String, UInteger), Nothing))
    End Sub

    <Fact>
    Public Sub CriticalFilesComeLast()
        Dim files = New List(Of FileList) From {
            Listed(".\ClientInstall\Zalnevel.exe.zip", 0UI),
            Listed(".\ClientInstall\Other.dll", 0UI),
            Listed(".\ClientInstall\Zalnevel.Licensing.dll", 0UI),
            Listed(".\ClientInstall\Zalnevel.Reports.Custom.dll", 0UI),
            Listed(".\ClientInstall\Zalnevel.Reports.dll", 0UI),
            Listed(".\ClientInstall\Sub\Deep.dll", 0UI)}
        ' Expected order: Zalnevel.Licensing.dll, then Zalnevel.exe.zip, then Zalnevel.Reports.dll
        ' before Zalnevel.Reports.Custom.dll, then other files, with the file in a subfolder last.
        files.Sort(AddressOf New FileManagement().FileListPrecedenceCompare)
        Assert.Equal({".\ClientInstall\Zalnevel.Licensing.dll", ".\ClientInstall\Zalnevel.exe.zip",
                      ".\ClientInstall\Zalnevel.Reports.dll", ".\ClientInstall\Zalnevel.Reports.Custom.dll",
                      ".\ClientInstall\Other.dll", ".\ClientInstall\Sub\Deep.dll"}, files.Select(Function(f) f.Filename))
    End Sub

End Class
