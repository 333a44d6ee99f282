Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The stand-ins from stubs/bin for every test: the mirror runs on a free port of 127.0.0.1 and
' http_proxy points at it; PowerShell.exe and explorer.exe come first on PATH.
Public Class StandIns
    Implements IDisposable
    ''' <summary>
    ''' Found by walking up from the test binaries to the first folder that holds stubs; the
    ''' mirror's data folder sits inside it.
    ''' </summary>
    Public ReadOnly Folder As String
    Private ReadOnly port As Integer
    Private mirror As Process

    Public Sub New()
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Folder = Path.Combine(root, "stubs", "bin")
        ' Port 0 lets the system pick a free port; the probe is stopped right away so that the
        ' mirror can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Prepending the folder puts its PowerShell.exe and explorer.exe first on PATH; these
        ' settings are process-wide, which is why test parallelization is turned off.
        Environment.SetEnvironmentVariable("PATH", Folder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        ' The program's HttpClient reads http_proxy, so its requests for the mirror's host come to
        ' this port in proxy form.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        StartMirror()
    End Sub

    Public Sub StartMirror()
        mirror = Process.Start(New ProcessStartInfo(Path.Combine(Folder, "Mirror.exe"), port.ToString()) With {.UseShellExecute = False})
        ' Polls up to 100 times, 100 ms apart, which is about ten seconds, and returns once a
        ' connection succeeds.
        For tries = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub StopMirror()
        ' WaitForExit makes sure the process is gone, so its port is free before StartMirror binds
        ' it again.
        mirror.Kill()
        mirror.WaitForExit()
    End Sub

    ''' <summary>
    ''' StandIns is a collection fixture, so this runs once, after the last test of the "program"
    ''' collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopMirror()
    End Sub
End Class

''' <summary>
''' Every class marked Collection("program") shares one StandIns, created before its first test.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of StandIns)
End Class

' Starts the program as My.Application does, through its OnCreateMainForm.
Friend Class StartProbe
    Inherits FenvoVia.My.MyApplication

    ''' <summary>
    ''' OnCreateMainForm is protected, so this subclass exposes it; it sets MainForm as the
    ''' application's startup does, but without running a message loop.
    ''' </summary>
    Public Function CreateMainForm() As Form
        OnCreateMainForm()
        Return MainForm
    End Function
End Class

' Runs the program's awaits on the test's thread, as WinForms' own context does, and counts the
' Async Subs still running, so that a test can wait until the program is idle.
Friend Class TestUiContext
    Inherits SynchronizationContext
    Private ReadOnly work As New Concurrent.ConcurrentQueue(Of Action)
    Private running As Integer

    ''' <summary>
    ''' Continuations are queued rather than run, and Idle runs them later on the test's thread.
    ''' </summary>
    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        work.Enqueue(Sub() d(state))
    End Sub
    ''' <summary>
    ''' Async Subs call OperationStarted when they begin and OperationCompleted when they end, so
    ''' running counts the ones still unfinished.
    ''' </summary>
    Public Overrides Sub OperationStarted()
        Interlocked.Increment(running)
    End Sub
    Public Overrides Sub OperationCompleted()
        Interlocked.Decrement(running)
    End Sub
    ''' <summary>
    ''' Returning itself keeps every copy on the same queue and counter.
    ''' </summary>
    Public Overrides Function CreateCopy() As SynchronizationContext
        Return Me
    End Function

    ''' <summary>
    ''' Sets itself again in case something replaced the current context, then pumps messages and
    ''' runs queued work; it reports idle only when no Async Sub is running and nothing new was
    ''' queued.
    ''' </summary>
    Public Function Idle() As Boolean
        SetSynchronizationContext(Me)
        Application.DoEvents()
        Dim item As Action = Nothing
        Do While work.TryDequeue(item)
            item()
        Loop
        Return running = 0 AndAlso work.IsEmpty
    End Function
End Class

' Each test runs in a fresh working folder with a fresh package registry and version list.
<Collection("program")>
Public MustInherit Class ProgramTest
    Implements IDisposable
    Protected ReadOnly StandIns As StandIns
    ''' <summary>
    ''' A unique temporary folder becomes the current directory, so the program's relative Versions
    ''' paths land inside it.
    ''' </summary>
    Protected ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "fenvovia-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Exported as STUB_PACKAGES, so both package commands and explorer.exe read and write this
    ''' registry.
    ''' </summary>
    Protected ReadOnly Packages As String = Path.Combine(Work, "packages")
    Private ReadOnly ui As New TestUiContext()
    Private ReadOnly previousFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly previousContext As SynchronizationContext = SynchronizationContext.Current
    ' The text of each message box that the program showed; a timer closes them as they open.
    Protected ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' A WinForms timer ticks only while messages are pumped: during Idle's DoEvents, or inside a
    ''' message box's own modal loop.
    ''' </summary>
    Private WithEvents messageCloser As New System.Windows.Forms.Timer With {.Interval = 10}

    Protected Sub New(standIns As StandIns)
        Me.StandIns = standIns
        Directory.CreateDirectory(Path.Combine(Work, "Versions"))
        Directory.SetCurrentDirectory(Work)
        Environment.SetEnvironmentVariable("STUB_PACKAGES", Packages)
        ' These module fields are Shared and would otherwise carry over from the previous test.
        VersionSelectorPublic.selectedVersion = Nothing
        VersionSelectorPublic.minecraftVersions = New List(Of VersionSelectorPublic.MinecraftVersion)
        ' Without this, creating the first control would install WinForms' own context and replace
        ' the test's.
        WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub

    Protected Function StartProgram() As MainForm
        ' Set before the form is created, so the awaits in its startup code post back to ui.
        SynchronizationContext.SetSynchronizationContext(ui)
        messageCloser.Start()
        Dim form = CType(New StartProbe().CreateMainForm(), MainForm)
        form.Show()
        ' Returns only after the startup work, such as installing dependencies and loading
        ' versions, has finished.
        WaitIdle()
        Return form
    End Function

    ' Mono's message box is a form that keeps its text in the field msgbox_text.
    Private Sub CloseMessageBoxes() Handles messageCloser.Tick
        ' ToList copies OpenForms, because closing a box changes that collection while it is being
        ' enumerated.
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub

    Protected Sub WaitIdle()
        WaitFor(AddressOf ui.Idle)
    End Sub

    ''' <summary>
    ''' Fails after 60 seconds; between checks it keeps the program's queued work and messages
    ''' moving.
    ''' </summary>
    Protected Sub WaitFor(condition As Func(Of Boolean))
        Dim limit = DateTime.UtcNow.AddSeconds(60)
        Do Until condition()
            Assert.True(DateTime.UtcNow < limit, "timed out")
            ui.Idle()
            Thread.Sleep(10)
        Loop
    End Sub

    Protected Sub Register(ParamArray names As String())
        Directory.CreateDirectory(Packages)
        For Each name In names
            ' The entry holds "Name : " and the name, which is enough for a Get-AppPackage lookup
            ' to find the package registered.
            File.WriteAllText(Path.Combine(Packages, name), "Name : " & name)
        Next
    End Sub

    Protected Sub SaveSelectedVersion(name As String)
        ' The name line comes first and the link line second, the same layout the selector test
        ' reads back after a click.
        File.WriteAllText("Versions/SelectedVersion.txt", name & vbLf & "http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2FMinecraft-" & name & ".Appx")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forms are closed and their handlers left to finish before any game process is killed and
        ' the folder is deleted.
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Close()
        Next
        WaitIdle()
        messageCloser.Dispose()
        Minecraft.Kill()
        SynchronizationContext.SetSynchronizationContext(previousContext)
        ' The current directory is moved out of Work before deleting it, since Windows won't
        ' delete a folder that is a process's current directory.
        Directory.SetCurrentDirectory(previousFolder)
        Directory.Delete(Work, True)
    End Sub
End Class
