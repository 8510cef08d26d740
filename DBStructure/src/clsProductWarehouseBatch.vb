' Builds, and sometimes runs, SQL for the WMS_ProdWHBatch table, where each row holds quantity
' buckets for one combination of principal, warehouse, product, serial/batch, grade, use-by date,
' manufacturing date and (in some paths) stock notes. Most methods only return SQL text, so
' callers can join several statements into one batch and run them in a transaction;
' CreateProductWarehouseBatch, CreateDefault_ProdWhBatch and UpdateWMS_ProdWHBatch execute through
' typConnection.dbcConnector themselves. The quantity updaters share one pattern: build a WHERE
' clause for the full key, emit IF NOT EXISTS with an INSERT from GetSQL_CreateDefaultProdWHBatch,
' then an UPDATE with the same WHERE. Reads go through GetSQL_WMS_ProdWHBatch and then
' Populate_WMS_ProdWHBatchList. Errors are passed to an Err_Handler instead of being thrown, and
' the SQL builders return an EXEC LogCriticalError call in place of the SQL they were meant to
' build.
Imports System.Text
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' All table work is in Shared members. The only instance member is GetDetails, which serves
''' AdvancedTextBox lookups through the iGetDetails interface.
''' </summary>
Public Class clsProductWarehouseBatch
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Inserts one active row. Only principal, warehouse, product, serial/batch and grade are set;
    ''' every other column goes in as a fresh cls_WMS_ProdWHBatch holds it. Returns True on success,
    ''' and only then overwrites lProdWHBatchBinID with the identity the connector reports.
    ''' bWithinTxn chooses between running on the caller's open transaction and letting
    ''' CompleteTransaction handle the statement alone.
    ''' </summary>
    Public Shared Function CreateProductWarehouseBatch(sSerial_Batch As String, lPrincipalID As Long, lWarehouseID As Long, lProductID As Long,
                                                   typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False, Optional ByRef lProdWHBatchBinID As Long = 0, Optional lGradeID As Long = 0) As Boolean


        ' Stays False if building or running the SQL throws, so the caller sees a failure and the
        ' ByRef ID keeps the value it came in with.
        Dim bCompleteTransaction As Boolean = False

        Try
            Dim typProdWHBatch As New cls_WMS_ProdWHBatch

            typProdWHBatch.Active = YesNoType.Yes
            typProdWHBatch.GradeID = lGradeID
            typProdWHBatch.PrincipalID = lPrincipalID
            typProdWHBatch.ProductID = lProductID
            typProdWHBatch.WarehouseID = lWarehouseID
            typProdWHBatch.Serial_Batch = sSerial_Batch

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_ProdWHBatch(typProdWHBatch, typConnection)
            If bWithinTxn = True Then
                '   The function has been called from within an existing transaction, so ExecuteTxn is used True = Success, False = Fail
                bCompleteTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                ' With no outer transaction, clsCommonFunctions.CompleteTransaction runs the
                ' statement, and its Boolean result is used in the same way as ExecTransaction's.
                bCompleteTransaction = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
            ' Identity is read only after a successful execution, and from the same connector that
            ' ran the insert.
            If bCompleteTransaction Then lProdWHBatchBinID = typConnection.dbcConnector.Identity

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleteTransaction
    End Function
    ''' <summary>
    ''' Returns True when the serial/batch may be used for the product. First check: is there any
    ''' active batch row for this product and serial with SOHQty above zero, in any warehouse? If
    ''' there is none, the serial is unique. If there is one and no lReferenceID was given, it is
    ''' not unique. With a reference, a second check looks for stock-adjust transactions in this
    ''' warehouse, for this product and serial, with Qty above zero. If none are found, it returns
    ''' True. A failed query yields False.
    ''' </summary>
    Public Shared Function IsSerialUnique(typConnection As IConnectionVars, lWarehouseID As Long, lProductID As Long, sSerial_Batch As String, Optional lReferenceID As Long = 0) As Boolean
        ' The function name is also the return variable, so an exception caught below leaves the
        ' result False.
        IsSerialUnique = False

        Try
            Dim sCriteria As String = ""
            ' typTransaction is created but not read again in this method.
            Dim typTransaction As New cls_WMS_StockTransaction
            ' Looks up the stored transaction type for serial/batch stock adjustments. A negative
            ' result is replaced by 1 so that the second query still has a numeric TransactionType
            ' to compare against.
            Dim iTransactionType As Integer = clsStockTransaction.GetSerialBatchTransactionType(StockTransType.STOCKADJUST)
            If iTransactionType < 0 Then iTransactionType = 1
            sCriteria = " WHERE ProductID = " & lProductID
            sCriteria &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            ' Only rows that are active and still hold stock count as taking the serial. A serial
            ' whose rows are inactive or at zero SOHQty passes this check.
            sCriteria &= " AND Active = 1 and SOHQty > 0"
            ' The dataset state tells "not found" apart from a failed query, which returns False.
            Dim eTFError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(GetSQL_WMS_ProdWHBatch(typConnection, sCriteria)))
            ' Unknown means the query itself failed. The error is reported, and the serial is
            ' treated as not unique rather than risking a duplicate.
            If eTFError = TrueFalseErrorType.Unknown Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf eTFError = TrueFalseErrorType.True Then
                Return True
            ElseIf lReferenceID = 0 Then
                Return False
            Else
                ' This second query is limited to one warehouse and reads stock transactions
                ' instead of batch rows.
                sCriteria = " WHERE WarehouseID = " & lWarehouseID
                sCriteria &= " AND ProductID = " & lProductID
                sCriteria &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
                sCriteria &= " AND Qty > 0"
                sCriteria &= " AND TransactionType = " & iTransactionType
                ' Only a positive reference adds the exclusion. For example, lReferenceID = 57
                ' appends "AND (Reference <> 57)", so transactions belonging to document 57 do not
                ' count against it. A negative lReferenceID reaches this branch but searches every
                ' matching transaction.
                If lReferenceID > 0 Then
                    sCriteria &= " AND (Reference <> " & lReferenceID
                    sCriteria &= ")"
                End If
                eTFError = typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(clsStockTransaction.GetSQL_WMS_StockTransaction(typConnection, sCriteria)))
                ' A failure here is reported but not returned early; it falls through to the
                ' Return False below.
                If eTFError = TrueFalseErrorType.Unknown Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                If eTFError = TrueFalseErrorType.True Then
                    Return True
                End If
            End If
            ' Reached when the second query found matching transactions or failed.
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Produces an INSERT covering all fourteen columns except ID, which is left to the database;
    ''' CreateProductWarehouseBatch reads it back as Identity. The column list and the VALUES list
    ''' must stay in the same order, one to one, so a new column has to be added to both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ProdWHBatch
                sSQL = " INSERT INTO [WMS_ProdWHBatch] "
                sSQL &= " ( "
                sSQL &= "  [PrincipalID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Serial_Batch] "
                sSQL &= ", [GradeID] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [MfgDate] "
                sSQL &= ", [SOHQty] "
                sSQL &= ", [CommittedQty] "
                sSQL &= ", [OnOrderQty] "
                sSQL &= ", [InTransitQty] "
                sSQL &= ", [Active] "
                sSQL &= ", [WIPQty] "
                sSQL &= ", [StockNotesID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric fields are concatenated as they are. Serial_Batch goes through Str2SQL
                ' and the dates through Date2SQL, so the connector decides how those literals are
                ' written.
                sSQL &= "  " & .PrincipalID
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= ", " & .GradeID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", " & .SOHQty
                sSQL &= ", " & .CommittedQty
                sSQL &= ", " & .OnOrderQty
                sSQL &= ", " & .InTransitQty
                sSQL &= ", " & .Active
                sSQL &= ", " & .WIPQty
                sSQL &= ", " & .StockNotesID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a LogCriticalError call instead of an insert, so a
            ' batch containing it logs the error rather than adding a row.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Overwrites every non-ID column of the row whose ID matches, so the object should be fully
    ''' loaded first, for example by GetWMS_ProdWHBatch. Any field left unset replaces the stored
    ''' value.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ProdWHBatch
                sSQL = " UPDATE [WMS_ProdWHBatch] "
                sSQL &= " SET "
                sSQL &= "  [PrincipalID] = " & .PrincipalID
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= ", [GradeID] = " & .GradeID
                sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", [SOHQty] = " & .SOHQty
                sSQL &= ", [CommittedQty] = " & .CommittedQty
                sSQL &= ", [OnOrderQty] = " & .OnOrderQty
                sSQL &= ", [InTransitQty] = " & .InTransitQty
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [WIPQty] = " & .WIPQty
                sSQL &= ", [StockNotesID] = " & .StockNotesID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Selects every column by name, and Populate_WMS_ProdWHBatchList reads them back by those
    ''' names. sCondition is appended word for word, so it must be empty (all rows) or a full clause
    ''' that starts with a space and WHERE, as the callers in this class pass it.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBatch(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [Serial_Batch] "
            sSQL &= ", [GradeID] "
            sSQL &= ", [UseByDate] "
            sSQL &= ", [MfgDate] "
            sSQL &= ", [SOHQty] "
            sSQL &= ", [CommittedQty] "
            sSQL &= ", [OnOrderQty] "
            sSQL &= ", [InTransitQty] "
            sSQL &= ", [Active] "
            sSQL &= ", [WIPQty] "
            sSQL &= ", [StockNotesID] "
            sSQL &= " FROM [WMS_ProdWHBatch] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes by ID only; nothing else on the object is consulted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProdWHBatch(ByVal typWMS_ProdWHBatch As cls_WMS_ProdWHBatch, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_ProdWHBatch] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_ProdWHBatch.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Copies the key fields of a stock transaction, including StockNotesID, into a new object and
    ''' returns its INSERT. Quantities are not set here because the caller follows this with an
    ''' UPDATE that applies the movement. The fields copied must stay in step with the WHERE built
    ''' in GetSQL_Update_SOHField, so that the inserted row is the one that clause matches.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWHBatch(typTransaction As cls_WMS_StockTransaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim typProdWHB As New cls_WMS_ProdWHBatch With {
                .PrincipalID = typTransaction.PrincipalID,
                .WarehouseID = typTransaction.WarehouseID,
                .ProductID = typTransaction.ProductID,
                .Serial_Batch = typTransaction.Serial_Batch,
                .GradeID = typTransaction.GradeID,
                .UseByDate = typTransaction.UseByDate,
                .MfgDate = typTransaction.MfgDate,
                .StockNotesID = typTransaction.StockNotesID
            }

            sSQL = GetSQL_Insert_WMS_ProdWHBatch(typProdWHB, typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Overload without StockNotesID, used by the on-order, in-transit and default-row paths, whose
    ''' WHERE clauses also leave out StockNotesID. CreateDefault_ProdWhBatch calls it with Nothing
    ''' for both dates, which passes the default Date.
    ''' </summary>
    Public Shared Function GetSQL_CreateDefaultProdWHBatch(lPrincipalID As Long, lWarehouseID As Long, lProductID As Long, sSerial_Batch As String, lGradeID As Long,
                                                           dteUseByDate As Date, dteMfgDate As Date, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim typProdWHB As New cls_WMS_ProdWHBatch With {
                .PrincipalID = lPrincipalID,
                .WarehouseID = lWarehouseID,
                .ProductID = lProductID,
                .Serial_Batch = sSerial_Batch,
                .GradeID = lGradeID,
                .UseByDate = dteUseByDate,
                .MfgDate = dteMfgDate
            }

            sSQL = GetSQL_Insert_WMS_ProdWHBatch(typProdWHB, typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' Caters for the WIPQty field of WMS_ProdWHBatch - checks if the location is WIP and adds to that rather than SOHQty
    Public Shared Function GetSQL_Update_SOHField(typTransaction As cls_WMS_StockTransaction, typConnection As IConnectionVars) As String
        ' Returns a two-statement batch: insert the row for this key if it is missing, then add
        ' the transaction Qty to one bucket. Both statements have to run together, on the same
        ' connection, for the update to have a row to match.
        Dim sSQL As String = ""

        Try
            ' ID is not needed since the PrincipalID, WarehouseID, ProductID and Serial_Batch are indexed. If not found, then create a default record for the combination.
            Dim sCriteria As String = ""
            ' The clause is built once and used twice, in the IF NOT EXISTS test and in the
            ' UPDATE, so the existence check and the update address the same rows.
            sCriteria &= " WHERE " & vbCrLf
            sCriteria &= "   [PrincipalID] = " & typTransaction.PrincipalID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [ProductID] = " & typTransaction.ProductID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [WarehouseID] = " & typTransaction.WarehouseID & vbCrLf & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(typTransaction.Serial_Batch)
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [GradeID] = " & typTransaction.GradeID
            sCriteria &= "   AND " & vbCrLf
            ' A Date whose Year is 1 is the unset default Date. Such dates are matched with IS
            ' NULL rather than compared with the minimum date. The same rule is used for MfgDate
            ' and in every other key clause in this class.
            If typTransaction.UseByDate.Year > 1 Then
                sCriteria &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.UseByDate)
            Else
                sCriteria &= "   UseByDate IS NULL "
            End If
            sCriteria &= "   AND " & vbCrLf
            If typTransaction.MfgDate.Year > 1 Then
                sCriteria &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.MfgDate)
            Else
                sCriteria &= "   MfgDate IS NULL "
            End If
            ' StockNotesID is part of the key here, so the same product and serial with different
            ' notes are kept and updated as separate rows.
            sCriteria &= " AND StockNotesID = " & typTransaction.StockNotesID

            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCriteria & " ) "
            sSQL &= " BEGIN " & vbCrLf
            sSQL &= GetSQL_CreateDefaultProdWHBatch(typTransaction, typConnection) & vbCrLf
            sSQL &= " END " & vbCrLf & vbCrLf

            sSQL &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            sSQL &= " SET " & vbCrLf
            ' Movements at a WIP location go to WIPQty and all others to SOHQty. Qty is added as
            ' given, so a signed value moves the bucket either way. For example, Qty -5 at a
            ' normal location produces "[SOHQty] = [SOHQty] + -5".
            If typTransaction._IsWIPLocation = True Then
                sSQL &= "   [WIPQty] = [WIPQty] + " & typTransaction.Qty & " " & vbCrLf
            Else
                sSQL &= "   [SOHQty] = [SOHQty] + " & typTransaction.Qty & " " & vbCrLf
            End If
            sSQL &= sCriteria

        Catch ex As Exception
            ' Any exception replaces the whole batch, both the insert and the update, with the log
            ' call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Same upsert pattern as GetSQL_Update_SOHField, but for OnOrderQty. bIncrease chooses the
    ''' sign, so dQty is expected to be positive in both directions: dQty 10 with bIncrease False
    ''' produces "[OnOrderQty] = [OnOrderQty] - 10". The WHERE has no StockNotesID term, so the
    ''' UPDATE applies to every row that shares the other key values, whatever their notes.
    ''' </summary>
    Public Shared Function GetSQL_Update_OnOrderField(lPrincipalID As Long, lWarehouseID As Long, lProductID As Long, sSerial_Batch As String, lGradeID As Long,
                                                      dteUseByDate As Date, dteMfgDate As Date, dQty As Double, typConnection As IConnectionVars,
                                                      Optional bIncrease As Boolean = True) As String
        Dim sSQL As String = ""

        Try
            ' ID is not needed since the PrincipalID, WarehouseID, ProductID and Serial_Batch are indexed. If not found, then create a default record for the combination.
            Dim sCriteria As String = ""
            sCriteria &= " WHERE " & vbCrLf
            sCriteria &= "   [PrincipalID] = " & lPrincipalID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [ProductID] = " & lProductID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [GradeID] = " & lGradeID & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            If dteUseByDate.Year > 1 Then
                sCriteria &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sCriteria &= "   UseByDate IS NULL "
            End If
            sCriteria &= "   AND " & vbCrLf
            If dteMfgDate.Year > 1 Then
                sCriteria &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sCriteria &= "   MfgDate IS NULL "
            End If
            sCriteria &= "   AND " & vbCrLf
            ' WarehouseID comes last here and third in the SOH clause; the order of AND terms does
            ' not change which rows match.
            sCriteria &= "   [WarehouseID] = " & lWarehouseID & " "

            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCriteria & " ) "
            sSQL &= " BEGIN " & vbCrLf
            sSQL &= GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID, sSerial_Batch, lGradeID, dteUseByDate, dteMfgDate, typConnection) & vbCrLf
            sSQL &= " END " & vbCrLf & vbCrLf

            sSQL &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            sSQL &= " SET " & vbCrLf
            If bIncrease = True Then
                sSQL &= "   [OnOrderQty] = [OnOrderQty] + " & dQty & " " & vbCrLf
            Else
                sSQL &= "   [OnOrderQty] = [OnOrderQty] - " & dQty & " " & vbCrLf
            End If
            ' The same criteria string as in the existence test, so a newly inserted default row
            ' is the one updated.
            sSQL &= sCriteria & vbCrLf

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Makes sure a plain row exists for the principal, warehouse and product: empty serial, grade
    ''' 0, and no dates. Returns True without touching the database when lProductID is below 1. The
    ''' existence test does not look at StockNotesID, so any row with those values counts as
    ''' present.
    ''' </summary>
    Public Shared Function CreateDefault_ProdWhBatch(lPrincipalID As Long, lWarehouseID As Long, lProductID As Long,
                                                     typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim SBSQl As New StringBuilder()
            ' Product IDs below 1 are treated as already satisfied, so callers can pass unset IDs
            ' without causing a failure.
            If lProductID < 1 Then Return True


            SBSQl.AppendLine(" IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] ")
            SBSQl.AppendLine($" WHERE  [PrincipalID] = {lPrincipalID}")
            SBSQl.AppendLine($"  AND [ProductID] = {lProductID}")
            SBSQl.AppendLine($"  AND [WarehouseID] = {lWarehouseID}")
            ' The empty-string serial and grade 0 tested here match the "" and 0 passed to the
            ' insert below; if the two disagreed, a new row would be added on every call.
            SBSQl.AppendLine($"  AND [Serial_Batch] = ''")
            SBSQl.AppendLine("  AND [GradeID] = 0 ")
            SBSQl.AppendLine("  AND UseByDate IS NULL ")
            SBSQl.AppendLine("  AND MfgDate IS NULL ")

            SBSQl.AppendLine(" ) ")
            SBSQl.AppendLine(" BEGIN ")
            ' Nothing is passed for both dates, so the insert receives default Dates, which the
            ' key clauses elsewhere match as NULL.
            SBSQl.AppendLine(GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID, "", 0, Nothing, Nothing, typConnection))
            SBSQl.AppendLine(" END " & vbCrLf)

            ' As in CreateProductWarehouseBatch, bWithinTxn decides whether the batch joins the
            ' caller's transaction or runs through CompleteTransaction.
            If bWithinTxn = True Then
                '   The function has been called from within an existing transaction, so ExecuteTxn is used True = Success, False = Fail
                bReturn = typConnection.dbcConnector.ExecTransaction(SBSQl.ToString)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, SBSQl.ToString)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Builds an UPDATE by row ID that adds to CommittedQty and/or SOHQty and includes only the
    ''' non-zero terms. When both amounts are zero it returns an empty string, which callers must
    ''' skip rather than run. For example, dCommitAmount 3 and dSOHAmt 0 produce "UPDATE
    ''' WMS_ProdWHBatch SET  [CommittedQty] =  [CommittedQty] + 3 WHERE [ID] = n". Negative amounts
    ''' reduce the buckets.
    ''' </summary>
    Public Shared Function GetSQL_IncreaseAmounts(dCommitAmount As Double, dSOHAmt As Double, lProdWHBatchID As Long, typConnection As IConnectionVars) As String

        Dim sReturn As String = ""

        Try
            ' Both amounts must be zero for the early return; And evaluates both comparisons,
            ' which has no side effects on Doubles.
            If dCommitAmount = 0 And dSOHAmt = 0 Then Return sReturn

            Dim sAmounts As String = ""
            sReturn = "UPDATE WMS_ProdWHBatch SET "

            If Not dCommitAmount = 0 Then
                sAmounts &= " [CommittedQty] =  [CommittedQty] + " & dCommitAmount
            End If

            If Not dSOHAmt = 0 Then
                ' The comma is added only when CommittedQty is already in the list, so a SOH-only
                ' update has no leading comma.
                If sAmounts.Length > 0 Then
                    sAmounts &= ", "
                End If
                sAmounts &= " [SOHQty] = [SOHQty] + " & dSOHAmt
            End If
            sReturn &= sAmounts

            sReturn &= " WHERE [ID] = " & lProdWHBatchID

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Same upsert pattern for InTransitQty. As with on-order, bIncrease sets the sign, dQty is
    ''' expected to be positive, and StockNotesID is not part of the match.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInTransitField(lPrincipalID As Long, lWarehouseID As Long, lProductID As Long, sSerial_Batch As String, lGradeID As Long,
                                                       dteUseByDate As Date, dteMfgDate As Date, dQty As Double, typConnection As IConnectionVars,
                                                       Optional bIncrease As Boolean = True) As String
        Dim sSQL As String = ""

        Try
            ' ID is not needed since the PrincipalID, WarehouseID, ProductID and Serial_Batch are indexed. If not found, then create a default record for the combination.
            Dim sCriteria As String = ""
            sCriteria &= " WHERE " & vbCrLf
            sCriteria &= "   [PrincipalID] = " & lPrincipalID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [ProductID] = " & lProductID & " " & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerial_Batch)
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [GradeID] = " & lGradeID & vbCrLf
            sCriteria &= "   AND " & vbCrLf
            If dteUseByDate.Year > 1 Then
                sCriteria &= "   UseByDate = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sCriteria &= "   UseByDate IS NULL "
            End If
            sCriteria &= "   AND " & vbCrLf
            If dteMfgDate.Year > 1 Then
                sCriteria &= "   MfgDate = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sCriteria &= "   MfgDate IS NULL "
            End If
            sCriteria &= "   AND " & vbCrLf
            sCriteria &= "   [WarehouseID] = " & lWarehouseID & " "

            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [WMS_ProdWHBatch] " & sCriteria & " ) "
            sSQL &= " BEGIN " & vbCrLf
            sSQL &= GetSQL_CreateDefaultProdWHBatch(lPrincipalID, lWarehouseID, lProductID, sSerial_Batch, lGradeID, dteUseByDate, dteMfgDate, typConnection) & vbCrLf
            sSQL &= " END " & vbCrLf & vbCrLf

            sSQL &= " UPDATE [WMS_ProdWHBatch] " & vbCrLf
            sSQL &= " SET " & vbCrLf
            If bIncrease = True Then
                sSQL &= "   [InTransitQty] = [InTransitQty] + " & dQty & " " & vbCrLf
            Else
                sSQL &= "   [InTransitQty] = [InTransitQty] - " & dQty & " " & vbCrLf
            End If
            sSQL &= sCriteria & vbCrLf

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up the PRODUCT_GRADE parameter for GradeID and copies its code and description into
    ''' the underscore fields, which are not table columns. Populate_WMS_ProdWHBatchList calls this
    ''' for every row, so each row loaded costs one parameter lookup.
    ''' </summary>
    Public Shared Sub PopulateGrade(typProdWHBatch As cls_WMS_ProdWHBatch, typConnection As IConnectionVars)
        Try
            Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "PRODUCT_GRADE", typProdWHBatch.GradeID, False)
            typProdWHBatch._GradeCode = typParam.Code
            typProdWHBatch._GradeDescription = typParam.Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a dataset into objects. A failed query is reported and returns an empty list, and an
    ''' empty result also returns an empty list, so callers cannot tell the two apart from the
    ''' return value. NULL dates leave the default Date in place, and Serial_Batch uses ToString so
    ''' that NULL becomes an empty string. Any other NULL column throws, and the catch returns only
    ''' the rows mapped before that one.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatchList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_ProdWHBatch)
        Dim lstWMS_ProdWHBatch As New List(Of cls_WMS_ProdWHBatch)

        Try
            Dim eTFError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eTFError
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch

                        typWMS_ProdWHBatch.ID = dtrDataRow.Item("ID")
                        typWMS_ProdWHBatch.PrincipalID = dtrDataRow.Item("PrincipalID")
                        typWMS_ProdWHBatch.WarehouseID = dtrDataRow.Item("WarehouseID")
                        typWMS_ProdWHBatch.ProductID = dtrDataRow.Item("ProductID")
                        typWMS_ProdWHBatch.Serial_Batch = dtrDataRow.Item("Serial_Batch").ToString
                        typWMS_ProdWHBatch.GradeID = dtrDataRow.Item("GradeID")
                        PopulateGrade(typWMS_ProdWHBatch, typConnection)
                        If Not IsDBNull(dtrDataRow.Item("UseByDate")) Then
                            typWMS_ProdWHBatch.UseByDate = dtrDataRow.Item("UseByDate")
                        End If
                        If Not IsDBNull(dtrDataRow.Item("MfgDate")) Then
                            typWMS_ProdWHBatch.MfgDate = dtrDataRow.Item("MfgDate")
                        End If
                        typWMS_ProdWHBatch.SOHQty = dtrDataRow.Item("SOHQty")
                        typWMS_ProdWHBatch.CommittedQty = dtrDataRow.Item("CommittedQty")
                        typWMS_ProdWHBatch.OnOrderQty = dtrDataRow.Item("OnOrderQty")
                        typWMS_ProdWHBatch.InTransitQty = dtrDataRow.Item("InTransitQty")
                        typWMS_ProdWHBatch.Active = dtrDataRow.Item("Active")
                        typWMS_ProdWHBatch.WIPQty = dtrDataRow.Item("WIPQty")
                        typWMS_ProdWHBatch.StockNotesID = dtrDataRow.Item("StockNotesID")

                        lstWMS_ProdWHBatch.Add(typWMS_ProdWHBatch)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstWMS_ProdWHBatch
    End Function
    ''' <summary>
    ''' Builds an unsaved object from a stock transaction, with the transaction Qty becoming SOHQty.
    ''' ID is left unset, so the result suits the INSERT builder rather than the UPDATE or DELETE
    ''' builders.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatch(ByVal typStockTransaction As cls_WMS_StockTransaction, typConnection As IConnectionVars) As cls_WMS_ProdWHBatch
        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch

        Try
            typWMS_ProdWHBatch.PrincipalID = typStockTransaction.PrincipalID
            typWMS_ProdWHBatch.WarehouseID = typStockTransaction.WarehouseID
            typWMS_ProdWHBatch.ProductID = typStockTransaction.ProductID
            typWMS_ProdWHBatch.Serial_Batch = typStockTransaction.Serial_Batch
            typWMS_ProdWHBatch.GradeID = typStockTransaction.GradeID
            typWMS_ProdWHBatch.UseByDate = typStockTransaction.UseByDate
            typWMS_ProdWHBatch.MfgDate = typStockTransaction.MfgDate
            typWMS_ProdWHBatch.SOHQty = typStockTransaction.Qty
            typWMS_ProdWHBatch.StockNotesID = typStockTransaction.StockNotesID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ProdWHBatch
    End Function
    ''' <summary>
    ''' Same mapping from a batch-bin record, carrying its SOHQty across; ID is again left unset.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatch(ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, typConnection As IConnectionVars) As cls_WMS_ProdWHBatch
        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch

        Try
            typWMS_ProdWHBatch.PrincipalID = typProdWHBatchBin.PrincipalID
            typWMS_ProdWHBatch.WarehouseID = typProdWHBatchBin.WarehouseID
            typWMS_ProdWHBatch.ProductID = typProdWHBatchBin.ProductID
            typWMS_ProdWHBatch.Serial_Batch = typProdWHBatchBin.Serial_Batch
            typWMS_ProdWHBatch.GradeID = typProdWHBatchBin.GradeID
            typWMS_ProdWHBatch.UseByDate = typProdWHBatchBin.UseByDate
            typWMS_ProdWHBatch.MfgDate = typProdWHBatchBin.MfgDate
            typWMS_ProdWHBatch.SOHQty = typProdWHBatchBin.SOHQty
            typWMS_ProdWHBatch.StockNotesID = typProdWHBatchBin.StockNotesID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ProdWHBatch
    End Function
    ''' <summary>
    ''' Runs the SOH upsert batch through ExecTransaction directly, the same call the bWithinTxn
    ''' branches elsewhere use. There is no CompleteTransaction path here. Returns False if an
    ''' exception is caught, because the function value is never assigned.
    ''' </summary>
    Public Shared Function UpdateWMS_ProdWHBatch(typStockTransaction As cls_WMS_StockTransaction, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dbConnector As IDatabaseInterface = typConnection.dbcConnector
            sSQL = clsProductWarehouseBatch.GetSQL_Update_SOHField(typStockTransaction, typConnection)
            UpdateWMS_ProdWHBatch = dbConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Finds the row ID for the full key except StockNotesID, with default dates matched as NULL.
    ''' If several rows match, the first returned is used. Returns 0 when nothing matches or the
    ''' query fails, because the function value is then never assigned.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchID(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal sSerialBatch As String,
            ByVal lGradeID As Long, ByVal dteUseByDate As Date, ByVal dteMfgDate As Date, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT ID FROM WMS_ProdWHBatch "
            sSQL &= " WHERE [PrincipalID] = " + lPrincipalID.ToString
            sSQL &= " AND [ProductID] = " + lProductID.ToString
            sSQL &= " AND [WarehouseID] = " + lWarehouseID.ToString
            sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            sSQL &= " AND [GradeID] = " & lGradeID
            If dteUseByDate.Year > 1 Then
                sSQL &= " AND [UseByDate] = " & typConnection.dbcConnector.Date2SQL(dteUseByDate)
            Else
                sSQL &= " AND [UseByDate] IS NULL "
            End If
            If dteMfgDate.Year > 1 Then
                sSQL &= " AND [MfgDate] = " & typConnection.dbcConnector.Date2SQL(dteMfgDate)
            Else
                sSQL &= " AND [MfgDate] IS NULL "
            End If

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataset(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    GetWMS_ProdWHBatchID = dtsDataset.Tables(0).Rows(0).Item("ID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looser lookup that ignores principal and dates. Ordering by SOHQTY descending makes the row
    ''' with the most stock win: with two matches holding 4 and 9, the ID of the row holding 9 is
    ''' returned. Returns 0 when nothing is found.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchID(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal sSerialBatch As String,
            ByVal lGradeID As Long, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT ID FROM WMS_ProdWHBatch "
            sSQL &= " WHERE [ProductID] = " + lProductID.ToString
            sSQL &= " AND [WarehouseID] = " + lWarehouseID.ToString
            sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            sSQL &= " AND [GradeID] = " & lGradeID
            sSQL &= " Order by SOHQTY DESC"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataset(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    GetWMS_ProdWHBatchID = dtsDataset.Tables(0).Rows(0).Item("ID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Like the overload above, but when sNotesText is non-empty it joins WMS_StockNotes and also
    ''' requires the notes to match exactly. An empty sNotesText gives the same query as the
    ''' overload without notes.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchID(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal sSerialBatch As String,
            ByVal lGradeID As Long, ByVal sNotesText As String, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT WMS_ProdWHBatch.ID FROM WMS_ProdWHBatch "
            If sNotesText <> "" Then
                sSQL &= " INNER JOIN WMS_StockNotes ON WMS_StockNotes.ID = WMS_ProdWHBatch.StockNotesID "
            End If
            sSQL &= " WHERE [ProductID] = " + lProductID.ToString
            sSQL &= " AND [WarehouseID] = " + lWarehouseID.ToString
            sSQL &= " AND [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(sSerialBatch)
            sSQL &= " AND [GradeID] = " & lGradeID
            If sNotesText <> "" Then
                sSQL &= " AND WMS_StockNotes.Notes = " & typConnection.dbcConnector.Str2SQL(sNotesText)
            End If
            sSQL &= " Order by SOHQTY DESC"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataset(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    GetWMS_ProdWHBatchID = dtsDataset.Tables(0).Rows(0).Item("ID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Loads one row by ID. An unmatched ID yields a new, empty object rather than Nothing.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatch(ByVal lWMS_ProdWHBatchID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBatch
        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch

        Try
            typWMS_ProdWHBatch = clsProductWarehouseBatch.GetWMS_ProdWHBatch(" WHERE [ID] = " & lWMS_ProdWHBatchID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ProdWHBatch
    End Function
    ''' <summary>
    ''' Takes the first row matching sSearchClause, which must be a full WHERE clause or empty.
    ''' Notes text is fetched only when StockNotesID is above 0. No match gives a fresh empty
    ''' object, so callers should check its ID.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatch(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_ProdWHBatch
        Dim typWMS_ProdWHBatch As New cls_WMS_ProdWHBatch
        Dim lstWMS_ProdWHBatch As New List(Of cls_WMS_ProdWHBatch)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBatch(typConnection, sSearchClause)
            lstWMS_ProdWHBatch = clsProductWarehouseBatch.Populate_WMS_ProdWHBatchList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstWMS_ProdWHBatch.Count > 0 Then
                typWMS_ProdWHBatch = lstWMS_ProdWHBatch.Item(0)
                If typWMS_ProdWHBatch.StockNotesID > 0 Then typWMS_ProdWHBatch._StockNotesText = clsStockNotes.GetWMS_StockNotes(typWMS_ProdWHBatch.StockNotesID, typConnection).Notes
            Else
                typWMS_ProdWHBatch = New cls_WMS_ProdWHBatch
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ProdWHBatch
    End Function
    ''' <summary>
    ''' Returns every matching row, or an empty list on no match or failure, using the same clause
    ''' rules as the single-row overload.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchList(ByVal sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_WMS_ProdWHBatch)
        Dim lstWMS_ProdWHBatch As New List(Of cls_WMS_ProdWHBatch)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBatch(typConnection, sSearchClause)
            lstWMS_ProdWHBatch = clsProductWarehouseBatch.Populate_WMS_ProdWHBatchList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstWMS_ProdWHBatch
    End Function

    ''' <summary>
    ''' Lookup used by AdvancedTextBox. It takes the grid SQL stored under the name
    ''' dtlProductWarehouseBatch, filters it by ProdWHBatchID = lID, and returns the first row's
    ''' Serial_Batch as sCode and ProductDescription as sDescription. Returns True only when a row
    ''' is found. sSearch1, sSearch2 and eSearch are not read, and lID is not changed.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
            ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        GetDetails = False

        Try
            Dim typParam As New ManageParameters.clsManageParameters
            typParam.CentralHandler = chlHandler

            ' No connection object is passed in, so one is built from chlHandler on every call.
            Dim typConnection As IConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typParam)
            Dim sSQL As String = ""


            sSQL = clsGridInfo.GetSQLStatement("WHERE name = " & chlHandler.DatabaseObject.Str2SQL("dtlProductWarehouseBatch"), typConnection).SQL_Statement
            ' The WHERE is appended after a line break, so the stored statement must not already
            ' contain its own WHERE at the end.
            sSQL &= vbCrLf & "WHERE ProdWHBatchID = " & lID

            Dim dtsDataset As DataSet
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Tables and rows are checked before reading, so a missing row leaves sCode and
            ' sDescription unchanged and the result False.
            If dtsDataset.Tables.Count > 0 Then
                If dtsDataset.Tables(0).Rows.Count > 0 Then
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Serial_Batch")
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("ProductDescription")
                    GetDetails = True
                End If
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
