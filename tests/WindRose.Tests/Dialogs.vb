Imports System.Reflection
Imports System.Windows.Forms

' Test helper: answers the add-in's MsgBox and InputBox dialogs from the test side. A WinForms
' timer ticks inside each dialog's modal loop, records the dialog's text and presses a button:
' the next queued answer when it names one of the buttons, or is typed into an InputBox, else OK.
Public NotInheritable Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Answers As New Queue(Of String)
    Private WithEvents Ticker As New Timer With {.Interval = 20}

    Public Sub New(ParamArray answers As String())
        For Each a In answers
            Me.Answers.Enqueue(a)
        Next
        Ticker.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles Ticker.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Modal Then Continue For
            Dim buttons = f.Controls.OfType(Of Button)().ToList()
            Dim box = f.Controls.OfType(Of TextBox)().FirstOrDefault()
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Seen.Add(CStr(text.GetValue(f)))
            Else
                Seen.Add(String.Join(" ", f.Controls.OfType(Of Label)().Select(Function(l) l.Text)))
            End If
            Dim pick = buttons.FirstOrDefault()
            If box IsNot Nothing Then
                box.Text = If(Answers.Count > 0, Answers.Dequeue(), "")
            ElseIf Answers.Count > 0 AndAlso buttons.Any(Function(b) b.Text = Answers.Peek()) Then
                Dim want = Answers.Dequeue()
                pick = buttons.First(Function(b) b.Text = want)
            End If
            If pick IsNot Nothing Then pick.PerformClick() Else f.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
