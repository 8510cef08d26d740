' Lets the current user see their name and stored authorisation and save a new one. On load, both
' fields are filled from gchlHandler and clsUser and passed to ChangeReadonlyTextbox; saving
' checks the new value and then calls clsUser.UpdateAuthorisation. Every handler routes exceptions
' to gchlHandler.Err_Handler.
Imports LANTAVIA.Enums
Imports DBStructure.clsCommonFunctions

Public Class frmChangeAuthorisation

    Private Sub frmChangeAuthorisation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.txtUserName.Text = gchlHandler.UserName
            ' Old value is read by gchlHandler.UserID, so it belongs to the signed-in user.
            Me.txtOldPassword.Text = clsUser.GetUserAuthorisation(gchlHandler.UserID)
            Call ChangeReadonlyTextbox(Me.txtUserName, True, gtypConnection)
            Call ChangeReadonlyTextbox(Me.txtOldPassword, True, gtypConnection)
        Catch ex As Exception
            ' Reflection supplies the handler's own name to the error report.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' Uses the label text in the check; an empty entry exits here and nothing is saved.
            If Not ValidateStdText(Me.txtNewPassword, Me.lblNewPassword.Text, eValStdText.strTextNotEmpty, gtypConnection) Then Exit Sub
            ' The form closes only on True, so a failed update leaves it open for another try.
            If clsUser.UpdateAuthorisation(gchlHandler.UserID, Me.txtNewPassword.Text) Then
                Me.Close()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
