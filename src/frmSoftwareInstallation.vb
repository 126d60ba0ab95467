' Instruction form shown while the driver installs; on load it brings forward the picture and sets
' the label text that match the unsigned-driver prompt of the running Windows version, and the OK
' button closes it.
Imports Microsoft.VisualBasic
Public Class frmSoftwareInstallation
    ' Constructor
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

    Private Sub frmSoftwareInstallation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim version As OperatingSystem = Environment.OSVersion

            ' Only NT 5.1 and NT 6.0 or 6.1 change the form; 5.0, 5.2 and every other version keep
            ' the picture and label set in the designer.
            Select Case version.Platform
                Case PlatformID.Win32NT
                    Select Case version.Version.Major
                        Case 5
                            Select Case version.Version.Minor
                                Case 0 ' Windows 2000                   
                                Case 1 ' Windows XP
                                    ' BringToFront raises this picture above any controls it
                                    ' overlaps.
                                    Me.picWindowsXP.BringToFront()
                                    Me.lblSelect.Text = "Select ""Continue Anyway"""
                                Case 2 ' Windows 2003
                            End Select
                        Case 6
                            Select Case version.Version.Minor
                                Case 0, 1 ' Windows Vista, Windows 7
                                    Me.picWindowsVista.BringToFront()
                                    Me.lblSelect.Text = "Select ""Install this driver software anyway"""
                            End Select
                    End Select
            End Select

            ' Activate brings the form to the foreground once its picture and text are set.
            Me.Activate()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub frmSoftwareInstallation_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
    End Sub
End Class
