' Replacement for the Custom library: the application's shared memory, its messages and
' a stand-in for the sign-in (a user code dialog).
Public Class ShMem
    Public Shared AppPath, AppName, AppDb, AppDll, CodUte, Version As String
    Public Shared SharedItem As New Hashtable

    Public Function ShowMsg(ByVal text As String, ByVal caption As String) As DialogResult
        Return Ask(text, caption, Nothing, DialogResult.OK)
    End Function

    ' Offers the given answers (OK when none) and returns the one clicked.
    Public Function ShowMsg(ByVal ex As Exception, ByVal ParamArray answers() As DialogResult) As DialogResult
        If answers.Length = 0 Then answers = {DialogResult.OK}
        Return Ask(ex.Message, "Errore !", Nothing, answers)
    End Function

    Public Shared Function Login() As DialogResult
        Dim user As New TextBox
        Dim result As DialogResult = Ask("Utente", "Login", user, DialogResult.OK, DialogResult.Cancel)
        If result = DialogResult.OK Then CodUte = user.Text
        Return result
    End Function

    Private Shared Function Ask(ByVal text As String, ByVal caption As String, ByVal box As Control, ByVal ParamArray answers() As DialogResult) As DialogResult
        Using dialog As New Form With {.Text = caption, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True}
            panel.Controls.Add(New Label With {.Text = text, .AutoSize = True})
            If box IsNot Nothing Then panel.Controls.Add(box)
            For Each answer As DialogResult In answers
                Dim button As New Button With {.Text = answer.ToString(), .DialogResult = answer}
                panel.Controls.Add(button)
                If dialog.AcceptButton Is Nothing Then dialog.AcceptButton = button
                dialog.CancelButton = button
            Next
            dialog.Controls.Add(panel)
            Return dialog.ShowDialog()
        End Using
    End Function
End Class
