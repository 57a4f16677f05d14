Imports Xunit

<Collection("Update service")>
Public Class GetFileTests

    Private Const ZipURL As String = "http://localhost/updates/Demo-2.0-docs.zip"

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
        AddHandler fetcher.BytesToDownload, Sub(id, total) fetcher.StopDownload()
        AddHandler fetcher.PartialComplete, Sub(id, total) leftPartial = True
        Assert.False(fetcher.DoDownload(IO.Path.Combine(ServiceFixture.NewFolder(), "stopped.zip")))
        Assert.True(leftPartial)
    End Sub

    <Fact>
    Public Sub ResponseHeaderReadsTheStatusLineAndFields()
        Dim header As New ResponseHeader("HTTP/1.1 206 Partial Content" & vbCrLf & "Content-Length: 100" & vbCrLf & "Accept-Ranges: bytes")
        Assert.Equal(ResponseStatus.enumStatusCode.Partial_Content, header.Status.StatusCode)
        Assert.Equal("Partial Content", header.Status.StatusReason)
        Assert.Equal("100", header.HeaderField("content-length"))
    End Sub

End Class
