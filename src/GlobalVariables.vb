' Provides shared helpers: Unix-time timestamps, a cache-busting query parameter for web URLs
' built from those timestamps, and an async runner that starts PowerShell with the given
' arguments, waits up to a timeout and returns its output and error lines. weburl calls
' unixtimestr, which calls unixtime. powershellcommand stands alone and returns its results in a
' PowershellCommandOutput.
Option Explicit On
Module GlobalVariables
    Public Function unixtime() As Double
        ' Gives the elapsed seconds since the Unix epoch, with the fraction kept; using UtcNow
        ' keeps the local time zone out of the value.
        Return (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds
    End Function
    Public Function unixtimestr() As String
        ' Both separators are replaced because ToString follows the current culture's decimal
        ' mark, so 12.5 and 12,5 both become 12_5.
        Return unixtime().ToString.Replace(",", "_").Replace(".", "_")
    End Function
    Public Function weburl(ByVal url As String)
        ' A URL that already has a query string gets the parameter joined with &, so a?b=1 becomes
        ' a?b=1&CurrentTimeAtThisMomentPleaseStopCaching=12_5; any other URL starts a query with
        ' ?.
        If url.Contains("?") Then
            Return url & "&CurrentTimeAtThisMomentPleaseStopCaching=" & unixtimestr()
        Else
            Return url & "?CurrentTimeAtThisMomentPleaseStopCaching=" & unixtimestr()
        End If
    End Function

    Public Structure PowershellCommandOutput
        Dim outputs As List(Of String)
        Dim errors As List(Of String)
        Dim TimedOut As Boolean
    End Structure

    Public Async Function powershellcommand(ByVal cmd As String, ByVal timeoutSeconds As Long) As Task(Of PowershellCommandOutput)
        Dim timedout As Boolean = False

        Dim p = New Process
        p.StartInfo.FileName = "PowerShell.exe"
        p.StartInfo.Arguments = cmd
        p.StartInfo.UseShellExecute = False
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.RedirectStandardError = True
        p.StartInfo.RedirectStandardOutput = True
        p.Start()
        Dim stdout = p.StandardOutput.ReadToEndAsync()
        Dim stderr = p.StandardError.ReadToEndAsync()

        Dim timer As Int64 = 0
        ' Each pass awaits a one-millisecond delay and counts one tick, so the limit is
        ' timeoutSeconds*1000 passes; with 2, the process is killed on pass 2001 and TimedOut is
        ' reported.
        While Not p.HasExited
            Await Task.Delay(1)
            timer += 1
            If timer > timeoutSeconds * 1000 Then
                p.Kill()
                timedout = True
                Exit While
            End If
        End While

        Dim output As New PowershellCommandOutput With {
                 .outputs = New List(Of String)
              }
        ' Both streams are read while the process runs, so a full pipe can't stall it; a timed-out run
        ' returns what was written before the kill.
        Dim outputReader As New IO.StringReader(Await stdout)
        While outputReader.Peek() > -1
            output.outputs.Add(Await outputReader.ReadLineAsync)
        End While

        output.errors = New List(Of String)
        Dim errorReader As New IO.StringReader(Await stderr)
        While errorReader.Peek() > -1
            output.errors.Add(Await errorReader.ReadLineAsync)
        End While

        output.TimedOut = timedout
        p.Dispose()
        Return output
    End Function

End Module
