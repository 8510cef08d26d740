' Reads and writes the rows of [StockOrderLine] for one stock order. Reading uses one select
' joined to the product and its unit, built by GetSQL_StockOrderLine. GetStockOrderLines hands its
' result out as a DataView, while PopulateLines maps each row through Populate_StockOrderLine into
' the order's StockOrderLines and can attach each line's pre-planning rows. Saving walks the array
' in index order inside the caller's transaction, deleting, inserting or updating each line with
' statements that GetSQL_Save_StockOrderLine builds from the two column lists. It passes each
' line's index to clsStockOrderPrePlanning so that line's pre-planning is saved as well. Failures
' are reported through the connection's handler and returned as False or Nothing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The product lines of a stock order ([StockOrderLine]): read into the order's StockOrderLines
''' (with the product, unit and pre-planning details the pricing and receipting read), listed for
''' the printed documents, and saved with the order inside its transaction.
''' </summary>
Public Class clsStockOrderLine

    ' The columns of [StockOrderLine] that a full save writes; the financial-only save writes only
    ' the second list.
    Private Shared ReadOnly _sPhysicalColumns As String() = {"StockOrderID", "LineNumber", "ProductID", "QtyOrdered", "ProductUOMID", "SOHQtyOrdered", "QtyConfirmed", "SOHQtyConfirmed",
        "QtyReceived", "SOHQtyReceived", "OriginalDate", "ShippingDate", "LineStatusID", "ETADate", "CustomerOrderID", "JobNoID", "OrigStockOrderLineID", "Notes", "ProductDesc",
        "GMPurchaseOrderID", "CustomerOrderedQty", "ExternalHeight", "ExternalWidth", "ExternalLength", "ExternalCubic", "ExternalCustomerCode", "ExternalWeight", "IsReceiveZero",
        "CustomerLineRef", "CustomerOrderedProductCode", "ExternalInvoiceNumber", "CustomerPONumber", "CustomerProductCode", "CustomerLineNo"}
    ''' <summary>
    ''' These names serve as column names, as parameter names and, through LineValue, as property
    ''' names of cls_StockOrderLine, so each entry needs a readable property of that exact name. An
    ''' insert or a full save writes both lists; a financial-only update writes this list alone.
    ''' </summary>
    Private Shared ReadOnly _sFinancialColumns As String() = {"UnitCost", "ServiceQuantity", "ServiceID", "ServiceRate", "FixedServiceAmount", "ServiceUOMID", "LineExtendedCost",
        "Tax", "LineTotal", "TaxID", "ManualOverride", "UnitSell"}

    ''' <summary>
    ''' There is no derived table here, so sCondition names columns through their table, as the
    ''' callers here do with [StockOrderLine].[StockOrderID].
    ''' </summary>
    Public Shared Function GetSQL_StockOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT [StockOrderLine].* "
            sSQL &= ", [Product].[Code] AS [ProductCode] "
            sSQL &= ", [Product].[ProductGroupID] "
            sSQL &= ", [Product].[TraceabilityID] "
            sSQL &= ", [Product].[Active] AS [ProductActive] "
            sSQL &= ", [ProductUOM].[UOMID] "
            sSQL &= ", [ProductUOM].[Volume] AS [ProductVolume] "
            sSQL &= ", [ProductUOM].[Weight] AS [ProductWeight] "
            sSQL &= ", [P_UOM].[Code] AS [ProductUOMCode] "
            sSQL &= " FROM [StockOrderLine] "
            ' LEFT JOINs keep a line whose product or unit is missing, with the looked-up columns
            ' NULL.
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [StockOrderLine].[ProductID] "
            sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [StockOrderLine].[ProductUOMID] "
            sSQL &= " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
            sSQL &= sCondition
        Catch ex As Exception
            ' On an exception the returned text is a LogCriticalError call naming this method
            ' instead of the query.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The lines of one stock order in line order, for the stock order and receipt documents
    ''' (sGridName names the grid the view stands for). Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetStockOrderLines(ByVal lStockOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockOrderLine(typConnection, " WHERE [StockOrderLine].[StockOrderID] = @StockOrderID ORDER BY [StockOrderLine].[ID] "), "Table", New Hashtable From {{"@StockOrderID", lStockOrderID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            ' An empty result still returns a view with no rows; only an error or exception gives
            ' Nothing.
            Return New DataView(dtsLines.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ' The value of a column, or Nothing where the row lacks it or holds NULL.
    Private Shared Function ColumnValue(ByVal row As DataRow, ByVal sColumn As String) As Object
        ' Checking that the column exists lets a row whose table lacks a column be read as missing
        ' instead of throwing.
        If Not row.Table.Columns.Contains(sColumn) OrElse IsDBNull(row.Item(sColumn)) Then Return Nothing
        Return row.Item(sColumn)
    End Function

    Public Shared Function Populate_StockOrderLine(ByVal row As DataRow, ByVal typConnection As IConnectionVars) As cls_StockOrderLine
        Dim typLine As New cls_StockOrderLine
        Try
            With typLine
                ' Val turns a missing or NULL number into 0, and it returns Double, so decimal
                ' columns pass through Double before CLng or CDec.
                .ID = CLng(Val(ColumnValue(row, "ID")))
                .StockOrderID = CLng(Val(ColumnValue(row, "StockOrderID")))
                ' Missing or NULL strings become empty strings.
                .LineNumber = CStr(If(ColumnValue(row, "LineNumber"), ""))
                .ProductID = CLng(Val(ColumnValue(row, "ProductID")))
                .QtyOrdered = Val(ColumnValue(row, "QtyOrdered"))
                .ProductUOMID = CLng(Val(ColumnValue(row, "ProductUOMID")))
                .SOHQtyOrdered = Val(ColumnValue(row, "SOHQtyOrdered"))
                .QtyConfirmed = Val(ColumnValue(row, "QtyConfirmed"))
                .SOHQtyConfirmed = Val(ColumnValue(row, "SOHQtyConfirmed"))
                .QtyReceived = Val(ColumnValue(row, "QtyReceived"))
                .SOHQtyReceived = Val(ColumnValue(row, "SOHQtyReceived"))
                ' A date is set only when present; otherwise the property keeps the value it was
                ' created with, and if that is Date.MinValue, LineValue writes it back as NULL.
                If ColumnValue(row, "OriginalDate") IsNot Nothing Then .OriginalDate = CDate(row.Item("OriginalDate"))
                If ColumnValue(row, "ShippingDate") IsNot Nothing Then .ShippingDate = CDate(row.Item("ShippingDate"))
                .LineStatusID = CLng(Val(ColumnValue(row, "LineStatusID")))
                If ColumnValue(row, "ETADate") IsNot Nothing Then .ETADate = CDate(row.Item("ETADate"))
                .CustomerOrderID = CLng(Val(ColumnValue(row, "CustomerOrderID")))
                .UnitCost = Val(ColumnValue(row, "UnitCost"))
                .JobNoID = CLng(Val(ColumnValue(row, "JobNoID")))
                .OrigStockOrderLineID = CLng(Val(ColumnValue(row, "OrigStockOrderLineID")))
                .ServiceQuantity = Val(ColumnValue(row, "ServiceQuantity"))
                .ServiceID = CLng(Val(ColumnValue(row, "ServiceID")))
                .ServiceRate = Val(ColumnValue(row, "ServiceRate"))
                .FixedServiceAmount = Val(ColumnValue(row, "FixedServiceAmount"))
                .ServiceUOMID = CLng(Val(ColumnValue(row, "ServiceUOMID")))
                .LineExtendedCost = Val(ColumnValue(row, "LineExtendedCost"))
                .Tax = Val(ColumnValue(row, "Tax"))
                .LineTotal = Val(ColumnValue(row, "LineTotal"))
                .TaxID = CLng(Val(ColumnValue(row, "TaxID")))
                .GMPurchaseOrderID = CLng(Val(ColumnValue(row, "GMPurchaseOrderID")))
                .CustomerOrderedQty = CDec(Val(ColumnValue(row, "CustomerOrderedQty")))
                .ManualOverride = CType(CInt(Val(ColumnValue(row, "ManualOverride"))), YesNoType)
                .UnitSell = Val(ColumnValue(row, "UnitSell"))
                .ExternalHeight = Val(ColumnValue(row, "ExternalHeight"))
                .ExternalWidth = Val(ColumnValue(row, "ExternalWidth"))
                .ExternalLength = Val(ColumnValue(row, "ExternalLength"))
                .ExternalCubic = Val(ColumnValue(row, "ExternalCubic"))
                .ExternalCustomerCode = CStr(If(ColumnValue(row, "ExternalCustomerCode"), ""))
                .ExternalWeight = Val(ColumnValue(row, "ExternalWeight"))
                .IsReceiveZero = CType(CInt(Val(ColumnValue(row, "IsReceiveZero"))), YesNoType)
                .Notes = CStr(If(ColumnValue(row, "Notes"), ""))
                .ProductDesc = CStr(If(ColumnValue(row, "ProductDesc"), ""))
                .CustomerLineRef = CStr(If(ColumnValue(row, "CustomerLineRef"), ""))
                .CustomerOrderedProductCode = CStr(If(ColumnValue(row, "CustomerOrderedProductCode"), ""))
                .ExternalInvoiceNumber = CStr(If(ColumnValue(row, "ExternalInvoiceNumber"), ""))
                .CustomerPONumber = CStr(If(ColumnValue(row, "CustomerPONumber"), ""))
                .CustomerProductCode = CStr(If(ColumnValue(row, "CustomerProductCode"), ""))
                .CustomerLineNo = CStr(If(ColumnValue(row, "CustomerLineNo"), ""))
                ' Looked-up values of the product and its unit.
                ._ProductCode = CStr(If(ColumnValue(row, "ProductCode"), ""))
                ._ProductGroupID = CLng(Val(ColumnValue(row, "ProductGroupID")))
                ._TraceabilityID = CLng(Val(ColumnValue(row, "TraceabilityID")))
                ._ProductActive = CType(CInt(Val(ColumnValue(row, "ProductActive"))), YesNoType)
                ._UOMID = CLng(Val(ColumnValue(row, "UOMID")))
                ._ProductVolume = CDec(Val(ColumnValue(row, "ProductVolume")))
                ._ProductWeight = CDec(Val(ColumnValue(row, "ProductWeight")))
                ' The back order is derived, not read: 10 ordered and 4 received gives 6, and
                ' receiving more than ordered gives a negative value.
                ._QtyBackOrder = .QtyOrdered - .QtyReceived
                ' The service unit's type is looked up only when ServiceUOMID is set, costing one
                ' call per such line.
                If .ServiceUOMID > 0 Then ._ServiceUOMType = clsCommonFunctions.GetUOMType(typConnection, .ServiceUOMID)
            End With
        Catch ex As Exception
            ' On an exception the line comes back with the fields set before the failing one.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Fills typStockOrder.StockOrderLines from [StockOrderLine]; with bIncludeDetails each line
    ''' also gets its pre-planning (bin) lines. Returns False when the order has no lines or the
    ''' query fails, so callers that price or save only orders with lines can stop there.
    ''' </summary>
    Public Shared Function PopulateLines(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As IConnectionVars, ByVal bIncludeDetails As Boolean) As Boolean
        Try
            Dim lstLines As New List(Of cls_StockOrderLine)
            ' Emptied first so a failed or empty read leaves no lines from an earlier fill.
            typStockOrder.StockOrderLines = lstLines.ToArray
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockOrderLine(typConnection, " WHERE [StockOrderLine].[StockOrderID] = @StockOrderID ORDER BY [StockOrderLine].[ID] "), "Table", New Hashtable From {{"@StockOrderID", typStockOrder.ID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' No lines returns False too, although the array is then validly empty.
                Case TrueFalseErrorType._True
                    Return False
            End Select

            Dim dtvPrePlanning As DataView = Nothing
            ' The pre-planning rows of the whole order are read once and filtered per line below,
            ' rather than queried per line.
            If bIncludeDetails Then dtvPrePlanning = clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(typStockOrder.ID, typConnection)

            For Each row As DataRow In dtsLines.Tables(0).Rows
                Dim typLine As cls_StockOrderLine = Populate_StockOrderLine(row, typConnection)
                ' A Nothing view, whether details were not asked for or the read gave Nothing,
                ' leaves PrePlanningLines as the new line created it, so that list needs to exist
                ' for Add.
                If dtvPrePlanning IsNot Nothing Then
                    ' The filter is replaced for each line; e.g. line ID 57 sees only rows with
                    ' StockOrderLineID = 57, and those rows are indexed 0 to Count - 1 for
                    ' Populate_StockOrderPrePlanning.
                    dtvPrePlanning.RowFilter = "StockOrderLineID = " & typLine.ID
                    For iRow As Integer = 0 To dtvPrePlanning.Count - 1
                        typLine.PrePlanningLines.Add(clsStockOrderPrePlanning.Populate_StockOrderPrePlanning(dtvPrePlanning, typConnection, iRow))
                    Next
                End If
                lstLines.Add(typLine)
            Next
            ' Assigned only after every row is mapped.
            typStockOrder.StockOrderLines = lstLines.ToArray
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ' The value of a line's property for a column of the same name, ready for a parameter.
    Private Shared Function LineValue(ByVal typLine As cls_StockOrderLine, ByVal sColumn As String) As Object
        ' CallByName reads the property by late binding, so a column name with no matching
        ' property fails only at run time, as an exception caught by the save.
        Dim objValue As Object = CallByName(typLine, sColumn, CallType.Get)
        ' Date.MinValue marks an unset date and is sent as NULL.
        If TypeOf objValue Is Date AndAlso CDate(objValue) = Date.MinValue Then Return DBNull.Value
        ' Enum values go as their integers.
        If TypeOf objValue Is [Enum] Then Return CInt(objValue)
        ' Nothing, such as an unset string, goes as an empty string; numbers and other values pass
        ' through unchanged.
        Return If(objValue, "")
    End Function

    ''' <summary>
    ''' The INSERT (ID 0) or UPDATE of one line, its values as parameters in htParameters. A
    ''' financial-only update writes the cost and service columns alone.
    ''' </summary>
    Public Shared Function GetSQL_Save_StockOrderLine(ByVal typLine As cls_StockOrderLine, ByVal bFinancialOnly As Boolean, ByVal htParameters As Hashtable) As String
        Dim lstColumns As New List(Of String)
        ' An insert takes both lists; only an update of a stored line can drop the physical ones.
        ' E.g. ID 0 with bFinancialOnly still writes all 46 columns, while ID 12 with
        ' bFinancialOnly writes the 12 financial ones.
        If typLine.ID = 0 OrElse Not bFinancialOnly Then lstColumns.AddRange(_sPhysicalColumns)
        lstColumns.AddRange(_sFinancialColumns)
        For Each sColumn As String In lstColumns
            htParameters("@" & sColumn) = LineValue(typLine, sColumn)
        Next
        If typLine.ID = 0 Then
            ' Column and parameter lists are joined from the same list, so their order matches,
            ' e.g. [UnitCost] pairs with @UnitCost.
            Return " INSERT INTO [StockOrderLine] ([" & String.Join("], [", lstColumns) & "]) VALUES (@" & String.Join(", @", lstColumns) & ") "
        End If
        ' @ID is added only for the update, after the column parameters.
        htParameters("@ID") = typLine.ID
        ' Each column becomes "[Name] = @Name", e.g. "[UnitCost] = @UnitCost", joined with commas.
        Return " UPDATE [StockOrderLine] SET " & String.Join(", ", lstColumns.Select(Function(s) "[" & s & "] = @" & s)) & " WHERE [ID] = @ID "
    End Function

    ''' <summary>
    ''' Saves the order's lines in the caller's open transaction: lines marked _IsDeleted are
    ''' deleted (with their pre-planning), new lines are inserted and take their new ID, the others
    ''' are updated; a full save also saves each line's pre-planning. The first failure stops the
    ''' save and returns False.
    ''' </summary>
    Public Shared Function SaveStockOrderLines(ByVal typStockOrder As cls_StockOrder, ByVal bFinancialOnly As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSave As Boolean = True
        Try
            ' A Nothing array counts as nothing to save.
            If typStockOrder.StockOrderLines Is Nothing Then Return True
            ' An index loop is used because the pre-planning save is given the line's position,
            ' not the line itself.
            For iLine As Integer = 0 To typStockOrder.StockOrderLines.Length - 1
                Dim typLine As cls_StockOrderLine = typStockOrder.StockOrderLines(iLine)
                Dim htParameters As New Hashtable
                If typLine._IsDeleted Then
                    ' A deleted line that was never stored (ID 0) is skipped. A stored one has its
                    ' pre-planning rows deleted first, then the line itself, and the line delete
                    ' runs only if the first one succeeded.
                    If typLine.ID > 0 Then
                        htParameters("@ID") = typLine.ID
                        bSave = typConnection.dbcConnector.ExecTransaction(" DELETE FROM [StockOrderPrePlanning] WHERE [StockOrderLineID] = @ID ", htParameters)
                        If bSave Then bSave = typConnection.dbcConnector.ExecTransaction(" DELETE FROM [StockOrderLine] WHERE [ID] = @ID ", htParameters)
                    End If
                Else
                    typLine.StockOrderID = typStockOrder.ID
                    ' Captured before the save, because a new line takes its ID right after it.
                    Dim bNew As Boolean = (typLine.ID = 0)
                    bSave = typConnection.dbcConnector.ExecTransaction(GetSQL_Save_StockOrderLine(typLine, bFinancialOnly, htParameters), htParameters)
                    ' Only a new line that saved takes its ID, from the connector's Identity.
                    If bSave AndAlso bNew Then typLine.ID = typConnection.dbcConnector.Identity()
                    ' Pre-planning is saved once the line has its ID, with the order's _IsReceipt
                    ' passed on, and is skipped on a financial-only save.
                    If bSave AndAlso Not bFinancialOnly Then bSave = clsStockOrderPrePlanning.SaveStockOrderPrePlanning(typStockOrder, iLine, typConnection, typStockOrder._IsReceipt)
                End If
                ' Any failure ends the loop; lines later in the array are not touched, and earlier
                ' work is left to the caller's transaction.
                If Not bSave Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception also ends in False after the handler has reported it.
            bSave = False
        End Try
        Return bSave
    End Function

End Class
