Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class HintWindowTests
    <Fact>
    Public Sub KeepsDesignerDefaultsOffWindowsAndOkCloses()
        Dim f As New QuaraNix.frmSoftwareInstallation
        f.Show()
        ' In WinForms a lower child index is nearer the front, so on this system the Windows XP
        ' picture must cover the Vista one.
        Assert.True(f.Controls.GetChildIndex(f.picWindowsXP) < f.Controls.GetChildIndex(f.picWindowsVista))
        Assert.Equal("Select ""Continue Anyway""", f.lblSelect.Text)
        ' A form opened with Show is disposed when it closes, so IsDisposed tells whether OK
        ' closed the form.
        f.btnOk.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

    ' Mono keeps the version that Environment.OSVersion reports in a field of its own, which the
    ' test sets to Windows 7 for a while.
    <Fact>
    Public Sub ShowsTheVistaHintOnWindows7()
        Dim os = GetType(Environment).GetField("os", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim saved = os.GetValue(Nothing)
        ' Version 6.1 under Win32NT is Windows 7.
        os.SetValue(Nothing, New OperatingSystem(PlatformID.Win32NT, New Version(6, 1)))
        Try
            Using f As New QuaraNix.frmSoftwareInstallation
                f.Show()
                Assert.True(f.Controls.GetChildIndex(f.picWindowsVista) < f.Controls.GetChildIndex(f.picWindowsXP))
                Assert.Equal("Select ""Install this driver software anyway""", f.lblSelect.Text)
            End Using
        Finally
            ' Restoring in Finally keeps the faked version from reaching later tests, even when an
            ' assertion fails.
            os.SetValue(Nothing, saved)
        End Try
    End Sub
End Class
