' Reads, writes and recalculates the cost-detail rows of a purchase order, and keeps them in step
' across the PurchaseOrderCostDetail table, a grid-style DataView and the order's
' PurchaseOrderCostDetails list. SQL text is built by string concatenation and run through the
' connector. Select results are mapped onto cls_PurchaseOrderCostDetail objects, and inserts and
' updates each run in their own transaction. InitialiseCosts fills the view from PARAM cost
' definitions and templates, then hands it to RecalcCosts. RecalcCosts computes each row's basis
' and result from the order's lines and extra charges, then rebuilds the order's list from the
' view. Every method takes an IConnectionVars for database access and error reporting.
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds only Shared functions and keeps no state of its own. Results pass between calls through
''' the cls_PurchaseOrder and DataView arguments, several of which are passed ByRef and changed in
''' place.
''' </summary>
Public Class clsPurchaseOrderCostDetail
    ''' <summary>
    ''' Populates PurchaseOrderCostDetail object from dataset
    ''' </summary>
    ''' <param name="dtsDataset">PurchaseOrderCostDetail Dataset</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <param name="iRow">index of row within dataset</param>
    ''' <returns></returns>
    Public Shared Function Populate_PurchaseOrderCostDetail(ByVal dtsDataset As DataSet,
                                               ByVal typConnection As IConnectionVars,
                                               Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderCostDetail
        ' A new object is returned even when nothing is read, so callers get default field values
        ' rather than Nothing when the dataset has no rows or the read fails.
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Try
            Dim eErrorType As LANTAVIA.Enums.TrueFalseErrorType
            ' Row iRow is read only when the check returns Success. Error is reported in the Else
            ' branch, and any other result returns the default object untouched.
            eErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eErrorType <> LANTAVIA.Enums.TrueFalseErrorType.Error Then
                If eErrorType = LANTAVIA.Enums.TrueFalseErrorType.Success Then
                    Dim dtrRow As DataRow
                    ' iRow must lie within the first table's row count; an index out of range
                    ' throws, is reported by the Catch, and the default object is returned.
                    dtrRow = dtsDataset.Tables(0).Rows(iRow)
                    With typPurchaseOrderCostDetail
                        ' Each field is cast straight from the row object, so a DBNull in any
                        ' column throws, and fields set before that column keep their values in
                        ' the returned object. The underscore fields come from the joined PARAM
                        ' columns aliased in GetSQL_PurchaseOrderCostDetail, which wraps them in
                        ' isnull.
                        .ID = dtrRow.Item("ID")
                        .PurchaseOrderID = dtrRow.Item("PurchaseOrderID")
                        .PurchaseOrderLineID = dtrRow.Item("PurchaseOrderLineID")
                        .PurchaseCostID = dtrRow.Item("PurchaseCostID")
                        .PurchaseCostMethodID = dtrRow.Item("PurchaseCostMethodID")
                        .CostMethodENum = dtrRow.Item("CostMethodEnum")
                        .CostLevel = dtrRow.Item("CostLevel")
                        .CostBasis = dtrRow.Item("CostBasis")
                        .Rate1 = dtrRow.Item("Rate1")
                        .Rate1IsPercent = dtrRow.Item("Rate1IsPercent")
                        .Rate2Multiply = dtrRow.Item("Rate2Multiply")
                        .Rate3Divide = dtrRow.Item("Rate3Divide")
                        .CostResult = dtrRow.Item("CostResult")
                        .Active = dtrRow.Item("Active")
                        ._CostCode = dtrRow.Item("_CostCode")
                        ._CostDescription = dtrRow.Item("_CostDescription")
                        ._CostMethodCode = dtrRow.Item("_CostMethodCode")
                        ._CostMethodDescription = dtrRow.Item("_CostMethodDescription")
                        ._DisplaySequence = dtrRow.Item("_DisplaySequence")
                        ._CostRate1Des = dtrRow.Item("_CostRate1Des")
                        ._CostRate2Des = dtrRow.Item("_CostRate2Des")
                        ._CostRate3Des = dtrRow.Item("_CostRate3Des")

                    End With
                End If
            Else
                ' GetErrorException supplies the error the connector stored, so the report carries
                ' the database failure rather than a local exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderCostDetail
    End Function

    ''' <summary>
    ''' updates PurchaseOrderCostDetail table
    ''' </summary>
    ''' <param name="typPurchaseOrderCostDetail">object equivalent to PurchaseOrderCostDetail</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <returns></returns>
    Public Shared Function UpdatePurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typConnection As IConnectionVars) As Boolean
        ' bSuccess ends True only when both the statement and the commit succeed; a False from
        ' either step leads to a rollback and a report.
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Each call opens and ends its own transaction, so a row written here is committed
            ' separately from any other row saved in the same batch.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_PurchaseOrderCostDetail(typPurchaseOrderCostDetail, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit result replaces the execution result, so a failed commit is handled
            ' exactly like a failed statement.
            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception raised after BeginTransaction still rolls back before it is reported,
            ' so the transaction opened above is ended on this path too.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Inserts PurchaseOrderCostDetail to table
    ''' </summary>
    ''' <param name="typPurchaseOrder">object equivalent to PurchaseOrder</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <returns>bool true if created successfully, false if not</returns>
    Public Shared Function InsertPurchaseOrderCostDetail_List(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars)
        Dim IsSuccess As Boolean
        Dim sSQL As String
        Dim dstCostDetail As DataSet

        Try
            'First set all costdetails relating to Po to be inactive , then set them to active for those in list
            'NB this is because when PoLines been processed
            sSQL = ""
            ' Works as mark and sweep over order-level rows (PurchaseOrderLineID 0) for this
            ' order. All of them are first marked inactive. Matched items are then reactivated by
            ' update, new ones are inserted as active, and whatever is still inactive at the end
            ' is deleted. Rows tied to a purchase order line are never touched.
            sSQL = "UPDATE PurchaseOrderCostDetail Set Active = 0 WHERE "
            sSQL = sSQL & " PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = sSQL & " AND PurchaseOrderLineID = 0 "
            IsSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Each item in the order's list is changed in place: its order ID, line ID, Active
            ' flag and possibly its ID are overwritten before it is saved.
            For Each clsCost As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails

                ' Items with no cost ID are neither saved nor matched to a stored row, so they
                ' leave nothing behind after the final delete.
                If clsCost.PurchaseCostID > 0 Then
                    ' The empty Then branch skips an item whose method enum is positive while both
                    ' Rate1 and CostResult are zero. Such an item is not reactivated, so its
                    ' stored copy is removed by the final delete. An enum of 0, or a nonzero rate
                    ' or result, lets the item be saved.
                    If clsCost.CostMethodENum > 0 AndAlso (clsCost.Rate1 = 0 And clsCost.CostResult = 0) Then
                    Else
                        clsCost.PurchaseOrderID = typPurchaseOrder.ID
                        clsCost.PurchaseOrderLineID = 0
                        clsCost.Active = YesNoType.Yes

                        ' Looks for the stored row with the same order and cost ID that the first
                        ' UPDATE just made inactive. If one is found, its ID is adopted, so the
                        ' item updates that row instead of inserting a second one.
                        sSQL = "SELECT ID from PurchaseOrderCostDetail WHERE "
                        sSQL = sSQL & " PurchaseOrderID = " & clsCost.PurchaseOrderID
                        sSQL = sSQL & " AND PurchaseCostID = " & clsCost.PurchaseCostID
                        sSQL = sSQL & " AND PurchaseOrderLineID = 0 "
                        sSQL = sSQL & " AND Active = 0 "

                        dstCostDetail = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dstCostDetail) = TrueFalseErrorType.Success Then
                            ' Only the first match is used; if several stored rows share the cost
                            ' ID, the others stay inactive and are deleted below.
                            If dstCostDetail.Tables(0).Rows(0).Item(0) > 0 Then
                                clsCost.ID = dstCostDetail.Tables(0).Rows(0).Item(0)

                            End If
                        End If

                        ' An item that already carried an ID is updated even when the lookup finds
                        ' nothing; only an ID of 0 leads to an insert.
                        If clsCost.ID > 0 Then
                            ' The Boolean results of the single-row update and insert are not
                            ' collected; the function's return value comes from the ExecSQL calls
                            ' only.
                            UpdatePurchaseOrderCostDetail(clsCost, typConnection)
                        Else
                            InsertPurchaseOrderCostDetail(clsCost, typConnection)
                        End If
                    End If
                End If
            Next
            ' Removes order-level rows the loop did not reactivate, meaning costs no longer in the
            ' list and items skipped by the zero-rate rule.
            sSQL = "DELETE from PurchaseOrderCostDetail WHERE Active = 0 AND "
            sSQL = sSQL & " PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = sSQL & " AND PurchaseOrderLineID = 0 "

            IsSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception

        End Try

        ' Returns the result of the final DELETE. If an exception stops the sequence, it returns
        ' the result of the last ExecSQL that finished, or False if none did.
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Inserts PurchaseOrderCostDetail to table
    ''' </summary>
    ''' <param name="typPurchaseOrderCostDetail">object equivalent to PurchaseOrderCostDetail</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <returns>bool true if created successfully, false if not</returns>
    Public Shared Function InsertPurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typConnection As IConnectionVars) As Boolean
        ' Same pattern as UpdatePurchaseOrderCostDetail: one transaction per row, with the commit
        ' result deciding success.
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_PurchaseOrderCostDetail(typPurchaseOrderCostDetail, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' On this path the connector's stored error is cleared after reporting, so a later
                ' GetErrorException call does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' inserts record to PurchaseOrderCostDetail table
    ''' </summary>
    ''' <param name="typPurchaseOrderCostDetail">object equivalent to PurchaseOrderCostDetail</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <returns>SQL Script</returns>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderCostDetail
                ' The column list and the VALUES list must stay in the same order. ID is not part
                ' of the insert. Each value is concatenated using Visual Basic's default string
                ' conversion of the field.
                sSQL = " INSERT INTO [PurchaseOrderCostDetail] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [PurchaseOrderID] "
                sSQL = sSQL & ", [PurchaseOrderLineID] "
                sSQL = sSQL & ", [PurchaseCostID] "
                sSQL = sSQL & ", [PurchaseCostMethodID] "
                sSQL = sSQL & ", [CostMethodENum] "
                sSQL = sSQL & ", [CostLevel] "
                sSQL = sSQL & ", [CostBasis] "
                sSQL = sSQL & ", [Rate1] "
                sSQL = sSQL & ", [Rate1IsPercent] "
                sSQL = sSQL & ", [Rate2Multiply] "
                sSQL = sSQL & ", [Rate3Divide] "
                sSQL = sSQL & ", [CostResult] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .PurchaseOrderID
                sSQL = sSQL & ", " & .PurchaseOrderLineID
                sSQL = sSQL & ", " & .PurchaseCostID
                sSQL = sSQL & ", " & .PurchaseCostMethodID
                sSQL = sSQL & ", " & .CostMethodENum
                sSQL = sSQL & ", " & .CostLevel
                sSQL = sSQL & ", " & .CostBasis
                sSQL = sSQL & ", " & .Rate1
                sSQL = sSQL & ", " & .Rate1IsPercent
                sSQL = sSQL & ", " & .Rate2Multiply
                sSQL = sSQL & ", " & .Rate3Divide
                sSQL = sSQL & ", " & .CostResult
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text becomes an EXEC LogCriticalError call naming this
            ' function, so a caller that executes the result runs that procedure instead of a
            ' partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' updates record in PurchaseOrderCostDetail table
    ''' </summary>
    ''' <param name="typPurchaseOrderCostDetail">object equivalent to PurchaseOrderCostDetail</param>
    ''' <param name="typConnection">Parameters needed for accessing the DB
    '''                             (An object that implements the IConnectionVars interface is expected)</param>
    ''' <returns>SQL Script</returns>
    Public Shared Function GetSQL_Update_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPurchaseOrderCostDetail
                ' Every column except ID is overwritten from the object, so fields the object
                ' never loaded reset the stored values. The row is found by the object's ID.
                sSQL = " UPDATE [PurchaseOrderCostDetail] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL = sSQL & ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                sSQL = sSQL & ", [PurchaseCostID] = " & .PurchaseCostID
                sSQL = sSQL & ", [PurchaseCostMethodID] = " & .PurchaseCostMethodID
                sSQL = sSQL & ", [CostMethodENum] = " & .CostMethodENum
                sSQL = sSQL & ", [CostLevel] = " & .CostLevel
                sSQL = sSQL & ", [CostBasis] = " & .CostBasis
                sSQL = sSQL & ", [Rate1] = " & .Rate1
                sSQL = sSQL & ", [Rate1IsPercent] = " & .Rate1IsPercent
                sSQL = sSQL & ", [Rate2Multiply] = " & .Rate2Multiply
                sSQL = sSQL & ", [Rate3Divide] = " & .Rate3Divide
                sSQL = sSQL & ", [CostResult] = " & .CostResult
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            ' Same fallback text as the insert builder, so the caller still gets an executable
            ' statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    '''   Delete PurchaseOrderCostDetail 
    ''' </summary>
    ''' <returns>SQL Script</returns>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostDetail(ByVal typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Targets one row by ID; an object with ID 0 produces a statement that matches only a
            ' row whose ID is 0.
            sSQL = " DELETE [PurchaseOrderCostDetail] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typPurchaseOrderCostDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the joins, whose text ends with a space. It must
    ''' therefore be a complete clause such as WHERE or ORDER BY. An empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostDetail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  PurchaseOrderCostDetail.[ID] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[PurchaseOrderID] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[PurchaseOrderLineID] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[PurchaseCostID] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[PurchaseCostMethodID] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[CostMethodENum] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[CostLevel] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[CostBasis] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[Rate1] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[Rate1IsPercent] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[Rate2Multiply] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[Rate3Divide] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[CostResult] "
            sSQL = sSQL & ", PurchaseOrderCostDetail.[Active] "
            ' The LEFT JOINs keep detail rows whose cost or method ID has no PARAM entry. isnull
            ' turns those missing lookups into empty text or 0, which
            ' Populate_PurchaseOrderCostDetail needs because it casts these columns without null
            ' checks.
            sSQL = sSQL & ", isnull(P_COST.Code, '') as _CostCode"
            sSQL = sSQL & ", isnull(P_COST.Description, '') as _CostDescription"
            sSQL = sSQL & ", isnull(P_COSTM.Code, '') as _CostMethodCode"
            sSQL = sSQL & ", isnull(P_COSTM.Description, '') as _CostMethodDescription"
            ' _DisplaySequence comes from the cost PARAM's NumField3 and the three rate labels
            ' from TextField1 to TextField3, the same columns InitialiseCosts reads when it adds
            ' new rows.
            sSQL = sSQL & ", isnull(P_COST.NumField3,0) as _DisplaySequence"
            sSQL = sSQL & ", isnull(P_COST.TextField1, '') as _CostRate1Des"
            sSQL = sSQL & ", isnull(P_COST.TextField2, '') as _CostRate2Des"
            sSQL = sSQL & ", isnull(P_COST.TextField3, '') as _CostRate3Des"
            sSQL = sSQL & " FROM [PurchaseOrderCostDetail] "
            sSQL = sSQL & " LEFT JOIN PARAM AS P_COST ON P_COST.ID = PurchaseOrderCostDetail.PurchaseCostID "
            sSQL = sSQL & " LEFT JOIN PARAM AS P_COSTM ON P_COSTM.ID = PurchaseOrderCostDetail.PurchaseCostMethodID "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload; an unmatched ID yields a
    ''' default object, not Nothing.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail(ByVal lPurchaseOrderCostDetailID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderCostDetail
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Try
            typPurchaseOrderCostDetail = GetPurchaseOrderCostDetail(" WHERE [ID] = " & lPurchaseOrderCostDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetail
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped; further matches are ignored.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderCostDetail
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearchClause)
            typPurchaseOrderCostDetail = Populate_PurchaseOrderCostDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetail
    End Function

    ''' <summary>
    ''' The result of the Populate call is thrown away. It only surfaces an Error status or a read
    ''' failure through the handler, and the dataset is returned as fetched.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail_Dataset(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As DataSet
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Dim dtsDataset As New DataSet
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Populate_PurchaseOrderCostDetail(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDataset
    End Function

    ''' <summary>
    ''' Replaces the order's cost list with every stored row for its ID, whatever its Active flag or
    ''' line ID. The function returns True on every path, so failures show only through the handler.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetail_List(ByRef typPurchaseOrder As cls_PurchaseOrder,
                                                           ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = True
        Dim iCount As Integer = -1
        Dim sSQL As String
        Dim sSearchClause As String
        Dim dtsDatset As DataSet
        Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
        Try
            sSearchClause = "WHERE PurchaseOrderID = " & typPurchaseOrder.ID
            sSQL = ""
            sSQL = GetSQL_PurchaseOrderCostDetail(typConnection, sSearchClause)
            dtsDatset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The list is cleared only after the query has returned. A failure while building or
            ' running the query leaves the previous list intact, while a failure inside the loop
            ' leaves it partly filled.
            typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            iCount = -1
            For Each dr As DataRow In dtsDatset.Tables(0).Rows
                iCount += 1
                ' iCount follows the position of dr, so Populate reads the same row by index; each
                ' call creates a fresh object.
                typPurchaseOrderCostDetail = Populate_PurchaseOrderCostDetail(dtsDatset, typConnection, iCount)
                typPurchaseOrder.PurchaseOrderCostDetails.Add(typPurchaseOrderCostDetail)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Recomputes CostBasis, CostResult and _CostPerUnit in the rows of dtvCosts' table from the
    ''' order's lines and extra charges, then rebuilds the order's cost list from the processed
    ''' rows. An iRow of -1 processes every row. An iRow of 0 or more processes only that row and
    ''' returns at the next one, so the list then holds only that row. Returns an empty string on
    ''' every path.
    ''' </summary>
    Public Shared Function RecalcCosts(ByRef typPurchaseOrder As cls_PurchaseOrder,
                                       ByRef dtvCosts As DataView, iRow As Integer,
                                       typConnection As IConnectionVars) As String
        Dim sDefault As String = ""

        Try
            Dim decTotalCostOfGoods As Decimal = 0.0
            Dim dec1LineExtendedCost As Decimal = 0.0
            Dim decTotalNonArticleCharges As Decimal = 0.0
            Dim decTotalOtherCharges As Decimal = 0.0
            Dim iProdLines As Integer = 0
            Dim dec1LineQty As Decimal = 0.0
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dec1LineWeight As Decimal = 0.0
            Dim dec1LineVolume As Decimal = 0.0
            Dim dec1LineLength As Decimal = 0.0
            Dim dec1LineCost As Decimal = 0.0
            Dim iRowCount As Integer = 0
            Dim iProdLineCount As Integer = 0
            ' Running totals of rounded CostResult per CostLevel, indexes 0 to 30;
            ' PercentOfpreviousLevels rows add up the entries below their own level.
            Dim arrDecCostLevels(30) As Decimal
            Dim iLevel As Integer = 0
            Dim iDecCount As Integer = 0
            Dim decLevelCostBasis As Decimal = 0.0
            Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
            ' With no view supplied, the order's list is turned into a new table whose columns are
            ' the public fields of cls_PurchaseOrderCostDetail; the list is first loaded from the
            ' database if empty. The ByRef parameter hands this new view back to the caller.
            If IsNothing(dtvCosts) Then
                If typPurchaseOrder.PurchaseOrderCostDetails.Count = 0 Then
                    GetPurchaseOrderCostDetail_List(typPurchaseOrder, typConnection)
                End If
                Dim dtlist As New DataTable
                dtlist = ConvertListToDataTable(Of cls_PurchaseOrderCostDetail)(typPurchaseOrder.PurchaseOrderCostDetails)
                dtvCosts = New DataView(dtlist)
            End If

            ' The list is emptied here and refilled row by row at the end of the loop below, so
            ' after this call the order's costs match the view.
            typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            iProdLineCount = dtvCosts.Count
            If dtvCosts.Count > 0 Then
                iProdLineCount = 0
                For Each dr As DataRow In dtvCosts.Table.Rows
                    If Not IsDBNull(dr("PurchaseCostID")) Then
                        If dr("PurchaseCostID") > 0 Then iProdLineCount = iProdLineCount + 1
                    End If
                Next
            End If
            ' An empty view is filled from PARAM and templates without a recalculation. Passing
            ' True stops InitialiseCosts from calling back into RecalcCosts, because the loop
            ' below recalculates anyway. For an order with ID 0 no rows are added.
            If dtvCosts.Count = 0 Then
                InitialiseCosts(typPurchaseOrder, dtvCosts, Nothing, typConnection, True)
            End If

            ' One pass over the lines collects the bases: goods cost from LocalExtendedCost, the
            ' line count, and the totals of quantity, weight, volume and length. Quantity is
            ' QtyReceived when it is nonzero, otherwise QtyOrdered. Weight, volume and length
            ' multiply that quantity by the unit values of the line's ProductUOMID. Example: a
            ' line ordered 10, received 0, with unit weight 2.5 adds 10 units and 25 weight.
            For Each clsLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                ' One database lookup is made per order line.
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(clsLine.ProductUOMID, typConnection)
                dec1LineExtendedCost = clsLine.LocalExtendedCost
                decTotalCostOfGoods = decTotalCostOfGoods + dec1LineExtendedCost
                iProdLines = iProdLines + 1
                If clsLine.QtyReceived = 0 Then
                    dec1LineQty = dec1LineQty + clsLine.QtyOrdered
                    dec1LineWeight = dec1LineWeight + clsLine.QtyOrdered * typProdAltUOM.Weight
                    dec1LineVolume = dec1LineVolume + clsLine.QtyOrdered * typProdAltUOM.Volume
                    dec1LineLength = dec1LineLength + clsLine.QtyOrdered * typProdAltUOM.Length
                Else
                    dec1LineQty = dec1LineQty + clsLine.QtyReceived
                    dec1LineWeight = dec1LineWeight + clsLine.QtyReceived * typProdAltUOM.Weight
                    dec1LineVolume = dec1LineVolume + clsLine.QtyReceived * typProdAltUOM.Volume
                    dec1LineLength = dec1LineLength + clsLine.QtyReceived * typProdAltUOM.Length
                End If
            Next
            ' Goods cost is rounded to two decimals once, after summing; the other totals stay
            ' unrounded.
            decTotalCostOfGoods = Math.Round(decTotalCostOfGoods, 2)

            ' Charges with a ChargeID above zero form the non-article total used by ExtChargeTotal
            ' and PercentofTotalCost; the others are summed separately.
            For Each clsExtraCharge As cls_PurchaseOrderExtraCharges In typPurchaseOrder.PurchaseOrderExtraCharges
                If clsExtraCharge.ChargeID > 0 Then
                    decTotalNonArticleCharges = decTotalNonArticleCharges + (clsExtraCharge.LocalChargeTotal)
                Else
                    decTotalOtherCharges = decTotalOtherCharges + (clsExtraCharge.LocalChargeTotal)
                End If
            Next
            iRowCount = -1

            ' Walks the underlying table rows in their stored order, not the view's sort or
            ' filter, so the level totals build up in table order.
            For Each dr As DataRow In dtvCosts.Table.Rows
                iRowCount = iRowCount + 1

                ' Example with iRow 2: rows 0 and 1 are skipped, row 2 is recalculated, and
                ' reaching row 3 returns at once. Skipped rows add nothing to the level totals.
                If iRow >= 0 Then
                    If iRowCount > iRow Then
                        Return ""
                    ElseIf iRowCount < iRow Then
                        Continue For
                    End If
                End If

                ' Rows whose cost ID is null or 0 are neither recalculated nor copied back into
                ' the order's list.
                If Not IsDBNull(dr("PurchaseCostID")) Then
                    If dr("PurchaseCostID") <> 0 Then
                        'If we are passing compressed PO here we must populate the DR with 0's - since a blank DR for assigning value wont work.
                        If IsDBNull(dr("CostMethodENum")) = True Then
                            ' A missing method also resets CostLevel, which decides the level
                            ' total this row adds to.
                            dr("CostMethodENum") = 0
                            dr("CostLevel") = 0
                        End If
                        ' Null rates and results become 0, so the arithmetic below and the zero
                        ' checks on the multiplier and divisor work on numbers.
                        If IsDBNull(dr("Rate1")) = True Then dr("Rate1") = 0
                        If IsDBNull(dr("Rate1IsPercent")) = True Then dr("Rate1IsPercent") = 0
                        If IsDBNull(dr("Rate2Multiply")) = True Then dr("Rate2Multiply") = 0
                        If IsDBNull(dr("Rate3Divide")) = True Then dr("Rate3Divide") = 0
                        If IsDBNull(dr("CostResult")) = True Then dr("CostResult") = 0

                        ' Each case sets CostBasis and a raw CostResult. Rate2Multiply and
                        ' Rate3Divide are applied after the Select for every method.
                        Select Case dr("CostMethodENum")
                            Case ePurchaseCostMethod.ExtCostofItemsFromPO
                                ' The basis is passed through as the result, and clearing the
                                ' rates stops the multiply and divide steps from changing it.
                                ' Example: goods totalling 1234.50 give a result of 1234.50.
                                dr("CostBasis") = decTotalCostOfGoods
                                dr("Rate1") = 0
                                dr("Rate2Multiply") = 0
                                dr("Rate3Divide") = 0
                                dr("CostResult") = dr("CostBasis")

                            Case ePurchaseCostMethod.ExtChargeTotal
                                ' Same pass-through as above, using the non-article charge total:
                                ' charges of 200 give a result of 200.
                                dr("CostBasis") = decTotalNonArticleCharges
                                dr("Rate1") = 0
                                dr("Rate2Multiply") = 0
                                dr("Rate3Divide") = 0
                                dr("CostResult") = dr("CostBasis")

                            ' Nothing is changed here, so the row keeps its current basis and
                            ' result, and the multiply and divide steps below still apply to that
                            ' result.
                            Case ePurchaseCostMethod.TotalCost

                            Case ePurchaseCostMethod.PercentOfCostOfGoods
                                ' Rate1 is a percentage of goods cost: a basis of 1000 with Rate1
                                ' 5 gives 1000 × 0.05 = 50.
                                dr("CostBasis") = decTotalCostOfGoods
                                dr("CostResult") = dr("CostBasis") * (dr("Rate1") * 0.01)

                            Case ePurchaseCostMethod.PercentofTotalCost
                                ' The basis is goods plus non-article charges: 1000 + 200 with
                                ' Rate1 10 gives 120.
                                dr("CostBasis") = decTotalCostOfGoods + decTotalNonArticleCharges
                                dr("CostResult") = dr("CostBasis") * (dr("Rate1") * 0.01)

                            Case ePurchaseCostMethod.PercentOfpreviousLevels
                                ' Adds up the totals of every level below this row's CostLevel.
                                ' Example: level 0 rows totalling 100 and level 1 rows totalling
                                ' 20 give a level 2 row a basis of 120, and Rate1 10 then gives
                                ' 12. A CostLevel of 0 gives a basis of 0. Only rows already
                                ' processed in this pass count.
                                decLevelCostBasis = 0
                                iDecCount = dr("CostLevel") - 1
                                If iDecCount >= 0 Then
                                    For iLevel = 0 To iDecCount
                                        decLevelCostBasis = decLevelCostBasis + arrDecCostLevels(iLevel)
                                    Next
                                End If
                                dr("CostBasis") = decLevelCostBasis
                                dr("CostResult") = dr("CostBasis") * (dr("Rate1") * 0.01)

                            Case ePurchaseCostMethod.FlatRate
                                ' The basis is fixed at 1 and the result is Rate1; with the
                                ' percent flag set, a Rate1 of 150 becomes 1.5.
                                dr("CostBasis") = 1
                                dr("CostResult") = dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case ePurchaseCostMethod.NumOfLines
                                ' Rate1 is charged per line: 3 lines at 20 give 60, or 0.6 when
                                ' Rate1IsPercent is Yes.
                                dr("CostBasis") = iProdLines
                                dr("CostResult") = dr("CostBasis") * dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case ePurchaseCostMethod.Qty
                                ' Rate1 is charged per unit of quantity: 13 units at 2 give 26.
                                dr("CostBasis") = dec1LineQty
                                dr("CostResult") = dr("CostBasis") * dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case ePurchaseCostMethod.Weight
                                ' The same per-unit rule applies to total weight here, and to
                                ' volume and length in the next two cases.
                                dr("CostBasis") = dec1LineWeight
                                dr("CostResult") = dr("CostBasis") * dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case ePurchaseCostMethod.Volume
                                dr("CostBasis") = dec1LineVolume
                                dr("CostResult") = dr("CostBasis") * dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case ePurchaseCostMethod.Length
                                dr("CostBasis") = dec1LineLength
                                dr("CostResult") = dr("CostBasis") * dr("Rate1")
                                If dr("Rate1IsPercent") = YesNoType.Yes Then dr("CostResult") = dr("CostResult") * 0.01

                            Case Else
                                ' Any method value not listed zeroes the row, so it adds nothing
                                ' to its level total.
                                dr("CostBasis") = 0
                                dr("Rate1") = 0
                                dr("Rate2Multiply") = 0
                                dr("Rate3Divide") = 0
                                dr("CostResult") = 0
                        End Select

                        ' A zero multiplier or divisor means the step is not used, which also
                        ' keeps the divide from running on zero. Example: a raw result of 50 with
                        ' Rate2Multiply 2 and Rate3Divide 3 gives 100 / 3 = 33.333…
                        If dr("Rate2Multiply") <> 0 Then
                            dr("CostResult") = dr("CostResult") * dr("Rate2Multiply")
                        End If
                        If dr("Rate3Divide") <> 0 Then
                            dr("CostResult") = dr("CostResult") / dr("Rate3Divide")
                        End If

                        ' The unrounded value feeds the per-unit figure while the row stores two
                        ' decimals: 33.333… is stored as 33.33, and over 10 units the per-unit
                        ' cost is 3.33.
                        dec1LineCost = dr("CostResult")
                        dr("CostResult") = Math.Round(dec1LineCost, 2)
                        ' With no quantity, the per-unit column is set to the text 0.00 so that no
                        ' division by zero occurs.
                        If dec1LineQty = 0 Then
                            dr("_CostPerUnit") = "0.00"
                        Else
                            dr("_CostPerUnit") = Math.Round(dec1LineCost / dec1LineQty, 2)
                        End If
                        ' The rounded result is added to its level's total. A CostLevel outside 0
                        ' to 30 throws inside the inner Try, so the row is still copied into the
                        ' list but adds to no level.
                        iLevel = dr("CostLevel")
                        Try
                            arrDecCostLevels(iLevel) += dr("CostResult")
                        Catch ex As Exception

                        End Try

                        ' Appends a new object built from this row to the order's list, so the
                        ' list follows table order.
                        Populate_PurchaseOrderCostDetail_inPurchaseOrderClass(typPurchaseOrder, dr, typConnection)
                    End If
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sDefault

    End Function

    ''' <summary>
    ''' Fills the view with the purchase-cost definitions that apply to the order, then recalculates
    ''' unless bDoNotCalcCosts is True. If the order already has cost details and no template is
    ''' given, those details are loaded into the view and recalculated instead. Passing a template
    ''' clears the view and list first, so the template's costs replace them. Returns False when the
    ''' order has no ID or loading its existing details fails; otherwise it returns True.
    ''' </summary>
    Public Shared Function InitialiseCosts(ByRef typPurchaseOrder As cls_PurchaseOrder,
                                           ByRef dtvCosts As DataView,
                                           ByVal typTemplateSelected As cls_PurchaseOrderCostDetailTemplate,
                                           ByVal typConnection As IConnectionVars,
                                           Optional ByVal bDoNotCalcCosts As Boolean = False) As Boolean
        Dim IsSuccess As Boolean = True
        Try
            Dim dtbCosts As DataSet
            ' The ID of the Yes value; without a template it is matched against PARAM NumField7 to
            ' pick which costs are included.
            Dim lValueRemoveCostId As Long = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
            Dim sSQL As String = ""
            Dim sSearchClause As String
            sSearchClause = " WHERE PurchaseOrderID = " & typPurchaseOrder.ID
            Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
            Dim iCount As Integer = 0
            Dim bTemplateExists As Boolean = False
            Dim sTemplateCostIDs As String = ""
            Dim clsTemplate As New cls_PurchaseOrderCostDetailTemplate

            'First we have to initialise typPurchaseOrderCostDetail with POid
            If typPurchaseOrder.ID = 0 Then Return False

            'If user has not selected a Template - we still want to see defaults for this PO
            clsTemplate.ProductID = 0

            'If user has PO-line and selected a template - we default to the PO-line combination
            If typPurchaseOrder.PurchaseOrderLines.Count > 0 Then
                ' Without a selected template, the first order line's product and package type,
                ' together with the order's supplier, incoterm and order type, form the key used
                ' to look up template rates for new orders.
                clsTemplate.ProductID = typPurchaseOrder.PurchaseOrderLines(0).ProductID
                clsTemplate.PackageTypeID = typPurchaseOrder.PurchaseOrderLines(0).PackageTypeID
            End If
            clsTemplate.SupplierID = typPurchaseOrder.SupplierID
            clsTemplate.IncotermID = typPurchaseOrder.IncotermID
            clsTemplate.OrderTypeID = typPurchaseOrder.OrderTypeID

            ' A selected template replaces every part of that key.
            If Not IsNothing(typTemplateSelected) Then
                bTemplateExists = True
                clsTemplate.ProductID = typTemplateSelected.ProductID
                clsTemplate.SupplierID = typTemplateSelected.SupplierID
                clsTemplate.IncotermID = typTemplateSelected.IncotermID
                clsTemplate.OrderTypeID = typTemplateSelected.OrderTypeID
                clsTemplate.PackageTypeID = typTemplateSelected.PackageTypeID

                ' Clearing both makes the Count check below false, so the template path always
                ' rebuilds from PARAM.
                dtvCosts.Table.Rows.Clear()
                typPurchaseOrder.PurchaseOrderCostDetails.Clear()
            End If

            Try
                ' Existing details are copied into the view's current table, keeping its columns;
                ' ConvertListToDataTable clears that table in place before filling it.
                If typPurchaseOrder.PurchaseOrderCostDetails.Count > 0 Then
                    Dim dtlist As New DataTable
                    dtlist = ConvertListToDataTable(Of cls_PurchaseOrderCostDetail)(typPurchaseOrder.PurchaseOrderCostDetails, dtvCosts.Table)
                    dtvCosts.Table = dtlist
                    RecalcCosts(typPurchaseOrder, dtvCosts, -1, typConnection)
                    Return True
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try

            If bTemplateExists = True Then
                ' Collects the cost IDs listed for the selected template's exact key into a
                ' comma-separated list for the IN clause below; for example, rows 12 and 15 give
                ' "12, 15".
                sSQL = "select PurchaseCostID from PurchaseOrderCostDetailTemplate where ProductID = " & typTemplateSelected.ProductID
                sSQL = sSQL & " and SupplierID = " & typTemplateSelected.SupplierID
                sSQL = sSQL & " and IncotermID = " & typTemplateSelected.IncotermID
                sSQL = sSQL & " and OrderTypeID = " & typTemplateSelected.OrderTypeID
                sSQL = sSQL & " and PackageTypeID = " & typTemplateSelected.PackageTypeID

                dtbCosts = typConnection.dbcConnector.GetDataSet(sSQL)
                sTemplateCostIDs = ""

                For Each dr As DataRow In dtbCosts.Tables(0).Rows
                    ' A separator is added only when text is already there, so the list never
                    ' starts with a comma.
                    If sTemplateCostIDs > "" Then sTemplateCostIDs = sTemplateCostIDs & ", "
                    sTemplateCostIDs = sTemplateCostIDs & dr("PurchaseCostID")
                Next
            End If

            ' Each PURCHASE_COST PARAM row is joined to its method PARAM through NumField1, and to
            ' this order's stored detail for that cost if one exists. PO_CostID and
            ' PO_PurchaseOrderID are 0 when there is no stored detail.
            sSQL = "SELECT Isnull(PO_Cost.ID, 0) As PO_CostID, P_Cost.*" 'Params
            sSQL = sSQL & ", isnull(P_Method.NumField1, 0) As CostMethodENum " 'Methods Params
            sSQL = sSQL & ", Isnull(PO_Cost.PurchaseOrderID, 0) As PO_PurchaseOrderID "
            sSQL = sSQL & ", isnull(P_Method.ID, 0) As P_MethodID, isnull(P_Method.Code,'') as P_MethodCode "
            sSQL = sSQL & ", isnull(P_Method.Description,'') as P_MethodDescription "
            sSQL = sSQL & " From Param P_Cost  " & vbCrLf
            sSQL = sSQL & " LEFT JOIN param P_Method on P_Method.ID = P_Cost.NumField1 "
            sSQL = sSQL & " LEFT JOIN PurchaseOrderCostDetail PO_Cost on PO_Cost.PurchaseOrderID = " & typPurchaseOrder.ID & " AND PO_Cost.PurchaseCostID = P_Cost.ID " & vbCrLf
            sSQL = sSQL & " WHERE P_Cost.PARAM = 'PURCHASE_COST' " & vbCrLf
            ' Costs whose method NumField1 is below zero are always selected. Any other cost
            ' qualifies through the template's ID list, or, without a template, through NumField7
            ' matching the Yes ID.
            sSQL = sSQL & " and  ( P_Method.NumField1 < 0 "
            If bTemplateExists = True Then
                sSQL = sSQL & " OR P_Cost.ID IN (" & sTemplateCostIDs & ")"
            Else
                sSQL = sSQL & " OR P_Cost.NumField7 = " & lValueRemoveCostId
            End If
            sSQL = sSQL & ")" 'close Or For the flagfield If not default
            ' Rows are sorted by method value, then by NumField2 (copied into CostLevel), then by
            ' NumField3 (the display sequence); this sets the row order RecalcCosts walks.
            sSQL = sSQL & " Order by P_Method.NumField1, P_Cost.NumField2, P_Cost.NumField3"

            dtbCosts = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim bPOEmpty As Boolean = False

            ' When the view starts empty, every selected cost is added; otherwise only new costs
            ' pass the test below and are appended to what is already there.
            If dtvCosts.Table.Rows.Count = 0 Then bPOEmpty = True

            For Each dr As DataRow In dtbCosts.Tables(0).Rows
                ' With a non-empty view, a cost is skipped if it already has a stored detail row
                ' or if its method value is zero or more.
                If (dr("PO_CostID") = 0 And dr("CostMethodENum") < 0) Or bPOEmpty Then
                    ' One object is reused for every row. Each field is reassigned before its
                    ' values are copied into a new view row, so nothing carries over from the
                    ' previous row.
                    With typPurchaseOrderCostDetail
                        .ID = 0

                        .CostMethodENum = dr("CostMethodENum")
                        .PurchaseCostID = dr("ID")
                        .PurchaseCostMethodID = dr("P_MethodID")

                        .PurchaseOrderID = typPurchaseOrder.ID
                        .PurchaseOrderLineID = 0
                        ' The default level, rates and percent flag come from the cost PARAM's
                        ' numeric and flag fields. Basis and result start at 0 for RecalcCosts to
                        ' fill.
                        .CostLevel = dr("Numfield2")
                        .Rate1 = dr("Numfield4")
                        .Rate1IsPercent = dr("FlagField1")
                        .Rate2Multiply = dr("Numfield5")
                        .Rate3Divide = dr("Numfield6")
                        .Active = YesNoType.Yes

                        .CostBasis = 0
                        .CostResult = 0

                        ._DisplaySequence = dr("Numfield3")

                        ._CostCode = dr("Code")
                        ._CostDescription = dr("Description")
                        ._CostMethodCode = dr("P_MethodCode")
                        ._CostMethodDescription = dr("P_MethodDescription")
                        ._CostRate1Des = dr("TextField1")
                        ._CostRate2Des = dr("TextField2")
                        ._CostRate3Des = dr("TextField3")

                        ' For a cost with no stored row on this order, when the first line
                        ' supplied a product and no template was chosen, matching template rates
                        ' for that line's key may replace the PARAM defaults.
                        If Val(dr("PO_PurchaseOrderID").ToString) = 0 And clsTemplate.ProductID > 0 And bTemplateExists = False Then
                            'This is new PO and user has not selected a Template - we default to the PO-line combination
                            SetCostDetailRateFromTemplate(typPurchaseOrderCostDetail, clsTemplate, typConnection)
                        End If

                        ' With a selected template, every added cost takes that template's nonzero
                        ' rates for its cost ID.
                        If bTemplateExists = True Then
                            SetCostDetailRateFromTemplate(typPurchaseOrderCostDetail, clsTemplate, typConnection)
                        End If

                        'Add to grid
                        iCount = dtvCosts.Count
                        ' The view count read before the add is used as the index of the new row,
                        ' which assumes the view shows rows in table order with no filter or sort.
                        dtvCosts.Table.Rows.Add(dtvCosts.Table.NewRow)
                        With typPurchaseOrderCostDetail
                            dtvCosts(iCount)("ID") = .ID
                            dtvCosts(iCount)("PurchaseOrderID") = .PurchaseOrderID
                            dtvCosts(iCount)("PurchaseOrderLineID") = .PurchaseOrderLineID
                            dtvCosts(iCount)("_CostCode") = ._CostCode
                            dtvCosts(iCount)("_CostDescription") = ._CostDescription

                            dtvCosts(iCount)("PurchaseCostID") = .PurchaseCostID
                            dtvCosts(iCount)("_CostMethodCode") = ._CostMethodCode
                            dtvCosts(iCount)("_CostMethodDescription") = ._CostMethodDescription

                            dtvCosts(iCount)("CostMethodENum") = .CostMethodENum
                            dtvCosts(iCount)("CostBasis") = .CostBasis
                            dtvCosts(iCount)("_CostRate1Des") = ._CostRate1Des
                            dtvCosts(iCount)("_CostRate2Des") = ._CostRate2Des
                            dtvCosts(iCount)("_CostRate3Des") = ._CostRate3Des

                            dtvCosts(iCount)("PurchaseCostMethodID") = .PurchaseCostMethodID
                            dtvCosts(iCount)("Rate1") = .Rate1
                            dtvCosts(iCount)("Rate1IsPercent") = .Rate1IsPercent
                            dtvCosts(iCount)("Rate2Multiply") = .Rate2Multiply
                            dtvCosts(iCount)("Rate3Divide") = .Rate3Divide
                            dtvCosts(iCount)("CostLevel") = .CostLevel
                            dtvCosts(iCount)("_DisplaySequence") = ._DisplaySequence
                        End With
                    End With
                End If
            Next
            ' Skipped when called from RecalcCosts, which does the recalculation itself.
            If bDoNotCalcCosts = False Then
                RecalcCosts(typPurchaseOrder, dtvCosts, -1, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return IsSuccess

    End Function

    ''' <summary>
    ''' Returns one named total for the order. "cost_details_total" (exact case) sums CostResult
    ''' over the cost list, "qty" in any case returns the quantity total, and any other name returns
    ''' 0. decGetTotal is assigned only at the end, so an exception returns 0.
    ''' </summary>
    Public Shared Function Get_PO_Total(ByVal typPurchaseOrder As cls_PurchaseOrder,
                                        ByVal sTotalName As String,
                                        ByVal typConnection As IConnectionVars) As Decimal
        Dim decGetTotal As Decimal = 0.0
        Try
            Dim decTotalCostOfGoods As Decimal = 0.0
            Dim dec1LineExtendedCost As Decimal = 0.0
            Dim decTotalNonArticleCharges As Decimal = 0.0
            Dim decTotalOtherCharges As Decimal = 0.0
            Dim iProdLines As Integer = 0
            Dim dec1LineQty As Decimal = 0.0
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dec1LineWeight As Decimal = 0.0
            Dim dec1LineVolume As Decimal = 0.0

            Dim sLowerCase_sTotalName As String
            Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail

            If sTotalName = "cost_details_total" Then
                For Each clsCost As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                    dec1LineExtendedCost = dec1LineExtendedCost + clsCost.CostResult
                Next
                Return dec1LineExtendedCost
            End If

            For Each clsLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(clsLine.ProductUOMID, typConnection)
                dec1LineExtendedCost = clsLine.LocalExtendedCost
                decTotalCostOfGoods = decTotalCostOfGoods + dec1LineExtendedCost
                iProdLines = iProdLines + 1

                ' Quantity follows the same rule as RecalcCosts: a line ordered 10 and received 0
                ' counts 10, one ordered 5 and received 3 counts 3, giving 13.
                If clsLine.QtyReceived = 0 Then
                    dec1LineQty = dec1LineQty + clsLine.QtyOrdered
                    dec1LineWeight = dec1LineWeight + clsLine.QtyOrdered * typProdAltUOM.Weight
                    dec1LineVolume = dec1LineVolume + clsLine.QtyOrdered * typProdAltUOM.Volume
                Else
                    dec1LineQty = dec1LineQty + clsLine.QtyReceived
                    dec1LineWeight = dec1LineWeight + clsLine.QtyReceived * typProdAltUOM.Weight
                    dec1LineVolume = dec1LineVolume + clsLine.QtyReceived * typProdAltUOM.Volume
                End If

            Next

            sLowerCase_sTotalName = sTotalName.ToLower

            If sLowerCase_sTotalName = "qty" Then
                decGetTotal = dec1LineQty
            End If


        Catch ex As Exception

        End Try

        Return decGetTotal

    End Function

    ''' <summary>
    ''' Copies the public fields of T into table rows; properties are not read.
    ''' </summary>
    Public Shared Function ConvertListToDataTable(Of T)(ByVal list As IList(Of T), Optional dtaTable As DataTable = Nothing) As DataTable
        Dim dataTable As New DataTable()
        Dim fields() = GetType(T).GetFields()
        ' Without a table, one column is created per field, using the field's type. With a table,
        ' that same object is cleared and reused, and only fields whose name matches a column are
        ' copied, so anyone holding the table sees the new rows.
        If dtaTable Is Nothing Then
            For Each field In fields
                dataTable.Columns.Add(field.Name, field.FieldType)
            Next
        Else
            dataTable = dtaTable
            dataTable.Rows.Clear()
        End If

        ' Rows are added in list order, which later sets the order RecalcCosts walks.
        For Each item As T In list
            Dim row As DataRow = dataTable.NewRow()
            For Each field In fields
                If dataTable.Columns.Contains(field.Name) Then
                    row(field.Name) = field.GetValue(item)
                End If
            Next
            dataTable.Rows.Add(row)
        Next
        Return dataTable
    End Function

    ''' <summary>
    ''' Copies the matching template's nonzero rates onto the detail, passed ByRef and changed in
    ''' place. A template rate of 0 leaves the detail's own value, and Rate1IsPercent is copied only
    ''' together with a nonzero Rate1. Example: a template with Rate1 0 and Rate2Multiply 3 changes
    ''' only Rate2Multiply, to 3.
    ''' </summary>
    Public Shared Function SetCostDetailRateFromTemplate(ByRef typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail, ByVal typTemplate As cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As IConnectionVars)
        Try
            ' The search key is the template's five fields plus this detail's cost ID. Reassigning
            ' the ByVal template changes only the local reference, so the caller's key object
            ' keeps its values.
            typTemplate = clsPurchaseOrderCostDetailTemplate.GetPurchaseOrderCostDetailTemplate("WHERE ProductID  = " & typTemplate.ProductID _
                                                                              & " AND SupplierID = " & typTemplate.SupplierID _
                                                                              & " AND IncotermID = " & typTemplate.IncotermID _
                                                                              & " AND OrderTypeID = " & typTemplate.OrderTypeID _
                                                                              & " AND PackageTypeID = " & typTemplate.PackageTypeID _
                                                                              & " AND PurchaseCostID = " & typPurchaseOrderCostDetail.PurchaseCostID, typConnection)
            ' An ID of 0 is treated as no matching template row, and the detail keeps all its
            ' rates.
            If typTemplate.ID > 0 Then
                With typTemplate
                    If .Rate1 <> 0 Then
                        typPurchaseOrderCostDetail.Rate1 = .Rate1
                        typPurchaseOrderCostDetail.Rate1IsPercent = .Rate1IsPercent
                    End If
                    If .Rate2Multiply <> 0 Then
                        typPurchaseOrderCostDetail.Rate2Multiply = .Rate2Multiply
                    End If
                    If .Rate3Divide <> 0 Then
                        typPurchaseOrderCostDetail.Rate3Divide = .Rate3Divide
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends one cost detail built from a view row to the order's list; passing Nothing clears
    ''' the list instead and returns True.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostDetail_inPurchaseOrderClass(ByRef typPurchaseOrder As cls_PurchaseOrder,
                                                             ByVal rowCosts As DataRow,
                                                             ByVal typConnection As IConnectionVars)
        Try
            Dim typPurchaseOrderCostDetail As New cls_PurchaseOrderCostDetail
            If IsNothing(rowCosts) Then
                typPurchaseOrder.PurchaseOrderCostDetails.Clear()
                Return True
            End If
            With typPurchaseOrderCostDetail
                ' Val reads the leading number of each cell's text, so DBNull and blank cells
                ' become 0. Rows whose cost ID is not above 0 are skipped. Active is not read, so
                ' the added object keeps its default value for it.
                If Val(rowCosts("PurchaseCostID").ToString) > 0 Then
                    .ID = Val(rowCosts("ID").ToString)
                    .PurchaseOrderID = Val(rowCosts("PurchaseOrderID").ToString)
                    .PurchaseOrderLineID = Val(rowCosts("PurchaseOrderLineID").ToString)
                    .PurchaseCostID = Val(rowCosts("PurchaseCostID").ToString)
                    ._CostCode = rowCosts("_CostCode").ToString
                    ._CostDescription = rowCosts("_CostDescription").ToString
                    .PurchaseCostMethodID = Val(rowCosts("PurchaseCostMethodID").ToString)
                    ._CostMethodCode = rowCosts("_CostMethodCode").ToString
                    ._CostMethodDescription = rowCosts("_CostMethodDescription").ToString
                    .CostMethodENum = Val(rowCosts("CostMethodENum").ToString)
                    .CostLevel = Val(rowCosts("CostLevel").ToString)
                    ._DisplaySequence = rowCosts("_DisplaySequence").ToString
                    .CostBasis = Val(rowCosts("CostBasis").ToString)
                    ._CostRate1Des = rowCosts("_CostRate1Des").ToString
                    .Rate1 = Val(rowCosts("Rate1").ToString)
                    .Rate1IsPercent = Val(rowCosts("Rate1IsPercent").ToString)
                    ._CostRate2Des = rowCosts("_CostRate2Des").ToString
                    .Rate2Multiply = Val(rowCosts("Rate2Multiply").ToString)
                    ._CostRate3Des = rowCosts("_CostRate3Des").ToString
                    .Rate3Divide = Val(rowCosts("Rate3Divide").ToString)
                    .CostResult = Val(rowCosts("CostResult").ToString)
                    typPurchaseOrder.PurchaseOrderCostDetails.Add(typPurchaseOrderCostDetail)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
