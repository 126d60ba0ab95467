Imports System.Windows.Forms
Imports Xunit

Public Class HintWindowTests
    <Fact>
    Public Sub KeepsDesignerDefaultsOffWindowsAndOkCloses()
        Dim f As New QuaraNix.frmSoftwareInstallation
        f.Show()
        Assert.True(f.Controls.GetChildIndex(f.picWindowsXP) < f.Controls.GetChildIndex(f.picWindowsVista))
        Assert.Equal("Select ""Continue Anyway""", f.lblSelect.Text)
        f.btnOk.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub
End Class
