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
    ''' <summary>Exit code, standard output and standard error, for the messages of failed checks.</summary>
    Public Report As String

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
            Execute("ln", $"-s installroot ""{Path.Combine(dir, "InstallRoot")}""")
        End If
    End Sub

    ''' <summary>Runs the program; pressOk answers its dialog with OK once it shows.</summary>
    Public Sub Run(Optional pressOk As Boolean = False)
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs", "start")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        start.EnvironmentVariables("TMPDIR") = TempFolder
        Using program = Process.Start(start)
            Dim reading = program.StandardOutput.ReadToEndAsync()
            Dim errors = program.StandardError.ReadToEndAsync()
            If pressOk Then
                Dim window = ""
                For i = 1 To 300
                    window = Execute("xdotool", "search --name ""SendGuard For Outlook""")
                    If window <> "" Then Exit For
                    Threading.Thread.Sleep(200)
                Next
                ' A key sent before the dialog takes focus is lost, so OK is pressed until the program exits.
                For i = 1 To 30
                    Execute("xdotool", $"windowfocus --sync {window} key --window {window} Return")
                    If program.WaitForExit(2000) Then Exit For
                Next
            End If
            Exited = program.WaitForExit(60000)
            If Not Exited Then program.Kill()
            Task.WaitAll({reading, errors}, 10000)
            Output = reading.Result
            Report = $"exited: {Exited}, exit code: {If(Exited, program.ExitCode, -1)}{vbLf}{Output}{errors.Result}"
        End Using
    End Sub

    Private Shared Function Execute(fileName As String, arguments As String) As String
        Using tool = Process.Start(New ProcessStartInfo(fileName, arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = tool.StandardOutput.ReadToEnd().Trim()
            tool.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Checks that the package landed in the temp folder with its resource's bytes and went to msiexec.</summary>
    Public Sub AssertInstalled(packageName As String)
        Dim package = Path.Combine(TempFolder, packageName)
        Assert.True(Exited AndAlso File.Exists(package), Report)
        Assert.Equal(File.ReadAllBytes(Path.Combine(Root, "src", "Resources", packageName)), File.ReadAllBytes(package))
        Assert.StartsWith($"msiexec: /i {package} size=", Output)
    End Sub
End Class
