''' <summary>
''' Asks for the username and password that Mod_Start hands to SecurityClass.Login.
''' </summary>
Friend Class frmLogin
    Inherits Form

    ''' <summary>
    ''' The text boxes are Friend so Mod_Start.Login can read them, clear the password and refocus
    ''' after a failed attempt.
    ''' </summary>
    Friend txtUsername As New TextBox With {.Location = New Point(90, 12), .Width = 180}
    ''' <summary>
    ''' The password is masked with the system password character.
    ''' </summary>
    Friend txtPassword As New TextBox With {.Location = New Point(90, 40), .Width = 180, .UseSystemPasswordChar = True}

    Public Sub New()
        ' OK carries DialogResult.OK, so it ends ShowDialog with OK. Login's loop then reuses this
        ' same instance for each retry.
        Dim btnOK As New Button With {.Text = "OK", .Location = New Point(114, 72), .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(195, 72), .DialogResult = DialogResult.Cancel}
        Text = "LANTAVIA - Login"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(284, 108)
        ' Enter presses OK and Escape presses Cancel; Cancel ends Login's loop with False.
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {New Label With {.Text = "Username", .Location = New Point(12, 15), .AutoSize = True},
                                         New Label With {.Text = "Password", .Location = New Point(12, 43), .AutoSize = True},
                                         txtUsername, txtPassword, btnOK, btnCancel})
    End Sub

End Class
