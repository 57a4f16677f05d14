Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Downloads one URL into a file by writing HTTP/1.1 requests directly on a TCP socket.
''' GetHeaderInformation sends a HEAD request first, which also resolves the endpoint. DoDownload
''' then sends the GET and copies every byte after the header terminator into the file. Progress and
''' results go out through the events, each tagged with UniqueID.
''' </summary>
Public Class GetFile

    ' Events that show the progress of the download
    Public Event PartialComplete(ByVal intUniqueID As Integer, ByVal intTotalBytes As Integer)
    ''' <summary>
    ''' The total is the count of body bytes written, not including header bytes.
    ''' </summary>
    Public Event Completed(ByVal intUniqueID As Integer, ByVal intTotalBytes As Integer)
    ''' <summary>
    ''' Raised with a text reason; when the download throws after some body bytes were written,
    ''' PartialComplete is raised instead.
    ''' </summary>
    Public Event Failed(ByVal intUniqueID As Integer, ByVal strReason As String)
    ''' <summary>
    ''' Raised only for reads that come after the header block; body bytes that arrive in the same
    ''' read as the header are counted but not reported here.
    ''' </summary>
    Public Event BytesRecieved(ByVal intUniqueID As Integer, ByVal intBytes As Integer, ByVal intTotalBytes As Integer)
    ''' <summary>
    ''' Carries the Content-Length value taken from the GET response header.
    ''' </summary>
    Public Event BytesToDownload(ByVal intUniqueID As Integer, ByVal intTotalBytes As Integer)

    ''' <summary>
    ''' Range makes DoDownload add a Range header and expect status 206 instead of 200.
    ''' </summary>
    Public Enum Request_Type
        Entire ' Get the entire file
        Range  ' Get a partial file

    End Enum

    ''' <summary>
    ''' Set by GetHeaderInformation through SetServerIPEndPoint; DoDownload connects to it, and
    ''' DoDownload calls GetHeaderInformation itself first.
    ''' </summary>
    Private mepServer As IPEndPoint
    ''' <summary>
    ''' Set by StopDownload and polled by DoDownload before each Receive; DoDownload clears it at
    ''' the start of every run.
    ''' </summary>
    Private mboolShouldStop As Boolean = False

    ' Variables that get set for each file download
    Private mstrURL As String = ""
    Private mstrDestinationFile As String = ""
    Private mintUniqueID As Integer = -1
    Private mrtRequestType As Request_Type = Request_Type.Entire
    ''' <summary>
    ''' Range bounds are sent as written, as inclusive byte offsets; 0 and 1023 ask for the first
    ''' 1024 bytes.
    ''' </summary>
    Private mintRangeStart As Integer = -1
    Private mintRangeEnd As Integer = -1

    ' Internal variables to this class instance
    Private mboolUsingProxy As Boolean = False
    Private mstrProxyAddress As String = ""
    Private mintProxyPort As Integer = 80
    ''' <summary>
    ''' Host part of the URL, filled in by GetHeaderInformation and sent as the Host header; it
    ''' keeps any ":port" suffix.
    ''' </summary>
    Private mstrWWWServer As String = ""
    ''' <summary>
    ''' One instance serves both requests: it holds the parsed HEAD response first, and is then
    ''' reparsed with the GET response header.
    ''' </summary>
    Private mResponseHeader As New ResponseHeader

    Public Property URL() As String
        Get
            Return mstrURL
        End Get
        Set(ByVal Value As String)
            mstrURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays empty until GetHeaderInformation has run.
    ''' </summary>
    Public ReadOnly Property WWWServer() As String
        Get
            Return mstrWWWServer
        End Get
    End Property

    Public Property DestinationFile() As String
        Get
            Return mstrDestinationFile
        End Get
        Set(ByVal Value As String)
            mstrDestinationFile = Value
        End Set
    End Property

    Public Property UniqueID() As Integer
        Get
            Return mintUniqueID
        End Get
        Set(ByVal Value As Integer)
            mintUniqueID = Value
        End Set
    End Property

    Public Property RequestType() As Request_Type
        Get
            Return mrtRequestType
        End Get
        Set(ByVal Value As Request_Type)
            mrtRequestType = Value
        End Set
    End Property

    Public Property RangeStart() As Integer
        Get
            Return mintRangeStart
        End Get
        Set(ByVal Value As Integer)
            mintRangeStart = Value
        End Set
    End Property

    Public Property RangeEnd() As Integer
        Get
            Return mintRangeEnd
        End Get
        Set(ByVal Value As Integer)
            mintRangeEnd = Value
        End Set
    End Property

    Public ReadOnly Property ResponseHeader() As ResponseHeader
        Get
            Return mResponseHeader
        End Get
    End Property

    Public Property UseProxy() As Boolean
        Get
            Return mboolUsingProxy
        End Get
        Set(ByVal Value As Boolean)
            mboolUsingProxy = Value
        End Set
    End Property

    Public Property ProxyAddress() As String
        Get
            Return mstrProxyAddress
        End Get
        Set(ByVal Value As String)
            mstrProxyAddress = Value
        End Set
    End Property

    Public Property ProxyPort() As Integer
        Get
            Return mintProxyPort
        End Get
        Set(ByVal Value As Integer)
            mintProxyPort = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal strURL As String)

        mstrURL = strURL
        mrtRequestType = Request_Type.Entire

    End Sub

    ''' <summary>
    ''' Chains to the URL constructor, then overrides its Entire setting with Range.
    ''' </summary>
    Public Sub New(ByVal strURL As String, ByVal intRangeStart As Integer, ByVal intRangeEnd As Integer)

        Me.New(strURL)

        mintRangeStart = intRangeStart
        mintRangeEnd = intRangeEnd

        mrtRequestType = Request_Type.Range

    End Sub

    ''' <summary>
    ''' Sets the destination and runs the parameterless download; the destination stays set for
    ''' later calls.
    ''' </summary>
    Public Overloads Function DoDownload(ByVal strDestinationFile As String) As Boolean

        mstrDestinationFile = strDestinationFile

        Return DoDownload()

    End Function

    ''' <summary>
    ''' Runs HEAD, opens the file, sends the GET, then copies the body until Content-Length bytes
    ''' are written. It returns True only on the path that raises Completed; every other exit
    ''' returns False.
    ''' </summary>
    Public Overloads Function DoDownload() As Boolean

        ' Clears any earlier StopDownload request so it cannot cancel this new run.
        mboolShouldStop = False

        Dim intDownloadedBytes As Integer = 0
        Dim intTotalBytes As Integer = 0

        If mstrDestinationFile = "" Then
            RaiseEvent Failed(mintUniqueID, "No Destination File was specified")
            Return False
        End If

        If Not (GetHeaderInformation()) Then
            RaiseEvent Failed(mintUniqueID, "Failed to retrieve header information")
            Return False
        End If

        ' The HEAD response must be 200 even for a ranged request; this is checked before the
        ' destination file is created.
        If mResponseHeader.Status.StatusCode <> ResponseStatus.enumStatusCode.OK Then
            RaiseEvent Failed(mintUniqueID, "Response Status was not as expected (Status Code = " & CStr(mResponseHeader.Status.StatusCodeValue) & ") when getting only Header Information")
            Return False
        End If

        If mrtRequestType = Request_Type.Range Then

            ' NameValueCollection lookups ignore case. A missing header returns Nothing, and the
            ' download goes ahead; only an explicit "none" stops it.
            Dim strAcceptRanges As String = Me.ResponseHeader.HeaderField.Item("Accept-Ranges")

            If strAcceptRanges IsNot Nothing AndAlso strAcceptRanges.ToUpper = "NONE" Then
                RaiseEvent Failed(mintUniqueID, "The server does not accept range values")
                Return False
            End If

        End If

        Dim fs As FileStream
        Try
            ' FileMode.Create empties any existing file; it happens before connecting, so a failed
            ' connection leaves an empty file.
            fs = New FileStream(mstrDestinationFile, FileMode.Create, FileAccess.Write)
        Catch err As Exception
            RaiseEvent Failed(mintUniqueID, "Filestream at destination = " & mstrDestinationFile & " failed to be created")
            Return False
        End Try

        Dim s As Socket = Nothing

        Try

            s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Connect throws when the endpoint is unreachable, which lands in the Catch below.
            s.Connect(mepServer)

            If s Is Nothing Then
                RaiseEvent Failed(mintUniqueID, "Socket Failed to Initialise!")
                fs.Flush()
                fs.Close()
                fs = Nothing
                Return False
            End If

            Dim boolConnected As Boolean = s.Connected

            If boolConnected Then

                Dim strRequest As String = "GET "
                strRequest &= mstrURL
                strRequest &= " HTTP/1.1" & vbCrLf

                strRequest &= "Host: " & mstrWWWServer & vbCrLf

                If Me.mrtRequestType = Request_Type.Range Then
                    strRequest &= "Range: bytes=" & CStr(mintRangeStart) & "-" & CStr(mintRangeEnd) & vbCrLf
                End If

                ' This blank line ends the header block.
                strRequest &= vbCrLf

                Dim bytearrayRequest As Byte()
                bytearrayRequest = Encoding.ASCII.GetBytes(strRequest)

                s.Send(bytearrayRequest)

                Dim bytearrayRead As Byte()
                bytearrayRead = New [Byte](1023) {}

                Dim boolHeaderRecieved As Boolean = False
                Dim boolReadComplete As Boolean

                Dim strHeaderString As String = ""
                Dim intContentLength As Integer = 0

                While Not boolReadComplete

                    ' The stop flag is seen only between reads, so a Receive that is blocked
                    ' delays it; the bytes written so far remain in the file.
                    If mboolShouldStop = True Then
                        s.Shutdown(SocketShutdown.Both)
                        s.Close()
                        s = Nothing
                        fs.Flush()
                        fs.Close()
                        fs = Nothing
                        RaiseEvent PartialComplete(mintUniqueID, intDownloadedBytes)
                        Return False
                    End If

                    Dim intReadBytes As Integer = s.Receive(bytearrayRead)
                    ' A return of 0 means the peer closed the connection. Throwing sends it to the
                    ' Catch, which reports PartialComplete if any body bytes were written.
                    If intReadBytes = 0 Then Throw New IOException("The server closed the connection before the whole file was sent")

                    If boolHeaderRecieved = False Then

                        Dim intHeaderIndex As Integer

                        ' The terminator is searched for in this read only. intHeaderIndex is an
                        ' offset into bytearrayRead, and the body write below relies on that.
                        intHeaderIndex = Encoding.ASCII.GetString(bytearrayRead, 0, intReadBytes).IndexOf(vbCrLf & vbCrLf)

                        If intHeaderIndex >= 0 Then

                            ' The header text is all earlier header reads plus this read, up to
                            ' the terminator.
                            strHeaderString &= (Encoding.ASCII.GetString(bytearrayRead, 0, intReadBytes)).Substring(0, intHeaderIndex)

                            ' Setting HeaderString reparses it, replacing the HEAD results in
                            ' mResponseHeader.
                            mResponseHeader.HeaderString = strHeaderString

                            boolHeaderRecieved = True

                            Select Case mrtRequestType

                                Case Request_Type.Entire
                                    If mResponseHeader.Status.StatusCode <> ResponseStatus.enumStatusCode.OK Then
                                        RaiseEvent Failed(mintUniqueID, "Response Status was not as expected (Status Code = " & CStr(mResponseHeader.Status.StatusCodeValue) & ")")
                                        s.Shutdown(SocketShutdown.Both)
                                        s.Close()
                                        s = Nothing
                                        fs.Flush()
                                        fs.Close()
                                        fs = Nothing
                                        Return False
                                    End If
                                Case Request_Type.Range
                                    If mResponseHeader.Status.StatusCode <> ResponseStatus.enumStatusCode.Partial_Content Then
                                        RaiseEvent Failed(mintUniqueID, "Response Status was not as expected (Status Code = " & CStr(mResponseHeader.Status.StatusCodeValue) & ")")
                                        s.Shutdown(SocketShutdown.Both)
                                        s.Close()
                                        s = Nothing
                                        fs.Flush()
                                        fs.Close()
                                        fs = Nothing
                                        Return False
                                    End If

                            End Select

                            ' Content-Length is the loop's only end condition; without it the
                            ' download throws into the Catch.
                            If mResponseHeader.HeaderField.Item("Content-Length") Is Nothing Then Throw New ProtocolViolationException("The response does not give its Content-Length")
                            ' A non-numeric value makes CType throw, which is handled by the
                            ' Catch.
                            intContentLength = CType(mResponseHeader.HeaderField.Item("Content-Length"), Integer)

                            RaiseEvent BytesToDownload(mintUniqueID, intContentLength)

                            ' The body starts 4 bytes past the index, skipping CRLFCRLF. For
                            ' example, a 1024-byte read with the terminator at 300 writes bytes
                            ' 304 to 1023, which is 720 bytes.
                            If intReadBytes - (intHeaderIndex + 4) <> 0 Then
                                fs.Write(bytearrayRead, intHeaderIndex + 4, intReadBytes - (intHeaderIndex + 4))
                            End If

                            ' This may add zero when the read ended right at the header
                            ' terminator.
                            intDownloadedBytes += (intReadBytes - (intHeaderIndex + 4))

                        Else

                            strHeaderString &= (Encoding.ASCII.GetString(bytearrayRead, 0, intReadBytes))

                        End If

                    Else

                        fs.Write(bytearrayRead, 0, intReadBytes)
                        intDownloadedBytes += intReadBytes
                        RaiseEvent BytesRecieved(mintUniqueID, intReadBytes, intDownloadedBytes)

                    End If

                    ' The check uses >= so that a read going past Content-Length still ends the
                    ' loop.
                    If boolHeaderRecieved AndAlso intDownloadedBytes >= intContentLength Then
                        boolReadComplete = True
                    End If

                End While

            End If

            ' This normal close path also runs when the socket never connected.
            s.Shutdown(SocketShutdown.Both)
            s.Close()
            s = Nothing

            fs.Flush()
            fs.Close()
            fs = Nothing


            ' When the socket was not connected, no request was sent and the created file is left
            ' empty.
            If Not (boolConnected) Then
                RaiseEvent Failed(mintUniqueID, "Socket Failed to Connect to Server!")
                Return False
            End If

        Catch e As Exception

            ' Shutdown on a broken socket can throw; that is swallowed so the file still gets
            ' closed.
            If Not (s Is Nothing) Then

                Try
                    s.Shutdown(SocketShutdown.Both)
                    s.Close()
                Catch err As Exception
                End Try

                s = Nothing
            End If

            fs.Flush()
            fs.Close()
            fs = Nothing

            ' Any body bytes written turn the error into PartialComplete; otherwise Failed is
            ' raised with the exception message.
            If intDownloadedBytes > 0 Then
                RaiseEvent PartialComplete(mintUniqueID, intDownloadedBytes)
            Else
                RaiseEvent Failed(mintUniqueID, "Total Failure " & " - " & e.Message)
            End If

            Return False

        End Try

        RaiseEvent Completed(mintUniqueID, intDownloadedBytes)
        Return True

    End Function

    ''' <summary>
    ''' Only sets the flag. DoDownload then closes both streams, raises PartialComplete and returns
    ''' False before its next Receive.
    ''' </summary>
    Public Sub StopDownload()
        mboolShouldStop = True
    End Sub

    ''' <summary>
    ''' Finds the host, sets the endpoint, sends HEAD, reads until CRLFCRLF or until the connection
    ''' closes, then parses the result into mResponseHeader. Failures return False without raising
    ''' any event.
    ''' </summary>
    Public Function GetHeaderInformation() As Boolean

        ' Get the WWW domain from the URL (everything between :// and the next /)
        mstrWWWServer = GetWWWDomainNameFromURL(mstrURL)
        If mstrWWWServer = "" Then
            Return False
        End If

        ' If we are using a proxy, change the endpoint to be the proxy and do not reference the WWW server until reading the header/ 
        If mboolUsingProxy = True Then
            ' With a proxy the socket goes to the proxy, while the Host header still names the WWW
            ' server.
            If Not (SetServerIPEndPoint(mstrProxyAddress, mintProxyPort)) Then
                Return False
            End If
        Else
            ' Get the IP address of the WWW domain and create the endpoint
            If Not (SetServerIPEndPoint(mstrWWWServer, 80)) Then
                Return False
            End If
        End If

        Dim strResponseHeader As String = ""

        ' Get the entire response header only (no content)
        Dim s As Socket = Nothing

        Try

            s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            s.Connect(mepServer)

            If s Is Nothing Then
                Return False
            End If

            Dim boolConnected As Boolean = s.Connected

            If boolConnected Then

                Dim strHead As String = "HEAD "
                strHead &= mstrURL
                strHead &= " HTTP/1.1" & vbCrLf

                strHead &= "Host: " & mstrWWWServer & vbCrLf

                strHead &= vbCrLf

                Dim bytearrayHead As Byte()
                bytearrayHead = Encoding.ASCII.GetBytes(strHead)

                s.Send(bytearrayHead)

                Dim bytearrayRead As Byte()
                bytearrayRead = New [Byte](1023) {}

                Dim boolReadComplete As Boolean = False

                While Not boolReadComplete

                    Dim i As Integer = s.Receive(bytearrayRead)
                    strResponseHeader &= Encoding.ASCII.GetString(bytearrayRead, 0, i)

                    ' A read of 0 bytes means the server closed the connection; whatever text
                    ' arrived before that is parsed.
                    If i = 0 OrElse strResponseHeader.Contains(vbCrLf & vbCrLf) Then
                        boolReadComplete = True
                    End If

                End While

            End If

            s.Shutdown(SocketShutdown.Both)
            s.Close()
            s = Nothing


            If Not (boolConnected) Then
                Return False
            End If

        Catch e As Exception

            If Not (s Is Nothing) Then

                Try
                    s.Shutdown(SocketShutdown.Both)
                    s.Close()
                Catch err As Exception
                End Try

                s = Nothing

            End If

            Return False

        End Try

        ' Reached only on success, so a failed call leaves the previous header contents in place.
        mResponseHeader.HeaderString = strResponseHeader

        Return True

    End Function

    ''' <summary>
    ''' Resolves the host to an IPv4 endpoint and stores it in mepServer. Any exception, including a
    ''' DNS failure, gives False.
    ''' </summary>
    Private Function SetServerIPEndPoint(ByVal strServer As String, ByVal intPort As Integer) As Boolean

        Try
            ' A port in the server name ("host:port") takes the place of the one given
            Dim uriServer As New Uri("http://" & strServer)
            ' DnsSafeHost gives the host without its port, so "host:8080" resolves as "host".
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(uriServer.DnsSafeHost)

            ' Only IPv4 is taken because the sockets are InterNetwork. If there is none, Find
            ' returns Nothing, the IPEndPoint constructor throws, and the result is False.
            Dim ipv4Server As IPAddress = Array.Find(hostEntry.AddressList, Function(address) address.AddressFamily = AddressFamily.InterNetwork)
            ' For example, "example.com:8080" gives port 8080, while "example.com" gives intPort.
            mepServer = New IPEndPoint(ipv4Server, If(uriServer.IsDefaultPort, intPort, uriServer.Port))

        Catch err As Exception
            Return False
        End Try

        Return True

    End Function

    Private Function GetWWWDomainNameFromURL(ByVal strURL As String) As String

        Dim re As New Regex("(?<proto>\w+)://(?<wwwdomain>[^/]+)", RegexOptions.Compiled)

        If re.Match(strURL).Success Then
            Return re.Match(strURL).Result("${wwwdomain}")
        End If

        Return ""

    End Function


End Class
