Imports System.IO
Imports System.Net.Http

Public Class MainForm
    Dim installingAppx = False
    Private Function IsDarkTheme() As Boolean
        Dim key As Microsoft.Win32.RegistryKey
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False)
        Dim value As Integer = CInt(key.GetValue("AppsUseLightTheme", 1))
        Return value <> 0
    End Function
    ''' <summary>
    ''' Moves focus to the label before showing the selector, then opens the version selector.
    ''' </summary>
    Private Sub SelectVersionButton_Click(sender As Object, e As EventArgs) Handles SelectVersionButton.Click
        SelectedVersionLabel.Select()
        SelectedVersionLabel.Focus()
        VersionSelector.Show()
    End Sub
    ''' <summary>
    ''' Writes the download status into ProgressLabel; a bytesTotal of -1 means the size is unknown,
    ''' so only the megabytes received are shown. For example, name "VCLibs" with 5242880 of
    ''' 10485760 bytes gives "Downloading VCLibs... 50.0% (5 / 10 MB)". An empty name adds no extra
    ''' space.
    ''' </summary>
    Private Sub DownloadProgressed(name As String, bytesRead As Long, bytesTotal As Long)
        If name.Length <> 0 Then name = " " & name
        If bytesTotal = -1 Then
            ProgressLabel.Text = "Downloading" & name & "... (" & (bytesRead / 1024 / 1024).ToString("0") & " MB)"
            Return
        End If

        Dim percentage = bytesRead / bytesTotal * 100
        ProgressLabel.Text = "Downloading" & name & "... " & percentage.ToString("0.0") & "% (" & (bytesRead / 1024 / 1024).ToString("0") & " / " & (bytesTotal / 1024 / 1024).ToString("0") & " MB)"
    End Sub
    ''' <summary>
    ''' Returns the system temp folder with a trailing backslash, so the result can be used as a
    ''' folder prefix.
    ''' </summary>
    Private Function GetTempPath() As String
        Dim tempPath As String = Path.GetTempPath()
        If Not tempPath.EndsWith("\") Then
            tempPath = tempPath & "\"
        End If
        Return tempPath
    End Function
    ''' <summary>
    ''' The four hover handlers swap the whole form background to a variant that highlights the
    ''' hovered button, and restore back_up on leave.
    ''' </summary>
    Private Sub LaunchButton_MouseEnter(sender As Object, e As EventArgs) Handles LaunchButton.MouseEnter
        Me.BackgroundImage = My.Resources.back_launch_down
    End Sub

    Private Sub LaunchButton_MouseLeave(sender As Object, e As EventArgs) Handles LaunchButton.MouseLeave
        Me.BackgroundImage = My.Resources.back_up
    End Sub
    Private Sub SelectVersionButton_MouseEnter(sender As Object, e As EventArgs) Handles SelectVersionButton.MouseEnter
        Me.BackgroundImage = My.Resources.back_select_down
    End Sub

    Private Sub SelectVersionButton_MouseLeave(sender As Object, e As EventArgs) Handles SelectVersionButton.MouseLeave
        Me.BackgroundImage = My.Resources.back_up
    End Sub
    ''' <summary>
    ''' Refuses to close the form while installingAppx is set, so an Add-AppxPackage call that is
    ''' still running is never cut off by closing the window.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If installingAppx Then
            e.Cancel = True
            MsgBox("Please wait for the Appx to finish installing" & vbCrLf & "This system is fragile and broken enough when you let it do what it needs" & vbCrLf & "Interupting it might cause damages to your windows intall so lets wait :)")
        End If
    End Sub
    ''' <summary>
    ''' Startup sequence: ensure the Versions folder exists, restore the saved selection, refresh
    ''' the version list, then install any missing dependencies. Each Await yields to the UI thread,
    ''' so the form is already usable while these steps run.
    ''' </summary>
    Private Async Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Directory.SetCurrentDirectory(".")
        SelectedVersionLabel.Select()
        Try
            ' Failure to create the folder is ignored, and later file access under Versions simply
            ' finds nothing.
            Directory.CreateDirectory("Versions")
        Catch ex As Exception
        End Try
        ' SelectedVersion.txt holds the version name on its first line and the guid on its second.
        ' A missing or malformed file is swallowed by the Catch and leaves the selection empty.
        Try
            If File.Exists("Versions/SelectedVersion.txt") Then
                Dim sr As New StreamReader("Versions/SelectedVersion.txt")
                Dim text As String = Await sr.ReadLineAsync()
                Dim guid As String = Await sr.ReadLineAsync()
                VersionSelectorPublic.selectedVersion = New VersionSelectorPublic.MinecraftVersion(text, guid)
                sr.Close()
                sr.Dispose()
                SelectedVersionLabel.Text = "Selected version: " + VersionSelectorPublic.selectedVersion.name
            End If
        Catch ex As Exception
        End Try
        Await VersionSelectorPublic.UpdateVersionList()
        ' With no saved selection, the last entry of the refreshed list becomes the default. An
        ' empty list leaves selectedVersion as Nothing, which LaunchButton_Click later rejects.
        If VersionSelectorPublic.selectedVersion Is Nothing AndAlso VersionSelectorPublic.minecraftVersions.Count > 0 Then
            VersionSelectorPublic.selectedVersion = VersionSelectorPublic.minecraftVersions.Last
            SelectedVersionLabel.Text = "Selected version: " + VersionSelectorPublic.selectedVersion.name
        End If
        Await TryInstallDependencies()
        installingAppx = False
    End Sub
    ''' <summary>
    ''' Streams a URL to filepath and reports progress through DownloadProgressed. It returns False
    ''' after showing a message if any step throws, including a non-success HTTP status, and True
    ''' once the stream has been drained.
    ''' </summary>
    Private Async Function DownloadToFileWithProgress(name As String, link As String, filepath As String) As Task(Of Boolean)
        Dim httpClient As New HttpClient()
        Try
            ' Any stale file is removed first. OpenOrCreate below does not truncate, so leftover
            ' bytes past the new length could otherwise remain.
            If File.Exists(filepath) Then
                Try
                    File.Delete(filepath)
                Catch ex As Exception

                End Try
            End If
            Dim finalUri = New Uri(GlobalVariables.weburl(link))
            ' ResponseHeadersRead returns as soon as the headers arrive, so the body is read
            ' incrementally below rather than buffered whole in memory.
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(finalUri, HttpCompletionOption.ResponseHeadersRead)
            response.EnsureSuccessStatusCode()
            Dim fileSize As Long? = response.Content.Headers.ContentLength
            Dim total As Long = fileSize.GetValueOrDefault()
            Dim totalDownloaded As Long = 0
            ' Without a Content-Length header, total is 0 and progress is reported in megabytes
            ' only.
            Dim showProgress = total > 0
            ' readCount starts at -1 so the first read gets index 0 and triggers an immediate
            ' progress update. Later updates follow on reads 50, 100 and so on.
            Dim readCount As Long = -1
            Dim doDownload = True
            Dim bytesRead As Long = 0
            Dim emptyReads As Long = 0
            ' The array bound 8192 yields 8193 elements.
            Dim buffer As Byte() = New Byte(8192) {}
            Using contentStream As Stream = Await response.Content.ReadAsStreamAsync()
                Using fileStream As New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write)
                    Do While doDownload
                        bytesRead = Await contentStream.ReadAsync(buffer, 0, buffer.Length)
                        readCount += 1
                        ' A zero-byte read adds to emptyReads, which counts across the whole
                        ' download and is not reset. After the 11th such read the loop stops and
                        ' reports equal read and total values, which shows 100%. Earlier empty
                        ' reads wait 5 ms and then write zero bytes.
                        If bytesRead = 0 Then
                            emptyReads += 1
                            If emptyReads > 10 Then
                                doDownload = False
                                DownloadProgressed(name, totalDownloaded + bytesRead, totalDownloaded + bytesRead)
                                Continue Do
                            End If
                            Await Task.Delay(5)
                        End If
                        Await fileStream.WriteAsync(buffer, 0, bytesRead)
                        totalDownloaded += bytesRead
                        If readCount Mod 50 = 0 Then
                            If showProgress Then
                                DownloadProgressed(name, totalDownloaded, total)
                            Else
                                DownloadProgressed(name, totalDownloaded, -1)
                            End If
                        End If
                    Loop
                End Using
            End Using
            ' A short pause after the file stream closes, before the caller renames or installs
            ' the file.
            Await Task.Delay(100)
        Catch ex As Exception
            httpClient.Dispose()
            MsgBox("Unable to download this version." + vbCrLf + ex.Message)
            Return False
        End Try
        httpClient.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Checks for two framework packages and downloads and installs whichever is absent. An empty
    ''' Get-AppPackage result that did not time out is taken to mean the package is missing; a
    ''' timed-out query skips the install.
    ''' </summary>
    Private Async Function TryInstallDependencies() As Task(Of Boolean)
        ' Both queries are started before either is awaited, so they run concurrently with a
        ' 60-second limit each.
        Dim storeEngagement = GlobalVariables.powershellcommand("Get-AppPackage Microsoft.Services.Store.Engagement", 60)
        Dim vcLibs = GlobalVariables.powershellcommand("Get-AppPackage Microsoft.VCLibs.140.00", 60)
        Dim needtodownloadstoreengagement As GlobalVariables.PowershellCommandOutput = Await storeEngagement
        If needtodownloadstoreengagement.outputs.Count = 0 And Not needtodownloadstoreengagement.TimedOut Then
            Dim filepath = Path.Combine(GetTempPath(), "StoreEngagement.appx")
            ' The download URL is passed through weburl here, and DownloadToFileWithProgress
            ' passes it through weburl again.
            Dim store = Await DownloadToFileWithProgress("StoreEngagement", GlobalVariables.weburl("http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2FMicrosoft.Services.Store.Engagement_10.0.19011.0_x64__8wekyb3d8bbwe.Appx"), filepath)
            If store Then
                ProgressLabel.Text = "Installing StoreEngagement..."
                installingAppx = True
                Dim installStore = Await GlobalVariables.powershellcommand("Add-AppxPackage -Path """ + filepath + """", 60)
                installingAppx = False
                ' The install counts as successful only with no output, no errors and no timeout.
                ' Anything else shows the combined output and errors, then returns False, so
                ' VCLibs is not installed after a StoreEngagement failure.
                If installStore.outputs.Count = 0 And installStore.errors.Count = 0 And Not installStore.TimedOut Then
                    installingAppx = False
                Else
                    MsgBox("Microsoft StoreEngagement (minecraft dependency) installation failed." + vbCrLf + String.Join(vbCrLf, installStore.outputs.Concat(installStore.errors)))
                    installingAppx = False
                    Return False
                End If
            Else
                MsgBox("StoreEngagement (minecraft dependency) download failed.")
                installingAppx = False
                Return False
            End If
        End If
        Dim needtodownloadvc = Await vcLibs
        If needtodownloadvc.outputs.Count = 0 And Not needtodownloadvc.TimedOut Then
            Dim filepath = Path.Combine(GetTempPath(), "VCLibs.appx")
            Dim vc = Await DownloadToFileWithProgress("VCLibs", GlobalVariables.weburl("http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2FMicrosoft.VCLibs.140.00.Appx"), filepath)
            If vc Then
                ProgressLabel.Text = "Installing VCLibs..."
                installingAppx = True
                Dim installVC = Await GlobalVariables.powershellcommand("Add-AppxPackage -Path """ + filepath + """", 60)
                installingAppx = False
                If installVC.outputs.Count = 0 And installVC.errors.Count = 0 And Not installVC.TimedOut Then
                    installingAppx = False
                Else
                    MsgBox("VCLibs (minecraft dependency) installation failed." + vbCrLf + String.Join(vbCrLf, installVC.outputs.Concat(installVC.errors)))
                    installingAppx = False
                    Return False
                End If
            Else
                MsgBox("VCLibs (minecraft dependency) download failed.")
                installingAppx = False
                Return False
            End If
        Else
            installingAppx = False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Launch flow: ensure a version is selected, download and extract it if needed, register or
    ''' install it through PowerShell, then start or focus Minecraft. Both buttons stay disabled
    ''' throughout so a second launch cannot overlap.
    ''' </summary>
    Private Async Sub LaunchButton_Click(sender As Object, e As EventArgs) Handles LaunchButton.Click
        SelectedVersionLabel.Select()
        SelectedVersionLabel.Focus()
        If VersionSelectorPublic.selectedVersion Is Nothing Then
            MsgBox("Please select a version!")
            Return
        End If
        Me.Select()
        If Not VersionSelectorPublic.selectedVersion.installed Then
            If Not VersionSelectorPublic.selectedVersion.link = "" Then
                If MessageBox.Show(VersionSelectorPublic.selectedVersion.name & " is not downloaded, Do you want to download it now?", "Missing File", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    sender.Enabled = False
                    SelectVersionButton.Enabled = False
                    ProgressLabel.Visible = True
                    ' The file is downloaded to path plus ".temp", so an interrupted download does
                    ' not sit under the final path.
                    Dim dlsuccess = Await DownloadToFileWithProgress("", VersionSelectorPublic.selectedVersion.link, VersionSelectorPublic.selectedVersion.path & ".temp")
                    If Not dlsuccess Then
                        ProgressLabel.Visible = False
                        sender.Enabled = True
                        SelectVersionButton.Enabled = True
                        Return
                    End If
                    ' RenameFile takes only a new file name, so the file stays in the same folder
                    ' as the .temp file and is renamed to the version name plus ".Appx".
                    My.Computer.FileSystem.RenameFile(VersionSelectorPublic.selectedVersion.path & ".temp", VersionSelectorPublic.selectedVersion.name & ".Appx")
                    ProgressLabel.Text = "Extracting Appx..."
                    Await VersionSelectorPublic.selectedVersion.TryExtractVersionAsync()
                    ProgressLabel.Visible = False
                    sender.Enabled = True
                    SelectVersionButton.Enabled = True
                Else
                    Return
                End If
            Else
                MsgBox("Selected version link is missing and we cannot download it.")
                Return
            End If
        End If
        sender.Enabled = False
        SelectVersionButton.Enabled = False
        ProgressLabel.Text = "Installing Appx..."
        ProgressLabel.Visible = True
        installingAppx = True
        Dim deverror = False
        Dim out As GlobalVariables.PowershellCommandOutput
        ' If the extracted folder is absent, extraction is attempted once more. Refresh repaints
        ' the label before that work starts.
        If Not Directory.Exists(VersionSelectorPublic.selectedVersion.folderpath) Then
            Dim cacheProgress = ProgressLabel.Text
            ProgressLabel.Text = "Extracting Appx..."
            Me.Refresh()
            Await VersionSelectorPublic.selectedVersion.TryExtractVersionAsync()
            ProgressLabel.Text = cacheProgress
        End If
        ' Developer mode registers the extracted AppxManifest.xml directly, after deleting
        ' AppxSignature.p7x from the folder. A 900-second timeout allows for large packages.
        If Directory.Exists(VersionSelectorPublic.selectedVersion.folderpath) Then
            Console.WriteLine("Installing as Developper...")
            Try
                File.Delete(VersionSelectorPublic.selectedVersion.folderpath + "AppxSignature.p7x")

            Catch ex As Exception
            End Try
            Try
                Console.WriteLine("Running Developper Command...")
                out = Await GlobalVariables.powershellcommand("Add-AppPackage -Register """ + Path.Combine(VersionSelectorPublic.selectedVersion.folderpath, "AppxManifest.xml") + """ -ForceUpdateFromAnyVersion -ForceApplicationShutdown", 900)
                ' Any error line marks the developer install as failed. On success the packaged
                ' .Appx at path is deleted, since the extracted folder is what is registered.
                If out.errors.Count > 0 Then
                    deverror = True
                Else
                    Console.WriteLine("Success!")
                    If File.Exists(VersionSelectorPublic.selectedVersion.path) Then
                        Try
                            Console.WriteLine("Deleting Appx as we can install as dev...")
                            File.Delete(VersionSelectorPublic.selectedVersion.path)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
                deverror = True
            End Try
        Else
            deverror = True
        End If
        ' Fallback: install the packaged .Appx at path. Its result replaces out, so the error
        ' handling below reflects whichever attempt ran last.
        If deverror Then
            Console.WriteLine("Attempting Legacy Mode...")
            out = Await GlobalVariables.powershellcommand("Add-AppPackage -Path """ & VersionSelectorPublic.selectedVersion.path & """ -ForceUpdateFromAnyVersion -ForceApplicationShutdown", 900)
        End If
        ' Finds the first error line containing "At line:". If none matches, index ends on the
        ' last line, which is why the match is checked again below. With no errors, index stays
        ' -1.
        Dim index = -1
        For Each errorLine In out.errors
            index += 1
            If errorLine.Contains("At line:") Then
                Exit For
            End If
        Next
        ' Removes the matched line and every line after it, which drops PowerShell's position
        ' trailer. For example, ["Deployment failed", "At line:1 char:1", "+ Add-AppPackage"]
        ' leaves only ["Deployment failed"].
        If (index > -1) AndAlso out.errors(index).Contains("At line:") Then
            Do While out.errors.Count > index
                out.errors.RemoveAt(index)
            Loop
        End If
        If out.errors.Count > 0 Then
            Dim collect = ""
            For Each errorLine In out.errors
                collect = collect + errorLine + vbCrLf
            Next
            MsgBox("Error installing: " & vbCrLf & collect)
        End If
        installingAppx = False
        sender.Enabled = True
        SelectVersionButton.Enabled = True
        ProgressLabel.Visible = False
        ' Minecraft is started only when no error lines remain after the trimming above, and it is
        ' focused whether it was just started or already open.
        If out.errors.Count = 0 Then
            If Not Minecraft.isOpen() Then
                Await Minecraft.StartWaitAsync()
            End If
            Minecraft.Focus()
        End If
    End Sub
End Class
