''' <summary>
''' Launches, detects, focuses and kills the Minecraft for Windows app. Launching goes through
''' explorer's appsFolder shell path, and detection looks for processes named Minecraft.Windows.
''' StartWait and StartWaitAsync poll for that process after launching, until one appears or 100
''' checks pass. Focus looks up the window titled Minecraft through the user32 imports at the end of
''' the class.
''' </summary>
Public Class Minecraft
    Public Shared Sub Start()
        Shell("explorer.exe shell:appsFolder\Microsoft.MinecraftUWP_8wekyb3d8bbwe!App", AppWinStyle.MinimizedFocus, False)
    End Sub

    ' The function uses the FindWindow lib to get the MC window and set it to foreground
    Public Shared Function Focus() As Boolean
        Try
            SetForegroundWindow(FindWindow(IntPtr.Zero, "Minecraft"))
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function StartWait() As Boolean
        Shell("explorer.exe shell:appsFolder\Microsoft.MinecraftUWP_8wekyb3d8bbwe!App", AppWinStyle.MinimizedFocus, False)
        Dim polls As Integer = 0
        ' Checks every 2 ms while blocking the calling thread, and returns False after 100 checks
        ' find nothing; if the process is already running, the loop is skipped and the result is
        ' True.
        While Process.GetProcessesByName("Minecraft.Windows").Length = 0
            Threading.Thread.Sleep(2)
            polls += 1
            If polls = 100 Then
                Return False
            End If
        End While
        Return True
    End Function

    Public Shared Function isOpen() As Boolean
        Return Process.GetProcessesByName("Minecraft.Windows").Length > 0
    End Function

    Public Shared Sub Kill()
        If isOpen() Then
            ' Ends the first process that the lookup returns.
            Process.GetProcessesByName("Minecraft.Windows")(0).Kill()
        End If
    End Sub

    Public Shared Async Function StartWaitAsync() As Task(Of Boolean)
        Shell("explorer.exe shell:appsFolder\Microsoft.MinecraftUWP_8wekyb3d8bbwe!App", AppWinStyle.MinimizedFocus, False)
        Dim polls As Integer = 0
        While Process.GetProcessesByName("Minecraft.Windows").Length = 0
            ' Uses the same polling as StartWait, but awaits the delay so the caller's thread is
            ' not blocked.
            Await Task.Delay(2)
            polls += 1
            If polls = 100 Then
                Return False
            End If
        End While
        Return True
    End Function

    ' Import windows functions
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As IntPtr, ByVal lpWindowName As String) As IntPtr
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Long
End Class
