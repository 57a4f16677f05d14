' Checks the command line when the application starts, and shows an error and ends the program if
' parsing fails.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

            If Global.UpdateChecker.Helper.ParseCommandLine() = False Then
                ' The End after the message stops the process at once, so startup does not
                ' continue.
                MessageBox.Show("Invalid Command Line!", "Error...", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

        End Sub
    End Class


End Namespace
