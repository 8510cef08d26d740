' A modal dialog for editing one cls_Database's connection settings. On load the form copies the
' object's fields into text boxes; Save validates those boxes and, only if every check passes,
' writes them back and closes with DialogResult.OK, while Cancel closes with DialogResult.Cancel
' and leaves the object as it was. The caller must set DatabaseEntry before the form loads, and
' must set DBCodes before Save whenever a database code is typed.
Imports CalteFen.Mod_Global
Imports LANTAVIAGrid
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports IniFile

Public Class frmDatabaseEntry
    ''' <summary>
    ''' The caller's object, changed in place by SaveFormToClass, so the caller reads its edits back
    ''' from the same instance.
    ''' </summary>
    Private _typDatabase As cls_Database
    Public Property DatabaseEntry() As cls_Database
        Get
            Return _typDatabase
        End Get
        Set(ByVal Value As cls_Database)
            _typDatabase = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, ValidateForm rejects a blank database code; when False, the code may be left
    ''' empty.
    ''' </summary>
    Private _bRequireCode As Boolean
    Public Property RequireCode() As Boolean
        Get
            Return _bRequireCode
        End Get
        Set(ByVal value As Boolean)
            _bRequireCode = value
        End Set
    End Property


    ''' <summary>
    ''' Codes already taken. ValidateForm looks up the typed code in upper case, so entries must be
    ''' stored in upper case to match: with "MAIN" listed, typing "main" is rejected.
    ''' </summary>
    Private _lstDBCodes As List(Of String)
    Public Property DBCodes() As List(Of String)
        Get
            Return _lstDBCodes
        End Get
        Set(ByVal value As List(Of String))
            _lstDBCodes = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the controls from DatabaseEntry, so that property must be set before the form is
    ''' shown.
    ''' </summary>
    Private Sub frmDatabaseEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            LoadClassToForm()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' The form closes only when validation and the copy succeed; otherwise it stays open
            ' with focus on the first bad field.
            If SaveFormToClass() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' PortNo is assigned straight to a Text property, relying on VB's implicit conversion to
    ''' string.
    ''' </summary>
    Private Sub LoadClassToForm()
        Try
            With _typDatabase
                txtDatabaseCode.Text = .DatabaseCode
                txtServerIPAddress.Text = .ServerIPAddress
                txtClientIPAddress.Text = .ClientIPAddress
                txtPortNo.Text = .PortNo
                txtUserName.Text = .UserName
                txtPassword.Text = .Password
                txtDatabaseName.Text = .DatabaseName
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Checks fields top to bottom and stops at the first failure, showing a warning and focusing
    ''' that box. Blank tests trim first, so a value of only spaces counts as empty. If an exception
    ''' is caught, the function falls through and returns the Boolean default, False.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Try
            If _bRequireCode And txtDatabaseCode.Text.Trim = "" Then
                MessageBox.Show("If multiple databases are entered then a unique code must be given.", "Database Code Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtDatabaseCode.Focus()
                Return False
            End If
            If txtServerIPAddress.Text.Trim = "" Then
                MessageBox.Show("Invalid Server DB IP Address.", "Server IP Address required.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtServerIPAddress.Focus()
                Return False
            End If
            If txtClientIPAddress.Text.Trim = "" Then
                MessageBox.Show("Invalid Client DB IP Address.", "Client IP Address Required.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtClientIPAddress.Focus()
                Return False
            End If
            ' Val reads the leading number and ignores the rest: "abc" gives 0 and "70000" exceeds
            ' 65535, so both are rejected, while "80x" gives 80 and passes.
            If Val(txtPortNo.Text) = 0.0 Or Val(txtPortNo.Text) > 65535 Then
                MessageBox.Show("Invalid Client DB Port Number.", "Invalid Port Number.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPortNo.Focus()
                Return False
            End If
            If txtUserName.Text.Trim = "" Then
                MessageBox.Show("Invalid UserName.", "Username required.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtUserName.Focus()
                Return False
            End If
            If txtPassword.Text.Trim = "" Then
                MessageBox.Show("Invalid Password.", "Password Required.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPassword.Focus()
                Return False
            End If
            If txtDatabaseName.Text.Trim = "" Then
                MessageBox.Show("Invalid Database Name.", "Database Name required.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtDatabaseName.Focus()
                Return False
            End If
            ' The uniqueness test runs only when a code was typed, so an empty code never reaches
            ' DBCodes. A code already in the list is rejected even when it is this entry's own
            ' code.
            If txtDatabaseCode.Text <> "" Then
                If _lstDBCodes.Contains(txtDatabaseCode.Text.ToUpper) Then
                    MessageBox.Show("Database Codes must be unique, this code has been used before, please change it.", _
                                    "Database Code already used.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txtDatabaseCode.Focus()
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Private Function SaveFormToClass() As Boolean
        Try
            ' Validation runs before any assignment, so a rejected form leaves DatabaseEntry
            ' untouched.
            If Not ValidateForm() Then Return False
            With _typDatabase
                ' Values are stored as typed, without trimming, although validation tested trimmed
                ' text.
                .DatabaseCode = txtDatabaseCode.Text
                .ServerIPAddress = txtServerIPAddress.Text
                .ClientIPAddress = txtClientIPAddress.Text
                ' The port is stored as the number Val parses, so "80x" is saved as 80.
                .PortNo = Val(txtPortNo.Text)
                .UserName = txtUserName.Text
                .Password = txtPassword.Text
                .DatabaseName = txtDatabaseName.Text
            End With
            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

End Class
