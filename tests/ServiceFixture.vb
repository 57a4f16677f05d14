Imports Xunit

' Starts the update service stand-in once for every test that talks to it.
Public Class ServiceFixture
    Implements IDisposable

    ' Where the stand-in answers. Under Mono a test host reads no settings of the program's own, so
    ' clients made here are pointed at it; the started program reads it from UpdateChecker.exe.config.
    Public Const Address As String = "http://localhost/productupdatesservice/updates.asmx"

    Public ReadOnly Server As New UpdateService.UpdateServer(AppDomain.CurrentDomain.BaseDirectory, 80)

    Public Sub New()
        Server.Start()
    End Sub

    Public Shared Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

End Class

<CollectionDefinition("Update service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
