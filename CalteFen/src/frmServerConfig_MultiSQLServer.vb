' Edits the server settings kept in an ini file. On load the settings are read into an
' IniFile.cls_ServerInfo object and copied to text boxes, and the database list is copied into a
' grid backed by a DataView. On Save the boxes and grid lines are validated and copied back, then
' the ini file is written and the license key updated. The grid's DataView is the working copy of
' the database list: Add, Edit and Delete change its table, and _typServerInfo.Databases is
' rebuilt from it only at save time. A SERVERNAME= value in the command line makes the load write
' the ini file straight away and end the process.
Imports LANTAVIAGrid

Public Class frmServerConfig_MultiSQLServer

#Region "Local Attributes"
    ''' <summary>
    ''' Procssor for the Inifile
    ''' </summary>
    Private _iniFileProcessor As New IniFile.Processor(gchlHandler)
    ''' <summary>
    ''' Main server class
    ''' </summary>
    Private _typServerInfo As New IniFile.cls_ServerInfo
    ''' <summary>
    ''' Reads the activation and license keys for a server name and stores the license key again
    ''' after a successful save.
    ''' </summary>
    Private lscLicSec As New License_Security.License_Validation("LICENSE_VALIDATION_KEY")
#End Region

    ''' <summary>
    ''' The grid columns are set up before the ini values are loaded, so LoadClassToForm binds its
    ''' DataView to a grid that is already initialised. If LoadIniFile returns False the application
    ''' is asked to exit and the rest of the load is skipped.
    ''' </summary>
    Private Sub frmServerConfig_MultiSQLServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            SetTablestyle()

            ''if run from the command line then override the server name with the supplied one
            Dim strCommandArgs() As String
            Dim strServerName As String = ""
            ' The whole command line is split on '|', not on spaces, so SERVERNAME= is looked for
            ' as one of the pipe-separated pieces. For example, 'app.exe|SERVERNAME=SRV1' gives
            ' the pieces 'app.exe' and 'SERVERNAME=SRV1', and GetValueFromArray is then asked for
            ' the piece keyed by SERVERNAME=.
            strCommandArgs = Split(System.Environment.CommandLine, "|")
            If IsArray(strCommandArgs) Then
                strServerName = gcmlFunction.GetValueFromArray(strCommandArgs, "SERVERNAME=")
            End If

            '' override default server name if informaiton held in command line argument string
            If strServerName <> "" Then
                ' The supplied name is put on the settings object before LoadIniFile is called, so
                ' the load runs with that name already set.
                _typServerInfo.ServerName = strServerName
            End If

            '' Load inifile values
            If _iniFileProcessor.LoadIniFile(_typServerInfo, False, True) Then
                Me.LoadClassToForm()
            Else
                Application.Exit()
                Exit Sub
            End If

            If strServerName <> "" Then
                ' LoadClassToForm filled this box from the loaded values, so the supplied name is
                ' put back.
                txtServerName.Text = strServerName
            End If

            '' Load license keys
            txtActivationKey.Text = lscLicSec.GetActivationKey(_typServerInfo.ServerName)
            txtLicenseKey.Text = lscLicSec.GetLicenseKey(_typServerInfo.ServerName)

            '' This is the configuration defaults being written with server, so update the server name and write ini file and exit the application.
            If strServerName <> "" Then
                ' In the command-line case the trimmed supplied name is written together with the
                ' loaded settings. End then stops the process at once, so the form is never shown
                ' to the user and no Close or Save code runs.
                _typServerInfo.ServerName = strServerName.Trim
                _iniFileProcessor.WriteIniFile(_typServerInfo)

                '' Shut down so that thehost overview form will pick up the settings when co peration continues.
                End
            End If

        Catch ex As Exception
            ' Every method in this form catches its own exceptions and reports them through
            ' gchlHandler.Err_Handler with the method's name, so a failure is shown to the user
            ' and is not thrown to the caller.
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Process to resize the grid
    ''' </summary>
    Private Sub frmServerConfig_MultiSQLServer_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' The DatabaseName column index and 100 are passed to the shared ResizeGrid helper
            ' each time the form's size changes.
            gcmlFunction.ResizeGrid(Me.grdDatabases, grdDatabases.ColIndex("DatabaseName"), 100)
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the databases grid display
    ''' </summary>
    Private Sub SetTablestyle()
        ' Column info is added in the order DatabaseCode, DatabaseName, ServerIPAddress,
        ' ClientIPAddress. PortNo, UserName and Password exist in the bound table but get no
        ' column info here.
        Try
            '' Enable full row select on Template Grid
            grdDatabases.SelectFullRow = True

            AddColumnInfo("DatabaseCode", "DB Code", 100, Me.grdDatabases)
            AddColumnInfo("DatabaseName", "Database Name", 100, Me.grdDatabases)
            AddColumnInfo("ServerIPAddress", "Server IP Address", 110, Me.grdDatabases)
            AddColumnInfo("ClientIPAddress", "Client IP Address", 110, Me.grdDatabases)

            ' A new language object with language ID 1 and an empty format table is put on the
            ' shared handler before that handler is passed to InitialiseGrid.
            gchlHandler.Language = New CentralHandlerLibrary.clsLanguage
            gchlHandler.Language.CurrentLanguageID = 1
            gchlHandler.Language.Formats = New Hashtable

            grdDatabases.InitialiseGrid("grdServerSetup", Nothing, gchlHandler)

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one column description to the grid's GridColumnInfo array and grows the array by one
    ''' on each call. Every column added this way is left-aligned and visible.
    ''' </summary>
    Private Sub AddColumnInfo(ByVal sFieldName As String, ByVal sHeaderText As String, ByVal iWidth As Integer, ByVal grdGrid As XtraDBGrid)
        Try
            Dim typColumn As New LANTAVIA.Entities.TB_GridColumnInfoType

            typColumn.DBFieldName = sFieldName
            typColumn.HeaderText = sHeaderText
            typColumn.ColWidth = iWidth
            typColumn.Alignment = LANTAVIA.Enums.HorizontalAlignment.Left
            typColumn.Visible = True

            If grdGrid.GridColumnInfo Is Nothing Then
                ' A missing array is first made empty, because ReDim to -1 gives length 0, so the
                ' next line can read Length. On the first call, length 0 grows to an array of one
                ' element at index 0.
                ReDim grdGrid.GridColumnInfo(-1)
            End If
            'Redim the array containing the columninfo		
            ReDim Preserve grdGrid.GridColumnInfo(grdGrid.GridColumnInfo.Length)
            ' The new entry goes in the last index, Length - 1; after four calls the array holds
            ' indices 0 to 3.
            grdGrid.GridColumnInfo(grdGrid.GridColumnInfo.Length - 1) = typColumn
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads all the control values from the setup class to the form
    ''' </summary>
    Private Sub LoadClassToForm()
        ' Fills the text boxes from _typServerInfo, with the ports converted by CStr, and binds
        ' the grid to a DataView built from the Databases list.
        Try
            With _typServerInfo
                '' Main settings
                txtServerName.Text = .ServerName
                txtServerIP.Text = .ServerIP
                txtServerPort.Text = CStr(.ServerPort)
                txtUserControlPortNo.Text = CStr(.UserControlServerPort)

                '' Load license keys
                txtActivationKey.Text = lscLicSec.GetActivationKey(.ServerName)
                txtLicenseKey.Text = lscLicSec.GetLicenseKey(.ServerName)

                '' Lines
                Dim dtvLines As DataView = GetLines()

                ' GetLines returns Nothing only when building the view failed. In that case the
                ' grid is cleared and Save is disabled, so SaveLines never runs against a grid
                ' without a DataView.
                If dtvLines IsNot Nothing Then
                    CType(grdDatabases, XtraDBGrid).DataSource = dtvLines
                Else
                    CType(grdDatabases, XtraDBGrid).DataSource = Nothing
                    btnSave.Enabled = False
                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Builds a single table whose columns match the cls_Database fields and wraps it in a
    ''' DataView. Each entry in _typServerInfo.Databases becomes one row, in list order. The table
    ''' also carries the port, user name and password, which SaveLines and PopulateDatabase read
    ''' back at save time.
    ''' </summary>
    Private Function GetLines() As DataView
        Try
            Dim dstLines As New DataSet("Table")

            dstLines.Tables.Add(New DataTable("Table"))

            Dim dtbLines As DataTable = dstLines.Tables(0)

            dtbLines.Columns.Add(New DataColumn("DatabaseCode", GetType(String)))
            dtbLines.Columns.Add(New DataColumn("ServerIPAddress", GetType(String)))
            dtbLines.Columns.Add(New DataColumn("ClientIPAddress", GetType(String)))
            ' PortNo is typed Integer, so only numeric port values can be stored in this column.
            dtbLines.Columns.Add(New DataColumn("PortNo", GetType(Integer)))
            dtbLines.Columns.Add(New DataColumn("UserName", GetType(String)))
            dtbLines.Columns.Add(New DataColumn("Password", GetType(String)))
            dtbLines.Columns.Add(New DataColumn("DatabaseName", GetType(String)))

            ' With an empty Databases list the loop runs zero times and an empty view is returned,
            ' not Nothing.
            For iDataLoop As Integer = 0 To _typServerInfo.Databases.Count - 1
                Dim rowDataRow As DataRow = dstLines.Tables(0).NewRow

                PopulateDataRow(rowDataRow, _typServerInfo.Databases(iDataLoop))

                dstLines.Tables(0).Rows.Add(rowDataRow)
            Next

            GetLines = New DataView(dstLines.Tables(0))
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies every cls_Database field into the column of the same name. It is used for rows built
    ''' at load and for rows added or edited through the entry dialog, so both paths rely on the
    ''' column names set in GetLines.
    ''' </summary>
    Private Sub PopulateDataRow(ByVal rowDataRow As DataRow, ByVal typDatabase As IniFile.cls_Database)
        Try
            With typDatabase
                rowDataRow("DatabaseCode") = .DatabaseCode
                rowDataRow("ServerIPAddress") = .ServerIPAddress
                rowDataRow("ClientIPAddress") = .ClientIPAddress
                rowDataRow("PortNo") = .PortNo
                rowDataRow("UserName") = .UserName
                rowDataRow("Password") = .Password
                rowDataRow("DatabaseName") = .DatabaseName
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Check to confirm that all the components of the server information are good to save.
    ''' </summary>
    Private Function SaveServerInfo() As Boolean

        ' SaveFormToClass validates and copies first, and the ini file is written only if it
        ' succeeds. The license key update, message and close follow only when WriteIniFile
        ' returns True, so a failed write leaves the form open with its edits.
        Try
            '' non-server specific data

            If Not SaveFormToClass() Then
                SaveServerInfo = False : Exit Function
            Else
                If _iniFileProcessor.WriteIniFile(_typServerInfo) Then
                    ' The license key is stored against the server name that was just saved, which
                    ' may differ from the name shown when the form loaded.
                    lscLicSec.UpdateLicenseKey(txtLicenseKey.Text.Trim, _typServerInfo.ServerName)
                    MsgBox("Server Information has been saved.", MsgBoxStyle.Information, Text)
                    Me.Close()
                End If
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Validates the form prior to saving
    ''' </summary>
    Private Function ValidateForm() As Boolean
        ' The checks run in order and stop at the first failure: the failing box gets focus and
        ' the function returns False.
        Try
            If txtServerIP.Text.Trim = "" Then
                MessageBox.Show("Invalid IP Address", "IP Address Required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtServerIP.Focus()
                ValidateForm = False : Exit Function
            End If

            ' IsNumeric rejects text such as 'abc', and Val then rejects 0 and anything above
            ' 65535. For example, '8080' passes while '0' and '65536' fail.
            If Not IsNumeric(txtServerPort.Text) Or Val(txtServerPort.Text) = 0 Or Val(txtServerPort.Text) > 65535 Then
                MessageBox.Show("Invalid Port Number 1", "Port Number 1 Required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtServerPort.Focus()
                ValidateForm = False : Exit Function
            End If

            If Not IsNumeric(txtUserControlPortNo.Text) Or Val(txtUserControlPortNo.Text) = 0 Or Val(txtUserControlPortNo.Text) > 65535 Then
                MessageBox.Show("Invalid Port Number 2", "Port Number 2 Required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtUserControlPortNo.Focus()
                ValidateForm = False : Exit Function
            End If

            ' Ports are compared as numbers, so '0100' and '100' count as the same port and are
            ' rejected.
            If Val(txtUserControlPortNo.Text) = Val(txtServerPort.Text) Then
                MessageBox.Show("Port Number 1 cannot be the same as Port Number 2", "Port Numbers cannot be the same", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtUserControlPortNo.Focus()
                ValidateForm = False : Exit Function
            End If

            ValidateForm = True
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Checks one row of the view by index. A row with both IP addresses blank counts as an empty
    ''' line and is accepted, and SaveLines then skips it because its ServerIPAddress is blank.
    ''' </summary>
    Private Function ValidateLine(ByVal iCounter As Integer) As Boolean
        Try
            Dim dtvLines As DataView = CType(grdDatabases.DataSource, DataView)
            Dim rowLine As DataRowView = dtvLines.Item(iCounter)

            If rowLine("ServerIPAddress").ToString.Trim = "" And rowLine("ClientIPAddress").ToString.Trim = "" Then
                Return True
            End If

            ' A database code is required only when the view holds more than one row, and blank
            ' rows count toward that total.
            If dtvLines.Count > 1 Then
                If rowLine("DatabaseCode").ToString.Trim = "" Then
                    MessageBox.Show("Database Code is required is if handling multiple databases.", "Database Code Required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    SetGridTextFieldFocus(gdvDatabases, iCounter, "DatabaseCode")
                    Return False
                End If
            End If

            If rowLine("ServerIPAddress").ToString.Trim = "" Then
                MessageBox.Show("Invalid Server DB IP Address.", "Server IP Address required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                SetGridTextFieldFocus(gdvDatabases, iCounter, "ServerIPAddress")
                Return False
            End If

            If rowLine("ClientIPAddress").ToString.Trim = "" Then
                MessageBox.Show("Invalid Client DB IP Address.", "Client IP Address Required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                SetGridTextFieldFocus(gdvDatabases, iCounter, "ClientIPAddress")
                Return False
            End If


            ' The port must be from 1 to 65535. A DBNull port converts to an empty string, and Val
            ' of that is 0, so a missing port fails here.
            If Val(rowLine("PortNo").ToString) = 0 Or Val(rowLine("PortNo").ToString) > 65535 Then
                MessageBox.Show("Invalid Client DB Port Number.", "Invalid Port Number.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                SetGridTextFieldFocus(gdvDatabases, iCounter, "PortNo")
                Return False
            End If

            If rowLine("UserName").ToString.Trim = "" Then
                MessageBox.Show("Invalid UserName.", "Username required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                SetGridTextFieldFocus(gdvDatabases, iCounter, "UserName")
                Return False
            End If

            If rowLine("Password").ToString.Trim = "" Then
                MessageBox.Show("Invalid Password.", "Invalid password.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Unlike the other checks, a missing password only moves the current row and does
                ' not open a cell for editing.
                grdDatabases.CurrentRowIndex = iCounter
                Return False
            End If

            If rowLine("DatabaseName").ToString.Trim = "" Then
                MessageBox.Show("Invalid Database Name.", "Database Name required.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                SetGridTextFieldFocus(gdvDatabases, iCounter, "DatabaseName")
                Return False
            End If

            rowLine = Nothing
            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves form data to the server class
    ''' </summary>
    Private Function SaveFormToClass() As Boolean
        ' Form-level fields are validated before anything is copied, so a failed check leaves
        ' _typServerInfo as it was. The server fields are copied before SaveLines runs, so a
        ' failing grid line still leaves the new server values in the object.
        Try
            If Not ValidateForm() Then
                Return False
            End If

            With _typServerInfo
                .ServerName = txtServerName.Text.Trim
                .ServerIP = txtServerIP.Text
                ' Val and then CInt turn '1433' into 1433; ValidateForm has already limited the
                ' value to the range 1 to 65535.
                .ServerPort = CInt(Val(txtServerPort.Text))
                .UserControlServerPort = CInt(Val(txtUserControlPortNo.Text))
            End With

            Return SaveLines()
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function SaveLines() As Boolean
        Try
            ' The list is cleared before the lines are validated, so if a line fails the object
            ' holds only the lines accepted before it. The next Save rebuilds the list from the
            ' grid again.
            _typServerInfo.Databases.Clear()

            Dim dtvLines As DataView = DirectCast(grdDatabases.DataSource, DataView)

            For iCounter As Integer = 0 To dtvLines.Count - 1
                If Not ValidateLine(iCounter) Then Return False

                ' Rows accepted only because both IP addresses are blank are not added to the
                ' list.
                If dtvLines(iCounter).Item("ServerIPAddress").ToString.Trim <> "" Then
                    Dim typDatabase As IniFile.cls_Database = PopulateDatabase(dtvLines, iCounter)

                    _typServerInfo.Databases.Add(typDatabase)
                End If
            Next

            SaveLines = True
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new cls_Database from the view row at iCounter, reading each field as text. DBNull
    ''' fields become empty strings and a blank port becomes 0. If an error occurs, the partly
    ''' filled object is still returned.
    ''' </summary>
    Private Function PopulateDatabase(ByVal dtvLines As DataView, ByVal iCounter As Integer) As IniFile.cls_Database
        Dim typDatabase As New IniFile.cls_Database

        Try
            Dim rowLine As DataRowView = dtvLines.Item(iCounter)

            typDatabase.DatabaseCode = rowLine("DatabaseCode").ToString
            typDatabase.ServerIPAddress = rowLine("ServerIPAddress").ToString
            typDatabase.ClientIPAddress = rowLine("ClientIPAddress").ToString
            typDatabase.PortNo = CInt(Val(rowLine("PortNo").ToString))
            typDatabase.UserName = rowLine("UserName").ToString
            typDatabase.Password = rowLine("Password").ToString
            typDatabase.DatabaseName = rowLine("DatabaseName").ToString

            rowLine = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDatabase
    End Function

#Region "Grid Editing Functions"

    ''' <summary>
    ''' Sets focus within a text field on a row in the grid
    ''' if the row is not an empty dataset.
    ''' </summary>
    ''' <param name="gdvGridView">grid view to search</param>
    ''' <param name="iRow">Row the cursor should be placed in</param>
    ''' <param name="sFieldName">Provides the database fieldname of the field in which to place the cursor</param>
    Public Shared Sub SetGridTextFieldFocus(ByVal gdvGridView As XtraDBGridView, ByVal iRow As Integer, ByVal sFieldName As String)

        Try
            ' A field name with no matching column makes the method return without changing focus.
            If gdvGridView.Columns.Item(sFieldName) Is Nothing Then Exit Sub

            ' Focus goes to the grid control first; then the row and column are chosen and the
            ' cell editor is opened, which leaves the cursor in the named field.
            gdvGridView.GridControl.Focus()
            gdvGridView.FocusedRowHandle = iRow
            gdvGridView.FocusedColumn = gdvGridView.Columns.Item(sFieldName)
            gdvGridView.ShowEditor()
            gdvGridView.Focus()
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Save / Cancel Functions"

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Try
            ' SaveServerInfo catches its own errors, so the cursor is reset even when the save
            ' fails.
            Me.Cursor = Cursors.WaitCursor
            SaveServerInfo()
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' When lines already exist, the new entry is prefilled from the last row with its name and
    ''' code cleared. A code is then required, because the list will hold two or more lines.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim frmDatabaseEntry As New frmDatabaseEntry
            Dim dtvLines As DataView = DirectCast(gdvDatabases.DataSource, DataView)

            Dim typLine As New IniFile.cls_Database

            If dtvLines.Count > 0 Then
                typLine = PopulateDatabase(dtvLines, dtvLines.Count - 1)
                typLine.DatabaseName = ""
                typLine.DatabaseCode = ""
            End If

            frmDatabaseEntry.DatabaseEntry = typLine
            If dtvLines.Count > 0 Then
                frmDatabaseEntry.RequireCode = True
            End If
            ' An except-row of -1 matches no row, so every existing code, upper-cased, is passed
            ' to the dialog.
            frmDatabaseEntry.DBCodes = GetDBCodes(-1)

            If frmDatabaseEntry.ShowDialog(Me) = DialogResult.OK Then
                ' The new row is added to the view's table, so it shows in the grid and is picked
                ' up by SaveLines on the next save.
                Dim rowNew As DataRow = dtvLines.Table.NewRow

                PopulateDataRow(rowNew, frmDatabaseEntry.DatabaseEntry)

                dtvLines.Table.Rows.Add(rowNew)
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Rows with a blank server IP address are not edited. The current row is copied into a
    ''' cls_Database for the dialog, and a code is required when more than one line exists, the same
    ''' as in ValidateLine.
    ''' </summary>
    Private Sub btnEdit_Click(sender As System.Object, e As System.EventArgs) Handles btnEdit.Click
        Try
            If grdDatabases.Item(grdDatabases.CurrentRowIndex, grdDatabases.ColIndex("ServerIPAddress")).ToString = "" Then
                Exit Sub
            End If

            Dim frmDatabaseEntry As New frmDatabaseEntry
            Dim dtvLines As DataView = CType(grdDatabases.DataSource, DataView)
            Dim rowLine As DataRow = dtvLines.Table.Rows(grdDatabases.CurrentRowIndex)
            Dim typLine As IniFile.cls_Database = PopulateDatabase(dtvLines, grdDatabases.CurrentRowIndex)

            frmDatabaseEntry.DatabaseEntry = typLine
            If dtvLines.Count > 1 Then
                frmDatabaseEntry.RequireCode = True
            End If
            ' The current row's own code is left out of the list passed to the dialog.
            frmDatabaseEntry.DBCodes = GetDBCodes(grdDatabases.CurrentRowIndex)

            If frmDatabaseEntry.ShowDialog(Me) = DialogResult.OK Then
                ' On OK the same DataRow is overwritten in place with the dialog's values.
                PopulateDataRow(rowLine, frmDatabaseEntry.DatabaseEntry)
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Try
            If grdDatabases.Item(grdDatabases.CurrentRowIndex, grdDatabases.ColIndex("ServerIPAddress")).ToString = "" Then
                Exit Sub
            End If

            Dim dtvLines As DataView = CType(grdDatabases.DataSource, DataView)

            ' Rows with a blank server IP address are ignored by the check above; any other
            ' current row is deleted.
            dtvLines.Item(grdDatabases.CurrentRowIndex).Delete()
            ' AcceptChanges removes the deleted row from the table at once, so it leaves the view
            ' and the index of each later row drops by one.
            dtvLines.Table.AcceptChanges()
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the DatabaseCode of every row in upper case, skipping the row at iExceptRow. For
    ''' example, rows 'a' and 'B' with iExceptRow 1 give ['A']. Blank codes are included as empty
    ''' strings, and an error returns the codes collected so far.
    ''' </summary>
    Private Function GetDBCodes(Optional ByVal iExceptRow As Integer = -1) As List(Of String)
        Dim lstCodes As New List(Of String)

        Try
            Dim dtvLines As DataView = CType(grdDatabases.DataSource, DataView)

            For iLoop As Integer = 0 To dtvLines.Count - 1
                If iLoop <> iExceptRow Then
                    lstCodes.Add(dtvLines.Item(iLoop)("DatabaseCode").ToString.ToUpper)
                End If
            Next
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstCodes
    End Function

End Class
