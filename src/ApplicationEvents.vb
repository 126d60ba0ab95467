' Entry point that reads -P"path" and -Q from the command line, runs the old-driver uninstall on
' Windows before major version 6 unless -Q is set, then shows the instruction form and installs
' the driver INF from that path.
Imports Microsoft.Win32

Module ApplicationEvents
    <STAThread()> _
    Public Sub Main()
        Try
            Dim CommandLine As String, Arguments() As String, Argument As String
            Dim DevPath As String, Param_P As Boolean, Param_Q As Boolean

            CommandLine = Command() ' Returns everything after the command
            Arguments = CommandLine.Split(" "c)
            Param_Q = False
            Param_P = False
            DevPath = ""
            ' A token starting -P" opens the path, and every token up to the one ending in a quote
            ' is rejoined with single spaces; a -Q met while the path is open counts as path text,
            ' not as the quiet switch.
            For Each Argument In Arguments
                Select Case UCase(Left(Argument, 2))
                    Case "-P"
                        If UCase(Left(Argument, 3)) = "-P""" And Not Param_P Then Param_P = True
                    Case "-Q"
                        If UCase(Argument) = "-Q" And Not Param_P Then Param_Q = True
                End Select

                If Param_P Then
                    DevPath = DevPath & (IIf(DevPath = "", "", " ") & Argument)
                    If Right(Argument, 1) = """" Then Param_P = False
                End If
            Next

            ' With -P"C:\My Drv" this strips the quotes and the leading -P, leaving C:\My Drv.
            If DevPath <> "" And Not Param_P Then DevPath = DevPath.Replace("""", "").Substring(2)

            Dim f As New frmSoftwareInstallation

            If Not Param_Q Then
                Dim version As OperatingSystem = Environment.OSVersion

                If version.Version.Major < 6 Then
                    UninstallDriver(DevPath)
                End If
            End If

            f.Show()
            InstallDriver(DevPath, Param_Q)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
End Module
