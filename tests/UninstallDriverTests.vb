Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class UninstallDriverTests
    Implements IDisposable

    Private Const UNINSTALL_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Private Shared ReadOnly KeyNames As String() = {"FTD2XX", "FTDICOMM"}
    ''' <summary>
    ''' The path is resolved four levels up from the test binaries' folder, so it depends on the
    ''' build output layout.
    ''' </summary>
    Private Shared ReadOnly DriverFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "drivers"))
    ''' <summary>
    ''' Only keys present at construction get an entry, so Dispose leaves any other keys deleted.
    ''' </summary>
    Private ReadOnly Saved As New Dictionary(Of String, Dictionary(Of String, Object))

    ' The registry is put back as the test found it.
    Public Sub New()
        For Each name In KeyNames
            Using key = Registry.LocalMachine.OpenSubKey(UNINSTALL_KEY & name)
                If key IsNot Nothing Then Saved(name) = key.GetValueNames().ToDictionary(Function(v) v, Function(v) key.GetValue(v))
            End Using
            ' Passing False makes the delete a no-op when the key is absent, so every test starts
            ' with neither key.
            Registry.LocalMachine.DeleteSubKeyTree(UNINSTALL_KEY & name, False)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name In KeyNames
            ' Deleting first drops any values the test wrote before the saved ones are written
            ' back.
            Registry.LocalMachine.DeleteSubKeyTree(UNINSTALL_KEY & name, False)
            If Saved.ContainsKey(name) Then
                Using key = Registry.LocalMachine.CreateSubKey(UNINSTALL_KEY & name)
                    For Each value In Saved(name)
                        key.SetValue(value.Key, value.Value)
                    Next
                End Using
            End If
        Next
    End Sub

    Private Shared Sub SetKey(ByVal name As String, ByVal uninstallString As String, ByVal displayName As String)
        ' UninstallDriver decides from the UninstallString and DisplayName values.
        Using key = Registry.LocalMachine.CreateSubKey(UNINSTALL_KEY & name)
            key.SetValue("UninstallString", uninstallString)
            key.SetValue("DisplayName", displayName)
        End Using
    End Sub

    Private Shared Function KeyExists(ByVal name As String) As Boolean
        Using key = Registry.LocalMachine.OpenSubKey(UNINSTALL_KEY & name)
            Return key IsNot Nothing
        End Using
    End Function

    ' Runs UninstallDriver on the stand-in driver folder and returns the messages it showed.
    Private Shared Function Uninstall() As String()
        ' Every dialog is answered OK, so UninstallDriver runs to its end without blocking.
        Using answerer As New DialogAnswerer(DialogResult.OK)
            QuaraNix.UninstallDriver(DriverFolder)
            Return answerer.Shown.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub OutdatedDriversAreRemovedThroughTheUninstaller()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Calmeren Drivers")
        Assert.Equal({"Calmeren Setup needs to uninstall the Calmeren drivers to install updated versions." & vbCrLf & vbCrLf & "The 'FTDI Uninstaller' will now run."}, Uninstall())
        ' The key is gone only if the uninstaller really ran with an INI naming FTD2XX.
        Assert.False(KeyExists("FTD2XX"))
    End Sub

    <Fact>
    Public Sub FirstKeyPicksTheUninstallerIni()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Calmeren Drivers")
        SetKey("FTDICOMM", "FTDIUNIN.EXE", "Calmeren Drivers")
        Uninstall()
        ' With both keys present, only FTD2XX goes. This shows that FTD2XX's INI is the one handed
        ' to the uninstaller, and that the uninstaller removes just the key that INI names.
        Assert.False(KeyExists("FTD2XX"))
        Assert.True(KeyExists("FTDICOMM"))
    End Sub

    <Fact>
    Public Sub OtherDriversOrNoUninstallStringAreLeftInPlace()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Other Drivers")
        SetKey("FTDICOMM", "", "Calmeren Drivers")
        ' A different DisplayName, or an empty UninstallString, brings no message and removes
        ' nothing.
        Assert.Empty(Uninstall())
        Assert.True(KeyExists("FTD2XX"))
        Assert.True(KeyExists("FTDICOMM"))
    End Sub

    ' Under Mono the system folder is "", so ftdibus.sys is looked for in Drivers under the current
    ' folder. The driver file here is an empty library that carries only a version.
    <Theory>
    <InlineData(2, 5, 99, False)>
    <InlineData(2, 6, 0, True)>
    Public Sub DriverFileOlderThan260IsRemovedThroughTheUninstaller(ByVal major As Integer, ByVal minor As Integer, ByVal build As Integer, ByVal kept As Boolean)
        ' "Other Drivers" rules out the DisplayName check, so only the driver file's version can
        ' trigger removal. Version 2.5.99 is below 2.6.0, so that case expects the key gone; 2.6.0
        ' itself keeps it.
        SetKey("FTDICOMM", "FTDIUNIN.EXE", "Other Drivers")
        Dim folder = Path.Combine(Path.GetTempPath(), "quaranix-" & Guid.NewGuid().ToString("N"))
        Dim driver = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("ftdibus") With {.Version = New Version(major, minor, build)}, AssemblyBuilderAccess.Save, Path.Combine(folder, "Drivers"))
        driver.DefineDynamicModule("ftdibus", "ftdibus.sys")
        ' This writes the assembly version into a Win32 version resource, which is what a file
        ' version reader sees.
        driver.DefineVersionInfoResource()
        ' The folder must exist before Save writes into it.
        Directory.CreateDirectory(Path.Combine(folder, "Drivers"))
        driver.Save("ftdibus.sys")
        Dim current = Environment.CurrentDirectory
        ' Changing the current folder makes Drivers\ftdibus.sys resolve to the saved file. Finally
        ' restores it and deletes the temporary folder even when Uninstall throws.
        Environment.CurrentDirectory = folder
        Try
            Uninstall()
        Finally
            Environment.CurrentDirectory = current
            Directory.Delete(folder, True)
        End Try
        Assert.Equal(kept, KeyExists("FTDICOMM"))
    End Sub

    ' Setup runs from a copy of its folder that also holds the driver files, with no -P, on an
    ' older system: setarch makes Mono report a 2.6 kernel, and xdotool answers the message boxes.
    <Fact>
    Public Sub WithNoFolderSetupRunsTheUninstallerBesideItself()
        SetKey("FTDICOMM", "FTDIUNIN.EXE", "Calmeren Drivers")
        Dim folder = Path.Combine(Path.GetTempPath(), "quaranix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The test binaries, including QuaraNix.exe, and the driver files are copied into one
        ' folder, overwriting on name clashes.
        For Each name In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Concat(Directory.GetFiles(DriverFolder))
            File.Copy(name, Path.Combine(folder, Path.GetFileName(name)), True)
        Next
        ' No -P is passed, so setup has to find the uninstaller in its own folder.
        Dim start As New ProcessStartInfo("setarch", "--uname-2.6 mono """ & Path.Combine(folder, "QuaraNix.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("SETUPAPI_DRIVER_STORE") = folder
        Using p = Process.Start(start)
            ' Setup gets up to about 30 seconds. After each second still running, xdotool presses
            ' Return to dismiss whichever message box has focus.
            For tries = 1 To 30
                If p.WaitForExit(1000) Then Exit For
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            If Not p.HasExited Then p.Kill()
        End Using
        ' The folder is deleted before the assertion so it is removed even when the assertion
        ' fails.
        Directory.Delete(folder, True)
        Assert.False(KeyExists("FTDICOMM"))
    End Sub
End Class
