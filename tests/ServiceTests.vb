Imports System.Threading
Imports UpdateChecker.productupdateservice
Imports Xunit

<Collection("Update service")>
Public Class ServiceTests

    <Fact>
    Public Sub TheServiceTellsOfANewerVersionAndItsFiles()
        Dim updates As New productupdateservice.updates() With {.Url = ServiceFixture.Address}
        Assert.True(updates.IsProductUpdateAvailable("Demo", "1.0"))
        Assert.False(updates.IsProductUpdateAvailable("Demo", "2.0"))

        Dim information As clsUpdateInfo = updates.GetUpdateInformation("Demo", "1.0")
        Assert.Equal("2.0", information.UpdateVersion)
        Assert.Equal("http://localhost/pages/Demo-2.0.html", information.UpdateContentURL)
        Assert.Equal(2, information.UpdateFiles.Length)
        Assert.Equal(2, information.CRCFiles.Length)
    End Sub

    <Fact>
    Public Sub TheAsyncCallsRaiseTheirCompletedEventsWithTheSameAnswers()
        Dim updates As New productupdateservice.updates() With {.Url = ServiceFixture.Address}
        Dim done As New ManualResetEvent(False)
        Dim available As Boolean
        Dim information As clsUpdateInfo = Nothing
        AddHandler updates.IsProductUpdateAvailableCompleted, Sub(sender, e)
                                                                  available = e.Result
                                                                  ' The second call starts inside the first call's
                                                                  ' completed handler, so the two run one after the
                                                                  ' other, and done is set only once both have
                                                                  ' answered.
                                                                  updates.GetUpdateInformationAsync("Demo", "1.0")
                                                              End Sub
        AddHandler updates.GetUpdateInformationCompleted, Sub(sender, e)
                                                              information = e.Result
                                                              done.Set()
                                                          End Sub
        updates.IsProductUpdateAvailableAsync("Demo", "1.0")

        ' The 10 second limit makes a completed event that never comes fail the test instead of
        ' hanging it.
        Assert.True(done.WaitOne(10000))
        Assert.True(available)
        Assert.Equal("2.0", information.UpdateVersion)
    End Sub

    <Fact>
    Public Sub CancelAsyncReportsThatCallCancelled()
        Dim updates As New productupdateservice.updates() With {.Url = ServiceFixture.Address}
        Dim done As New ManualResetEvent(False)
        Dim cancelled As Boolean
        AddHandler updates.IsProductUpdateAvailableCompleted, Sub(sender, e)
                                                                  cancelled = e.Cancelled
                                                                  done.Set()
                                                              End Sub
        ' The object passed as user state is what CancelAsync uses to find this call. The
        ' completed event is still raised, with Cancelled set.
        Dim pendingCall As New Object
        updates.IsProductUpdateAvailableAsync("Demo", "1.0", pendingCall)
        updates.CancelAsync(pendingCall)

        Assert.True(done.WaitOne(10000))
        Assert.True(cancelled)
    End Sub

End Class
