Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class UninstallDriverTests
    Implements IDisposable

    Private Const UNINSTALL_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Private Shared ReadOnly KeyNames As String() = {"FTD2XX", "FTDICOMM"}
    Private Shared ReadOnly DriverFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "drivers"))
    Private ReadOnly Saved As New Dictionary(Of String, Dictionary(Of String, Object))

    ' The registry is put back as the test found it.
    Public Sub New()
        For Each name In KeyNames
            Using key = Registry.LocalMachine.OpenSubKey(UNINSTALL_KEY & name)
                If key IsNot Nothing Then Saved(name) = key.GetValueNames().ToDictionary(Function(v) v, Function(v) key.GetValue(v))
            End Using
            Registry.LocalMachine.DeleteSubKeyTree(UNINSTALL_KEY & name, False)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name In KeyNames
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

    ' UninstallDriver runs in an application domain of its own, as in a setup process of its own:
    ' Mono keeps the registry keys that a domain leaves open, as UninstallDriver does, unchanged
    ' when another process changes them.
    Private Shared Function Uninstall() As String()
        Dim domain = AppDomain.CreateDomain("setup", Nothing, New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(UninstallDriverTests).Assembly.Location)})
        Try
            domain.DoCallBack(AddressOf UninstallInDomain)
            Return CType(domain.GetData("shown"), String())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub UninstallInDomain()
        Using answerer As New DialogAnswerer(DialogResult.OK)
            QuaraNix.UninstallDriver(DriverFolder)
            AppDomain.CurrentDomain.SetData("shown", answerer.Shown.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub OutdatedDriversAreRemovedThroughTheUninstaller()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Calmeren Drivers")
        Assert.Equal({"Calmeren Setup needs to uninstall the Calmeren drivers to install updated versions." & vbCrLf & vbCrLf & "The 'FTDI Uninstaller' will now run."}, Uninstall())
        Assert.False(KeyExists("FTD2XX"))
    End Sub

    <Fact>
    Public Sub FirstKeyPicksTheUninstallerIni()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Calmeren Drivers")
        SetKey("FTDICOMM", "FTDIUNIN.EXE", "Calmeren Drivers")
        Uninstall()
        Assert.False(KeyExists("FTD2XX"))
        Assert.True(KeyExists("FTDICOMM"))
    End Sub

    <Fact>
    Public Sub OtherDriversOrNoUninstallStringAreLeftInPlace()
        SetKey("FTD2XX", "FTDIUNIN.EXE", "Other Drivers")
        SetKey("FTDICOMM", "", "Calmeren Drivers")
        Assert.Empty(Uninstall())
        Assert.True(KeyExists("FTD2XX"))
        Assert.True(KeyExists("FTDICOMM"))
    End Sub
End Class
