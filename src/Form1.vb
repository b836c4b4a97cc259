Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection

Class Form1

#Region "Global Variables"
#Region "Global Structures"

#End Region
#End Region

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim InstallerProcess As New System.Diagnostics.Process


            'Add File to Temp Folder
            Dim TempDirectory As String = System.IO.Path.GetTempPath
            ' GetTempPath ends with a separator, so the file name can be appended directly.
            ' WriteAllBytes overwrites any package left there by an earlier run.
            Dim TempFilePath As String = TempDirectory + "SendGuard_x86.msi"
            Dim TempFilePath_x64 As String = TempDirectory & "SendGuard_x64.msi"
            If IsOutlook32Bit() Then
                File.WriteAllBytes(TempFilePath, My.Resources.SendGuard_x86)
                'Start the installation - Despite parameters used, the installer will still call up the Windows Installer
                InstallerProcess.StartInfo.FileName = "msiexec"
                InstallerProcess.StartInfo.Arguments = "/i " & AddQuotes(TempFilePath)
                ' Start does not wait for msiexec. The form closes right after, and the installer
                ' keeps running on its own.
                InstallerProcess.Start()
            Else
                File.WriteAllBytes(TempFilePath_x64, My.Resources.SendGuard_x64)
                'Start the installation - Despite parameters used, the installer will still call up the Windows Installer
                InstallerProcess.StartInfo.FileName = "msiexec"
                InstallerProcess.StartInfo.Arguments = "/i " & AddQuotes(TempFilePath_x64)
                InstallerProcess.Start()
            End If

        Catch Excep As Exception
            'Get Procedure Details
            Dim GetThisProc As MethodBase = MethodInfo.GetCurrentMethod

            ' Any exception in the Try block lands here, including a failed temp write or msiexec
            ' launch, not only a detection failure. With only an OK button the result is always
            ' OK, so the download page always opens afterwards. The caption comes from reflection,
            ' e.g. "Form1.Form1_Load - SendGuard For Outlook".
            If MessageBox.Show("The installation could not be carried out as we were unable to detect if you have a 32/64 Bit Microsoft Outlook." & Environment.NewLine & Environment.NewLine & _
                        "Error Details: " & Err.Number & ": " & Err.Description & Environment.NewLine & Environment.NewLine & _
                        "Click OK for more information and to download the correct version.", _
                        GetThisProc.ReflectedType.Name & "." & GetThisProc.Name & " - SendGuard For Outlook", _
                        MessageBoxButtons.OK, MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
                Process.Start("https://www.vendor-downloads.example/sr/sg/installer.asp")
            End If
        End Try
        'Close the installer 
        Close()
    End Sub

#Region "Adding Quotes to String"
    ''' <summary>
    ''' Quoted because the temp path can contain spaces. For example, C:\Temp Dir\SendGuard_x86.msi
    ''' becomes "C:\Temp Dir\SendGuard_x86.msi", which msiexec reads as one argument.
    ''' </summary>
    Private Function AddQuotes(ByVal strToAddQuotes As String)
        Return """" & strToAddQuotes & """"
    End Function
#End Region


    Public Function IsOutlook32Bit() As Boolean
        Try
            'First check if the OS is 32 bit. Then MsOutlook is obviously 32 bit!
            If Environment.Is64BitOperatingSystem = False Then
                ' A 32-bit OS can only run 32-bit Outlook, so the registry is not consulted.
                Return True
            'Get the registry key for MS Outlook 2010
            Else
                ' The 64-bit view is opened explicitly so that the Wow6432Node paths are read as
                ' written and are not redirected by the process bitness. Every key is opened
                ' read-only, and a missing key gives Nothing.
                Dim KeyBitness2010x64 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Wow6432Node\Microsoft\Office\14.0\Outlook", False)
                'Get the registry key for MS Outlook 2013
                Dim KeyBitness2013x64 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Wow6432Node\Microsoft\Office\15.0\Outlook", False)
                'Get the registry key for MS Outlook 2016
                Dim KeyBitness2016x64 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Wow6432Node\Microsoft\Office\16.0\Outlook", False)
                'Get the registry key for MS Outlook 2010
                Dim KeyBitness2010x86 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Microsoft\Office\14.0\Outlook", False)
                'Get the registry key for MS Outlook 2013
                Dim KeyBitness2013x86 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Microsoft\Office\15.0\Outlook", False)
                'Get the registry key for MS Outlook 2016
                Dim KeyBitness2016x86 As Microsoft.Win32.RegistryKey = _
                RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine _
                , RegistryView.Registry64).OpenSubKey("Software\Microsoft\Office\16.0\Outlook", False)


                'Before we call the sub-function, let's define all the folders we must pass as strings
                'Initialise an empty collection of ListOutlookBitness
                Dim olbList As New List(Of OutlookBitness)
                ' The empty defaults make versions with no key, or no Bitness value, fail the
                ' IsStringEmpty test and stay out of the list.
                Dim strBitness2010x64 As String = ""
                Dim strBitness2013x64 As String = ""
                Dim strBitness2016x64 As String = ""
                Dim strBitness2010x86 As String = ""
                Dim strBitness2013x86 As String = ""
                Dim strBitness2016x86 As String = ""
                Dim str2010Path64 As String = String.Empty
                Dim str2013Path64 As String = String.Empty
                Dim str2016Path64 As String = String.Empty
                Dim str2010Path86 As String = String.Empty
                Dim str2013Path86 As String = String.Empty
                Dim str2016Path86 As String = String.Empty

                'Check for values within the registry keys of various MS Outlook version
                If KeyBitness2010x64 IsNot Nothing Then
                    If KeyBitness2010x64.GetValue("Bitness") IsNot Nothing Then
                        ' GetValue returns Object, and the assignment converts it to String
                        ' implicitly. A value type that cannot convert throws, and that exception
                        ' reaches the error dialog in Form1_Load.
                        strBitness2010x64 = KeyBitness2010x64.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2010Path64 = GetOutlookInstallPath(KeyBitness2010x64)
                    End If
                End If


                'call registry again for MS Outlook 2013
                If KeyBitness2013x64 IsNot Nothing Then
                    If KeyBitness2013x64.GetValue("Bitness") IsNot Nothing Then
                        strBitness2013x64 = KeyBitness2013x64.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2013Path64 = GetOutlookInstallPath(KeyBitness2013x64)

                    End If
                End If

                'call registry again for MS Outlook 2016
                If KeyBitness2016x64 IsNot Nothing Then
                    If KeyBitness2016x64.GetValue("Bitness") IsNot Nothing Then
                        strBitness2016x64 = KeyBitness2016x64.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2016Path64 = GetOutlookInstallPath(KeyBitness2016x64)

                    End If
                End If
                'call registry again for MS Outlook 2010
                If KeyBitness2010x86 IsNot Nothing Then
                    If KeyBitness2010x86.GetValue("Bitness") IsNot Nothing Then
                        strBitness2010x86 = KeyBitness2010x86.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2010Path86 = GetOutlookInstallPath(KeyBitness2010x86)
                    End If
                End If


                'call registry again for MS Outlook 2013
                If KeyBitness2013x86 IsNot Nothing Then
                    If KeyBitness2013x86.GetValue("Bitness") IsNot Nothing Then
                        strBitness2013x86 = KeyBitness2013x86.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2013Path86 = GetOutlookInstallPath(KeyBitness2013x86)
                    End If
                End If

                'call registry again for MS Outlook 2016
                If KeyBitness2016x86 IsNot Nothing Then
                    If KeyBitness2016x86.GetValue("Bitness") IsNot Nothing Then
                        strBitness2016x86 = KeyBitness2016x86.GetValue("Bitness")
                        'Pass the key to a sub-routine to get the install path
                        str2016Path86 = GetOutlookInstallPath(KeyBitness2016x86)
                    End If
                End If
                'The values are read, so the version keys can be closed
                For Each KeyOutlook As RegistryKey In {KeyBitness2010x64, KeyBitness2013x64, KeyBitness2016x64, KeyBitness2010x86, KeyBitness2013x86, KeyBitness2016x86}
                    If KeyOutlook IsNot Nothing Then KeyOutlook.Close()
                Next


                'Before we create a structure let us first check if we are able to find outlook at the default location
                'Check if the bitness and default location are not emtpy
                If IsStringEmpty(strBitness2010x64, str2010Path64) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2010x64, .strOutlookInstallPath = str2010Path64}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If
                ' IsStringEmpty is True only when both strings are empty, so one non-empty value
                ' is enough to add an entry. The path is read only after Bitness exists, so in
                ' practice an entry always carries a Bitness value.
                If IsStringEmpty(strBitness2013x64, str2013Path64) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2013x64, .strOutlookInstallPath = str2013Path64}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If
                If IsStringEmpty(strBitness2016x64, str2016Path64) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2016x64, .strOutlookInstallPath = str2016Path64}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If
                If IsStringEmpty(strBitness2010x86, str2010Path86) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2010x86, .strOutlookInstallPath = str2010Path86}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If
                If IsStringEmpty(strBitness2013x86, str2013Path86) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2013x86, .strOutlookInstallPath = str2013Path86}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If
                If IsStringEmpty(strBitness2016x86, str2016Path86) = False Then
                    'Pass the result to a sub-routine and create structure
                    Dim strucTemp As New OutlookBitness With _
                        {.strBitness = strBitness2016x86, .strOutlookInstallPath = str2016Path86}
                    'Add the strucTemp value temporarily for analysis
                    olbList.Add(strucTemp)
                End If

                'Begin analysis of Bitness - Run through the List of Bitness and check if outlook is installed
                For Each olbEntry As OutlookBitness In olbList
                    If String.IsNullOrEmpty(olbEntry.strOutlookInstallPath) = False Then
                        ' The first listed entry with an install path decides the result. The
                        ' order of the adds above is therefore the priority: the three Wow6432Node
                        ' keys, then the three plain keys, each from 14.0 to 16.0. Only an exact,
                        ' case-sensitive "x64" selects the 64-bit package. Any other Bitness text
                        ' gives True.
                        If olbEntry.strBitness = "x64" Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                Next
                'If control reaches here it means there is no MS Outlook Installed
                Return True

            End If
        Catch ex As Exception
            ' Rethrows unchanged, so the failure surfaces in the Form1_Load dialog.
            Throw
        End Try
    End Function

    Private Function GetOutlookInstallPath(ByVal KeyOutlook As RegistryKey) As String
        Dim strInstallPath As String = String.Empty
        Try
            ' The subkey name must equal "InstallRoot" exactly. Without that subkey this returns
            ' an empty string. Without a Path value it returns Nothing, which the callers treat
            ' the same as empty.
            For Each subkey As String In KeyOutlook.GetSubKeyNames
                If subkey = "InstallRoot" Then
                    Using InstallRoot As RegistryKey = KeyOutlook.OpenSubKey(subkey, False)
                        strInstallPath = InstallRoot.GetValue("Path")
                    End Using
                End If
            Next
            Return strInstallPath
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when both values are null or empty.
    ''' </summary>
    Private Function IsStringEmpty(ByVal strBitness As String, ByVal strInstallPath As String) As Boolean
        'This sub checks the combination of Bitness and Installation path of any given Microsoft Outlook version
        'EMPTY - Doesn't matter at what bitness. Both values empty 
        If (String.IsNullOrEmpty(strBitness) AndAlso _
             String.IsNullOrEmpty(strInstallPath)) Then Return True Else Return False
    End Function

End Class

''' <summary>
''' Holds the Bitness value and the InstallRoot path for one Outlook registry key. Either field may
''' be empty or Nothing.
''' </summary>
Public Class OutlookBitness
    Public strBitness As String
    Public strOutlookInstallPath As String
End Class
