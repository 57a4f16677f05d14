' Stand-in for the product update service and the web server that holds its update files, so that
' UpdateChecker can be tried and tested on one machine. It is not the real service: it answers the
' two SOAP operations that productupdateservice.updates calls from catalog.xml, and serves over
' plain HTTP the update files (each folder under updates/, zipped at start) and the pages under pages/.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Zip

Public Class UpdateServer

    Private Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ServiceNamespace As String = "http://www.gartano.com/productupdatesservice/updates"
    Private Const ServicePath As String = "/productupdatesservice/updates.asmx"

    Private ReadOnly _catalog As New XmlDocument
    Private ReadOnly _files As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _calls As New List(Of String)
    Private ReadOnly _listener As TcpListener

    Public Sub New(ByVal dataFolder As String, ByVal port As Integer)
        _catalog.Load(Path.Combine(dataFolder, "catalog.xml"))
        For Each page As String In Directory.GetFiles(Path.Combine(dataFolder, "pages"))
            _files("/pages/" & Path.GetFileName(page)) = File.ReadAllBytes(page)
        Next
        For Each folder As String In Directory.GetDirectories(Path.Combine(dataFolder, "updates"))
            Dim zip As New MemoryStream
            Call New FastZip().CreateZip(zip, folder, True, "", "")
            _files("/updates/" & Path.GetFileName(folder) & ".zip") = zip.ToArray()
        Next
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ' The SOAP calls received so far, as "Operation(product, version)".
    Public Function Calls() As String()
        SyncLock _calls
            Return _calls.ToArray()
        End SyncLock
    End Function

    Public Sub Start()
        _listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptConnections)
        acceptThread.IsBackground = True
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptConnections()
        Try
            Do
                Dim client As TcpClient = _listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(AddressOf Serve, client)
            Loop
        Catch ex As SocketException
            ' Stop closes the listener.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal state As Object)
        Using client As TcpClient = CType(state, TcpClient)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim lines() As String = ReadHead(stream).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim requestLine() As String = lines(0).Split(" "c)
                Dim method As String = requestLine(0)
                Dim headers As New Specialized.NameValueCollection
                For Each line As String In lines.Skip(1)
                    headers(line.Substring(0, line.IndexOf(":"c)).Trim()) = line.Substring(line.IndexOf(":"c) + 1).Trim()
                Next
                ' A proxy receives the whole URL in the request line; it is served by its path.
                Dim requestPath As String = requestLine(1)
                If Not requestPath.StartsWith("/") Then requestPath = New Uri(requestPath).AbsolutePath
                Console.WriteLine(method & " " & requestLine(1))

                If method = "POST" AndAlso requestPath.Equals(ServicePath, StringComparison.OrdinalIgnoreCase) Then
                    If headers("Expect") IsNot Nothing Then WriteText(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    ' The body is read by its Content-Length alone; a chunked request body, which
                    ' an HTTP/1.1 server would decode, is not read here.
                    Dim body(CInt(headers("Content-Length")) - 1) As Byte
                    Dim received As Integer = 0
                    While received < body.Length
                        received += stream.Read(body, received, body.Length - received)
                    End While
                    Respond(stream, method, "200 OK", "text/xml; charset=utf-8", Answer(body, headers("Host")), "")
                ElseIf Not _files.ContainsKey(requestPath) Then
                    Respond(stream, method, "404 Not Found", "text/plain", Encoding.ASCII.GetBytes("Not found"), "")
                ElseIf headers("Range") Is Nothing Then
                    Respond(stream, method, "200 OK", ContentType(requestPath), _files(requestPath), "")
                Else
                    ' "bytes=first-last", last left out meaning to the end.
                    Dim content() As Byte = _files(requestPath)
                    Dim bounds() As String = headers("Range").Substring("bytes=".Length).Split("-"c)
                    ' Only the forms first-last and first- are read here; a suffix range such as
                    ' bytes=-500, which HTTP defines as the last 500 bytes, makes CInt throw on
                    ' the empty first bound, and the connection then closes with no answer.
                    Dim first As Integer = CInt(bounds(0))
                    Dim last As Integer = If(bounds(1) = "", content.Length - 1, Math.Min(CInt(bounds(1)), content.Length - 1))
                    Dim part(last - first) As Byte
                    Array.Copy(content, first, part, 0, part.Length)
                    Respond(stream, method, "206 Partial Content", ContentType(requestPath), part,
                            "Content-Range: bytes " & first & "-" & last & "/" & content.Length & vbCrLf)
                End If
            Catch ex As Exception
                ' The client went away, or sent what this stand-in does not read.
                Console.WriteLine("  " & ex.Message)
            End Try
        End Using
    End Sub

    Private Function Answer(ByVal body() As Byte, ByVal host As String) As Byte()
        Dim request As New XmlDocument
        request.LoadXml(Encoding.UTF8.GetString(body))
        Dim operation As XmlNode = request.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/*")
        Dim arguments As XmlNodeList = operation.SelectNodes("*")
        Dim productName As String = arguments(0).InnerText
        Dim productVersion As String = arguments(1).InnerText
        SyncLock _calls
            _calls.Add(operation.LocalName & "(" & productName & ", " & productVersion & ")")
        End SyncLock

        Dim product As XmlElement = Nothing
        For Each candidate As XmlElement In _catalog.DocumentElement.SelectNodes("product")
            If candidate.GetAttribute("name") = productName Then product = candidate
        Next
        Dim askedVersion As Version = Nothing
        Dim isNewer As Boolean = product IsNot Nothing AndAlso Version.TryParse(productVersion, askedVersion) _
            AndAlso New Version(product.GetAttribute("version")) > askedVersion

        Dim output As New MemoryStream
        Using writer As XmlWriter = XmlWriter.Create(output, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            writer.WriteStartElement("soap", "Envelope", SoapNamespace)
            writer.WriteStartElement("soap", "Body", SoapNamespace)
            writer.WriteStartElement(operation.LocalName & "Response", ServiceNamespace)
            writer.WriteStartElement(operation.LocalName & "Result", ServiceNamespace)
            If operation.LocalName = "IsProductUpdateAvailable" Then
                writer.WriteString(If(isNewer, "true", "false"))
            ElseIf product IsNot Nothing Then
                Dim files As XmlNodeList = product.SelectNodes("file")
                writer.WriteElementString("UpdateDescripton", ServiceNamespace, product.GetAttribute("description"))
                writer.WriteElementString("UpdateVersion", ServiceNamespace, product.GetAttribute("version"))
                writer.WriteElementString("UpdateContentURL", ServiceNamespace, "http://" & host & "/pages/" & product.GetAttribute("page"))
                writer.WriteStartElement("UpdateFiles", ServiceNamespace)
                For Each file As XmlNode In files
                    writer.WriteElementString("string", ServiceNamespace, "http://" & host & "/updates/" & file.InnerText & ".zip")
                Next
                writer.WriteEndElement()
                writer.WriteStartElement("CRCFiles", ServiceNamespace)
                For Each file As XmlNode In files
                    Dim crc As New Crc32
                    crc.Update(_files("/updates/" & file.InnerText & ".zip"))
                    writer.WriteElementString("string", ServiceNamespace, crc.Value.ToString("X8"))
                Next
                writer.WriteEndElement()
            End If
            writer.WriteEndDocument()
        End Using
        Return output.ToArray()
    End Function

    Private Shared Function ContentType(ByVal requestPath As String) As String
        Return If(requestPath.EndsWith(".zip", StringComparison.OrdinalIgnoreCase), "application/zip", "text/html")
    End Function

    ' Reads the request line and header fields, up to and including the blank line.
    Private Shared Function ReadHead(ByVal stream As NetworkStream) As String
        Dim head As New StringBuilder
        Do Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Throw New IOException("Connection closed before the request was read")
            head.Append(ChrW(value))
        Loop
        Return head.ToString()
    End Function

    Private Shared Sub Respond(ByVal stream As NetworkStream, ByVal method As String, ByVal status As String, ByVal type As String, ByVal content() As Byte, ByVal extraHeaders As String)
        ' Every answer closes its connection, so unlike a keep-alive HTTP/1.1 server, each request
        ' here needs a connection of its own.
        WriteText(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & type & vbCrLf & "Content-Length: " & content.Length & vbCrLf &
                  "Accept-Ranges: bytes" & vbCrLf & extraHeaders & "Connection: close" & vbCrLf & vbCrLf)
        If method <> "HEAD" Then stream.Write(content, 0, content.Length)
    End Sub

    Private Shared Sub WriteText(ByVal stream As NetworkStream, ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Class
