Imports Xunit

Public Class DetectionRuleTests
    Const installPath = "C:\Office\"

    <Fact>
    Public Sub TheFirstListedKeyWithAnInstallPathDecides()
        Dim installer As New Installer()
        ' Wow6432Node keys come before the plain ones, each from 14.0 to 16.0.
        installer.AddOutlook("Software\Microsoft\Office\14.0\Outlook", "x86", installPath)
        installer.AddOutlook("Software\Wow6432Node\Microsoft\Office\16.0\Outlook", "x86", installPath)
        installer.AddOutlook("Software\Wow6432Node\Microsoft\Office\15.0\Outlook", "x64", installPath)
        installer.Run()
        installer.AssertInstalled("SendGuard_x64.msi")
    End Sub

    <Fact>
    Public Sub OnlyAnExactX64PicksTheX64Package()
        Dim installer As New Installer()
        installer.AddOutlook("Software\Microsoft\Office\16.0\Outlook", "X64", installPath)
        installer.Run()
        installer.AssertInstalled("SendGuard_x86.msi")
    End Sub

    <Fact>
    Public Sub AKeyWithoutAnInstallPathIsPassedOver()
        Dim installer As New Installer()
        installer.AddOutlook("Software\Wow6432Node\Microsoft\Office\14.0\Outlook", "x86", Nothing)
        installer.AddOutlook("Software\Microsoft\Office\16.0\Outlook", "x64", installPath)
        installer.Run()
        installer.AssertInstalled("SendGuard_x64.msi")
    End Sub
End Class
