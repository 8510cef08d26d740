' Moves web-user-to-debtor links between an editable grid, cls_WebUserDebtor objects and the
' WebUserDebtor table. InitialiseDebtorGrid stores the grid, its view and the connection in
' instance fields and wires key, cell-change and editor handlers. SetGrid loads a user's rows and
' appends a blank line. Typed or browsed debtor numbers pass through LoadDebtor, which fills
' DebtorID, DebtorNo and DebtorName on the focused row. On save, Populate_WebUserDebtor turns grid
' rows into objects, marks blank and removed ones deleted and runs ValidateDebtors, while
' GetSQL_SaveWebUserDebtor chooses INSERT, UPDATE or DELETE for each object.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsWebUserDebtor
    ''' <summary>
    ''' Grid stored by InitialiseDebtorGrid; the event handlers and ValidateDebtors read it, so
    ''' ValidateDebtors needs InitialiseDebtorGrid called first on the same instance to place its
    ''' cell errors.
    ''' </summary>
    Dim _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
    Dim _gdvGridView As LANTAVIAGrid.XtraDBGridView
    ''' <summary>
    ''' Connection captured at initialisation because the grid event handlers receive no connection
    ''' argument but still report errors through it.
    ''' </summary>
    Dim _typConnection As IConnectionVars
    ''' <summary>
    ''' One browse box is reused for every debtor lookup; after LookupCode its ID, Code and
    ''' Description hold the chosen debtor.
    ''' </summary>
    Dim _txtBrowseTextBox As New AdvancedTextBox.AdvancedTextBox
    ''' <summary>
    ''' Set while a handler edits the grid itself, so the CellValueChanged raised by those edits
    ''' returns at once instead of running its lookup again.
    ''' </summary>
    Dim _bIsLoading As Boolean

#Region "Populate Controls"
    ''' <summary>
    ''' Initialises a clsWebUserDebtor object list by looping through its associated datagrid's content
    ''' </summary>
    Public Function Populate_WebUserDebtor(ByVal grdDataGrid As LANTAVIAGrid.XtraDBGrid, ByRef lstWebUserDebtor As List(Of cls_WebUserDebtor), ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dtvWebUserDebtor As DataView = grdDataGrid.DataSource

            If Not dtvWebUserDebtor Is Nothing AndAlso dtvWebUserDebtor.Count > 0 Then
                ' Entries already stored (ID > 0) are kept aside before the list is cleared in
                ' place, so entries whose rows have since left the grid can still be found and
                ' deleted.
                Dim lstStored As List(Of cls_WebUserDebtor) = lstWebUserDebtor.Where(Function(d) d.ID > 0).ToList()
                lstWebUserDebtor.Clear()

                For lIndex As Integer = 0 To dtvWebUserDebtor.Count - 1
                    ' The Shared overload builds one object per view row, in view order, so list
                    ' index n matches grid row n.
                    lstWebUserDebtor.Add(Populate_WebUserDebtor(dtvWebUserDebtor, typConnection, lIndex))
                    ' A row with DebtorID 0 and a blank DebtorNo holds no debtor; marking it
                    ' deleted keeps it out of validation, and since its ID is not read from the
                    ' row, saving emits no SQL for it. A row with a typed DebtorNo but DebtorID 0
                    ' stays live, and ValidateDebtors flags it.
                    If dtvWebUserDebtor(lIndex)("DebtorID") = 0 And dtvWebUserDebtor(lIndex)("DebtorNo").ToString.Trim = "" Then lstWebUserDebtor(lIndex)._IsDeleted = True
                Next
                ' Stored entries no longer in the grid are appended after the grid rows, marked
                ' deleted, so saving removes them.
                For Each typStored As cls_WebUserDebtor In lstStored
                    ' Matching is by ID: with stored IDs 5 and 7 and only ID 5 still in the grid,
                    ' entry 7 is appended as deleted.
                    If Not lstWebUserDebtor.Any(Function(x) x.ID = typStored.ID) Then
                        typStored._IsDeleted = True
                        lstWebUserDebtor.Add(typStored)
                    End If
                Next
            Else
                ' With no view or no rows, every existing entry is marked deleted and the method
                ' returns True without validating, so saving removes every link.
                lstWebUserDebtor.ForEach(Sub(d) d._IsDeleted = True)
                Return True
            End If
            ' If nothing is left to keep, validation is skipped and the result is True.
            If lstWebUserDebtor.Where(Function(d) Not d._IsDeleted).Count = 0 Then Return True
            ' The list starts with one entry per grid row, deleted ones included, so row indexes in
            ' ValidateDebtors still point at grid rows.
            Return ValidateDebtors(lstWebUserDebtor, typConnection)

        Catch omException As Exception
            ' Any exception is reported and the result is False, which the caller sees as a failed
            ' validation.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Populates a clsWebUserDebtor object using a dataview
    ''' </summary>
    Public Shared Function Populate_WebUserDebtor(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WebUserDebtor
        ' The object is returned even after an error, holding whatever fields were set before it.
        Dim typTempWebUserDebtor As New cls_WebUserDebtor
        Try
            If dtvLines.Count > 0 Then
                ' lRow indexes the view; the default 0 reads the first row, which is how
                ' GetWebUserDebtor uses it.
                With dtvLines(lRow)
                    ' Only rows with a positive DebtorID are read; for any other row the new
                    ' object is returned with no fields taken from the row.
                    If .Item("DebtorID") > 0 Then
                        typTempWebUserDebtor.ID = .Item("ID")
                        typTempWebUserDebtor.WebUserID = .Item("WebUserID")
                        typTempWebUserDebtor.DebtorID = .Item("DebtorID")
                        typTempWebUserDebtor.IsDefault = .Item("IsDefault")
                        ' A debtor lookup runs for each row to fill the display number and name.
                        With CType(clsDebtor.GetDebtor(.Item("DebtorID"), typConnection, True), cls_Debtor)
                            ' If the lookup finds no debtor, DebtorID keeps the row's value while
                            ' DebtorNo and DebtorName stay unset.
                            If .ID > 0 Then
                                typTempWebUserDebtor._DebtorNo = .DebtorNo
                                typTempWebUserDebtor._DebtorName = .DebtorName
                            End If
                        End With
                    End If
                End With
            End If
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return typTempWebUserDebtor
    End Function

    ''' <summary>
    ''' Initialises a clsWebUserDebtor object list using the datalist
    ''' </summary>
    Public Shared Function Populate_WebUserDebtorList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WebUserDebtor)
        ' Returned empty when the dataset is empty or on error.
        Dim lstWebUserDebtors As New List(Of cls_WebUserDebtor)
        Dim enmDatasetIsEmpty As TrueFalseErrorType
        Try
            ' DatasetIsEmpty gives a three-way answer; the True case (empty) matches no branch and
            ' leaves the list empty.
            enmDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmDatasetIsEmpty
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case TrueFalseErrorType.False
                    ' Only the first table is read. Unlike Populate_WebUserDebtor, there is no
                    ' DebtorID > 0 filter, so every row becomes an entry.
                    For Each drLine As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWebUserDebtor As New cls_WebUserDebtor()
                        typWebUserDebtor.ID = drLine("ID")
                        typWebUserDebtor.WebUserID = drLine("WebUserID")
                        typWebUserDebtor.DebtorID = drLine("DebtorID")
                        typWebUserDebtor.IsDefault = drLine("IsDefault")
                        With CType(clsDebtor.GetDebtor(drLine("DebtorID"), typConnection, True), cls_Debtor)
                            If .ID > 0 Then
                                typWebUserDebtor._DebtorNo = .DebtorNo
                                typWebUserDebtor._DebtorName = .DebtorName
                            End If
                        End With
                        lstWebUserDebtors.Add(typWebUserDebtor)
                    Next
            End Select
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return lstWebUserDebtors
    End Function
#End Region

#Region "Update/Insert"
    ''' <summary>
    ''' Updates clsWebUserDebtor object in the Database
    ''' </summary>
    Public Shared Function UpdateWebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The single UPDATE runs inside its own transaction.
            typConnection.dbcConnector.BeginTransaction()
            sSQL &= GetSQL_Update_WebUserDebtor(typWebUserDebtor, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is tried only after a successful execute; failure at either step rolls back
            ' and reports the connector's last error.
            If blnOK Then blnOK = typConnection.dbcConnector.CommitTransaction()
            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Inserts clsWebUserDebtor object into the Database
    ''' </summary>
    Public Shared Function InsertWebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The ID is cleared before the INSERT is built; the column list never uses it.
            typWebUserDebtor.ID = 0
            typConnection.dbcConnector.BeginTransaction()
            ' The batch declares a BigInt variable and, after the INSERT, stores @@IDENTITY (the
            ' last identity generated on the connection) in it.
            sSQL &= "DECLARE @WebUserDebtorID as BigInt " & vbNewLine
            sSQL &= GetSQL_Insert_WebUserDebtor(typWebUserDebtor, typConnection)
            sSQL &= "SET @WebUserDebtorID = @@IDENTITY " & vbNewLine
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnOK Then blnOK = typConnection.dbcConnector.CommitTransaction()
            ' Success returns True straight after the commit; a failed execute or commit rolls
            ' back, reports the connector error and returns False.
            If blnOK Then
                Return True
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Return False
            End If
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return blnOK
    End Function
#End Region

#Region "SQL"
    ''' <summary>
    ''' Retrieves insert SQL command using clsWebUserDebtor object
    ''' </summary>
    Public Shared Function GetSQL_Insert_WebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWebUserDebtor
                ' Values are appended as their string form without quotes, so the statement is
                ' valid only while they format as numbers: WebUserID 12, DebtorID 345, IsDefault 1
                ' gives VALUES ( 12, 345, 1 ).
                sSQL = " INSERT INTO [WebUserDebtor] "
                sSQL &= " ( "
                sSQL &= "  [WebUserID] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [IsDefault] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .WebUserID
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & .IsDefault
                sSQL &= " ) "

            End With
        Catch omException As Exception
            ' On failure the caller gets a statement that runs LogCriticalError with this method's
            ' name instead of a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Retrieves update SQL command using clsWebUserDebtor object
    ''' </summary>
    Public Shared Function GetSQL_Update_WebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWebUserDebtor
                ' All three columns are overwritten on the row whose ID matches; ID 9 ends the
                ' statement with WHERE [ID] = 9.
                sSQL = " UPDATE [WebUserDebtor] "
                sSQL &= " SET "
                sSQL &= "  [WebUserID] = " & .WebUserID
                sSQL &= ", [DebtorID] = " & .DebtorID
                sSQL &= ", [IsDefault] = " & .IsDefault
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch omException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Retrieves select SQL command
    ''' </summary>
    Public Shared Function GetSQL_WebUserDebtor(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WebUserID] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [IsDefault] "
            sSQL &= " FROM [WebUserDebtor] "
            ' sCondition is appended verbatim after the table name, so it must be empty (all rows)
            ' or start with a space and WHERE, as in " WHERE [ID] = 42".
            sSQL &= sCondition
        Catch omException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Save/Delete"
    ''' <summary>
    ''' Retrieves the SQL command to insert, update or delete a clsWebUserDebtor object depending on its status in the database
    ''' </summary>
    Public Shared Function GetSQL_SaveWebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWebUserDebtor
                ' Deleted with ID > 0 gives DELETE, deleted with ID 0 gives an empty string
                ' because the row was never stored, live with ID > 0 gives UPDATE, and live with
                ' ID 0 gives INSERT.
                If ._IsDeleted Then
                    If .ID > 0 Then sSQL = GetSQL_Delete_WebUserDebtor(typWebUserDebtor, typConnection)
                Else
                    If .ID > 0 Then
                        sSQL &= GetSQL_Update_WebUserDebtor(typWebUserDebtor, typConnection)
                    Else
                        sSQL &= GetSQL_Insert_WebUserDebtor(typWebUserDebtor, typConnection)
                    End If
                End If
            End With
        Catch omException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Retrieves the SQL command to delete a clsWebUserDebtor object in the database
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebUserDebtor(ByVal typWebUserDebtor As cls_WebUserDebtor, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The row is removed by ID alone; the other fields of the object are ignored.
            sSQL = " DELETE [WebUserDebtor] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWebUserDebtor.ID
        Catch omException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Custom functions"
    ''' <summary>
    ''' Retrieve a single clsWebUserDebtor object
    ''' </summary>
    Public Shared Function GetWebUserDebtor(ByVal lWebUserDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_WebUserDebtor
        Dim typWebUserDebtor As New cls_WebUserDebtor()
        Try

            ' Builds the clause for the string overload: ID 42 becomes " WHERE [ID] = 42".
            typWebUserDebtor = GetWebUserDebtor(" WHERE [ID] = " & lWebUserDebtorID, typConnection)

        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return typWebUserDebtor
    End Function

    ''' <summary>
    ''' Retrieves a clsWebUserDebtor object list
    ''' </summary>
    Public Shared Function GetWebUserDebtorList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WebUserDebtor)

        Dim lstWebUserDebtor As New List(Of cls_WebUserDebtor)
        Try
            Dim sSQL As String = GetSQL_WebUserDebtor(typConnection, sSearchClause)
            ' The dataset is passed on even if the fetch failed, because
            ' Populate_WebUserDebtorList checks it with DatasetIsEmpty and reports any error.
            lstWebUserDebtor = Populate_WebUserDebtorList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return lstWebUserDebtor
    End Function

    ''' <summary>
    ''' Retrieve the clsWebUserDebtor object using the given search clause
    ''' </summary>
    Public Shared Function GetWebUserDebtor(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WebUserDebtor
        Dim typWebUserDebtor As New cls_WebUserDebtor
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WebUserDebtor(typConnection, sSearchClause)
            Dim dtsTempDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTempDataSet)
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case TrueFalseErrorType.False
                    ' Only the first row is used even when the clause matches several, and a row
                    ' whose DebtorID is not positive yields an object with no fields read.
                    typWebUserDebtor = Populate_WebUserDebtor(New DataView(dtsTempDataSet.Tables(0)), typConnection)
            End Select
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
        Return typWebUserDebtor
    End Function

    ''' <summary>
    ''' Initialise The Debtor Grid for the browse function
    ''' </summary>
    ''' <param name="grdGrid">Grid to initialise</param>
    Public Sub InitialiseDebtorGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As IConnectionVars)
        Try
            ' A grid with more than one column is treated as already set up; returning here stops
            ' AddHandler running twice, which would make every event fire twice.
            If grdGrid.Columns_Count > 1 Then Exit Sub
            ' These fields must be set before the handlers are attached, because every handler
            ' reads them.
            _grdXtraGrid = grdGrid
            _gdvGridView = grdGrid.MainView
            _typConnection = typConnection
            grdGrid.InitialiseGrid("grdWebUserDebtor", typConnection.dbcConnector, typConnection.chlHandler)
            AddHandler grdGrid.ProcessGridKey, AddressOf grdGrid_ProcessGridKey
            AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, AddressOf gdvGrid_CellValueChanged
            AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).ShownEditor, AddressOf gdvGrid_ShownEditor
            _txtBrowseTextBox.CentralHandler = typConnection.chlHandler
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Set Grid parameters
    ''' </summary>
    ''' <param name="grdDebtors">Grid to refresh</param>
    Public Shared Sub SetGrid(ByRef grdDebtors As LANTAVIAGrid.XtraDBGrid, ByVal lWebUserID As Long, ByVal typConnection As IConnectionVars)
        Try
            ' The grid's %WebUserID% SQL variable is set before RefreshData, so the rows loaded
            ' depend on this user ID.
            grdDebtors.SQLVariables("%WebUserID%") = lWebUserID
            grdDebtors.RefreshData(False)
            If Not grdDebtors.DataSource Is Nothing AndAlso Not CType(grdDebtors.DataSource, DataView).Table Is Nothing Then gcmlFunction.SetDefault(CType(grdDebtors.DataSource, DataView).Table.DataSet, "")
            ' After each reload a blank line is ensured at the end so a new debtor can be typed.
            AddNewDebtorLine(grdDebtors, typConnection)
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Open Browse Text Box , If select debtors, update Grid
    ''' </summary>
    Private Sub grdGrid_ProcessGridKey(sender As Object, e As KeyEventArgs)
        Try
            ' Keys are ignored while a handler is already editing the grid, or when the view
            ' cannot be edited.
            If _bIsLoading Or Not _gdvGridView.OptionsBehavior.Editable Or _gdvGridView.OptionsBehavior.ReadOnly Then Exit Sub
            ' Only the browse key is taken; Handled stops the grid from also processing it.
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                _bIsLoading = True
                e.Handled = True
                Select Case _gdvGridView.FocusedColumn.FieldName
                    Case "DebtorNo"
                        ' Only the DebtorNo column opens the debtor browse, with the list always
                        ' shown.
                        LoadDebtor(True)
                End Select
                ' The flag is also cleared in the Catch so an error does not leave later key and
                ' cell events disabled.
                _bIsLoading = False
            End If
        Catch omException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
            _bIsLoading = False
        End Try
    End Sub


    ''' <summary>
    ''' Update XtraGrid after changing the DebtorNo
    ''' </summary>
    Private Sub gdvGrid_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs)
        Try
            ' Edits made by this class's own handlers, or made while no data is bound, are
            ' ignored.
            If _bIsLoading Or _grdXtraGrid.DataSource Is Nothing Then Exit Sub
            _bIsLoading = True

            ' Closing the editor posts the typed text into the data source before the cell value
            ' is read.
            If Not _gdvGridView.ActiveEditor Is Nothing Then
                _gdvGridView.CloseEditor()
            End If

            ' After CloseEditor this reads the cell's current value, i.e. the text just entered; a
            ' DBNull cell gives "".
            Dim sOldValue As String = _gdvGridView.GetFocusedRowCellValue(e.Column).ToString
            Select Case e.Column.FieldName
                Case "DebtorNo"
                    ' Any DebtorNo edit clears DebtorID first, so typed text stays unresolved
                    ' until LoadDebtor finds a debtor. If the lookup fails or the debtor is a
                    ' duplicate, the row keeps DebtorID 0 and ValidateDebtors later reports it.
                    CType(_grdXtraGrid.DataSource, DataView).Item(_grdXtraGrid.CurrentRowIndex)("DebtorID") = 0
                    ' Clearing the cell skips the lookup; the row then has DebtorID 0 and a blank
                    ' DebtorNo, so Populate_WebUserDebtor marks it deleted at save.
                    If sOldValue <> "" Then
                        LoadDebtor(False)
                    End If
            End Select
            ' Every edit ends by ensuring a blank trailing line exists.
            AddNewDebtorLine(_grdXtraGrid, _typConnection)
            _bIsLoading = False
        Catch omException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Set Debtor reference Cell colour
    ''' </summary>
    Private Sub gdvGrid_ShownEditor(sender As Object, e As EventArgs)
        Try
            ' Read-only views keep the editor's own colour.
            If _gdvGridView.OptionsBehavior.ReadOnly Then Exit Sub
            Select Case _gdvGridView.FocusedColumn.FieldName
                Case "DebtorNo"
                    ' DebtorNo gets the browse-field colour to show the browse key works there;
                    ' every other column gets the normal window colour.
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    _gdvGridView.ActiveEditor.BackColor = System.Drawing.SystemColors.Window
            End Select
        Catch omException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Add New Row
    ''' </summary>
    ''' <param name="grdGrid">Grid to extend</param>
    Public Shared Sub AddNewDebtorLine(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As IConnectionVars)
        Try
            Dim dtvView As DataView = grdGrid.DataSource
            ' A row is added only when the view is empty or its last row has a DebtorNo, so at
            ' most one blank line sits at the end. With rows "D001" and "" nothing is added;
            ' typing "D002" into the blank line adds a new one. OrElse keeps dtvView(-1) from
            ' being read when Count is 0.
            If dtvView.Count = 0 OrElse dtvView(dtvView.Count - 1)("DebtorNo").ToString <> "" Then
                dtvView.Table.Rows.Add(dtvView.Table.NewRow())
            End If
        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Open Browse Text Box , If select debtors, update Grid
    ''' </summary>
    ''' <param name="bAlwaysBrowse">Always open the browse list</param>
    Private Sub LoadDebtor(ByVal bAlwaysBrowse As Boolean)
        Try
            ' A read-only DebtorNo column blocks both typed and browsed lookups.
            If _gdvGridView.Columns("DebtorNo").ReadOnly Then Exit Sub
            _txtBrowseTextBox.MenuName = "mnuDebtor_Listbox"
            ' The box is seeded with the cell's current text so LookupCode can resolve it or open
            ' the list from it.
            _txtBrowseTextBox.Text = _gdvGridView.GetFocusedRowCellValue("DebtorNo").ToString
            _txtBrowseTextBox.LookupCode(bAlwaysBrowse)
            ' An ID of 0 or less means no debtor was chosen, and the row is left as it is.
            If _txtBrowseTextBox.ID <= 0 Then Exit Sub
            Dim DebtorID As Integer = _txtBrowseTextBox.ID
            Dim dtvGridView As DataView = TryCast(_gdvGridView.DataSource, DataView)
            If dtvGridView Is Nothing Then Exit Sub
            ' The focused row handle is converted to a data source index so it lines up with the
            ' DataView positions used below.
            Dim RowIndex As Integer = _gdvGridView.GetDataSourceRowIndex(_gdvGridView.FocusedRowHandle)
            ' Duplicate check against every other row, skipping DBNull DebtorIDs. If rows 0 and 2
            ' hold DebtorID 345, picking 345 on row 1 writes nothing.
            If dtvGridView.Cast(Of DataRowView)() _
                .Where(Function(r, idx) Not idx = RowIndex) _
                .Any(Function(r) If(r("DebtorID") Is DBNull.Value, False, Convert.ToInt32(r("DebtorID")) = DebtorID)) Then Exit Sub

            ' The chosen debtor's ID, code and description are written straight into the row.
            Dim dvrTempGridviewRow As DataRowView = dtvGridView.Item(RowIndex)
            dvrTempGridviewRow.Item("DebtorID") = DebtorID
            dvrTempGridviewRow.Item("DebtorNo") = _txtBrowseTextBox.Code
            dvrTempGridviewRow.Item("DebtorName") = _txtBrowseTextBox.Description
            ' The editor is closed, a blank line ensured and the grid redrawn so the written
            ' values appear at once.
            If Not _gdvGridView.ActiveEditor Is Nothing Then _gdvGridView.CloseEditor()
            AddNewDebtorLine(_grdXtraGrid, _typConnection)
            _grdXtraGrid.RefreshDataSource()
        Catch omException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
        End Try
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Runs the checks in order and stops at the first failure, showing its message and returning
    ''' False; True means at least two live debtors, each with a DebtorID, and exactly one default.
    ''' </summary>
    Public Function ValidateDebtors(ByVal lstWebUserDebtor As List(Of cls_WebUserDebtor), ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' A missing list passes validation.
            If lstWebUserDebtor Is Nothing Then Return (True)

            ' Each entry is paired with its list position; positions match grid rows because
            ' Populate_WebUserDebtor builds the first entries in row order, and the stored entries
            ' appended after them are always deleted.
            Dim lstWebUserDebtorIdx = lstWebUserDebtor _
                .Select(Function(d, idx) New With {.Row = d, .Index = idx})

            Dim lstNonDeletedRows = lstWebUserDebtorIdx _
                .Where(Function(x) Not x.Row._IsDeleted) _
                .ToList()

            Dim Result = lstNonDeletedRows.
            Where(Function(x) x.Row.DebtorID = 0).FirstOrDefault()

            ' The first live entry with DebtorID 0 gets its DebtorNo cell marked on the matching
            ' grid row.
            If Result IsNot Nothing Then
                'No Debtor selected
                clsCommonFunctions.ShowCellError("frmWebUser_6", _grdXtraGrid, "DebtorNo", Result.Index, _typConnection)
                Return (False)
            End If

            ' Zero live entries pass this check but fail the default check below;
            ' Populate_WebUserDebtor returns True before reaching here in that case.
            If lstNonDeletedRows.Count = 1 Then
                ' Only 1 Row error
                typConnection.chlHandler.MLMsg_Handler("frmWebUser_8", vbExclamation)
                Return (False)
            End If

            ' Defaults are counted as IsDefault = 1 among live entries only: values 1, 0, 1 fail
            ' here with frmWebUser_7.
            If lstNonDeletedRows.Where(Function(x) x.Row.IsDefault = 1).Count > 1 Then
                ' No more than 1 default Debtor Error
                typConnection.chlHandler.MLMsg_Handler("frmWebUser_7", vbExclamation)
                Return (False)
            End If

            ' Values 0, 0, 0 fail here with frmWebUser_9; only exactly one default passes both
            ' checks.
            If lstNonDeletedRows.Where(Function(x) x.Row.IsDefault = 1).Count = 0 Then
                'No Default Debtor Error
                typConnection.chlHandler.MLMsg_Handler("frmWebUser_9", vbExclamation)
                Return (False)
            End If

            Return (True)

        Catch omException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, omException, vbCritical)
            ' Any exception counts as a failed validation.
            Return (False)
        End Try
    End Function
#End Region

End Class
