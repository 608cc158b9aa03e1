''' <summary>
''' Answers the modal MsgBox and InputBox prompts that a job opens, in order, as a user would: each
''' answer names the button to click, or "=text" types text into an InputBox and clicks OK. A WinForms
''' timer on the test's thread finds the open dialog while its modal loop runs. Prompts keeps the text
''' of each prompt answered; a prompt with no answer left is recorded as unexpected and cancelled.
''' </summary>
Public NotInheritable Class Dialogs
    Implements IDisposable

    Private ReadOnly answers As Queue(Of String)
    Private WithEvents Ticker As New Windows.Forms.Timer With {.Interval = 50}
    Public ReadOnly Prompts As New List(Of String)

    Public Sub New(ParamArray answers As String())
        Me.answers = New Queue(Of String)(answers)
        Ticker.Start()
    End Sub

    Public ReadOnly Property Unanswered As Integer
        Get
            Return answers.Count
        End Get
    End Property

    Private Sub Answer(sender As Object, e As EventArgs) Handles Ticker.Tick
        Dim prompt As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If prompt Is Nothing Then Return
        Dim text As String = CStr(prompt.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(prompt))
        If text Is Nothing Then text = String.Join(" ", Controls(prompt).OfType(Of Label).Select(Function(l) l.Text))
        Prompts.Add(If(answers.Count = 0, "UNEXPECTED: ", "") & text)
        Dim reply As String = If(answers.Count > 0, answers.Dequeue(), "Cancel")
        If reply.StartsWith("=") Then
            Controls(prompt).OfType(Of TextBox).First().Text = reply.Substring(1)
            reply = "OK"
        End If
        Dim button As Button = Controls(prompt).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "").Equals(reply, StringComparison.OrdinalIgnoreCase))
        If button Is Nothing Then Throw New InvalidOperationException($"No button {reply} on the prompt ""{text}""")
        button.PerformClick()
    End Sub

    Private Shared Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
