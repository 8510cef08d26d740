' Lets a user edit the server address, port and Access database path, and optionally a default
' language ID, and stores them in an encrypted Server.dat beside the executable. On load, the
' command line decides whether the language group is shown and the form is resized to fit.
' LoadIniFile then fills the shared _iniFileInfo structure from the decrypted file, or from
' defaults, before the text boxes are filled. Saving copies the boxes back into _iniFileInfo and
' validates them. WriteIniFile then builds the INI text, encrypts it and overwrites the file;
' Enter in the linked text boxes moves focus as Tab does.
Option Explicit On
Option Strict On

Imports CommonLibrary
Imports System.IO
Imports System.Net

Imports CentralHandlerLibrary

Public Class frmServerConfig_MSAccess

    Inherits System.Windows.Forms.Form

#Region "Forms Defines"

    'Ini File Name
    Private Const cINIFile_Filename As String = "Server.dat"

    ''' <summary>
    ''' The numeric values are what WriteIniFile writes after DBTYPE=, since CStr on an enum gives
    ''' its underlying number, so 1 means Access and 2 means SQL Server.
    ''' </summary>
    Enum EnumDatabaseType As Integer
        MS_Access_Database = 1
        MS_Sql_Server = 2
    End Enum

    Structure MSAccessInfoType
        Dim DatabasePathName As String
    End Structure

    ''' <summary>
    ''' This form never fills these fields; WriteIniFile only reads them in its non-Access branch.
    ''' </summary>
    Structure MSSQLServerInfoType
        Dim DBServerIP As String
        Dim DBServerPort As Long
        Dim DBServerUsername As String
        Dim DBServerPassword As String
        Dim DatabaseName As String
    End Structure

    ''' <summary>
    ''' One in-memory copy of every setting Server.dat can hold; the fields map to the SERVER,
    ''' PORTNO, DBTYPE, DATABASE, DB* and SYSTEMDEFAULTLANGUAGEID keys.
    ''' </summary>
    Structure IniFileInformationTypes
        Dim ServerIP As String
        Dim ServerPort As Long
        Dim DatabaseType As EnumDatabaseType
        Dim MsSqlServerInfo As MSSQLServerInfoType
        Dim MsAccessInfo As MSAccessInfoType
        Dim SystemDefaultLanguageID As Long
    End Structure
#End Region

#Region "Forms variable"

    Private cmlFunction As New CommonFunctions
    Private cmlEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")


    Private chlHandler As New CentralHandlerLibrary.Handler("Server Configuration", False, 15000, False, "Log.dat", "")

    ''' <summary>
    ''' Shared state: LoadIniFile fills it on load, the text boxes are populated from it, and
    ''' SaveInfo overwrites it before passing it to WriteIniFile.
    ''' </summary>
    Private _iniFileInfo As New IniFileInformationTypes

    ''' <summary>
    ''' Set only in the Load handler from the command line; it controls both the layout in
    ''' HideOrShowLanguage and which language ID SaveInfo stores.
    ''' </summary>
    Private _IncludeLanguage As Boolean = False


#End Region

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub SaveInfo()
        Try

            With _iniFileInfo
                .ServerIP = txtServerIP.Text.Trim
                ' Val reads leading digits and yields 0 for non-numeric text, so "3200abc" becomes
                ' 3200 and "" becomes 0, which the range check below rejects.
                .ServerPort = CLng(Val(txtServerPort.Text.Trim))

                ' DatabaseType is always forced to Access here, so WriteIniFile takes its Access
                ' branch for every save from this form.
                .DatabaseType = EnumDatabaseType.MS_Access_Database

                .MsAccessInfo.DatabasePathName = txtDatabaseName.Text.Trim

                If _IncludeLanguage = True Then
                    ' SelectedIndex is a position in the sorted list, and it is -1 when nothing is
                    ' selected: then the ID loaded from Server.dat (or the default 1) is kept.
                    If Me.cmbDefaultLanguage.SelectedIndex >= 0 Then .SystemDefaultLanguageID = Me.cmbDefaultLanguage.SelectedIndex
                Else
                    ' Without the language option the stored ID is fixed at 1, ignoring whatever
                    ' was loaded.
                    .SystemDefaultLanguageID = 1
                End If

                ' Fields are copied into _iniFileInfo before validation, so a rejected value still
                ' stays in the structure until the next save. Checks run in order (IP, port,
                ' database) and only the first failure is reported; the IP is only checked for
                ' emptiness, not format.
                If .ServerIP = "" Then
                    MsgBox("Server IP address cannot be empty.", MsgBoxStyle.Critical, Me.Text)
                    If Me.txtServerIP.Enabled = True And Me.txtServerIP.Visible = True Then Me.txtServerIP.Focus()
                    Exit Sub
                End If

                ' Valid TCP ports are 1 to 65535; for example 0 from an empty box, or 70000, stops
                ' the save here.
                If .ServerPort < 1 OrElse .ServerPort > 65535 Then
                    MsgBox("Invalid Server Port Number.", MsgBoxStyle.Critical, Me.Text)
                    If Me.txtServerPort.Enabled = True And Me.txtServerPort.Visible = True Then Me.txtServerPort.Focus()
                    Exit Sub
                End If

                If .MsAccessInfo.DatabasePathName = "" Then
                    MsgBox("Database name cannot be empty.", MsgBoxStyle.Critical, Me.Text)
                    If Me.txtDatabaseName.Enabled = True And Me.txtDatabaseName.Visible = True Then Me.txtDatabaseName.Focus()
                    Exit Sub
                End If

                ' On success the form closes; when WriteIniFile returns False the form stays open
                ' with no message from this method.
                If Me.WriteIniFile(_iniFileInfo) = True Then
                    MsgBox("Server Information has been saved.", MsgBoxStyle.Information, Me.Text)
                    Me.Close()
                End If

            End With

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try

            ' The wait cursor is reset only when SaveInfo returns normally; SaveInfo handles its
            ' own exceptions.
            Me.Cursor = Cursors.WaitCursor
            Me.SaveInfo()
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole file as one CRLF-separated INI text with [SERVER INFO], [DATABASE INFO] and
    ''' [LANGUAGE INFO] sections, then replaces Server.dat completely.
    ''' </summary>
    Private Function WriteIniFile(ByVal iniInfo As IniFileInformationTypes) As Boolean
        Try

            Dim myIniFileString As String
            Dim myStreamWriter As StreamWriter

            '-----Server Information-----
            myIniFileString = ""
            myIniFileString = myIniFileString & "[SERVER INFO]" & vbCrLf
            myIniFileString = myIniFileString & "SERVER=" & iniInfo.ServerIP & vbCrLf
            myIniFileString = myIniFileString & "PORTNO=" & CStr(iniInfo.ServerPort) & vbCrLf
            myIniFileString = myIniFileString & vbCrLf

            '-----Database Information-----
            myIniFileString = myIniFileString & "[DATABASE INFO]" & vbCrLf
            Select Case iniInfo.DatabaseType
                Case EnumDatabaseType.MS_Access_Database
                    myIniFileString = myIniFileString & "DBTYPE=" & CStr(EnumDatabaseType.MS_Access_Database) & vbCrLf
                    myIniFileString = myIniFileString & "DATABASE=" & iniInfo.MsAccessInfo.DatabasePathName & vbCrLf

                ' Any DatabaseType other than 1, including 0 in a fresh structure, writes the SQL
                ' Server keys.
                Case Else : '-----MS SQL Server-----
                    myIniFileString = myIniFileString & "DBTYPE=" & CStr(EnumDatabaseType.MS_Sql_Server) & vbCrLf
                    myIniFileString = myIniFileString & "DBSERVER=" & iniInfo.MsSqlServerInfo.DBServerIP & vbCrLf
                    myIniFileString = myIniFileString & "DBPORTNO=" & CStr(iniInfo.MsSqlServerInfo.DBServerPort) & vbCrLf
                    myIniFileString = myIniFileString & "DBUSERNAME=" & iniInfo.MsSqlServerInfo.DBServerUsername & vbCrLf
                    myIniFileString = myIniFileString & "DBPASSWORD=" & iniInfo.MsSqlServerInfo.DBServerPassword & vbCrLf
                    myIniFileString = myIniFileString & "DBNAME=" & iniInfo.MsSqlServerInfo.DatabaseName & vbCrLf
            End Select
            myIniFileString = myIniFileString & vbCrLf

            '-----Language Information-----
            myIniFileString = myIniFileString & "[LANGUAGE INFO]" & vbCrLf
            myIniFileString = myIniFileString & "SYSTEMDEFAULTLANGUAGEID=" & CStr(iniInfo.SystemDefaultLanguageID) & vbCrLf

            ' The text written is whatever myIniFileString holds after Encrypt returns True; if
            ' Encrypt returns False nothing is written and the existing file is left untouched.
            If Me.cmlEncryption.Encrypt(myIniFileString) = True Then
                ' Mid up to the last backslash keeps the executable's folder with its trailing
                ' slash: for "C:\App\Server.exe" InStrRev gives 7, Mid gives "C:\App\", and the
                ' target becomes "C:\App\Server.dat". The same expression is used in LoadIniFile,
                ' so both read and write the same file.
                myStreamWriter = New StreamWriter(Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\")) & cINIFile_Filename)
                myStreamWriter.Write(myIniFileString)
                myStreamWriter.Close()

                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try
    End Function

    Private Sub SetIniFileDefaultValue(ByRef iniFile As IniFileInformationTypes)
        Try
            Dim strIPList() As IPAddress

            'Get the IP Address
            strIPList = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName).AddressList

            With iniFile
                .ServerIP = ""
                If IsArray(strIPList) = True Then
                    If strIPList.GetLength(0) > 0 Then
                        .ServerIP = strIPList(0).ToString
                    End If
                End If

                strIPList = Nothing

                .ServerIP = "127.0.0.1"
                .ServerPort = 3200

                .MsAccessInfo.DatabasePathName = ""

                .SystemDefaultLanguageID = 1
            End With

            strIPList = Nothing

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True both when the file is read and when defaults are used; it returns False only
    ''' when an exception is caught, and then the Load handler leaves the text boxes unfilled.
    ''' </summary>
    Private Function LoadIniFile(ByRef iniFile As IniFileInformationTypes) As Boolean
        Try

            Dim myFileInfo As FileInfo
            Dim myIniFileString As String
            Dim myStreamReader As StreamReader
            Dim myIniFileStringArray() As String

            ' The existence check avoids an exception from StreamReader on first run; a missing
            ' file simply falls through to the defaults.
            myFileInfo = New FileInfo(Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\")) & cINIFile_Filename)
            If myFileInfo.Exists = True Then
                myIniFileString = ""

                myStreamReader = New StreamReader(Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\")) & cINIFile_Filename)
                myIniFileString = myStreamReader.ReadToEnd
                myStreamReader.Close()


                If Me.cmlEncryption.Decrypt(myIniFileString) = True Then
                    ' Keys are looked up by prefix in the CRLF-split lines, so section headers are
                    ' not used. DBTYPE and the SQL Server keys are not read back, and an absent
                    ' PORTNO or SYSTEMDEFAULTLANGUAGEID gives 0 through Val.
                    myIniFileStringArray = Split(myIniFileString, vbCrLf)

                    With iniFile
                        .ServerIP = cmlFunction.GetValueFromArray(myIniFileStringArray, "SERVER=")
                        .ServerPort = CLng(Val(cmlFunction.GetValueFromArray(myIniFileStringArray, "PORTNO=")))
                        .MsAccessInfo.DatabasePathName = cmlFunction.GetValueFromArray(myIniFileStringArray, "DATABASE=")
                        .SystemDefaultLanguageID = CLng(Val(cmlFunction.GetValueFromArray(myIniFileStringArray, "SYSTEMDEFAULTLANGUAGEID=")))
                    End With
                Else
                    Me.SetIniFileDefaultValue(iniFile)
                End If
                myIniFileStringArray = Nothing

            Else
                Me.SetIniFileDefaultValue(iniFile)

            End If

            Return (True)

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try
    End Function

    Private Sub frmServerConfig_MSAccess_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        cmlEncryption = Nothing

    End Sub

    ''' <summary>
    ''' Moves Save and Cancel to 8 pixels under whichever group box is the last visible one, then
    ''' sizes the form around them. For example, with gbLanguageInfo at Top 150 and Height 60, the
    ''' buttons go to 218, and the form height is 218 plus the button height, the caption height and
    ''' 15.
    ''' </summary>
    Private Sub HideOrShowLanguage()
        Try

            If (Me._IncludeLanguage = True) Then
                Me.gbLanguageInfo.Visible = True
                Me.btnSave.Top = Me.gbLanguageInfo.Top + Me.gbLanguageInfo.Height + 8
                Me.btnCancel.Top = Me.btnSave.Top
            Else
                Me.gbLanguageInfo.Visible = False
                Me.btnSave.Top = Me.gbDBServerInfo.Top + Me.gbDBServerInfo.Height + 8
                Me.btnCancel.Top = Me.btnSave.Top
            End If

            Me.Height = Me.btnSave.Top + Me.btnSave.Height + SystemInformation.CaptionHeight + 15

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmServerConfig_MSAccess_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim strCmdLine() As String

            ' The command line is split on spaces, so the flag must appear as its own word such as
            ' INCLUDELANGUAGE=1; any other value leaves the language group hidden.
            strCmdLine = Split(Environment.CommandLine, " ")
            If IsArray(strCmdLine) = True Then
                If Me.cmlFunction.GetValueFromArray(strCmdLine, "INCLUDELANGUAGE=") = "1" Then
                    Me._IncludeLanguage = True
                End If
            End If

            ' Runs before the file is loaded so the layout is settled before any fields are
            ' filled.
            Me.HideOrShowLanguage()

            If Me.LoadIniFile(Me._iniFileInfo) = True Then
                With Me._iniFileInfo
                    Me.txtServerIP.Text = .ServerIP
                    Me.txtServerPort.Text = CStr(.ServerPort)

                    Me.txtDatabaseName.Text = .MsAccessInfo.DatabasePathName

                End With
            End If

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtServerIP_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtServerIP.KeyDown
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Turns Enter into a Tab keystroke so focus moves to the next control in tab order; all other
    ''' keys pass through unchanged.
    ''' </summary>
    Private Sub GotoNextField(ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Enter
                    SendKeys.Send("{TAB}")
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDBServerUsername_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDBServerPassword_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDatabaseName_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDatabaseName.KeyDown
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDBServerIP_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDBServerPort_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtServerPort_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtServerPort.KeyDown
        Try
            Me.GotoNextField(e)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
