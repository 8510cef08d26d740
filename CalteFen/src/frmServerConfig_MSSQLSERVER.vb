' Edits and saves the server and SQL Server connection settings held in the INI file, along with
' the license key for the server name. On load, the form reads "|"-separated command-line
' switches, loads the saved settings into the text boxes, and fetches the activation and license
' keys. When a SERVERNAME= switch is given, it writes the settings straight back and ends the
' program without showing the form. Save copies the boxes into the shared _typServerInfo object,
' checks them in a fixed order, writes the INI file, and only then updates the license key. Every
' handler passes exceptions to gchlHandler.Err_Handler with its own method name.
Imports CommonLibrary
Imports IniFile
Imports License_Security

Public Class frmServerConfig_MSSQLSERVER
	''' <summary>
	''' Set from the INCLUDELANGUAGE=1 switch in Load; HideOrShowLanguage reads it to decide whether
	''' the language group box is shown.
	''' </summary>
	Dim _IncludeLanguage As Boolean = False
	''' <summary>
	''' Set from the CREATENEWDB=1 switch in Load.
	''' </summary>
	Dim _CreateNewDatabase As Boolean = False
	''' <summary>
	''' Shared between Load and SaveInfo: Load fills it from the command line and the INI file, and
	''' SaveInfo overwrites it from the text boxes before writing it back.
	''' </summary>
	Dim _typServerInfo As New cls_ServerInfo
	''' <summary>
	''' Reads _typServerInfo from the INI file and writes it back; a True result from WriteIniFile
	''' is what lets SaveInfo close the form.
	''' </summary>
	Dim _IniFileProcessor As New Processor(gchlHandler)

	Dim cmlCommonFunction As New CommonFunctions
	Dim cmlEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")

	''' <summary>
	''' Supplies the activation and license keys for a server name in Load, and receives the edited
	''' license key after a successful save.
	''' </summary>
	Dim lscLicSec As New License_Validation("LICENSE_VALIDATION_KEY_PLACEHOLDER")

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Try
			Me.Close()
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub SaveInfo()
		Try
			' Read before validation but passed to UpdateLicenseKey only after the INI write
			' succeeds, so a rejected or failed save never reaches the license call.
			Dim sLicenseKey = Trim(txtLicenseKey.Text)
			With _typServerInfo
				.ServerName = txtServerName.Text.Trim
				.ServerIP = txtServerIP.Text.Trim
				' Val reads leading digits only, so "80ab" gives 80 and "abc" or "" gives 0. Values
				' below 1 or above 65535 are rejected.
				.ServerPort = Val(txtServerPort.Text.Trim)
				' Same Val rule as the server port; the two ports must also differ, which is
				' checked below.
				.UserControlServerPort = Val(txtUserControlPortNo.Text.Trim)

				' The list is rebuilt with exactly one entry on each save, so only Databases(0) is
				' ever written from this form.
				.Databases.Clear()
				.Databases.Add(New cls_Database)

				.Databases(0).ServerIPAddress = txtDBServerIP_Server.Text.Trim
				.Databases(0).ClientIPAddress = txtDBServerIP_Client.Text.Trim
				.Databases(0).PortNo = Val(txtDBServerPort.Text.Trim)
				.Databases(0).UserName = txtDBServerUsername.Text  ' original format
				.Databases(0).Password = txtDBServerPassword.Text  ' original format
				.Databases(0).DatabaseName = txtDatabaseName.Text.Trim

				' Checks run in this order and stop at the first failure: a message, focus on the
				' offending box when it is enabled and visible, and a return before anything is
				' written. The password is not checked, so an empty one is saved as is. The fields
				' of _typServerInfo already hold the new values even when a check fails.
				If .ServerName = "" Then
					MsgBox("Server Name cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtServerName.Enabled = True And txtServerName.Visible = True Then txtServerName.Focus()
					Exit Sub
				ElseIf .ServerIP = "" Then
					MsgBox("Server IP address cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtServerIP.Enabled = True And txtServerIP.Visible = True Then txtServerIP.Focus()
					Exit Sub
				ElseIf .ServerPort < 1 OrElse .ServerPort > 65535 Then
					MsgBox("Invalid Server Port Number.", MsgBoxStyle.Critical, Me.Text)
					If txtServerPort.Enabled = True And txtServerPort.Visible = True Then txtServerPort.Focus()
					Exit Sub
				ElseIf .UserControlServerPort < 1 OrElse .UserControlServerPort > 65535 Then
					MsgBox("Invalid Server Port Number.", MsgBoxStyle.Critical, Me.Text)
					If txtUserControlPortNo.Enabled = True And txtUserControlPortNo.Visible = True Then txtUserControlPortNo.Focus()
					Exit Sub
				' Example: both boxes holding 8000 pass the range checks but are rejected here.
				ElseIf .UserControlServerPort = .ServerPort Then
					MsgBox("Port number 2 [" & .ServerPort & "] cannot be the same as port number 1 [" & .UserControlServerPort & "]. Please use another port number.", MsgBoxStyle.Critical, Me.Text)
					If txtUserControlPortNo.Enabled = True And txtUserControlPortNo.Visible = True Then txtUserControlPortNo.Focus()
					Exit Sub
				ElseIf .Databases(0).ServerIPAddress = "" Then
					MsgBox("Server Database IP address cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtDBServerIP_Server.Enabled = True And txtDBServerIP_Server.Visible = True Then txtDBServerIP_Server.Focus()
					Exit Sub
				ElseIf .Databases(0).ClientIPAddress = "" Then
					MsgBox("Client Database IP address cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtDBServerIP_Client.Enabled = True And txtDBServerIP_Client.Visible = True Then txtDBServerIP_Client.Focus()
					Exit Sub
				ElseIf .Databases(0).PortNo < 1 OrElse .Databases(0).PortNo > 65535 Then
					MsgBox("Invalid SQL Server Port Number.", MsgBoxStyle.Critical, Me.Text)
					If txtDBServerPort.Enabled = True And txtDBServerPort.Visible = True Then txtDBServerPort.Focus()
					Exit Sub
				ElseIf .Databases(0).UserName = "" Then
					MsgBox("SQL Server Username cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtDBServerUsername.Enabled = True And txtDBServerUsername.Visible = True Then txtDBServerUsername.Focus()
					Exit Sub
				ElseIf .Databases(0).DatabaseName = "" Then
					MsgBox("Database name cannot be empty.", MsgBoxStyle.Critical, Me.Text)
					If txtDatabaseName.Enabled = True And txtDatabaseName.Visible = True Then txtDatabaseName.Focus()
					Exit Sub
				End If

				' The form closes only when the write returns True; a False result leaves it open
				' with no message.
				If _IniFileProcessor.WriteIniFile(_typServerInfo) = True Then
					lscLicSec.UpdateLicenseKey(sLicenseKey, _typServerInfo.ServerName)
					MsgBox("Server Information has been saved.", MsgBoxStyle.Information, Me.Text)                'Server Information has been saved.
					Me.Close()
				End If
			End With
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' SaveInfo traps its own exceptions, so the cursor is put back even when a check rejects the
	''' input or the save fails.
	''' </summary>
	Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
		Try
			Me.Cursor = Cursors.WaitCursor
			SaveInfo()
			Me.Cursor = Cursors.Default
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub


	''' <summary>
	''' The form grows by 64 pixels, from 480 to 544, when gbLanguageInfo is shown.
	''' </summary>
	Private Sub HideOrShowLanguage()
		Try
			If _IncludeLanguage Then
				gbLanguageInfo.Visible = True
				Me.Height = 544
			Else
				gbLanguageInfo.Visible = False
				Me.Height = 480
			End If
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	Private Sub frmServerConfig_MSSQLSERVER_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			Me.Text = Application.ProductName

			Dim saCommandArgs() As String
			Dim sServername As String = ""
			' The whole command line, program path included, is split on "|". A switch counts as
			' on only when GetValueFromArray returns exactly "1" for its key.
			saCommandArgs = Split(Environment.CommandLine, "|")
			If IsArray(saCommandArgs) = True Then
				If cmlCommonFunction.GetValueFromArray(saCommandArgs, "CREATENEWDB=") = "1" Then _CreateNewDatabase = True
				If cmlCommonFunction.GetValueFromArray(saCommandArgs, "INCLUDELANGUAGE=") = "1" Then _IncludeLanguage = True
				sServername = cmlCommonFunction.GetValueFromArray(saCommandArgs, "SERVERNAME=")
			End If

			' Runs after the switches are read, because it depends on _IncludeLanguage.
			HideOrShowLanguage()

			' The command-line name is placed in _typServerInfo before LoadIniFile, so the load is
			' called with that name already set.
			If sServername <> "" Then
				' Command Line
				_typServerInfo.ServerName = sServername
			End If

			' The text boxes are filled only when the load returns True; otherwise they are left
			' untouched.
			If _IniFileProcessor.LoadIniFile(_typServerInfo, False, False) = True Then
				With _typServerInfo
					txtServerIP.Text = .ServerIP
					txtServerPort.Text = .ServerPort

					'[Start] UserControl
					txtUserControlPortNo.Text = .UserControlServerPort
					'[End] UserControl

					txtDBServerIP_Client.Text = .Databases(0).ClientIPAddress
					txtDBServerIP_Server.Text = .Databases(0).ServerIPAddress
					txtDBServerPort.Text = .Databases(0).PortNo
					txtDBServerUsername.Text = .Databases(0).UserName
					txtDBServerPassword.Text = .Databases(0).Password  ' original format
					txtDatabaseName.Text = .Databases(0).DatabaseName
				End With
			End If

			' A command-line name is shown editable on white. Otherwise the name from the INI file
			' is shown read-only on LemonChiffon and is skipped by Tab.
			If sServername <> "" Then
				With txtServerName
					.Text = sServername
					.BackColor = Color.White
					.ReadOnly = False
					.TabStop = Not .ReadOnly
				End With
			Else
				' Else, disable the server name, but show it only.
				With txtServerName
					.Text = _typServerInfo.ServerName
					.BackColor = Color.LemonChiffon
					.ReadOnly = True
					.TabStop = Not .ReadOnly
				End With
			End If

			' Both keys are looked up for whatever ServerName holds after the command line and the
			' INI load.
			txtActivationKey.Text = lscLicSec.GetActivationKey(_typServerInfo.ServerName)
			txtLicenseKey.Text = lscLicSec.GetLicenseKey(_typServerInfo.ServerName)

			'[Start] Call From Config.exe
			If sServername <> "" Then
				' Force Save.
				_typServerInfo.ServerName = sServername.Trim
				' After this write, the End statement terminates the program. A SERVERNAME= call
				' therefore saves the loaded settings under the given name and never shows the
				' form.
				_IniFileProcessor.WriteIniFile(_typServerInfo)
				End
			End If
			'[End]

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtServerIP_KeyDown(sender As Object, e As KeyEventArgs) Handles txtServerIP.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Turns Enter into a Tab keystroke, so focus moves to the next control in tab order; other
	''' keys pass through unchanged. Each text box's KeyDown handler calls this.
	''' </summary>
	Private Sub GotoNextField(e As KeyEventArgs)
		Try
			Select Case e.KeyCode
				Case Keys.Enter
					SendKeys.Send("{TAB}")
			End Select

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtDBServerUsername_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDBServerUsername.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtDBServerPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDBServerPassword.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtDatabaseName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDatabaseName.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Despite its name, this handler is wired only to txtDBServerIP_Client; the server-side box
	''' has its own handler further down.
	''' </summary>
	Private Sub txtDBServerIP_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDBServerIP_Client.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtDBServerPort_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDBServerPort.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtServerPort_KeyDown(sender As Object, e As KeyEventArgs) Handles txtServerPort.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtDBServerIP_Server_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDBServerIP_Server.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtLicenseKey_KeyDown(sender As Object, e As KeyEventArgs) Handles txtLicenseKey.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtServerName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtServerName.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Like the other KeyDown handlers, it only forwards the key to GotoNextField and reports
	''' exceptions through gchlHandler.
	''' </summary>
	Private Sub txtUserControlPortNo_KeyDown(sender As Object, e As KeyEventArgs) Handles txtUserControlPortNo.KeyDown
		Try
			GotoNextField(e)
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
End Class
