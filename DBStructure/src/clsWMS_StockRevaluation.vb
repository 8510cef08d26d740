' Maps rows of the WMS_StockRevaluation table to cls_WMS_StockRevaluation objects and back by
' building SQL text and running it through the connector held in an IConnectionVars. Reads go from
' GetWMS_StockRevaluation or GetWMS_StockRevaluationList to GetSQL_WMS_StockRevaluation, then to
' the connector's GetDataSet, then to Populate_WMS_StockRevaluationList. Writes build an INSERT or
' UPDATE through the GetSQL_ builders and pass it to ExecTransaction. Only
' UpdateWMS_StockRevaluation begins and ends a transaction itself, and only when the caller is not
' already inside one. Each Catch block passes the error to the connection's handler instead of
' rethrowing it, and the method then returns a default value, an empty list or False.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Reflection
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsWMS_StockRevaluation

    ''' <summary>
    ''' Builds one object per row of the first table. Every column except UpdatedDate is converted
    ''' with CLng or CDbl, so a DBNull in any of them throws. That lands in the Catch, and the
    ''' method returns only the rows added before the bad one.
    ''' </summary>
    Public Shared Function Populate_WMS_StockRevaluationList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_WMS_StockRevaluation)
        Dim tlstWMS_StockRevaluationList As New List(Of cls_WMS_StockRevaluation)
        Try
            'check the dataset is empty or not
            Dim eReturnType As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty gives a three-way answer. Err reports the connector's stored
            ' exception, True (empty) leaves the list empty, and False (has rows) fills it.
            If eReturnType <> TrueFalseErrorType.Err Then
                If eReturnType = TrueFalseErrorType.False Then
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_StockRevaluation As New cls_WMS_StockRevaluation
                        typWMS_StockRevaluation.ID = CLng(drwDataRow("ID"))
                        typWMS_StockRevaluation.ProductID = CLng(drwDataRow("ProductID"))
                        typWMS_StockRevaluation.PrevCostPrice = CDbl(drwDataRow("PrevCostPrice"))
                        typWMS_StockRevaluation.UpdatedBy = CLng(drwDataRow("UpdatedBy"))
                        ' UpdatedDate is the only column checked for DBNull; when it is null, the
                        ' property keeps the default of a new object.
                        If Not IsDBNull(drwDataRow("UpdatedDate")) Then typWMS_StockRevaluation.UpdatedDate = CDate(drwDataRow("UpdatedDate"))
                        typWMS_StockRevaluation.WarehouseID = CLng(drwDataRow("WarehouseID"))
                        typWMS_StockRevaluation.SOHQty = CDbl(drwDataRow("SOHQty"))
                        typWMS_StockRevaluation.NewCostPrice = CDbl(drwDataRow("NewCostPrice"))
                        typWMS_StockRevaluation.PurchaseOrderID = CLng(drwDataRow("PurchaseOrderID"))

                        ' The NeedsDistribution column is present only when the query was built
                        ' with bIncludeNeedsDistribution set. Without this check, reading it from
                        ' a plain query would throw.
                        If dtsDataset.Tables(0).Columns.Contains("NeedsDistribution") Then
                            ' The query's CASE yields 1 when no distribution row was joined and
                            ' the stored flag otherwise; that value is compared with YesNoType.Yes
                            ' to set the flag.
                            typWMS_StockRevaluation._NeedsDistribution = drwDataRow("NeedsDistribution") = YesNoType.Yes
                        End If
                        tlstWMS_StockRevaluationList.Add(typWMS_StockRevaluation)

                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return tlstWMS_StockRevaluationList

    End Function
    ''' <summary>
    ''' When bWithinTxn is False, wraps the single UPDATE in its own transaction: it commits on
    ''' success, and rolls back and reports on failure. When bWithinTxn is True, the caller owns the
    ''' transaction and must commit or roll back, and a failed statement shows only as a False
    ''' return.
    ''' </summary>
    Public Shared Function UpdateWMS_StockRevaluation(typWMS_StockRevaluation As cls_WMS_StockRevaluation, typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        Dim bIsSuccessful As Boolean = False
        Try
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            Dim sSql As String = GetSQL_Update_WMS_StockRevaluation(typWMS_StockRevaluation, typConnection)
            bIsSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)

            If Not bWithinTxn Then
                ' Success needs both the statement and the commit to succeed; a failed commit also
                ' reaches the rollback and report below.
                If bIsSuccessful Then bIsSuccessful = typConnection.dbcConnector.CommitTransaction()
                If Not bIsSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch excError As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bIsSuccessful
    End Function
    ''' <summary>
    ''' Runs the INSERT through ExecTransaction without beginning or committing a transaction
    ''' itself, unlike UpdateWMS_StockRevaluation. The transaction is left to the caller.
    ''' </summary>
    Public Shared Function InsertWMS_StockRevaluation(typWMS_StockRevaluation As cls_WMS_StockRevaluation, typConnection As IConnectionVars) As Boolean
        Dim bIsSuccessful As Boolean = False
        Try

            Dim sSql As String = GetSQL_Insert_WMS_StockRevaluation(typWMS_StockRevaluation, typConnection)
            bIsSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)
            If bIsSuccessful Then
                bIsSuccessful = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so a later
                ' GetErrorException does not pick up this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bIsSuccessful
    End Function

    ''' <summary>
    ''' Uses one INSERT ... SELECT to write a revaluation row for each active WMS_ProdWH row of the
    ''' product with non-zero stock. Product, prices, user, date and order come from typBaseCopy,
    ''' while WarehouseID and SOHQty come from each warehouse row, so the base copy's own values for
    ''' those two are not used. Example: stock of 5, 0 and -3 in three warehouses gives two rows,
    ''' with SOHQty 5 and -3. After an exception it returns the Boolean default, False.
    ''' </summary>
    Public Shared Function InsertStockRevaluationForAllWarehouses(typBaseCopy As cls_WMS_StockRevaluation, typConnection As IConnectionVars) As Boolean
        Try
            With typBaseCopy
                Dim sSQL As String

                sSQL = " INSERT INTO [WMS_StockRevaluation] "
                sSQL += " ( "
                sSQL += "  [ProductID] "
                sSQL += ", [PrevCostPrice] "
                sSQL += ", [UpdatedBy] "
                sSQL += ", [UpdatedDate] "
                sSQL += ", [NewCostPrice] "
                sSQL += ", [WarehouseID] "
                sSQL += ", [SOHQty] "
                sSQL += ", [PurchaseOrderID] "
                sSQL += " ) "

                ' The order of the SELECT list must match the column list above. Here NewCostPrice
                ' comes before WarehouseID, unlike in GetSQL_Insert_WMS_StockRevaluation.
                sSQL += " SELECT "
                sSQL += "  " & .ProductID
                sSQL += ", " & .PrevCostPrice
                sSQL += ", " & .UpdatedBy
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL += ", " & .NewCostPrice
                sSQL += ", WMS_ProdWH.WarehouseID "
                sSQL += ", WMS_ProdWH.SOHQty "
                sSQL += ", " & .PurchaseOrderID
                sSQL += " FROM WMS_ProdWH"
                sSQL += " WHERE Active = " & CInt(YesNoType.Yes)
                sSQL += " AND ProductID = " & typBaseCopy.ProductID
                ' Negative stock counts as non-zero, so those warehouses are revalued too.
                sSQL += " AND SOHQty <> 0 "

                Return typConnection.dbcConnector.ExecTransaction(sSQL)
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds a single-row INSERT from the object's values. ID is not in the column list, so the
    ''' table supplies it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockRevaluation(typWMS_StockRevaluation As cls_WMS_StockRevaluation, typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typWMS_StockRevaluation
                sSql = " INSERT INTO [WMS_StockRevaluation] "
                sSql += " ( "
                sSql += "  [ProductID] "
                sSql += ", [PrevCostPrice] "
                sSql += ", [UpdatedBy] "
                sSql += ", [UpdatedDate] "
                sSql += ", [WarehouseID] "
                sSql += ", [SOHQty] "
                sSql += ", [NewCostPrice] "
                sSql += ", [PurchaseOrderID] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "

                sSql += "  " & .ProductID
                sSql += ", " & .PrevCostPrice
                sSql += ", " & .UpdatedBy
                sSql += ", " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)

                sSql += "," & .WarehouseID
                sSql += ", " & .SOHQty
                sSql += ", " & .NewCostPrice
                sSql += ", " & .PurchaseOrderID

                sSql += " ) "
            End With
        Catch excError As Exception
            ' On error, the returned text is an EXEC of LogCriticalError naming this method. A
            ' caller that runs the result still runs a complete statement rather than a partial
            ' one.
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
    ''' <summary>
    ''' The WHERE uses only ID, and every other column, including ProductID and WarehouseID, is
    ''' overwritten from the object. The returned text is run by UpdateWMS_StockRevaluation.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockRevaluation(typWMS_StockRevaluation As cls_WMS_StockRevaluation, typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typWMS_StockRevaluation
                sSql = " UPDATE [WMS_StockRevaluation] "
                sSql += " SET "

                sSql += " [ProductID] = " & .ProductID
                sSql += ", [PrevCostPrice] = " & .PrevCostPrice
                sSql += ", [UpdatedBy] = " & .UpdatedBy
                sSql += ", [UpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSql += ", [WarehouseID] = " & .WarehouseID
                sSql += ", [SOHQty] = " & .SOHQty
                sSql += ", [NewCostPrice] = " & .NewCostPrice
                sSql += ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSql += " WHERE "
                sSql += " [ID] "
                sSql += " = "
                sSql = sSql & CStr(.ID)

            End With
        Catch excError As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
    ''' <summary>
    ''' Db delete syntax
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockRevaluation(typWMS_StockRevaluation As cls_WMS_StockRevaluation, typConnection As IConnectionVars) As String
        Dim sSql As String
        Try
            ' Returns the DELETE text only; nothing in this class runs it.
            sSql = " DELETE [WMS_StockRevaluation] "
            sSql += " WHERE "
            sSql = sSql & " [ID] = " & typWMS_StockRevaluation.ID
        Catch excError As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after FROM and any join, so it must begin with its own
    ''' keyword, such as " WHERE [ID] = 42", as GetWMS_StockRevaluation passes. When the join is on,
    ''' both tables have an ID column, so a condition written that way would have to qualify the
    ''' column.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockRevaluation(typConnection As IConnectionVars, Optional sCondition As String = "", Optional bIncludeNeedsDistribution As Boolean = False) As String
        Dim sql As String
        Try
            sql = " SELECT "
            sql += "  [WMS_StockRevaluation].[ID] "
            sql += ", [WMS_StockRevaluation].[ProductID] "
            sql += ", [WMS_StockRevaluation].[PrevCostPrice] "
            sql += ", [WMS_StockRevaluation].[UpdatedBy] "
            sql += ", [WMS_StockRevaluation].[UpdatedDate] "
            sql += ", [WMS_StockRevaluation].[WarehouseID] "
            sql += ", [WMS_StockRevaluation].[SOHQty] "
            sql += ", [WMS_StockRevaluation].[NewCostPrice] "
            sql += ", [WMS_StockRevaluation].[PurchaseOrderID] "
            If bIncludeNeedsDistribution Then
                ' A revaluation with no matching distribution record reports 1; otherwise it takes
                ' the joined record's NeedsRedistributionFlag.
                sql += ", CASE WHEN WMS_StockDistribution.ID IS NULL THEN 1 ELSE WMS_StockDistribution.NeedsRedistributionFlag END AS NeedsDistribution "
            End If

            sql += " FROM [WMS_StockRevaluation] "
            If bIncludeNeedsDistribution Then
                ' A LEFT JOIN keeps revaluations that lack a distribution record. It matches on
                ' the stock-revaluation document type and this row's ID, and if several
                ' distribution rows match, the revaluation appears once for each.
                sql += " LEFT JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentType = " & CInt(eStockDistributionType.StockRevaluation)
                sql += " AND WMS_StockDistribution.DocumentID = WMS_StockRevaluation.ID "
            End If
            sql += sCondition
        Catch excError As Exception
            sql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sql
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" from the numeric ID and delegates to the string overload. The
    ''' result is the first matching row, or a new default object when there is no match.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluation(lWMS_StockRevaluationID As Long, typConnection As IConnectionVars) As cls_WMS_StockRevaluation
        Dim typWMS_StockRevaluation As New cls_WMS_StockRevaluation
        Try

            typWMS_StockRevaluation = GetWMS_StockRevaluation(" WHERE [ID] = " & CStr(lWMS_StockRevaluationID), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typWMS_StockRevaluation
    End Function
    ''' <summary>
    ''' Returns the first row of the result, or a new default object when nothing matches. A caller
    ''' can therefore tell "not found" apart only by checking the returned ID. If an exception is
    ''' handled here, the function returns Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluation(sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_StockRevaluation
        Try
            Dim sSql As String = GetSQL_WMS_StockRevaluation(typConnection, sSearchClause)
            Dim dtsData As DataSet
            dtsData = typConnection.dbcConnector.GetDataSet(sSql)
            Dim tlstWMS_StockRevaluationList As List(Of cls_WMS_StockRevaluation) = Populate_WMS_StockRevaluationList(dtsData, typConnection)
            ' Populate_WMS_StockRevaluationList returns an empty list both when there are no rows
            ' and on a dataset error, so both cases come back as a new default object.
            If tlstWMS_StockRevaluationList.Count > 0 Then
                Return tlstWMS_StockRevaluationList(0)
            Else
                Return New cls_WMS_StockRevaluation
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Assigns an empty list to the function name first, so an exception still returns an empty
    ''' list rather than Nothing. Set bIncludeNeedsDistribution to have each item's
    ''' NeedsDistribution flag filled from the join.
    ''' </summary>
    Public Shared Function GetWMS_StockRevaluationList(sSearchClause As String, typConnection As IConnectionVars, Optional bIncludeNeedsDistribution As Boolean = False) As List(Of cls_WMS_StockRevaluation)
        GetWMS_StockRevaluationList = New List(Of cls_WMS_StockRevaluation)
        Try
            Dim sSql As String = GetSQL_WMS_StockRevaluation(typConnection, sSearchClause, bIncludeNeedsDistribution)
            GetWMS_StockRevaluationList = Populate_WMS_StockRevaluationList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
