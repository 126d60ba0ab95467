Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers each modal dialog that the code under test opens, from a timer on the test's own
''' thread, and records the dialog's message: a message box's text, or a dialog's labels.
''' </summary>
Friend Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly Answer As DialogResult
    Private WithEvents Clock As New Timer With {.Interval = 200}

    Public Sub New(ByVal answer As DialogResult)
        Me.Answer = answer
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible Then
                Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                Shown.Add(If(text IsNot Nothing, CStr(text.GetValue(f)), String.Join(" ", Labels(f))))
                f.DialogResult = Answer
            End If
        Next
    End Sub

    Private Shared Iterator Function Labels(ByVal parent As Control) As IEnumerable(Of String)
        For Each c As Control In parent.Controls
            If TypeOf c Is Label Then Yield c.Text
            For Each t In Labels(c)
                Yield t
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub
End Class
