Imports System.Reflection
Imports System.Collections.Specialized
Imports System.Xml

''' <summary>
''' Holds one file entry from the server's update list. Its UInt32 fields are not CLS-compliant,
''' which the attribute declares.
''' </summary>
<CLSCompliant(False)>
Public NotInheritable Class UpdateFileListItem
    Public DeploymentPath As String
    Public DeploymentSize As UInt32
    ''' <summary>
    ''' GetUpdateFileDifferences compares this directly with the client's reported checksum.
    ''' </summary>
    Public Crc32 As UInt32
End Class

<CLSCompliant(False)>
Public NotInheritable Class OnlineUpdate
    ''' <summary>
    ''' Posts company, database and three version strings, and returns the response body as text.
    ''' The collection's capacity of 3 is only an initial size, so all five fields fit.
    ''' </summary>
    Public Shared Function UpdateLogin(ByVal companyId As Integer, ByVal databaseId As Integer, ByVal licensingVersion As Version) As String
        Dim requestBaseUrl As String = InternetHelper.GetZalnevelOnlineUrl() & "/Update/update_v10.aspx"
        Dim formData As New Specialized.NameValueCollection(3)
        formData.Add("BID", companyId.ToString())
        formData.Add("DID", databaseId.ToString())
        ' GetCallingAssembly gives the assembly of the code that called UpdateLogin.
        ' GetExecutingAssembly on the next line gives the assembly containing this class.
        formData.Add("VER", GetAssemblyVersion(Assembly.GetCallingAssembly))
        formData.Add("LCV", GetAssemblyVersion(Assembly.GetExecutingAssembly))
        formData.Add("LCS", FormatVersion(licensingVersion))
        Dim response As Net.WebResponse = (New InternetSessionHelper).MakeWebRequest(requestBaseUrl, formData, 30000)
        Return InternetHelper.GetResponseBody(response)
    End Function

    Private Shared Function GetAssemblyVersion(ByVal assemblyToGetVersionOf As Assembly) As String
        Return FormatVersion(assemblyToGetVersionOf.GetName().Version)
    End Function

    Private Shared Function FormatVersion(ByVal versionToFormat As Version) As String
        Return String.Format("{0}.{1}.{2}", versionToFormat.Major, versionToFormat.Minor, versionToFormat.Build)
    End Function

    Private Shared Function DownloadUpdateListFromZalnevel() As SerializableDictionary(Of String, UpdateFileListItem)
        Dim requestBaseUrl As String = InternetHelper.GetZalnevelOnlineUrl() & "/Update/update_v10_list.aspx"
        Dim response As Net.WebResponse = (New InternetSessionHelper).MakeWebRequest(requestBaseUrl, 30000)
        Dim result As New SerializableDictionary(Of String, UpdateFileListItem)
        ' Closing the reader closes the response stream, and with it the connection.
        Using documentReader As XmlReader = XmlReader.Create(response.GetResponseStream(), New XmlReaderSettings With {.CloseInput = True})
            ' Fills the dictionary from the downloaded XML. Its keys are what
            ' GetUpdateFileDifferences matches against the normalised client names.
            result.ReadXml(documentReader)
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the server entries the client must fetch: files with a differing checksum, and files
    ''' the client lacks unless they are Zalnevel.Component names containing ".Custom.". Files only
    ''' the client has are ignored.
    ''' </summary>
    Public Shared Function GetUpdateFileDifferences(clientInstallFiles As List(Of MessageTypes.FileList)) As SerializableDictionary(Of String, UpdateFileListItem)
        Dim result As New SerializableDictionary(Of String, UpdateFileListItem)()
        Dim listOfUpdateFiles As Dictionary(Of String, UInt32) = New Dictionary(Of String, UInt32)(clientInstallFiles.Count) ''// Key is: library.core, Value is checksum
        For Each installFile As MessageTypes.FileList In clientInstallFiles
            ' Client names are normalised by dropping a fixed 16-character prefix and then a
            ' trailing ".zip". So 16 prefix characters followed by "Library.Core.dll.zip" are
            ' keyed "Library.Core.dll". A name shorter than 16 characters throws
            ' ArgumentOutOfRangeException, and two names that normalise to the same key make Add
            ' throw.
            Dim filePath As String = installFile.Filename.Substring(16)
            If filePath.EndsWith(".zip") Then
                filePath = filePath.Substring(0, filePath.Length - 4)
            End If
            listOfUpdateFiles.Add(filePath, installFile.Checksum)
        Next
        Dim updateListFromXml As SerializableDictionary(Of String, UpdateFileListItem) = DownloadUpdateListFromZalnevel()
        '' verify files exist on client
        For Each clientFile As String In updateListFromXml.Keys
            ' For example, a client checksum of 100 against a server Crc32 of 200 adds the entry.
            ' Equal values fall through to the last branch and are skipped.
            If listOfUpdateFiles.ContainsKey(clientFile) AndAlso listOfUpdateFiles(clientFile) <> updateListFromXml(clientFile).Crc32 Then
                result.Add(clientFile, updateListFromXml.Item(clientFile))
            ElseIf Not listOfUpdateFiles.ContainsKey(clientFile) Then
                '' file doesn't exist
                If (clientFile.StartsWith("Zalnevel.Component") AndAlso clientFile.Contains(".Custom.")) Then
                    '' skip
                Else
                    result.Add(clientFile, updateListFromXml.Item(clientFile))
                End If
            Else
                ''// We now have another set of files on the online update which are not polled for checksum differences
                '' file exists on client and has same crc
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reports a completed update on a best-effort basis. The response is closed unread and every
    ''' exception is swallowed, so callers never learn of a failure.
    ''' </summary>
    Public Shared Sub MarkUpdateFinished(ByVal historyId As Integer, ByVal companyId As Integer, ByVal newVersion As String)
        Try
            Dim requestBaseUrl As String = InternetHelper.GetZalnevelOnlineUrl() & "/Update/updatefinished.aspx"
            ''// HID - update history id on online server
            ''// BID - Company Id
            ''// VER - Updated Client Version
            Dim formData As New Specialized.NameValueCollection(3)
            formData.Add("HID", historyId.ToString())
            formData.Add("BID", companyId.ToString())
            formData.Add("VER", newVersion)

            Dim internetSession As New InternetSessionHelper()
            internetSession.MakeWebRequest(requestBaseUrl, formData, 30000).Close()
        Catch
        End Try
    End Sub


End Class
