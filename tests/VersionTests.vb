Imports System.IO
Imports Xunit

Public Class VersionTests
    Inherits ProgramTest

    Public Sub New(standIns As StandIns)
        MyBase.New(standIns)
        ' With both dependencies registered, each start skips installing them and only version
        ' handling runs.
        Register("Microsoft.Services.Store.Engagement", "Microsoft.VCLibs.140.00")
    End Sub

    <Fact>
    Public Sub StartRestoresTheSavedVersion()
        ' The saved file is enough for the start to pick this version, even though 1.19.83 isn't
        ' the newest one on the mirror.
        SaveSelectedVersion("1.19.83")
        Dim form = StartProgram()
        Assert.Equal("Selected version: 1.19.83", form.SelectedVersionLabel.Text)
        Assert.Equal("1.19.83", VersionSelectorPublic.selectedVersion.name)
    End Sub

    <Fact>
    Public Sub StartSelectsTheNewestMirrorVersionWhenNoneIsSaved()
        ' The mirror lists oldest first, so with no saved file the start takes the last entry,
        ' 1.21.44.
        Dim form = StartProgram()
        Assert.Equal("Selected version: 1.21.44", form.SelectedVersionLabel.Text)
    End Sub

    <Fact>
    Public Async Function VersionListComesFromTheMirrorAndStaysWhenItIsDown() As Task
        ' The list is read in pairs from the mirror's versions.txt, a name line followed by a link
        ' line.
        Await VersionSelectorPublic.UpdateVersionList()
        Assert.Equal({"1.19.83", "1.20.81", "1.21.44"}, VersionSelectorPublic.minecraftVersions.Select(Function(v) v.name))
        Assert.Equal("http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2FMinecraft-1.20.81.Appx", VersionSelectorPublic.minecraftVersions(1).link)
        ' With the mirror stopped, GetStringAsync throws, and the catch leaves the three cached
        ' versions in place.
        StandIns.StopMirror()
        Try
            Await VersionSelectorPublic.UpdateVersionList()
            Assert.Equal(3, VersionSelectorPublic.minecraftVersions.Count)
        Finally
            StandIns.StartMirror()
        End Try
    End Function

    <Fact>
    Public Sub SearchMatchesNamesIgnoringCaseAndThePlaceholderShowsAll()
        VersionSelectorPublic.minecraftVersions = {"Beta 1.0", "Release 1.1", "beta 2.0"}.Select(Function(n) New VersionSelectorPublic.MinecraftVersion(n, "")).ToList()
        Assert.Equal({"Beta 1.0", "beta 2.0"}, VersionSelectorPublic.SortVersions("BETA").Select(Function(v) v.name))
        ' Neither "Release 1.1" nor "beta 2.0" contains "1.2", so the filter returns an empty list
        ' rather than the whole list.
        Assert.Empty(VersionSelectorPublic.SortVersions("1.2"))
        Assert.Equal(3, VersionSelectorPublic.SortVersions("").Count)
        Assert.Equal(3, VersionSelectorPublic.SortVersions("Search...").Count)
    End Sub

    <Fact>
    Public Sub SelectorFiltersAndSavesTheClickedVersion()
        Dim form = StartProgram()
        form.SelectVersionButton.PerformClick()
        WaitIdle()
        Dim selector = FenvoVia.My.MyProject.Forms.VersionSelector
        ' The buttons are captured before filtering, so the test can check that typing disposed
        ' each of the old ones.
        Dim listed = selector.FlowLayoutPanel1.Controls.Cast(Of Button)().ToList()
        Assert.Equal(3, listed.Count)
        ' The panel is rebuilt without any WaitIdle, so setting Text must rebuild it at once,
        ' before the next line runs.
        selector.TextBox1.Text = "1.20"
        Assert.All(listed, Sub(old) Assert.True(old.IsDisposed))
        Dim button = Assert.Single(selector.FlowLayoutPanel1.Controls.Cast(Of Button)())
        ' One click must save the version file, update the label and dispose the selector.
        button.PerformClick()
        WaitIdle()
        Assert.Equal("1.20.81" & vbLf & VersionSelectorPublic.selectedVersion.link, File.ReadAllText("Versions/SelectedVersion.txt"))
        Assert.EndsWith("%2FMinecraft-1.20.81.Appx", VersionSelectorPublic.selectedVersion.link)
        Assert.Equal("Selected version: 1.20.81", form.SelectedVersionLabel.Text)
        Assert.True(selector.IsDisposed)
    End Sub
End Class
