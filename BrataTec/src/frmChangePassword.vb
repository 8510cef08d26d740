' Lets a user change their own password. Setting UserID loads that user's record into a shared
' cls_User, and the load handler shows its username. Save checks the old password against the
' stored hash, prepares the new Password and PasswordHash on that record, and UpdatePassword
' writes them back with one UPDATE statement. UserID must be set before the form is shown and
' saved, or the check and the UPDATE run against an unloaded record.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBStructure

Public Class frmChangePassword

    Dim _lUserID As Long
    ''' <summary>
    ''' Holds the loaded user record, which is read by the load handler and the validation and
    ''' changed in place before the UPDATE.
    ''' </summary>
    Dim _typUser As New cls_User


#Region "Proporties"

    Public Property UserID() As Long
        Get
            Return _lUserID
        End Get
        Set(value As Long)
            _lUserID = value
            ' The lookup is by ID with ActiveOnly off, so an inactive user's record is still
            ' loaded.
            Dim typOptions As New cls_SearchUser_OptionTypes
            typOptions.ActiveOnly = False
            typOptions.SearchKey = value
            typOptions.SearchType = SearchUser_Types.ByID
            Call clsUser.LoadUserDetail(_typUser, typOptions)
        End Set
    End Property


#End Region

#Region "Form buttons"

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            ' A False result from a wrong old password, a mismatched confirmation or a failed
            ' UPDATE leaves the form open for another try.
            If SaveChangePassword() = True Then
                Call gchlHandler.MLMsg_Handler("frmChangePassword_1", MsgBoxStyle.Information)
                Me.Close()
            Else
                Exit Sub
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function SaveChangePassword() As Boolean
        Try
            Dim sOldPassword As String
            Dim sNewPassword As String
            Dim sHashPass As String
            Dim bUpdatePassword As Boolean

            sOldPassword = txtOldPassword.Text

            If gcmlEncryption.VerifyPassword(sOldPassword, _typUser.Username, _typUser.PasswordHash) = True Then
                If txtNewPassword.Text <> txtConfirmPassword.Text Then
                    Call gchlHandler.MLMsg_Handler("frmChangePassword_3", MsgBoxStyle.Exclamation)
                    ' Exit Function leaves the return value at its default of False.
                    Exit Function
                End If

                sNewPassword = txtNewPassword.Text
                ' Both stored values start from the lowercased username, a "ý" separator and the
                ' new password, so the casing of the username does not change the input.
                sNewPassword = _typUser.Username.ToLower & "ý" & sNewPassword
                ' sHashPass is a separate variable, so encryption and hashing each start from the
                ' same combined text.
                sHashPass = sNewPassword
                Call gcmlEncryption.Encrypt(sNewPassword)
                Call gcmlEncryption.HashText(sHashPass)

                ' Only update password field if allowed by Client preferences
                bUpdatePassword = clsClientPreferences.GetClientPrefDefaultID("DO_NOT_POPULATE_PASSWORD", gtypConnection) <> clsYesNoVar.Yes(gtypConnection)
                If bUpdatePassword = True Then
                    _typUser.Password = sNewPassword
                End If
                ' The hash is always replaced, whatever the preference says.
                _typUser.PasswordHash = sHashPass
            Else
                Call gchlHandler.MLMsg_Handler("frmChangePassword_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            Return UpdatePassword(bUpdatePassword)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function UpdatePassword(bUpdatePassword As Boolean) As Boolean
        Try
            Dim sSql As String
            sSql = " UPDATE [User] "
            sSql &= "    SET "
            sSql &= "  [PasswordHash] = " & gdbcConnector.Str2SQL(_typUser.PasswordHash)
            ' When the preference forbids it, the Password column is left out of the SET list, so
            ' its old value stays.
            If bUpdatePassword = True Then
                sSql &= ",  [Password] = " & gdbcConnector.Str2SQL(_typUser.Password)
            End If
            sSql &= "      , [LastUpdatedDateTime] = getdate() "
            sSql &= " WHERE [ID] = " & _typUser.ID

            UpdatePassword = gdbcConnector.ExecSQL(sSql)
            ' ExecSQL reports failure by returning False rather than throwing, so the connector's
            ' stored exception is fetched and reported here.
            If UpdatePassword = False Then
                gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

    Private Sub frmChangePassword_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Shows the username loaded by the UserID setter.
            txtUserName.Text = _typUser.Username
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
