' Stand-in for the vendor's uninstaller FTDIUNIN.EXE, which is not to be had here. It reads the
' INI file that setup hands it and removes the uninstall key that the INI names in its line Key=.
Imports System.IO
Imports Microsoft.Win32

Module FTDIUNIN
    Private Const UNINSTALL_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"

    Sub Main(ByVal Arguments() As String)
        For Each Line As String In File.ReadAllLines(Arguments(0))
            If Line.StartsWith("Key=") Then
                Registry.LocalMachine.DeleteSubKeyTree(UNINSTALL_KEY & Line.Substring(4), False)
            End If
        Next
    End Sub
End Module
