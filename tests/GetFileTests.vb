Imports Xunit

<Collection("Update service")>
Public Class GetFileTests

    Private Const ZipURL As String = "http://localhost/updates/Demo-2.0-docs.zip"

    ''' <summary>
    ''' Each download goes to a fresh temp folder, so the tests never write over one another's
    ''' files. A DoDownload that reports failure fails the test here.
    ''' </summary>
    Private Shared Function Download(ByVal fetcher As GetFile) As Byte()
        Dim file As String = IO.Path.Combine(ServiceFixture.NewFolder(), "download")
        Assert.True(fetcher.DoDownload(file))
        Return IO.File.ReadAllBytes(file)
    End Function

    <Fact>
    Public Sub ARangeDownloadHoldsJustThatPart()
        Dim whole() As Byte = Download(New GetFile(ZipURL))
        Dim part() As Byte = Download(New GetFile(ZipURL, 10, 109))
        Assert.Equal(whole.Skip(10).Take(100), part)
    End Sub

    <Fact>
    Public Sub AProxyFetchesAUrlWhoseHostDoesNotResolve()
        Dim throughProxy As New GetFile("http://updates.invalid/updates/Demo-2.0-docs.zip")
        throughProxy.UseProxy = True
        throughProxy.ProxyAddress = "localhost"
        throughProxy.ProxyPort = 80
        Assert.Equal(Download(New GetFile(ZipURL)), Download(throughProxy))
    End Sub

    <Fact>
    Public Sub AMissingFileFails()
        Dim fetcher As New GetFile("http://localhost/updates/missing.zip")
        Dim reason As String = Nothing
        AddHandler fetcher.Failed, Sub(id, why) reason = why
        Assert.False(fetcher.DoDownload(IO.Path.Combine(ServiceFixture.NewFolder(), "missing.zip")))
        Assert.Contains("404", reason)
    End Sub

    <Fact>
    Public Sub StoppingADownloadLeavesItPartial()
        Dim fetcher As New GetFile(ZipURL)
        Dim leftPartial As Boolean = False
        ' StopDownload is called as soon as the total size is announced. The test expects
        ' DoDownload to report failure and PartialComplete to be raised.
        AddHandler fetcher.BytesToDownload, Sub(id, total) fetcher.StopDownload()
        AddHandler fetcher.PartialComplete, Sub(id, total) leftPartial = True
        Assert.False(fetcher.DoDownload(IO.Path.Combine(ServiceFixture.NewFolder(), "stopped.zip")))
        Assert.True(leftPartial)
    End Sub

    ' Answers a HEAD and then a GET on a port of its own with the header given, the GET also with the body,
    ' closing each connection after its answer; returns the URL of the file it serves.
    Private Shared Function Serve(ByVal header As String, ByVal body As String) As String
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim answer As Threading.ThreadStart = Sub()
                                                  ' Header already ends in CRLF, so the added CRLF
                                                  ' makes the blank line that ends the head. The first
                                                  ' reply answers the HEAD, and the second adds the
                                                  ' body for the GET.
                                                  For Each reply As String In {header & vbCrLf, header & vbCrLf & body}
                                                      Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                                                          ' A single read of up to 4096 bytes takes in the
                                                          ' request, whose content is not looked at.
                                                          client.GetStream().Read(New Byte(4095) {}, 0, 4096)
                                                          ' Using reply.Length as the byte count holds because
                                                          ' ASCII gives one byte per character.
                                                          client.GetStream().Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                                                      End Using
                                                  Next
                                                  listener.Stop()
                                              End Sub
        Call New Threading.Thread(answer) With {.IsBackground = True}.Start()
        Return "http://localhost:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/file.zip"
    End Function

    ' Whether DoDownload told of success, and what it wrote; it must end within ten seconds.
    Private Shared Function Fetch(ByVal url As String) As Tuple(Of Boolean, String)
        Dim file As String = IO.Path.Combine(ServiceFixture.NewFolder(), "download")
        ' Running on a task lets a DoDownload that never returns fail the test after 10000 ms
        ' instead of hanging it.
        Dim download = Threading.Tasks.Task.Run(Function() New GetFile(url).DoDownload(file))
        Assert.True(download.Wait(10000), "DoDownload did not end")
        Return Tuple.Create(download.Result, IO.File.ReadAllText(file))
    End Function

    <Fact>
    Public Sub AUrlThatNamesAPortIsFetchedFromThatPortAlsoBehindAHeaderLongerThanOneRead()
        Assert.Equal(Tuple.Create(True, "0123456789"), Fetch(Serve("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 10" & vbCrLf, "0123456789")))
        ' The 1500 x characters make the head about 1550 bytes long, so, as the test's name has
        ' it, it spans more than one read.
        Dim longHeader As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 10" & vbCrLf & "X-Padding: " & New String("x"c, 1500) & vbCrLf
        Assert.Equal(Tuple.Create(True, "0123456789"), Fetch(Serve(longHeader, "0123456789")))
    End Sub

    <Fact>
    Public Sub AnAnswerCutShortOrWithoutItsLengthIsNoSuccess()
        ' The reply declares 100 bytes but closes after 10. Below, with no Content-Length at all,
        ' the same 10 bytes must not count as success either.
        Assert.False(Fetch(Serve("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 100" & vbCrLf, "0123456789")).Item1)
        Assert.False(Fetch(Serve("HTTP/1.1 200 OK" & vbCrLf, "0123456789")).Item1)
    End Sub

    <Fact>
    Public Sub ResponseHeaderReadsTheStatusLineAndFields()
        Dim header As New ResponseHeader("HTTP/1.1 206 Partial Content" & vbCrLf & "Content-Length: 100" & vbCrLf & "Accept-Ranges: bytes")
        Assert.Equal(ResponseStatus.enumStatusCode.Partial_Content, header.Status.StatusCode)
        Assert.Equal("Partial Content", header.Status.StatusReason)
        ' The field is asked for in lower case but was sent as Content-Length, so lookup must
        ' ignore case.
        Assert.Equal("100", header.HeaderField("content-length"))
    End Sub

End Class
