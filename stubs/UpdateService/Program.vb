' Starts the update service stand-in (UpdateServer.vb) on port 80 of this machine, where UpdateChecker's
' GetFile fetches update files, with the catalog and files beside this program.
Module Program

    Sub Main()
        Dim server As New UpdateServer(AppDomain.CurrentDomain.BaseDirectory, 80)
        server.Start()
        Console.WriteLine("Update service stand-in: http://localhost/productupdatesservice/updates.asmx")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
