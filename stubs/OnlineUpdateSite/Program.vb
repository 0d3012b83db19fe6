' Stand-in for the vendor's online update site (www.vendor-online.example, http port 80), which
' cannot be had here. A hosts entry of the machine points that name at 127.0.0.1.
'  /Update/update_v10.aspx        the log-on of a company and database to the update service, an
'                                 entitlement check: always refused through the Err/ErrMsg headers.
'  /Update/update_v10_list.aspx   the list of update files, computed from the folder given on the
'                                 command line (relative path, size and CRC-32 of each file).
'  /Update/updatefinished.aspx    takes the notice that an update finished (HID, BID, VER).
'
' Usage: OnlineUpdateSite.exe <folder of update files> [<host name>]

Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Zalnevel

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 OrElse Not Directory.Exists(args(0)) Then
            Console.Error.WriteLine("Usage: OnlineUpdateSite.exe <folder of update files> [<host name>]")
            Return 2
        End If
        Dim folder = Path.GetFullPath(args(0))
        Dim host = If(args.Length > 1, args(1), "www.vendor-online.example")

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://{host}:80/")
        listener.Start()
        Console.WriteLine($"Online update site stand-in: http://{host}:80/ serving the update list of {folder}")
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context, folder)
            Catch ex As Exception
                Console.Error.WriteLine("Request failed: " & ex.Message)
            Finally
                context.Response.Close()
            End Try
        Loop
    End Function

    Private Sub Answer(context As HttpListenerContext, folder As String)
        Dim form As Specialized.NameValueCollection
        Using reader As New StreamReader(context.Request.InputStream)
            form = Web.HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        Dim response = context.Response
        Select Case context.Request.Url.AbsolutePath.TrimStart("/"c).ToLowerInvariant()
            Case "update/update_v10.aspx"
                response.Headers("Err") = "4100"
                response.Headers("ErrMsg") = $"Company {form("BID")} is not entitled to online updates: this update site grants no updates."
            Case "update/update_v10_list.aspx"
                Dim bytes = UpdateList(folder)
                response.ContentType = "text/xml"
                response.OutputStream.Write(bytes, 0, bytes.Length)
            Case "update/updatefinished.aspx"
                Console.WriteLine($"Update finished: HID={form("HID")} BID={form("BID")} VER={form("VER")}")
                response.Headers("Err") = "0"
            Case Else
                response.StatusCode = 404
        End Select
    End Sub

    ''' <summary>The folder's files as the XML that SerializableDictionary.ReadXml reads.</summary>
    Private Function UpdateList(folder As String) As Byte()
        Dim keySerializer As New XmlSerializer(GetType(String))
        Dim valueSerializer As New XmlSerializer(GetType(UpdateFileListItem))
        Using buffer As New MemoryStream()
            Using writer = XmlWriter.Create(buffer, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                writer.WriteStartElement("UpdateFileList")
                For Each file In Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(f) f)
                    Dim relativePath = file.Substring(folder.Length + 1).Replace("/"c, "\"c)
                    Dim item As New UpdateFileListItem With {.DeploymentPath = relativePath, .DeploymentSize = CUInt(New FileInfo(file).Length)}
                    Using stream = IO.File.OpenRead(file)
                        item.Crc32 = ChecksumHelper.CalculateCrc32(stream)
                    End Using
                    writer.WriteStartElement("item")
                    writer.WriteStartElement("key")
                    keySerializer.Serialize(writer, relativePath)
                    writer.WriteEndElement()
                    writer.WriteStartElement("value")
                    valueSerializer.Serialize(writer, item)
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
            End Using
            Return buffer.ToArray()
        End Using
    End Function

End Module
