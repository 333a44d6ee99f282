' Stand-in for Windows' PowerShell.exe and its app-package deployment, which this machine lacks.
' It takes the command lines that FenvoVia sends: Get-AppPackage NAME, Add-AppxPackage -Path FILE,
' Add-AppPackage -Path "FILE" ... and Add-AppPackage -Register "MANIFEST" .... The registered
' packages are kept in the folder that the STUB_PACKAGES environment variable names (else
' packages/ in the working folder), one file a package, holding what Get-AppPackage prints.
Imports System.IO
Imports System.IO.Compression

Module PowerShell
    Function Main(args As String()) As Integer
        Dim registry = If(Environment.GetEnvironmentVariable("STUB_PACKAGES"), "packages")
        Directory.CreateDirectory(registry)
        Try
            Select Case args(0)
                Case "Get-AppPackage"
                    Dim entry = Path.Combine(registry, args(1))
                    If File.Exists(entry) Then Console.Write(File.ReadAllText(entry))
                Case "Add-AppxPackage", "Add-AppPackage"
                    Dim register = Array.IndexOf(args, "-Register")
                    If register >= 0 Then
                        ' Windows registers only unsigned files: a signed package must be installed whole.
                        Dim folder = Path.GetDirectoryName(args(register + 1))
                        If File.Exists(Path.Combine(folder, "AppxSignature.p7x")) Then
                            Throw New Exception("Deployment failed with HRESULT: 0x80073CF9, the folder " & folder & " holds AppxSignature.p7x: a signed package can't be registered from its files.")
                        End If
                        Save(registry, XDocument.Load(args(register + 1)), folder)
                    Else
                        Dim file = args(Array.IndexOf(args, "-Path") + 1)
                        Using package = ZipFile.OpenRead(file)
                            Dim manifest = package.GetEntry("AppxManifest.xml")
                            If manifest Is Nothing Then Throw New Exception("Deployment failed with HRESULT: 0x80073CF0, " & file & " holds no AppxManifest.xml.")
                            Using stream = manifest.Open()
                                Save(registry, XDocument.Load(stream), file)
                            End Using
                        End Using
                    End If
                Case Else
                    Throw New Exception("The term '" & args(0) & "' is not recognized as the name of a cmdlet.")
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(args(0) & " : " & ex.Message)
            Console.Error.WriteLine("At line:1 char:1")
            Console.Error.WriteLine("+ " & String.Join(" ", args))
            Console.Error.WriteLine("+ " & New String("~"c, args(0).Length))
            Return 1
        End Try
        Return 0
    End Function

    Private Sub Save(registry As String, manifest As XDocument, location As String)
        Dim identity = manifest.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Identity")
        If identity Is Nothing OrElse identity.Attribute("Name") Is Nothing Then
            Throw New Exception("Deployment failed with HRESULT: 0x80080204, the manifest has no package Identity.")
        End If
        File.WriteAllText(Path.Combine(registry, identity.Attribute("Name").Value),
                          "Name            : " & identity.Attribute("Name").Value & vbLf &
                          "Version         : " & identity.Attribute("Version")?.Value & vbLf &
                          "InstallLocation : " & location & vbLf)
    End Sub
End Module
