Imports System.IO
Imports Xunit

Public Class JobTests
    Const x64Outlook = "Software\Microsoft\Office\16.0\Outlook"

    <Fact>
    Public Sub NoOutlookInstallsTheX86Package()
        Dim installer As New Installer()
        installer.Run()
        installer.AssertInstalled("SendGuard_x86.msi")
    End Sub

    <Fact>
    Public Sub A64BitOutlookInstallsTheX64Package()
        Dim installer As New Installer()
        installer.AddOutlook(x64Outlook, "x64", "C:\Program Files\Microsoft Office\Root\Office16\")
        installer.Run()
        installer.AssertInstalled("SendGuard_x64.msi")
    End Sub

    <Fact>
    Public Sub AFailureShowsTheDialogAndOkOpensTheDownloadPage()
        Dim installer As New Installer()
        installer.AddOutlook(x64Outlook, Convert.ToBase64String({1, 2}), "C:\Office16\", "bytearray")
        installer.Run(pressOk:=True)
        Assert.True(installer.Exited, installer.Report)
        Assert.Equal("browser: https://www.vendor-downloads.example/sr/sg/installer.asp", installer.Output.Trim())
        Assert.Empty(Directory.GetFiles(installer.TempFolder, "*.msi"))
    End Sub
End Class
