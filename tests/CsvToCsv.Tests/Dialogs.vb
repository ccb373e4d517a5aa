Imports System.Reflection

''' <summary>
''' Answers the program's modal dialogs from a timer while an action runs. Each answer in turn is
''' typed into the dialog's text field and confirmed when it has one (InputBox, file dialog), else
''' names the button to click (MessageBox). A dialog beyond the answers is closed. Returns the
''' dialogs' messages in order.
''' </summary>
Public Module Dialogs
    Public Function Answer(action As Action, ParamArray answers As String()) As List(Of String)
        Dim messages As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Dim answered As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not answered.Contains(f)).ToList()
                    answered.Add(dialog)
                    Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    messages.Add(If(text Is Nothing, dialog.Text, CStr(text.GetValue(dialog))))
                    If pending.Count = 0 Then
                        dialog.Close()
                        Continue For
                    End If
                    Dim reply = pending.Dequeue()
                    Dim field As Control = dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
                    If field Is Nothing Then
                        field = dialog.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    End If
                    If field IsNot Nothing Then
                        field.Text = reply
                        Dim accept = If(TryCast(dialog.AcceptButton, Button), dialog.Controls.OfType(Of Button)().First(Function(b) b.DialogResult = DialogResult.OK))
                        accept.PerformClick()
                    Else
                        dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = reply).PerformClick()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function
End Module
