' Stand-in for Windows' explorer.exe, for the one thing FenvoVia asks of it: starting an app by
' "shell:appsFolder\<family>!App". When the package named before the family's "_" is registered
' with the PowerShell.exe stand-in (folder STUB_PACKAGES, else packages/), it starts the game's
' stand-in, Minecraft.Windows.exe from its own folder, under the runtime copy named Minecraft.Windows.
Imports System.IO

Module Explorer
    Function Main(args As String()) As Integer
        Dim target = String.Join(" ", args)
        Dim registry = If(Environment.GetEnvironmentVariable("STUB_PACKAGES"), "packages")
        Dim family = target.Substring(target.IndexOf("\"c) + 1).Split("!"c)(0)
        If Not target.StartsWith("shell:appsFolder\") OrElse Not File.Exists(Path.Combine(registry, family.Split("_"c)(0))) Then
            Console.Error.WriteLine("explorer: no installed app for " & target)
            Return 1
        End If
        Dim game = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Minecraft.Windows")
        Process.Start(New ProcessStartInfo(game, """" & game & ".exe""") With {.UseShellExecute = False})
        Return 0
    End Function
End Module
