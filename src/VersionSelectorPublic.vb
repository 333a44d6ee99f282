Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http

Module VersionSelectorPublic
    Public Class MinecraftVersion
        Public name As String
        Public link As String

        Public Sub New(name As String, link As String)
            Me.name = name
            Me.link = link
        End Sub

        ' The downloaded package: Versions/<name>.Appx under the working folder.
        Public ReadOnly Property path As String
            Get
                Return IO.Path.GetFullPath(IO.Path.Combine("Versions", name & ".Appx"))
            End Get
        End Property

        ' The extracted package: Versions/<name>/, ending in a separator.
        Public ReadOnly Property folderpath As String
            Get
                Return IO.Path.GetFullPath(IO.Path.Combine("Versions", name)) & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        Public ReadOnly Property installed As Boolean
            Get
                Return File.Exists(path) OrElse Directory.Exists(folderpath)
            End Get
        End Property

        ' Unzips the Appx into folderpath off the UI thread; the caller checks the folder afterwards.
        Public Async Function TryExtractVersionAsync() As Task
            Try
                Await Task.Run(Sub() ZipFile.ExtractToDirectory(path, folderpath))
            Catch ex As Exception
            End Try
        End Function
    End Class

    Public selectedVersion As MinecraftVersion
    ' Oldest first, as the mirror lists them.
    Public minecraftVersions As New List(Of MinecraftVersion)

    ' The mirror's list holds each version as a name line followed by a link line. The cached list
    ' is kept when the download fails.
    Public Async Function UpdateVersionList() As Task
        Try
            Using client As New HttpClient()
                Dim text = Await client.GetStringAsync(GlobalVariables.weburl("http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2Fversions.txt"))
                Dim lines = text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim versions As New List(Of MinecraftVersion)
                For i = 0 To lines.Length - 2 Step 2
                    versions.Add(New MinecraftVersion(lines(i).Trim(), lines(i + 1).Trim()))
                Next
                minecraftVersions = versions
            End Using
        Catch ex As Exception
        End Try
    End Function

    ' The versions whose name holds the text, ignoring case; the placeholder or an empty box gives all.
    Public Function SortVersions(text As String) As List(Of MinecraftVersion)
        If text = "" OrElse text = "Search..." Then Return minecraftVersions
        Return minecraftVersions.Where(Function(v) v.name.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
    End Function
End Module
