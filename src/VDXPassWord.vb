''' <summary>
''' A modal password prompt that returns the entered user name and password as a pair. GetPassword
''' builds the dialog, shows the confirmation field only when asking for a new password, shows the
''' user name field only on request, and runs CheckPasswords once so OK starts in the right enabled
''' state. Every text change reruns that check, and Answer is filled only when OK is clicked.
''' </summary>
Public Class VDXPassWord
    Private Answer As KeyValuePair(Of String, String)

    Public Shared Function GetPassword(p_title As String, p_AskforNew As Boolean, p_showusername As Boolean, p_username As String) As KeyValuePair(Of String, String)

        Using v_DXPassWord = New VDXPassWord
            v_DXPassWord.Text = p_title

            v_DXPassWord.LabelDoNotMatch.Text = ""

            If p_AskforNew Then
                v_DXPassWord.TextBoxVerifyPassword.Visible = True
                v_DXPassWord.LabelVerifyPassword.Visible = True
            Else
                v_DXPassWord.LabelDoNotMatch.Visible = False
                v_DXPassWord.TextBoxVerifyPassword.Visible = False
                v_DXPassWord.LabelVerifyPassword.Visible = False
                ' Collapses the layout row at index 2 to zero height so hidden controls leave no
                ' gap.
                v_DXPassWord.TableLayoutPanel_PW.RowStyles(2).Height = 0
            End If

            If p_showusername Then
                v_DXPassWord.TextBox_UserName.Text = p_username
                v_DXPassWord.Label_UserName.Visible = True
                v_DXPassWord.TextBox_UserName.Visible = True
            Else
                v_DXPassWord.Label_UserName.Visible = False
                v_DXPassWord.TextBox_UserName.Visible = False
            End If

            v_DXPassWord.CheckPasswords()
            v_DXPassWord.StartPosition = FormStartPosition.CenterParent
            v_DXPassWord.ShowDialog()

            ' If the dialog closes without OK, Answer is still the default pair, with both key and
            ' value Nothing.
            Return v_DXPassWord.Answer
        End Using
    End Function

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Answer = New KeyValuePair(Of String, String)(TextBox_UserName.Text, TextBoxPassword.Text)
        Me.Close()
    End Sub
    Private Sub CheckPasswords()
        ' An empty password clears the message and falls through to disable OK.
        If True = (DXC.NZ(TextBoxPassword.Text, "") = "") Then
            LabelDoNotMatch.Text = ""
        ElseIf True = (TextBoxPassword.Text.Length < 8 Or TextBoxPassword.Text.All(Function(x) Char.IsLetter(x))) And TextBoxVerifyPassword.Visible = True Or (TextBoxPassword.Text.All(Function(x) Char.IsNumber(x))) And TextBoxVerifyPassword.Visible = True Then
            LabelDoNotMatch.Text = "At least eight characters with special characters or numbers"
        ElseIf True = (DXC.NZ(TextBoxVerifyPassword.Text, "") = "") And (TextBoxVerifyPassword.Visible = True) Then
            LabelDoNotMatch.Text = "Please enter the password again to verify"
        ElseIf True = (TextBoxPassword.Text <> TextBoxVerifyPassword.Text) And (TextBoxVerifyPassword.Visible = True) Then
            LabelDoNotMatch.Text = "Password do not match"
        Else
            ' This is the only branch that enables OK. Without the confirmation field, any
            ' non-empty password reaches it.
            LabelDoNotMatch.Text = Nothing
            ButtonOK.Enabled = True
            Exit Sub
        End If
        ButtonOK.Enabled = False
    End Sub
    ''' <summary>
    ''' User name edits also rerun the check, though it does not read the user name.
    ''' </summary>
    Private Sub TextBoxPassword_TextChanged(sender As Object, e As EventArgs) Handles TextBoxPassword.TextChanged, TextBox_UserName.TextChanged
        CheckPasswords()
    End Sub

    Private Sub TextBoxVerifyPassword_TextChanged(sender As Object, e As EventArgs) Handles TextBoxVerifyPassword.TextChanged
        CheckPasswords()
    End Sub

    Private Sub Label_UserName_Click(sender As Object, e As EventArgs) Handles Label_UserName.Click

    End Sub
End Class
