Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built program with stubs/start, as the README does, on a registry folder and a
''' temp folder of its own, and keeps what the stand-ins of stubs/ report.
''' </summary>
Public Class Installer
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Registry As String
    Public ReadOnly TempFolder As String
    Public Output As String
    Public Exited As Boolean

    Public Sub New()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Registry = Path.Combine(folder, "registry")
        ' A space in the temp folder: msiexec must still get the package as one argument.
        TempFolder = Path.Combine(folder, "temp dir")
        Directory.CreateDirectory(Path.Combine(Registry, "LocalMachine"))
        Directory.CreateDirectory(TempFolder)
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "stubs", "start"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>Lays an Outlook key under Mono's registry folder, with InstallRoot as Windows lists it.</summary>
    Public Sub AddOutlook(key As String, bitness As String, installPath As String, Optional type As String = "string")
        Dim dir = Path.Combine(Registry, "LocalMachine", key.ToLowerInvariant().Replace("\", "/"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "values.xml"),
            $"<values><value name=""Bitness"" type=""{type}"">{bitness}</value></values>")
        If installPath IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(dir, "installroot"))
            File.WriteAllText(Path.Combine(dir, "installroot", "values.xml"),
                $"<values><value name=""Path"" type=""string"">{installPath}</value></values>")
            Process.Start("ln", $"-s installroot ""{Path.Combine(dir, "InstallRoot")}""").WaitForExit()
        End If
    End Sub

    ''' <summary>Runs the program; pressOk answers its dialog with OK once it shows.</summary>
    Public Sub Run(Optional pressOk As Boolean = False)
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs", "start")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        start.EnvironmentVariables("TMPDIR") = TempFolder
        Using program = Process.Start(start)
            Dim reading = program.StandardOutput.ReadToEndAsync()
            If pressOk Then
                Dim window = ""
                For i = 1 To 300
                    window = Xdotool("search --name ""SendGuard For Outlook""")
                    If window <> "" Then Exit For
                    Threading.Thread.Sleep(200)
                Next
                Xdotool($"windowfocus --sync {window} key --window {window} Return")
            End If
            Exited = program.WaitForExit(60000)
            If Not Exited Then program.Kill()
            reading.Wait(10000)
            Output = reading.Result
        End Using
    End Sub

    Private Shared Function Xdotool(arguments As String) As String
        Using tool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = tool.StandardOutput.ReadToEnd().Trim()
            tool.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Checks that the package landed in the temp folder with its resource's bytes and went to msiexec.</summary>
    Public Sub AssertInstalled(packageName As String)
        Dim package = Path.Combine(TempFolder, packageName)
        Assert.True(Exited)
        Assert.Equal(File.ReadAllBytes(Path.Combine(Root, "src", "Resources", packageName)), File.ReadAllBytes(package))
        Assert.StartsWith($"msiexec: /i {package} size=", Output)
    End Sub
End Class
