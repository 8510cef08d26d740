' Builds the SQL for the WMS_StockTransaction table, runs it through typConnection.dbcConnector,
' and maps result rows back into cls_WMS_StockTransaction objects. A read by ID goes
' GetWMS_StockTransaction(Long), then the search-clause overload, then
' GetSQL_WMS_StockTransaction, then GetDataSet, Populate(DataSet) and finally Populate(DataTable).
' Writes run at once (UpdateWMS_StockTransaction, InsertWMS_StockTransaction,
' InsertStockTransactions) or, through SaveStocktransactions, are joined into one SQL string for
' the caller to execute. In the save paths, stock notes are written first so that the StockNotesID
' placed in the transaction statement is already known. Exceptions go to
' typConnection.chlHandler.Err_Handler and are not rethrown; the SQL builders return an "EXEC
' LogCriticalError" statement instead of their usual text.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Enums
Imports DevExpress.XtraRichEdit.Commands
Imports Multilingual
Imports ClientSpecificInterface
Imports CustomFunctions
Imports ManageParameters
Imports System.Reflection
Imports DevExpress.XtraPrinting
Imports CommonLibrary

''' <summary>
''' All members are Shared and the class keeps no fields, so each call gets its connector and error
''' handler only through typConnection.
''' </summary>
Public Class clsStockTransaction
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_WMS_StockTransaction through ExecSQL and returns True
    ''' only when ExecSQL reports success. The statement matches on the object's ID, so the object
    ''' must carry the ID of a stored row, for example one loaded by GetWMS_StockTransaction.
    ''' </summary>
    Public Shared Function UpdateWMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars) As Boolean

        Dim bAns As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_WMS_StockTransaction(typWMS_StockTransaction, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bAns = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bAns

    End Function


    ''' <summary>
    ''' bWithinTransaction picks ExecTransaction over ExecSQL. On the ExecSQL path the generated key
    ''' is copied into ID only after success, and failures are reported here. On the ExecTransaction
    ''' path, Identity is copied whatever ExecTransaction returns, and the caller learns the outcome
    ''' only through the returned Boolean.
    ''' </summary>
    Public Shared Function InsertWMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bAns As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_WMS_StockTransaction(typWMS_StockTransaction, typConnection)

            If bWithinTransaction = False Then
                If typConnection.dbcConnector.ExecSQL(sSQL) Then
                    ' Identity is read right after this ExecSQL, with no other call on the
                    ' connector in between, so the object gets the key from this insert.
                    typWMS_StockTransaction.ID = typConnection.dbcConnector.Identity
                    bAns = True
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            Else
                bAns = typConnection.dbcConnector.ExecTransaction(sSQL)
                typWMS_StockTransaction.ID = typConnection.dbcConnector.Identity
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bAns

    End Function


    ''' <summary>
    ''' Builds the clause by concatenating the number, e.g. 42 gives " WHERE [ID] = 42". The leading
    ''' space matters because GetSQL_WMS_StockTransaction appends the clause directly after "FROM
    ''' [WMS_StockTransaction]".
    ''' </summary>
    Public Shared Function GetWMS_StockTransaction(ByVal lWMS_StockTransactionID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_StockTransaction

        Dim typWMS_StockTransaction As New cls_WMS_StockTransaction

        Try
            ' When no row matches, Populate_WMS_StockTransaction returns a freshly constructed
            ' object rather than Nothing, so callers cannot test the result against Nothing to
            ' detect a missing record.
            typWMS_StockTransaction = GetWMS_StockTransaction(" WHERE [ID] = " & lWMS_StockTransactionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockTransaction

    End Function


    ''' <summary>
    ''' sSearchClause is appended verbatim to the SELECT, so it must start with a space and a WHERE
    ''' or ORDER BY. Only the first row of the result is mapped, even when several rows match.
    ''' </summary>
    Public Shared Function GetWMS_StockTransaction(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_StockTransaction

        Dim typWMS_StockTransaction As New cls_WMS_StockTransaction

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_StockTransaction(typConnection, sSearchClause)
            typWMS_StockTransaction = Populate_WMS_StockTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typWMS_StockTransaction

    End Function

    ''' <summary>
    ''' Maps row lRow of the table, read by column name, so column order in the table does not
    ''' matter. An lRow outside the table throws at the Rows lookup before any field is set, and the
    ''' method then returns an empty object. Columns checked with Columns.Contains are optional, so
    ''' tables from other queries can be passed. Date columns checked with IsDBNull keep the
    ''' object's default when NULL. Any other column that is missing or NULL throws part-way
    ''' through, leaving the object partly filled.
    ''' </summary>
    Public Shared Function Populate_WMS_StockTransaction(ByVal tblTable As DataTable, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockTransaction

        Dim typWMS_StockTransaction As New cls_WMS_StockTransaction

        Try

            Dim drDataRow As DataRow

            drDataRow = tblTable.Rows(CInt(lRow))

            With typWMS_StockTransaction
                .ID = drDataRow("ID")
                .PrincipalID = drDataRow("PrincipalID")
                .ProductID = drDataRow("ProductID")
                .WarehouseID = drDataRow("WarehouseID")
                .BinLocationID = drDataRow("BinLocationID")
                ' ToString turns a DBNull into an empty string, so the text columns need no
                ' IsDBNull check.
                .Serial_Batch = drDataRow("Serial_Batch").ToString
                .GradeID = drDataRow("GradeID")
                .Qty = drDataRow("Qty")
                ' These two opening-balance quantities are returned by GetSQL_WMS_StockTransaction
                ' but are not in the INSERT or UPDATE column lists, so they are read-only from
                ' this class's side.
                If tblTable.Columns.Contains("DocDateOpenBalQty") Then .DocDateOpenBalQty = drDataRow("DocDateOpenBalQty")
                If tblTable.Columns.Contains("TxnDateOpenBalQty") Then .TxnDateOpenBalQty = drDataRow("TxnDateOpenBalQty")

                If IsDBNull(drDataRow("TransactionDate")) = False Then .TransactionDate = drDataRow("TransactionDate")
                .TransactionType = drDataRow("TransactionType")
                .ReferenceID = drDataRow("ReferenceID")
                .UserID = drDataRow("UserID")
                .ReasonID = drDataRow("ReasonID")
                .ManualReason = drDataRow("ManualReason").ToString
                If tblTable.Columns.Contains("Reference") Then .Reference = drDataRow("Reference").ToString
                .UOMID = drDataRow("UOMID")
                .TransactionQty = drDataRow("TransactionQty")
                If IsDBNull(drDataRow("DocumentDate")) = False Then .DocumentDate = drDataRow("DocumentDate")
                If IsDBNull(drDataRow("UseByDate")) = False Then .UseByDate = drDataRow("UseByDate")
                If IsDBNull(drDataRow("MfgDate")) = False Then .MfgDate = drDataRow("MfgDate")
                .PackageID = drDataRow("PackageID")
                .ReferenceDetailLineID = drDataRow("ReferenceDetailLineID")
                .NonTraceSerialBatch = drDataRow("NonTraceSerialBatch").ToString
                .isImported = drDataRow("isImported")
                If IsDBNull(drDataRow("DateExported")) = False Then .DateExported = drDataRow("DateExported")
                .isExported = drDataRow("isExported")
                If IsDBNull(drDataRow("StockNotesID")) = False Then .StockNotesID = drDataRow("StockNotesID")
                ' Only OrderedQty is tested, so any table that has OrderedQty must also have
                ' ReceivedQty. The table built by InitialiseDatatable defines both.
                If tblTable.Columns.Contains("OrderedQty") Then
                    ._StockOrderedQty = drDataRow("OrderedQty")
                    ._StockReceivedQty = drDataRow("ReceivedQty")
                End If

            End With
            drDataRow = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockTransaction

    End Function


    ''' <summary>
    ''' DatasetIsEmpty gives a three-way result. On an error, the connector's own exception is
    ''' reported. When the dataset holds rows, table 0 is mapped. When it is empty, the new,
    ''' unfilled object is returned unchanged.
    ''' </summary>
    Public Shared Function Populate_WMS_StockTransaction(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StockTransaction

        Dim typWMS_StockTransaction As New cls_WMS_StockTransaction

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Condition
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False_Condition
                    typWMS_StockTransaction = Populate_WMS_StockTransaction(dtsDataset.Tables(0), typConnection, lRow)
                Case TrueFalseErrorType.True_Condition

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StockTransaction

    End Function

    ''' <summary>
    ''' Saves the notes for each item at once but only collects the transaction SQL, returning the
    ''' statements concatenated with no separator. Each statement starts with a space, so two items
    ''' with IDs 0 and 15 give " INSERT INTO ... ) UPDATE ... WHERE [ID] = 15". The items in the
    ''' array are modified in place (DocumentDate, StockNotesID).
    ''' </summary>
    Public Shared Function SaveStocktransactions(ByVal typStockTrans() As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            For i As Integer = 0 To typStockTrans.Length - 1
                Dim oTrans As cls_WMS_StockTransaction = typStockTrans(i)
                ' An unassigned Date in VB holds 1 January of year 1, so Year = 1 marks a
                ' DocumentDate that was never set, and today's date is used instead.
                If oTrans.DocumentDate.Year = 1 Then oTrans.DocumentDate = Today

                ' The note is written now rather than added to the returned batch, because its ID
                ' has to be known before the transaction statement below is generated.
                If oTrans._StockNotesText <> "" Then
                    Dim NoteP As New cls_WMS_StockNotes
                    NoteP.Notes = oTrans._StockNotesText
                    NoteP.ID = oTrans.StockNotesID
                    ' An existing note (ID > 0) is updated in place. Otherwise a new note is
                    ' inserted and its new ID is copied onto the transaction, so the generated SQL
                    ' links to it.
                    If oTrans.StockNotesID > 0 Then
                        clsStockNotes.UpdateWMS_StockNotes(NoteP, typConnection, True)
                    Else
                        clsStockNotes.InsertWMS_StockNotes(NoteP, typConnection, True)
                        oTrans.StockNotesID = NoteP.ID
                    End If

                End If

                ' ID > 0 means the row is already stored and gets an UPDATE by ID. An ID of 0 or
                ' below produces an INSERT, where the database assigns the key.
                If oTrans.ID > 0 Then
                    strSQL &= GetSQL_Update_WMS_StockTransaction(oTrans, typConnection)
                Else
                    strSQL &= GetSQL_Insert_WMS_StockTransaction(oTrans, typConnection)
                End If
            Next
        Catch ex As Exception
            ' Any exception replaces everything collected so far, so executing the returned string
            ' runs only the error-logging call and none of the partial batch. Notes written before
            ' the exception remain saved.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    ''' <summary>
    ''' Same logic as the array overload, for a List; a change to either overload needs to be
    ''' repeated in the other.
    ''' </summary>
    Public Shared Function SaveStocktransactions(ByVal lstStockTrans As List(Of cls_WMS_StockTransaction), ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            For Each oTrans In lstStockTrans
                If oTrans.DocumentDate.Year = 1 Then oTrans.DocumentDate = Today

                If oTrans._StockNotesText <> "" Then
                    Dim NoteP As New cls_WMS_StockNotes
                    NoteP.Notes = oTrans._StockNotesText
                    NoteP.ID = oTrans.StockNotesID
                    If oTrans.StockNotesID > 0 Then
                        clsStockNotes.UpdateWMS_StockNotes(NoteP, typConnection, True)
                    Else
                        clsStockNotes.InsertWMS_StockNotes(NoteP, typConnection, True)
                        oTrans.StockNotesID = NoteP.ID
                    End If

                End If

                If oTrans.ID > 0 Then
                    strSQL &= GetSQL_Update_WMS_StockTransaction(oTrans, typConnection)
                Else
                    strSQL &= GetSQL_Insert_WMS_StockTransaction(oTrans, typConnection)
                End If
            Next
        Catch ex As Exception
            ' As in the array overload, a failure discards the whole collected batch in favour of
            ' the error-logging statement.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Executes one INSERT per item through ExecTransaction and copies Identity into each item's ID
    ''' after a successful insert. It stops with False at the first failed note or insert, and items
    ''' already processed stay executed. Unlike SaveStocktransactions, it always inserts, even when
    ''' ID &gt; 0, and does not replace a year-1 DocumentDate.
    ''' </summary>
    Public Shared Function InsertStockTransactions(ByVal lstStockTrans As List(Of cls_WMS_StockTransaction), ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim bAns As Boolean
            Dim sSQL As String = ""
            For Each oStockTrans In lstStockTrans
                If oStockTrans._StockNotesText <> "" Then
                    Dim NoteP As New cls_WMS_StockNotes
                    NoteP.Notes = oStockTrans._StockNotesText
                    NoteP.ID = oStockTrans.StockNotesID
                    If oStockTrans.StockNotesID > 0 Then
                        bAns = clsStockNotes.UpdateWMS_StockNotes(NoteP, typConnection, True)
                    Else
                        bAns = clsStockNotes.InsertWMS_StockNotes(NoteP, typConnection, True)
                        oStockTrans.StockNotesID = NoteP.ID
                    End If
                    ' A failed note save ends the method before this item's transaction row is
                    ' inserted, so a row is never written pointing at a note that failed to save.
                    If bAns = False Then
                        Return False
                    End If
                End If

                ' The statement for each item is built only after its note is saved, so it carries
                ' the StockNotesID just assigned.
                sSQL = clsStockTransaction.GetSQL_Insert_WMS_StockTransaction(oStockTrans, typConnection)

                bAns = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bAns = False Then
                    Return False
                End If
                ' Identity is read only after a successful ExecTransaction, and before the next
                ' item's calls.
                oStockTrans.ID = typConnection.dbcConnector.Identity
            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a DataSet holding one table named "Table", the same name ADO.NET data adapters give
    ''' the first table they fill, laid out with the stock-transaction columns from
    ''' InitialiseDatatable.
    ''' </summary>
    Public Shared Function InitialiseDataset(ByVal typConnection As IConnectionVars) As DataSet

        Dim dtsDataset As New DataSet

        Try

            InitialiseDatatable(dtsDataset, "Table", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dtsDataset

    End Function

    ''' <summary>
    ''' Can be called more than once: the table is added only when absent, and columns are added
    ''' only to a table that has none, so a repeated call never adds duplicate columns. The layout
    ''' adds display columns such as ProductCode and UOM, and leaves out Reference and the
    ''' opening-balance columns, which Populate_WMS_StockTransaction accepts as optional.
    ''' </summary>
    Public Shared Sub InitialiseDatatable(ByRef dtsDataset As DataSet, ByVal sDataTableName As String, ByVal typConnection As IConnectionVars)

        Try
            'First check we have not already initialised this table
            If dtsDataset.Tables.Item(sDataTableName) Is Nothing Then
                dtsDataset.Tables.Add(sDataTableName)
            End If
            ' A table that already has any columns is left exactly as it is, even if it lacks some
            ' of the columns below, and SetDefault is then not called for it.
            If dtsDataset.Tables.Item(sDataTableName).Columns.Count > 0 Then Exit Sub
            With dtsDataset.Tables.Item(sDataTableName).Columns
                .Add("ID", GetType(Long))
                .Add("PrincipalID", GetType(Long))
                .Add("ProductID", GetType(Long))
                .Add("WarehouseID", GetType(Long))
                .Add("BinLocationID", GetType(Long))
                .Add("BinLocation", GetType(String))
                .Add("Qty", GetType(Double))
                .Add("Serial_Batch", GetType(String))
                .Add("GradeID", GetType(Long))
                .Add("TransactionDate", GetType(Date))
                .Add("TransactionType", GetType(Integer))
                .Add("ReferenceID", GetType(Long))
                .Add("UserID", GetType(Long))
                .Add("ReasonID", GetType(Long))
                .Add("ManualReason", GetType(String))
                .Add("UOMID", GetType(Long))
                .Add("TransactionQty", GetType(Double))
                .Add("DocumentDate", GetType(Date))
                .Add("UseByDate", GetType(Date))
                .Add("MfgDate", GetType(Date))
                .Add("PackageID", GetType(Long))
                .Add("ReferenceDetailLineID", GetType(Long))
                .Add("NonTraceSerialBatch", GetType(String))
                .Add("isImported", GetType(Integer)) ' enum YesNoType maps to INT (32 bits) in DB
                .Add("DateExported", GetType(Date))
                .Add("isExported", GetType(Integer)) ' enum YesNoType maps to INT (32 bits) in DB

                .Add("ProductCode", GetType(String))
                .Add("ProductDesc", GetType(String))
                .Add("TraceabilityID", GetType(Long))
                .Add("UOM", GetType(String))
                .Add("OrderedQty", GetType(Double))
                .Add("ReceivedQty", GetType(Double))
                .Add("StockOrderLineID", GetType(Long))
                .Add("StockOrderBatchID", GetType(Long))
                .Add("IsStockOrderLineID", GetType(Boolean))
                .Add("StockNotesID", GetType(Long))

            End With

            ' Runs only after the full column set has been added, because the early exit above
            ' returns before this point.
            gcmlFunction.SetDefault(dtsDataset, sDataTableName)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' The column list and the VALUES list each hold 26 entries in the same order, so a column
    ''' added to one must be added to the other at the matching position. ID is omitted because the
    ''' database assigns it. Text values go through Str2SQL and dates through Date2SQL, while
    ''' numbers are concatenated directly.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_StockTransaction

                sSQL = " INSERT INTO [WMS_StockTransaction] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [PrincipalID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [BinLocationID] "
                sSQL = sSQL & ", [Serial_Batch] "
                sSQL = sSQL & ", [GradeID] "
                sSQL = sSQL & ", [Qty] "
                sSQL = sSQL & ", [TransactionDate] "
                sSQL = sSQL & ", [TransactionType] "
                sSQL = sSQL & ", [ReferenceID] "
                sSQL = sSQL & ", [UserID] "
                sSQL = sSQL & ", [ReasonID] "
                sSQL = sSQL & ", [ManualReason] "
                sSQL = sSQL & ", [Reference] "
                sSQL = sSQL & ", [UOMID] "
                sSQL = sSQL & ", [TransactionQty] "
                sSQL = sSQL & ", [DocumentDate] "
                sSQL = sSQL & ", [UseByDate] "
                sSQL = sSQL & ", [MfgDate] "
                sSQL = sSQL & ", [PackageID] "
                sSQL = sSQL & ", [ReferenceDetailLineID] "
                sSQL = sSQL & ", [NonTraceSerialBatch] "
                sSQL = sSQL & ", [isImported] "
                sSQL = sSQL & ", [DateExported] "
                sSQL = sSQL & ", [isExported] "
                sSQL = sSQL & ", [StockNotesID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .PrincipalID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .BinLocationID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL = sSQL & ", " & .GradeID
                sSQL = sSQL & ", " & .Qty
                ' TransactionDate is always set to the database server's current time, and the
                ' object's own TransactionDate is ignored on insert.
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", " & .TransactionType
                ' When _SQL_ReferenceID holds text, that text is placed unquoted in place of the
                ' numeric ReferenceID, so it must be a complete SQL expression that yields the
                ' reference ID.
                If ._SQL_ReferenceID.Length > 0 Then
                    sSQL = sSQL & ", " & ._SQL_ReferenceID
                Else
                    sSQL = sSQL & ", " & .ReferenceID
                End If
                sSQL = sSQL & ", " & .UserID
                sSQL = sSQL & ", " & .ReasonID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & ", " & .UOMID
                sSQL = sSQL & ", " & .TransactionQty
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & ", " & .PackageID
                sSQL = sSQL & ", " & .ReferenceDetailLineID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.NonTraceSerialBatch)
                sSQL = sSQL & ", " & .isImported
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateExported)
                sSQL = sSQL & ", " & .isExported
                sSQL = sSQL & ", " & .StockNotesID
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every stored column from the object, matching on ID, so any field not loaded or
    ''' set on the object is written back with its default. An ID of 0 matches no row.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockTransaction(ByVal typWMS_StockTransaction As cls_WMS_StockTransaction, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_StockTransaction
                sSQL = " UPDATE [WMS_StockTransaction] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [BinLocationID] = " & .BinLocationID
                sSQL = sSQL & ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL = sSQL & ", [GradeID] = " & .GradeID
                sSQL = sSQL & ", [Qty] = " & .Qty
                ' Unlike the insert, this takes TransactionDate from the object, so a row loaded
                ' and saved again keeps its original timestamp.
                sSQL = sSQL & ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL = sSQL & ", [TransactionType] = " & .TransactionType
                ' The UPDATE always writes the numeric ReferenceID and ignores _SQL_ReferenceID.
                sSQL = sSQL & ", [ReferenceID] = " & .ReferenceID
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [ReasonID] = " & .ReasonID
                sSQL = sSQL & ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                sSQL = sSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & ", [UOMID] = " & .UOMID
                sSQL = sSQL & ", [TransactionQty] = " & .TransactionQty
                sSQL = sSQL & ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL = sSQL & ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & ", [PackageID] = " & .PackageID
                sSQL = sSQL & ", [ReferenceDetailLineID] = " & .ReferenceDetailLineID
                sSQL = sSQL & ", [NonTraceSerialBatch] = " & typConnection.dbcConnector.Str2SQL(.NonTraceSerialBatch)
                sSQL = sSQL & ", [isImported] = " & .isImported
                sSQL = sSQL & ", [DateExported] = " & typConnection.dbcConnector.Date2SQL(.DateExported)
                sSQL = sSQL & ", [isExported] = " & .isExported
                sSQL = sSQL & ", [StockNotesID] = " & .StockNotesID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended with no space in between, so it must begin with one, as the " WHERE
    ''' [ID] = ..." built by GetWMS_StockTransaction does. An empty condition selects every row in
    ''' the table.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockTransaction(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [BinLocationID] "
            sSQL = sSQL & ", [Serial_Batch] "
            sSQL = sSQL & ", [GradeID] "
            sSQL = sSQL & ", [Qty] "
            ' These two columns are read by Populate_WMS_StockTransaction only when present, so
            ' tables built elsewhere without them can still be mapped.
            sSQL = sSQL & ", [DocDateOpenBalQty] "
            sSQL = sSQL & ", [TxnDateOpenBalQty] "
            sSQL = sSQL & ", [TransactionDate] "
            sSQL = sSQL & ", [TransactionType] "
            sSQL = sSQL & ", [ReferenceID] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [ReasonID] "
            sSQL = sSQL & ", [ManualReason] "
            sSQL = sSQL & ", [Reference] "
            sSQL = sSQL & ", [UOMID] "
            sSQL = sSQL & ", [TransactionQty] "
            sSQL = sSQL & ", [DocumentDate] "
            sSQL = sSQL & ", [UseByDate] "
            sSQL = sSQL & ", [MfgDate] "
            sSQL = sSQL & ", [PackageID] "
            sSQL = sSQL & ", [ReferenceDetailLineID]"
            sSQL = sSQL & ", [NonTraceSerialBatch] "
            sSQL = sSQL & ", [isImported] "
            sSQL = sSQL & ", [DateExported] "
            sSQL = sSQL & ", [isExported] "
            sSQL = sSQL & ", [StockNotesID] "
            sSQL = sSQL & " FROM [WMS_StockTransaction] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            ' On failure the caller receives the error-logging statement instead of a SELECT.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' The TransactionType stored on [WMS_StockTransaction] for transactions of this kind (the
    ''' number of StockTransType, as GetSQL_Insert_WMS_StockTransaction writes it).
    ''' </summary>
    Public Shared Function GetSerialBatchTransactionType(ByVal eTransactionType As StockTransType) As Integer
        ' CInt returns the enum member's underlying number unchanged, e.g. a member declared as 3
        ' gives 3; no lookup or other mapping is applied.
        Return CInt(eTransactionType)
    End Function

End Class
