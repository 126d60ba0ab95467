' Removes an older driver set and then installs the device's driver INF, in two steps that Main
' calls in order. UninstallDriver decides from two uninstall registry keys and the file version of
' ftdibus.sys whether old drivers are present, and if so runs the uninstaller from the setup
' folder with an INI that GetUninstallINIFileName picks from the same keys. InstallDriver then
' finds ftdibus.inf in the given folder, the executable's folder or one the user chooses, and
' hands it to SetupCopyOEMInf. UninstallDriver and InstallDriver report failures in message boxes
' instead of throwing to the caller.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Friend Module Drivers
    Private Const SPOST_NONE As Integer = &H0
    Private Const SPOST_PATH As Integer = &H1
    Private Const SPOST_URL As Integer = &H2

    Private Const SPCOPY_DELETESOURCE As Integer = &H1
    Private Const SPCOPY_REPLACEONLY As Integer = &H2
    Private Const SPCOPY_NOOVERWRITE As Integer = &H8
    Private Const SPCOPY_OEMINF_CATALOG_ONLY As Integer = &H40000

    ''' <summary>
    ''' Win32 error that SetupCopyOEMInf leaves when SPCOPY_NOOVERWRITE is set and the INF is
    ''' already installed; InstallDriver treats it as success.
    ''' </summary>
    Private Const ERROR_FILE_EXISTS As Integer = 80
    Private Const DEVICE_NAME As String = "Calmeren"

    Private Const UNINSTALL_SUBKEY_1 As String = "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\FTD2XX"
    Private Const UNINSTALL_SUBKEY_2 As String = "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\FTDICOMM"

    ''' <summary>
    ''' Returns False on failure, and because a Declare statement records the last Win32 error,
    ''' Err.LastDllError then holds the reason; the call below passes Nothing for the output buffer
    ''' and sizes, so no destination INF name comes back.
    ''' </summary>
    Public Declare Ansi Function SetupCopyOEMInf Lib "setupapi.dll" Alias "SetupCopyOEMInfA" ( _
        <MarshalAs(UnmanagedType.LPStr)> ByVal SourceInfFileName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal OEMSourceMediaLocation As String, _
        ByVal OEMSourceMediaType As Integer, _
        ByVal CopyStyle As Integer, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal DestinationInfFileName As String, _
        ByVal DestinationInfFileNameSize As Integer, _
        ByVal RequiredSize As Integer, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal DestinationInfFileNameComponent As String) As Boolean

    ''' <summary>
    ''' Removal is wanted if either uninstall key has a non-empty UninstallString and the
    ''' DisplayName "Calmeren Drivers".
    ''' </summary>
    Sub UninstallDriver(ByVal DriverPath As String)
        Dim Remove As Boolean = False, Key As Microsoft.Win32.RegistryKey, Path As String
        Dim DriverVer As FileVersionInfo, DriverExists As Boolean, SysDir As String, UninstallProg As String

        Try
            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(UNINSTALL_SUBKEY_1)

            If Key IsNot Nothing Then
                ' A missing value reads as the "" default, so a key without an UninstallString
                ' never marks removal.
                Path = Key.GetValue("UninstallString", "")
                If Path <> "" Then
                    Path = Key.GetValue("DisplayName", "")
                    If Path = DEVICE_NAME & " Drivers" Then Remove = True
                End If
                Key.Close()
            End If

            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(UNINSTALL_SUBKEY_2)

            If Key IsNot Nothing Then
                Path = Key.GetValue("UninstallString", "")
                If Path <> "" Then
                    Path = Key.GetValue("DisplayName", "")
                    If Path = DEVICE_NAME & " Drivers" Then Remove = True
                End If
                Key.Close()
            End If

            ' Separately from the registry, an ftdibus.sys in the system Drivers folder whose
            ' version is below 2.6.0 also forces removal; only major, minor and build are
            ' compared, so 2.5.9 removes and 2.6.0 does not.
            SysDir = Environment.GetFolderPath(Environment.SpecialFolder.System)
            Path = System.IO.Path.Combine(SysDir, "Drivers")
            Path = System.IO.Path.Combine(Path, "ftdibus.sys")
            DriverExists = File.Exists(Path)
            If DriverExists Then
                DriverVer = FileVersionInfo.GetVersionInfo(Path)
                ' If Previous version of drivers installed - uninstall
                If New Version(DriverVer.FileMajorPart, DriverVer.FileMinorPart, DriverVer.FileBuildPart) < New Version(2, 6, 0) Then
                    Remove = True
                End If
            End If

            If Remove Then
                MsgBox("Calmeren Setup needs to uninstall the " & DEVICE_NAME & _
                       " drivers to install updated versions." & vbCrLf & vbCrLf & _
                       "The 'FTDI Uninstaller' will now run.", MsgBoxStyle.Information)
                ' The command has two quoted parts, the uninstaller and its INI, both in
                ' DriverPath, or in the executable's folder when DriverPath is empty. With C:\Drv it is
                ' "C:\Drv\FTDIUNIN.EXE" "C:\Drv\FTDIUN2K.INI".
                If DriverPath = "" Then DriverPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
                UninstallProg = """" & DriverPath & "\FTDIUNIN.EXE"" """ & DriverPath & "\" & GetUninstallINIFileName() & """"
                ' Wait is True, so this blocks until the uninstaller exits, and InstallDriver in
                ' Main only runs after that.
                Shell(UninstallProg, AppWinStyle.NormalFocus, True)
            End If
        Catch ex As Exception
            ' Any failure here, such as Shell not finding the uninstaller, is shown and then setup
            ' goes on to InstallDriver.
            MsgBox(ex.Message)
        End Try
    End Sub

    Sub InstallDriver(Optional ByVal DriverPath As String = "", Optional ByVal Quiet As Boolean = False)
        Dim DriverFileName As String, FolderDialog As FolderBrowserDialog, Result As DialogResult

        Try
            DriverFileName = "ftdibus.inf"

            FolderDialog = New FolderBrowserDialog

            ' The folder is joined with a plain backslash, so DriverPath should not end in one.
            If DriverPath <> "" Then
                DriverFileName = DriverPath & "\" & DriverFileName
            Else
                DriverFileName = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\" & DriverFileName
            End If

            ' When the INF is missing, the user picks a folder and the same file name is looked
            ' for there; cancelling the dialog returns with no message.
            If Not File.Exists(DriverFileName) Then
                FolderDialog.Description = "Could not locate " & DEVICE_NAME & " drivers. " _
                                             & "Select a directory that contains " & DEVICE_NAME & " drivers."
                FolderDialog.RootFolder = Environment.SpecialFolder.Desktop

                Result = FolderDialog.ShowDialog()
                If Result = DialogResult.OK Then
                    DriverFileName = FolderDialog.SelectedPath & "\" & System.IO.Path.GetFileName(DriverFileName)
                Else
                    Exit Sub
                End If
            End If

            ' A folder picked in the dialog may still lack the INF, which leads to the not-found
            ' message below.
            If File.Exists(DriverFileName) Then
                ' SPOST_PATH records the INF's own folder as its source media; with
                ' SPCOPY_NOOVERWRITE a second run fails with ERROR_FILE_EXISTS, which is let
                ' through instead of being reported.
                If SetupCopyOEMInf(DriverFileName, Nothing, SPOST_PATH, SPCOPY_NOOVERWRITE, Nothing, Nothing, Nothing, Nothing) = False Then
                    If Err.LastDllError <> ERROR_FILE_EXISTS Then
                        MsgBox("Calmeren driver installation failed.", MsgBoxStyle.Critical, "Calmeren Setup")
                        Exit Sub
                    End If
                End If
            Else
                MsgBox("Could not locate Calmeren drivers.", MsgBoxStyle.Critical, "Calmeren Setup")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the uninstaller INI to match the registry key that names the Calmeren drivers. The
    ''' first key takes precedence. When neither matches, or registry access throws, FTDIUN2K.INI is
    ''' returned.
    ''' </summary>
    Private Function GetUninstallINIFileName() As String
        Dim Key As Microsoft.Win32.RegistryKey, Path As String

        Try
            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(UNINSTALL_SUBKEY_1)
            If Key IsNot Nothing Then
                ' Without a default, GetValue returns Nothing for a missing value, hence the
                ' Nothing checks before each comparison.
                Path = Key.GetValue("UninstallString")
                If Path IsNot Nothing AndAlso Path <> "" Then
                    Path = Key.GetValue("DisplayName")
                    If Path IsNot Nothing Then
                        If Path = "Calmeren Drivers" Then
                            Return "FTD2XXUN.INI"
                        End If
                    End If
                End If
                Key.Close()
            End If

            ' Reached only when the first key did not return; this key is left open here and
            ' closed by the Finally block.
            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(UNINSTALL_SUBKEY_2)
            If Key IsNot Nothing Then
                Path = Key.GetValue("UninstallString")
                If Path IsNot Nothing AndAlso Path <> "" Then
                    Path = Key.GetValue("DisplayName")
                    If Path IsNot Nothing Then
                        If Path = "Calmeren Drivers" Then
                            Return "FTDIUN2K.INI"
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            ' Runs on every exit, including the early Returns, so whichever key is still held is
            ' closed; after a Nothing from the second OpenSubKey there is nothing to close.
            If Key IsNot Nothing Then Key.Close()
        End Try

        ' If not found in registry then use default
        Return "FTDIUN2K.INI"
    End Function

End Module
