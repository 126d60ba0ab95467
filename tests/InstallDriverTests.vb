Imports System.IO
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own Root with an empty store
''' and a driver folder holding one INF. Dispose deletes that Root.
''' </summary>
Public Class InstallDriverTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "quaranix-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Store As String = Path.Combine(Root, "store")
    Private ReadOnly DriverFolder As String = Path.Combine(Root, "my drivers")
    Private ReadOnly Inf As String = Path.Combine(DriverFolder, "ftdibus.inf")

    Public Sub New()
        Directory.CreateDirectory(Store)
        Directory.CreateDirectory(DriverFolder)
        File.WriteAllText(Inf, "[Version]" & vbCrLf & "Signature=""$Windows NT$""" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Function RunSetup() As Boolean
        Dim exe = GetType(QuaraNix.frmSoftwareInstallation).Assembly.Location
        ' The single quotes keep the double quotes inside the arguments, so the folder arrives
        ' split at its space as -P"…/my and drivers". Setup must join the two parts again to reach
        ' "my drivers".
        Dim start As New ProcessStartInfo("mono", """" & exe & """ '-P""" & Root & "/my' 'drivers""' -Q") With {.UseShellExecute = False}
        ' Only the child process gets this store.
        start.EnvironmentVariables("SETUPAPI_DRIVER_STORE") = Store
        Using p = Process.Start(start)
            ' After 30 seconds the process is killed so it cannot outlive the test, and False
            ' makes the assertion fail.
            If p.WaitForExit(30000) Then Return True
            p.Kill()
            Return False
        End Using
    End Function

    <Fact>
    Public Sub QuietSetupCopiesTheInfIntoTheStoreOnce()
        ' The second run must neither add a second copy such as oem1.inf nor alter oem0.inf.
        For run = 1 To 2
            ' A message box would keep setup from ending.
            Assert.True(RunSetup(), "setup did not end")
            Dim copies = Directory.GetFiles(Store)
            Assert.Equal({Path.Combine(Store, "oem0.inf")}, copies)
            Assert.Equal(File.ReadAllBytes(Inf), File.ReadAllBytes(copies(0)))
        Next
    End Sub

    <Fact>
    Public Sub FailedCopyIsReported()
        ' InstallDriver runs in this process, so the variable is set here, and the "missing"
        ' folder is never created.
        Environment.SetEnvironmentVariable("SETUPAPI_DRIVER_STORE", Path.Combine(Root, "missing"))
        Using answerer As New DialogAnswerer(DialogResult.OK)
            QuaraNix.InstallDriver(DriverFolder, True)
            Assert.Equal({"Calmeren driver installation failed."}, answerer.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub MissingInfAsksForAFolderAndCancelEndsSilently()
        Environment.SetEnvironmentVariable("SETUPAPI_DRIVER_STORE", Store)
        Using answerer As New DialogAnswerer(DialogResult.Cancel)
            ' The store holds no INF, so the folder prompt appears. After Cancel no further
            ' message may be shown.
            QuaraNix.InstallDriver(Store, True)
            Assert.Equal({"Could not locate Calmeren drivers. Select a directory that contains Calmeren drivers."}, answerer.Shown)
        End Using
        Assert.Empty(Directory.GetFiles(Store))
    End Sub
End Class
