Imports System.Threading
Imports Xunit

' The built program, started as a user starts it; it needs an X display (DISPLAY).
<Collection("Update service")>
Public Class StartTests

    Private ReadOnly _service As ServiceFixture

    Public Sub New(ByVal service As ServiceFixture)
        _service = service
    End Sub

    Private Shared Function StartChecker(ByVal arguments As String) As Process
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim config As String = IO.Path.Combine(folder, "UpdateChecker.exe.config")
        IO.File.WriteAllText(config, IO.File.ReadAllText(config).Replace("http://updates.example/productupdatesservice/updates.asmx", ServiceFixture.Address))
        ' Passing the path in quotes keeps a folder with spaces as one argument. The arguments
        ' follow as the program's command line.
        Return Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(folder, "UpdateChecker.exe") & """ " & arguments) With {.UseShellExecute = False})
    End Function

    <Fact>
    Public Sub AValidCommandLineMakesTheProgramAskTheServiceAboutThatProductAndVersion()
        Using checker As Process = StartChecker("/prod:Demo /ver:1.5 /callcomp:demo.exe")
            Try
                Dim deadline As Date = Now.AddSeconds(30)
                Do Until _service.Server.Calls().Contains("IsProductUpdateAvailable(Demo, 1.5)") OrElse Now > deadline
                    Thread.Sleep(200)
                Loop
                Assert.Contains("IsProductUpdateAvailable(Demo, 1.5)", _service.Server.Calls())
            Finally
                ' Kill sits in Finally so the program never outlives the test, even when an
                ' assertion fails.
                checker.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheCallingComponentTheProgramAsksNothing()
        Using checker As Process = StartChecker("/prod:Demo /ver:1.6")
            Try
                ' The test allows eight seconds for a call that must not come. The program must
                ' still be running, and no recorded call may name version 1.6.
                Thread.Sleep(8000)
                Assert.False(checker.HasExited)
                Assert.DoesNotContain(_service.Server.Calls(), Function(c) c.Contains("1.6"))
            Finally
                checker.Kill()
            End Try
        End Using
    End Sub

End Class
