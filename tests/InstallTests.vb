Imports System.IO
Imports Xunit

''' <summary>
''' Each test works against a new package registry and checks the entries the package commands wrote
''' there; an entry is a file under Packages named after the package.
''' </summary>
Public Class InstallTests
    Inherits ProgramTest

    Public Sub New(standIns As StandIns)
        MyBase.New(standIns)
    End Sub

    ''' <summary>
    ''' An unregistered package gives "", so Assert.Contains on it fails and Assert.Equal("")
    ''' passes.
    ''' </summary>
    Private Function Registered(name As String) As String
        Dim entry = Path.Combine(Packages, name)
        Return If(File.Exists(entry), File.ReadAllText(entry), "")
    End Function

    <Fact>
    Public Sub StartInstallsMissingDependenciesFromTheMirrorOnce()
        ' The first start has to install both dependencies; closing it lets the second start begin
        ' from that registered state.
        StartProgram().Close()
        Assert.Contains("Version         : 10.0.19011.0", Registered("Microsoft.Services.Store.Engagement"))
        Assert.Contains("Version         : 14.0.30704.0", Registered("Microsoft.VCLibs.140.00"))
        ' Each entry's write time is saved, because a second install would rewrite the file
        ' through File.WriteAllText and change that time.
        Dim written = Directory.GetFiles(Packages).ToDictionary(Function(f) f, Function(f) File.GetLastWriteTimeUtc(f))
        StartProgram()
        Assert.Equal(written, Directory.GetFiles(Packages).ToDictionary(Function(f) f, Function(f) File.GetLastWriteTimeUtc(f)))
    End Sub

    <Fact>
    Public Sub StartStopsAtADependencyThatFailsToInstall()
        ' Windows refuses StoreEngagement: its registry entry here can't be written.
        Directory.CreateDirectory(Path.Combine(Packages, "Microsoft.Services.Store.Engagement"))
        ' A directory at the entry's path makes the package command's write throw, so it exits
        ' with 1 and prints its error, which the program puts after its own line.
        StartProgram()
        Dim message = Assert.Single(Messages)
        Assert.StartsWith("Microsoft StoreEngagement (minecraft dependency) installation failed." & vbCrLf & "Add-AppxPackage : ", message)
        ' VCLibs stays unregistered, so the start stops at the first failed dependency and does
        ' not go on to the next one.
        Assert.Equal("", Registered("Microsoft.VCLibs.140.00"))
    End Sub

    <Fact>
    Public Async Function PowershellCommandTakesOutputLargerThanThePipe() As Task
        ' 200000 characters is more than a pipe holds, so the output has to be read while the
        ' process runs, or the process blocks until the limit of 5 is reached.
        Register("Large")
        File.AppendAllText(Path.Combine(Packages, "Large"), New String("x"c, 200000))
        Dim listing = Await GlobalVariables.powershellcommand("Get-AppPackage Large", 5)
        Assert.False(listing.TimedOut)
        ' Register writes "Name : Large" with no line break, so the whole entry comes back as a
        ' single item of outputs.
        Assert.Equal("Name : Large" & New String("x"c, 200000), Assert.Single(listing.outputs))
    End Function

    <Fact>
    Public Sub LaunchAsksForAVersionWhenTheMirrorIsDownAndNoneIsSaved()
        ' Both dependencies are registered, so the start installs nothing and the only message can
        ' come from the launch.
        Register("Microsoft.Services.Store.Engagement", "Microsoft.VCLibs.140.00")
        StandIns.StopMirror()
        Try
            Dim form = StartProgram()
            form.LaunchButton.PerformClick()
            WaitIdle()
            Assert.Equal({"Please select a version!"}, Messages)
        Finally
            ' The mirror is restarted in Finally so that later tests sharing the fixture still
            ' reach it on the same port.
            StandIns.StartMirror()
        End Try
    End Sub

    ' Saves 1.20.81 as the selected version with its Appx in Versions/, and starts the program.
    Private Function StartWithDownloadedVersion() As MainForm
        Register("Microsoft.Services.Store.Engagement", "Microsoft.VCLibs.140.00")
        SaveSelectedVersion("1.20.81")
        ' Copying the Appx from the mirror's data folder into Versions/ means the launch finds the
        ' package already downloaded.
        File.Copy(Path.Combine(StandIns.Folder, "data", "valvatro_compatible_appx", "Minecraft-1.20.81.Appx"), "Versions/1.20.81.Appx")
        Return StartProgram()
    End Function

    <Fact>
    Public Sub LaunchRegistersTheExtractedVersionAndStartsTheGame()
        Dim form = StartWithDownloadedVersion()
        form.LaunchButton.PerformClick()
        WaitIdle()
        Dim folder = Path.Combine(Work, "Versions", "1.20.81")
        ' The manifest must be there and AppxSignature.p7x must be gone, because the package
        ' command refuses to register a folder that holds the signature.
        Assert.True(File.Exists(Path.Combine(folder, "AppxManifest.xml")))
        Assert.False(File.Exists(Path.Combine(folder, "AppxSignature.p7x")))
        Assert.False(File.Exists("Versions/1.20.81.Appx"))
        ' InstallLocation names the extracted folder, which shows that the -Register path was
        ' taken rather than the Appx file.
        Assert.Contains("Version         : 1.20.8101.0" & vbLf & "InstallLocation : " & folder & vbLf, Registered("Microsoft.MinecraftUWP"))
        Assert.True(form.LaunchButton.Enabled AndAlso form.SelectVersionButton.Enabled)
        ' The game process only starts when Microsoft.MinecraftUWP is registered; it is killed and
        ' awaited so that the next test starts with no game running.
        WaitFor(Function() Minecraft.isOpen())
        Minecraft.Kill()
        WaitFor(Function() Not Minecraft.isOpen())
    End Sub

    <Fact>
    Public Sub LaunchFallsBackToTheLegacyInstallWhenRegistrationFails()
        ' A Versions/1.20.81 folder already exists before the launch, and the test expects the
        ' program to end up installing the Appx file itself.
        Directory.CreateDirectory("Versions/1.20.81")
        Dim form = StartWithDownloadedVersion()
        form.LaunchButton.PerformClick()
        WaitIdle()
        ' Add-AppxPackage -Path records the file it was given, so this InstallLocation shows that
        ' the fallback install ran.
        Assert.Contains("InstallLocation : " & Path.Combine(Work, "Versions", "1.20.81.Appx"), Registered("Microsoft.MinecraftUWP"))
        WaitFor(Function() Minecraft.isOpen())
    End Sub
End Class
