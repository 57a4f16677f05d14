Imports ICSharpCode.SharpZipLib.Zip
Imports UpdateChecker.productupdateservice
Imports Xunit

' The steps of MainForm.DoUpdate for each file of the service's answer.
<Collection("Update service")>
Public Class UpdateTests

    <Fact>
    Public Sub EachUpdateFileIsDownloadedMatchesItsCrcAndIsUnpacked()
        Dim information As clsUpdateInfo = New productupdateservice.updates() With {.Url = ServiceFixture.Address}.GetUpdateInformation("Demo", "1.0")
        Dim updateDirectory As String = ServiceFixture.NewFolder()
        Dim applicationDirectory As String = ServiceFixture.NewFolder()

        For index As Integer = 0 To information.UpdateFiles.Length - 1
            Dim download As New GetFile
            Dim announcedBytes As Integer = -1
            ' This records the size GetFile announces, which must equal the length of the file it
            ' writes.
            AddHandler download.BytesToDownload, Sub(id, total) announcedBytes = total
            download.URL = information.UpdateFiles(index)
            Dim file As String = IO.Path.Combine(updateDirectory, IO.Path.GetFileName(information.UpdateFiles(index)))

            Assert.True(download.DoDownload(file))
            Assert.Equal(New IO.FileInfo(file).Length, announcedBytes)
            Assert.Equal(information.CRCFiles(index), New Crc().CRC32File(file))
            ' Overwrite.Always with the .* filters unpacks every entry into the one application
            ' folder, replacing files of the same name.
            Call New FastZip().ExtractZip(file, applicationDirectory, FastZip.Overwrite.Always, Nothing, ".*", ".*", False)
        Next

        ' Every file under updates/ must appear, with the same text, among the unpacked files,
        ' looked up by its file name alone.
        For Each served As String In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updates"), "*", IO.SearchOption.AllDirectories)
            Assert.Equal(IO.File.ReadAllText(served), IO.File.ReadAllText(IO.Path.Combine(applicationDirectory, IO.Path.GetFileName(served))))
        Next
    End Sub

End Class
