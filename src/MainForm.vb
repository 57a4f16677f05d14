Imports UpdateChecker.productupdateservice
Imports System.Threading

Public Class MainForm
    ''' <summary>
    ''' Holds the service's reply for the current product and version. GetUpdateInformation sets it
    ''' on the worker thread, and DoUpdate reads its file list, CRC list and version from it later.
    ''' </summary>
    Private _updateInformation As clsUpdateInfo
    ''' <summary>
    ''' It is declared WithEvents so its BytesToDownload and BytesRecieved events reach the progress
    ''' handlers at the bottom of the form.
    ''' </summary>
    Private WithEvents _fileDownload As New GetFile
    ''' <summary>
    ''' Only the download thread started by uiDownloadButton_Click is kept here, so AbortUpdate
    ''' cannot stop the update-check thread started by the timer.
    ''' </summary>
    Private _updateThread As Thread = Nothing
    ''' <summary>
    ''' Keeps the text after the last "/", so "a/b/c.zip" gives "c.zip". With no slash, LastIndexOf
    ''' returns -1 and Substring(0) returns the whole string.
    ''' </summary>
    Private Function StripFileName(ByVal theFileName As String) As String
        Dim ind As Integer = theFileName.LastIndexOf("/")
        Return theFileName.Substring(ind + 1)
    End Function
    ''' <summary>
    ''' Removes any extension before comparing, and lowercases both names. So "App.exe" matches a
    ''' running process named "App", and any running instance gives True.
    ''' </summary>
    Public Function IsProcessRunning(ByVal callingComponent As String) As Boolean
        Dim CurrentlyRunningProcess As Process
        Dim procs As Process() = Process.GetProcesses()
        callingComponent = System.IO.Path.GetFileNameWithoutExtension(callingComponent)
        For Each CurrentlyRunningProcess In procs
            If CurrentlyRunningProcess.ProcessName.ToLower() = callingComponent.ToLower() Then
                Return True
            End If
        Next CurrentlyRunningProcess
        Return False
    End Function
    ''' <summary>
    ''' Update archives are extracted into this folder, which holds the running executable, so they
    ''' overwrite the installed files.
    ''' </summary>
    Private Function GetApplicationPath() As String
        Return IO.Path.GetDirectoryName(Application.ExecutablePath)
    End Function
    ''' <summary>
    ''' Any exception is swallowed and turned into False, and every caller here ignores the result.
    ''' </summary>
    Private Function DeleteFolderRecursive(ByVal folder As String) As Boolean
        Try
            System.IO.Directory.Delete(folder, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs on the thread started by the timer, so every UI change is marshalled with Invoke. On
    ''' success it fills _updateInformation and enables the download and cancel buttons. With no
    ''' update or on any failure it tells the user and ends the process.
    ''' </summary>
    Public Sub GetUpdateInformation()
        Try
            Invoke(Sub() Me.Cursor = Cursors.WaitCursor)
            Dim updates As New productupdateservice.updates()
            If updates.IsProductUpdateAvailable(Helper.Product, Helper.Version) Then
                _updateInformation = updates.GetUpdateInformation(Helper.Product, Helper.Version)
                UpdateStatusMessage("Update to version " & _updateInformation.UpdateVersion & " is available." & vbCrLf & vbCrLf & "Click the 'Download Update' button to update your sofware.")

                ' A failure to show the release-notes page is ignored, so the update can still be
                ' downloaded.
                Try
                    Invoke(Sub() uiWebBrowser.Navigate(_updateInformation.UpdateContentURL))
                Catch ex As Exception
                End Try

                Invoke(Sub()
                           Me.Cursor = Cursors.Default

                           uiDownloadButton.Enabled = True : uiCancelButton.Enabled = True
                           Application.DoEvents() : Me.Refresh()
                       End Sub)
            Else
                Invoke(Sub() Me.Cursor = Cursors.Default)
                Invoke(Sub() MessageBox.Show("There are currently no updates available for " & Helper.Product & " (version " & Helper.Version & ")", "No Updates Available...", MessageBoxButtons.OK, MessageBoxIcon.Information))
                CloseApp()
            End If
        Catch ex As Exception
            Invoke(Sub() Me.Cursor = Cursors.Default)
            ' Invoke returns the button the user clicked. The dialog only has OK, so closing it
            ' this way always ends the application.
            If Invoke(Function() MessageBox.Show("Sorry could not contact the update service" & vbCrLf & vbCrLf & "Either the update service is currently unavailable or your computer is not currently connected to the internet", "Failed to contact update service...", MessageBoxButtons.OK, MessageBoxIcon.Error)) = Windows.Forms.DialogResult.OK Then CloseApp()
        End Try

    End Sub
    Private Sub CloseApp()
        ' Calls itself again on the UI thread when reached from a worker thread. End then stops
        ' the whole process at once, without the normal form-closing path.
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf CloseApp)) : Exit Sub
        uiCancelButton.Enabled = True : Application.DoEvents()
        End
    End Sub
    ''' <summary>
    ''' Kills the download thread and waits for it to finish before clearing the field. Nothing
    ''' happens if no download was started.
    ''' </summary>
    Public Sub AbortUpdate()
        If (_updateThread IsNot Nothing) Then
            _updateThread.Abort()
            _updateThread.Join()
            _updateThread = Nothing
        End If
    End Sub
    ''' <summary>
    ''' For each listed file it downloads, checks the CRC, extracts and deletes it, in that order.
    ''' Any failed download or mismatched checksum removes the Update folder and ends the process
    ''' before anything later runs.
    ''' </summary>
    Private Sub DoUpdate()
        UpdateStatusMessage("Downloading Update...")
        Invoke(Sub()
                   uiDownloadZeroLabel.Visible = True : uiDownloadMaximumLabel.Visible = True
               End Sub)

        Dim downloadFile As String
        Dim newCRC As String
        Dim storedCRC As String
        Dim crcCalculator As Crc

        ' The Update folder is deleted and recreated so that leftovers from an earlier run are
        ' never checksummed or extracted.
        Dim updateDirectory As String = GetApplicationPath() & "\Update"
        If IO.Directory.Exists(updateDirectory) Then
            DeleteFolderRecursive(updateDirectory)
            IO.Directory.CreateDirectory(updateDirectory)
        Else
            IO.Directory.CreateDirectory(updateDirectory)
        End If

        For downloadIndex As Integer = 0 To _updateInformation.UpdateFiles.Length - 1

            UpdateStatusMessage("Downloading Update File " & (downloadIndex + 1).ToString & " of " & _updateInformation.UpdateFiles.Length.ToString)

            downloadFile = _updateInformation.UpdateFiles(downloadIndex)
            _fileDownload.URL = downloadFile
            If Not _fileDownload.DoDownload(updateDirectory & "\" & StripFileName(downloadFile)) Then
                Invoke(Sub() MessageBox.Show("Failed to download the update, please try again later to update the software", "Update Failed - Failed to download update...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                DeleteFolderRecursive(updateDirectory) : CloseApp()
            End If

            UpdateStatusMessage("Checking constistency of downloaded file...")
            crcCalculator = New Crc
            newCRC = crcCalculator.CRC32File(updateDirectory & "\" & StripFileName(downloadFile))
            ' CRCFiles is read by the same index as UpdateFiles, so it needs at least as many
            ' entries, in the same order.
            storedCRC = _updateInformation.CRCFiles(downloadIndex)
            crcCalculator = Nothing
            If newCRC <> storedCRC Then
                Invoke(Sub() MessageBox.Show("The update file downloaded was found to be inconsistent, please try again later to update the software. If the problem persists please contact technical support", "Update Failed - Downloaded File Inconsistent...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation))
                DeleteFolderRecursive(updateDirectory) : CloseApp()
            End If

            ' From here on, Cancel stays disabled for all remaining files. So AbortUpdate cannot
            ' be triggered while application files are being overwritten.
            Invoke(Sub() uiCancelButton.Enabled = False) : Application.DoEvents()

            UpdateStatusMessage("Decompressing and Installing downloaded file...")
            Dim unzipper As New ICSharpCode.SharpZipLib.Zip.FastZip
            ' Both filters are the regex ".*", which matches every file and folder.
            ' Overwrite.Always replaces existing files without asking, and the final False leaves
            ' extracted file times unrestored.
            unzipper.ExtractZip(updateDirectory & "\" & StripFileName(downloadFile), GetApplicationPath(), ICSharpCode.SharpZipLib.Zip.FastZip.Overwrite.Always, Nothing, ".*", ".*", False)

            IO.File.Delete(updateDirectory & "\" & StripFileName(downloadFile))

        Next

        Application.DoEvents()

        DeleteFolderRecursive(updateDirectory)
        UpdateStatusMessage("Update Complete") : Application.DoEvents()
        Invoke(Sub() MessageBox.Show("Update has completed successfully" & vbCrLf & vbCrLf & "The next time you run " & Helper.Product & " you will be using version " & _updateInformation.UpdateVersion, "Update Complete...", MessageBoxButtons.OK, MessageBoxIcon.Information))
        CloseApp()
    End Sub
    ''' <summary>
    ''' Marshals itself onto the UI thread. The 100 ms sleep holds each status text on screen
    ''' briefly, even when messages follow one another quickly.
    ''' </summary>
    Private Sub UpdateStatusMessage(ByVal information As String)
        If InvokeRequired Then Invoke(New Action(Of String)(AddressOf UpdateStatusMessage), information) : Exit Sub
        uiStatusMessageLabel.Text = information : uiStatusMessageLabel.Refresh() : Thread.Sleep(100) : Application.DoEvents()
    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = Helper.Product & " Update Checker"

        UpdateStatusMessage("Checking availability of updates for " & Helper.Product & " version " & Helper.Version)

        ' The check is started from the timer, not from Load, so the form is shown before the
        ' worker thread begins.
        uiCheckForUpdatesTimer.Enabled = True

    End Sub
    Private Sub uiCheckForUpdatesTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles uiCheckForUpdatesTimer.Tick
        ' Turning the timer off first makes the check run only once.
        uiCheckForUpdatesTimer.Enabled = False
        Dim thread As New Threading.Thread(AddressOf GetUpdateInformation)
        thread.Start()
    End Sub
    Private Sub uiCancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles uiCancelButton.Click
        ' When the button reads "Close", the confirmation is skipped and the app closes directly.
        If uiCancelButton.Text = "Close" Then GoTo CLOSE_APP
        If MessageBox.Show("Are you sure you want to cancel the update?", "Cancel Update?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub
CLOSE_APP:
        ' Disabling the button first stops repeated clicks while the download thread is being
        ' aborted.
        uiCancelButton.Enabled = False : Application.DoEvents()
        AbortUpdate()
        CloseApp()
    End Sub
    Private Sub uiDownloadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles uiDownloadButton.Click
        uiDownloadButton.Enabled = False
        uiCancelButton.Text = "Cancel Update"

        ' Asks again until no process with the calling component's name remains. Cancel restores
        ' the buttons so the user can retry or close.
        Do While IsProcessRunning(Helper.CallingComponent)
            If MessageBox.Show("In order to perform the Update you must first close " & Helper.Product & vbCrLf & vbCrLf & "Click OK after you have closed the application to download the update, or Cancel if you do not wish to update at this time.", "Close Application", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then uiDownloadButton.Enabled = True : uiCancelButton.Text = "Close" : Exit Sub
        Loop

        _updateThread = New Thread(AddressOf DoUpdate)
        _updateThread.Start()

    End Sub
    ''' <summary>
    ''' Sets the bar to its third argument, which must stay within the Maximum set by
    ''' BytesToDownload, or the assignment throws.
    ''' </summary>
    Private Sub _fileDownload_BytesRecieved(ByVal intUniqueID As Integer, ByVal intBytes As Integer, ByVal intTotalBytes As Integer) Handles _fileDownload.BytesRecieved
        If InvokeRequired Then Invoke(New GetFile.BytesRecievedEventHandler(AddressOf _fileDownload_BytesRecieved), intUniqueID, intBytes, intTotalBytes) : Exit Sub
        ProgressBar1.Value = intTotalBytes
    End Sub
    ''' <summary>
    ''' Resets the bar for each file. CInt rounds to even, so 2560 bytes gives 2.5 and shows "2KB",
    ''' while 1536 bytes shows "2KB".
    ''' </summary>
    Private Sub _fileDownload_BytesToDownload(ByVal intUniqueID As Integer, ByVal intTotalBytes As Integer) Handles _fileDownload.BytesToDownload
        If InvokeRequired Then Invoke(New GetFile.BytesToDownloadEventHandler(AddressOf _fileDownload_BytesToDownload), intUniqueID, intTotalBytes) : Exit Sub
        ProgressBar1.Maximum = intTotalBytes
        ProgressBar1.Value = 0
        uiDownloadMaximumLabel.Text = CInt(intTotalBytes / 1024).ToString & "KB"
        Application.DoEvents()
    End Sub

End Class
