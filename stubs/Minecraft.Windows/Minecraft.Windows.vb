' Stand-in for the game, Minecraft for Windows, which is not rebuilt: a process named
' Minecraft.Windows that stays until it is ended.
Module Game
    Sub Main()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
