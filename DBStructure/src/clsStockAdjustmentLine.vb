' Reads, writes and builds SQL for stock adjustment line rows, each holding an adjustment ID, a
' product cost and a stock transaction ID. The read methods build a SELECT with
' GetSQL_WMS_StockAdjustmentLine, fetch a DataSet through dbcConnector and hand it to
' Populate_WMS_StockAdjustmentLineList to map rows into entities. UpdateWMS_StockAdjustmentLine
' and InsertWMS_StockAdjustmentLine each run one statement inside a transaction they open and
' close themselves. SaveStockAdjustmentLines only executes statements, so the caller must open the
' transaction beforehand and commit or roll back afterwards. Errors go to chlHandler.Err_Handler
' instead of being thrown, and callers receive False, a logging statement, an empty entity or an
' empty list.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsStockAdjustmentLine

#Region "Populate Methods"

    ''' <summary>
    ''' Builds one entity per row of the first table, copying four columns by name through implicit
    ''' conversion. If a row fails to convert, the Catch reports it and the rows added so far are
    ''' still returned. For example, a failure on the third row returns a list of two.
    ''' </summary>
    Public Shared Function Populate_WMS_StockAdjustmentLineList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockAdjustmentLine)

        Dim lstWMS_StockAdjustmentLine As New List(Of cls_WMS_StockAdjustmentLine)
        Dim eReturn As TrueFalseErrorType

        Try
            ' DatasetIsEmpty gives a three-way result. Error reports the connector's stored
            ' exception, and False means there are rows to read. True matches neither branch, so
            ' an empty list is returned.
            eReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eReturn = TrueFalseErrorType.Error Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf eReturn = TrueFalseErrorType.False Then
                For Each drwDatarow As DataRow In dtsDataset.Tables(0).Rows
                    Dim typLine As New cls_WMS_StockAdjustmentLine

                    typLine.ID = drwDatarow("ID")
                    typLine.StockAdjustmentID = drwDatarow("StockAdjustmentID")
                    typLine.ProductCost = drwDatarow("ProductCost")
                    typLine.StockTransactionID = drwDatarow("StockTransactionID")
                    lstWMS_StockAdjustmentLine.Add(typLine)
                Next
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstWMS_StockAdjustmentLine

    End Function


#End Region

#Region "Update/Insert/Delete Methods"

    ''' <summary>
    ''' The function name holds the return value and starts at False. It then flows through begin,
    ''' execute, commit, and a rollback with error report on any failure.
    ''' </summary>
    Public Shared Function UpdateWMS_StockAdjustmentLine(ByVal typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, ByVal typConnection As IConnectionVars) As Boolean

        UpdateWMS_StockAdjustmentLine = False
        Try
            Call typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Update_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine, typConnection)
            UpdateWMS_StockAdjustmentLine = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Commit is attempted only after a successful execute, and its own result replaces the
            ' return value. A failed commit therefore also reaches the rollback branch below.
            If UpdateWMS_StockAdjustmentLine Then UpdateWMS_StockAdjustmentLine = typConnection.dbcConnector.CommitTransaction()
            If Not UpdateWMS_StockAdjustmentLine Then
                Call typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception while building or running the statement rolls back the transaction
            ' opened above before reporting the error.
            Call typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as UpdateWMS_StockAdjustmentLine, but after reporting a failed execute or
    ''' commit it also clears the connector's stored error.
    ''' </summary>
    Public Shared Function InsertWMS_StockAdjustmentLine(ByVal typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, ByVal typConnection As IConnectionVars) As Boolean

        InsertWMS_StockAdjustmentLine = False
        Try
            Call typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Insert_WMS_StockAdjustmentLine(typWMS_StockAdjustmentLine, typConnection)
            InsertWMS_StockAdjustmentLine = typConnection.dbcConnector.ExecTransaction(strSQL)
            If InsertWMS_StockAdjustmentLine Then InsertWMS_StockAdjustmentLine = typConnection.dbcConnector.CommitTransaction()
            If Not InsertWMS_StockAdjustmentLine Then
                Call typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Call typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            Call typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one line per transaction through ExecTransaction without beginning or committing, so
    ''' it must run inside a transaction the caller has opened. It stops at the first failed insert
    ''' and returns False without rolling back, leaving that to the caller. An empty list leaves
    ''' bSuccess at its default False, so it returns False.
    ''' </summary>
    Public Shared Function SaveStockAdjustmentLines(ByVal lstTransactions As List(Of cls_WMS_StockTransaction), lStockAdjustmentID As Long, _
                                                   ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim bSuccess As Boolean
            Dim dCurrentProductCost As Decimal
            Dim dCurrentProductId As Long
            ' On édite une ligne de stock adjustment pour chaque transaction.
            For Each trn In lstTransactions
                ' The cost is looked up again only when the product differs from the previous
                ' transaction, so order matters. For products A, A, B, A there are three lookups,
                ' and the second A reuses the first cost. dCurrentProductId starts at 0, so the
                ' first transaction with a nonzero ProductID always triggers a lookup.
                If dCurrentProductId <> trn.ProductID Then
                    ' The cost is taken for the date part of the transaction's DocumentDate, so
                    ' the time of day does not change which cost applies.
                    dCurrentProductCost = New Decimal(clsProductCost.GetProductCost(trn.DocumentDate.Date, trn.ProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
                    dCurrentProductId = trn.ProductID
                End If
                ' ID is left unset because the insert statement does not write that column.
                Dim sSQL = GetSQL_Insert_WMS_StockAdjustmentLine(New cls_WMS_StockAdjustmentLine() With {.StockAdjustmentID = lStockAdjustmentID, _
                                                                                                         .StockTransactionID = trn.ID, _
                                                                                                         .ProductCost = dCurrentProductCost}, typConnection)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bSuccess Then Continue For Else Return False
            Next

            Return bSuccess    ' We commit later on.

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region "Get SQL Methods"

    ''' <summary>
    ''' Concatenates the values directly into the statement text and does not write the ID column.
    ''' ProductCost is formatted with the invariant culture so the decimal separator is always a
    ''' point. For example, 12.5 becomes "12.5" and not "12,5", which would be read as two values.
    ''' On an exception it returns an EXEC LogCriticalError statement naming this method instead of
    ''' an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockAdjustmentLine(ByVal typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_WMS_StockAdjustmentLine = ""
        Try
            With typWMS_StockAdjustmentLine
                GetSQL_Insert_WMS_StockAdjustmentLine = " INSERT INTO [WMS_StockAdjustmentLine] "
                GetSQL_Insert_WMS_StockAdjustmentLine &= " ( "
                GetSQL_Insert_WMS_StockAdjustmentLine &= "  [StockAdjustmentID] "
                GetSQL_Insert_WMS_StockAdjustmentLine &= ", [ProductCost] "
                GetSQL_Insert_WMS_StockAdjustmentLine &= ", [StockTransactionID] "
                GetSQL_Insert_WMS_StockAdjustmentLine &= " ) "
                GetSQL_Insert_WMS_StockAdjustmentLine &= " VALUES "
                GetSQL_Insert_WMS_StockAdjustmentLine &= " ( "
                ' The two Long IDs are appended with their default string conversion, with no
                ' quoting.
                GetSQL_Insert_WMS_StockAdjustmentLine &= "  " & .StockAdjustmentID
                GetSQL_Insert_WMS_StockAdjustmentLine &= ", " & .ProductCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StockAdjustmentLine &= ", " & .StockTransactionID
                GetSQL_Insert_WMS_StockAdjustmentLine &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all three data columns of the row whose ID matches the entity's ID. Number
    ''' formatting and the exception fallback work as in the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockAdjustmentLine(ByVal typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_WMS_StockAdjustmentLine = ""
        Try
            With typWMS_StockAdjustmentLine
                GetSQL_Update_WMS_StockAdjustmentLine = " UPDATE [WMS_StockAdjustmentLine] "
                GetSQL_Update_WMS_StockAdjustmentLine &= " SET "
                GetSQL_Update_WMS_StockAdjustmentLine &= " [StockAdjustmentID] = " & .StockAdjustmentID
                GetSQL_Update_WMS_StockAdjustmentLine &= ", [ProductCost] = " & .ProductCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StockAdjustmentLine &= ", [StockTransactionID] = " & .StockTransactionID
                GetSQL_Update_WMS_StockAdjustmentLine &= " WHERE "
                GetSQL_Update_WMS_StockAdjustmentLine &= " [ID] "
                GetSQL_Update_WMS_StockAdjustmentLine &= " = "
                GetSQL_Update_WMS_StockAdjustmentLine &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DELETE by ID, or the same EXEC LogCriticalError statement if building it throws.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockAdjustmentLine(ByVal typWMS_StockAdjustmentLine As cls_WMS_StockAdjustmentLine, ByVal typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_WMS_StockAdjustmentLine = " DELETE [WMS_StockAdjustmentLine] "
            GetSQL_Delete_WMS_StockAdjustmentLine &= " WHERE "
            GetSQL_Delete_WMS_StockAdjustmentLine &= " [ID] = " & typWMS_StockAdjustmentLine.ID
        Catch ex As Exception
            GetSQL_Delete_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause, so it must start with a space and a
    ''' keyword, for example " WHERE [StockAdjustmentID] = 7". The default empty string selects
    ''' every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockAdjustmentLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_WMS_StockAdjustmentLine = " SELECT "
            GetSQL_WMS_StockAdjustmentLine &= "  [ID] "
            GetSQL_WMS_StockAdjustmentLine &= ", [StockAdjustmentID] "
            GetSQL_WMS_StockAdjustmentLine &= ", [ProductCost] "
            GetSQL_WMS_StockAdjustmentLine &= ", [StockTransactionID] "
            GetSQL_WMS_StockAdjustmentLine &= " FROM [WMS_StockAdjustmentLine] "
            GetSQL_WMS_StockAdjustmentLine &= sCondition
        Catch ex As Exception
            GetSQL_WMS_StockAdjustmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload. For example, ID 42 becomes the clause " WHERE [ID] = 42".
    ''' The entity created first is returned only if building that clause throws.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLine(ByVal lWMS_StockAdjustmentLineID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_StockAdjustmentLine
        GetWMS_StockAdjustmentLine = New cls_WMS_StockAdjustmentLine
        Try
            GetWMS_StockAdjustmentLine = GetWMS_StockAdjustmentLine(" WHERE [ID] = " & lWMS_StockAdjustmentLineID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first mapped row. When nothing matches, or on an exception, it returns a
    ''' new entity instead of Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_StockAdjustmentLine
        Try
            Dim sSQL As String = GetSQL_WMS_StockAdjustmentLine(typConnection, sSearchClause)
            Dim lstWMS_StockAdjustmentLine = Populate_WMS_StockAdjustmentLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstWMS_StockAdjustmentLine.Count > 0 Then
                Return lstWMS_StockAdjustmentLine(0)
            Else
                Return New cls_WMS_StockAdjustmentLine
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New cls_WMS_StockAdjustmentLine
        End Try
    End Function

    ''' <summary>
    ''' The list is created up front so that a failure returns an empty list instead of Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockAdjustmentLineList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockAdjustmentLine)
        GetWMS_StockAdjustmentLineList = New List(Of cls_WMS_StockAdjustmentLine)
        Try
            Dim sSQL As String = GetSQL_WMS_StockAdjustmentLine(typConnection, sSearchClause)
            GetWMS_StockAdjustmentLineList = Populate_WMS_StockAdjustmentLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region

End Class
