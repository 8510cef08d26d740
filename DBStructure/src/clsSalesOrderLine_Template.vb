' Loads, saves and builds SQL for sales order template lines kept in the SalesOrderLine_Template
' table. Lines are read either through GetSQL_SalesOrderLine, a joined and language-aware SELECT
' wrapped as a derived table, or through a stored grid statement in GetSalesOrderLinesDataset.
' Populate_SalesOrderLine then maps one row of either result onto a cls_SalesOrderLine.
' SaveSalesOrderLines writes a whole order by deleting its stored lines and inserting each live
' line again, using GetSQL_ builders that return statement text for the connector to run, or a
' LogCriticalError call when building fails. GetDetails serves the lookup text box by resolving a
' line to its order number and debtor number.
Option Explicit On

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.ClientSpecific
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Every member except GetDetails is Shared, so an instance of this class is needed only for the
''' AdvancedTextBox.iGetDetails lookup.
''' </summary>
Public Class clsSalesOrderLine_Template
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the first table into a new entity. If the
    ''' dataset is empty, or the connector reports an error (passed to the error handler), the jump
    ''' to ExitHere skips every assignment and a blank entity is returned. If any assignment throws,
    ''' the catch only reports it, so a partly filled entity comes back. An lRow outside the row
    ''' count makes Rows(lRow) throw and is handled the same way.
    ''' </summary>
    Shared Function Populate_SalesOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Dim drDatarow As DataRow

        Try
            ' DatasetIsEmpty gives True, False or Error, and only False carries on to the field
            ' assignments.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    GoTo ExitHere
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo ExitHere
            End Select
            ' Columns without an IsDBNull check are assigned as they come. Fields read through
            ' ToString turn a null into an empty string.
            drDatarow = dtsDataset.Tables(0).Rows(lRow)
            typSalesOrderLine.ID = drDatarow("ID")
            typSalesOrderLine.SalesOrderID = drDatarow("SalesOrderID")
            typSalesOrderLine.LineNumber = drDatarow("LineNumber").ToString
            typSalesOrderLine.LineTypeID = drDatarow("LineTypeID")
            typSalesOrderLine.ProductID = drDatarow("ProductID")
            typSalesOrderLine.ProductUOMID = drDatarow("ProductUOMID")
            typSalesOrderLine.QtyOrdered = drDatarow("QtyOrdered")
            typSalesOrderLine.SOHQtyOrdered = drDatarow("SOHQtyOrdered")
            typSalesOrderLine.QtyShipped = drDatarow("QtyShipped")
            typSalesOrderLine.SOHQtyShipped = drDatarow("SOHQtyShipped")
            typSalesOrderLine.BackOrderQty = drDatarow("BackOrderQty")
            typSalesOrderLine.LineCompleted = drDatarow("LineCompleted")
            typSalesOrderLine.UnitCost = drDatarow("UnitCost")
            typSalesOrderLine.LocalUnitPrice = drDatarow("LocalUnitPrice")
            typSalesOrderLine.TaxID = drDatarow("TaxID")
            typSalesOrderLine.ExciseID = drDatarow("ExciseID")
            typSalesOrderLine.ExciseUnit = drDatarow("ExciseUnit")
            typSalesOrderLine.ExciseRate = drDatarow("ExciseRate")
            typSalesOrderLine.TaxRate = drDatarow("TaxRate")
            typSalesOrderLine.Tax = drDatarow("Tax")
            typSalesOrderLine.LineExtension = drDatarow("LineExtension")
            typSalesOrderLine.LocalLineExtension = drDatarow("LocalLineExtension")
            typSalesOrderLine.LineTotal = drDatarow("LineTotal")
            typSalesOrderLine.Comment = drDatarow("Comment").ToString
            typSalesOrderLine.Tint = drDatarow("Tint").ToString
            typSalesOrderLine.InvoiceLineID = drDatarow("InvoiceLineID")
            typSalesOrderLine.ConsolidPickingSlipID = drDatarow("ConsolidPickingSlipID")
            typSalesOrderLine.SOHQuantity = drDatarow("SOHQuantity")
            typSalesOrderLine.DiscPercentage = drDatarow("DiscPercentage")
            typSalesOrderLine.DiscountAmount = drDatarow("DiscountAmount")
            typSalesOrderLine.UnitPrice = drDatarow("UnitPrice")
            ' A null despatch date leaves the entity's own default in place instead of being
            ' assigned.
            If Not IsDBNull(drDatarow("DespatchDate")) Then typSalesOrderLine.DespatchDate = drDatarow("DespatchDate")
            typSalesOrderLine.ManualPrice = drDatarow("ManualPrice")
            typSalesOrderLine.CataloguePrice = drDatarow("CataloguePrice")
            typSalesOrderLine.ProductDesc = drDatarow("ProductDesc").ToString
            typSalesOrderLine.PromotionPriceID = drDatarow("PromotionPriceID")
            typSalesOrderLine.KiloPriced = drDatarow("KiloPriced")

            ' OnCostFreight, TotalWeight and TotalVolume are read only when the result set has
            ' them, so datasets from queries that leave them out still load. TotalVolume is taken
            ' to be present whenever TotalWeight is.
            If dtsDataset.Tables(0).Columns.Contains("OnCostFreight") Then typSalesOrderLine.OnCostFreight = drDatarow("OnCostFreight")
            If dtsDataset.Tables(0).Columns.Contains("TotalWeight") Then
                typSalesOrderLine.TotalWeight = drDatarow("TotalWeight")
                typSalesOrderLine.TotalVolume = drDatarow("TotalVolume")
            End If

            ' TotalWeightEntered, PricingEffectiveID, ManualCost and WarehouseID have no presence
            ' check, so every dataset passed here must carry them.
            typSalesOrderLine.TotalWeightEntered = drDatarow("TotalWeightEntered")
            typSalesOrderLine.PricingEffectiveID = drDatarow("PricingEffectiveID")
            typSalesOrderLine.ManualCost = drDatarow("ManualCost")
            typSalesOrderLine.WarehouseID = drDatarow("WarehouseID")

            ' The underscore Orig fields hold the values as loaded. In GetSQL_SalesOrderLine they
            ' are aliases of the same line columns (QtyOrdered AS OrigQtyOrdered and so on), so
            ' right after loading each Orig value equals its editable counterpart.
            typSalesOrderLine._OrigQtyOrdered = drDatarow("OrigQtyOrdered")
            If Not IsDBNull(drDatarow("OrigDespatchDate")) Then typSalesOrderLine._OrigDespatchDate = drDatarow("OrigDespatchDate")
            typSalesOrderLine._OrigQtyShipped = drDatarow("OrigQtyShipped")
            typSalesOrderLine._OrigProductID = drDatarow("OrigProductID")
            typSalesOrderLine._OrigUnitPrice = drDatarow("OrigUnitPrice")
            typSalesOrderLine._OrigManualPrice = drDatarow("OrigManualPrice")
            typSalesOrderLine._OrigProductUOMID = drDatarow("OrigProductUOMID")
            typSalesOrderLine._OrigDiscPercentage = drDatarow("OrigDiscPercentage")

            ' Values from joined tables (codes, pack size, group, traceability, unit conversion)
            ' go into underscore fields. Neither GetSQL_Insert_SalesOrderLine nor
            ' GetSQL_Update_SalesOrderLine writes any of them back.
            typSalesOrderLine._ProductCode = drDatarow("ProductCode").ToString
            ' ProductDesc is stored twice. The public field is written by insert and update, and
            ' this underscore copy is not.
            typSalesOrderLine._ProductDesc = drDatarow("ProductDesc").ToString
            typSalesOrderLine._ProductUOMCode = drDatarow("ProductUOMCode").ToString
            If Not IsDBNull(drDatarow("TraceabilityID")) Then typSalesOrderLine._TraceabilityID = drDatarow("TraceabilityID")
            If Not IsDBNull(drDatarow("PackSize")) Then typSalesOrderLine._PackSize = drDatarow("PackSize")
            typSalesOrderLine._TaxCode = drDatarow("TaxCode").ToString
            If Not IsDBNull(drDatarow("ProductGroupID")) Then typSalesOrderLine._ProductGroupID = drDatarow("ProductGroupID")
            typSalesOrderLine._ExciseCode = drDatarow("ExciseCode").ToString
            ' Val over ToString turns a null or empty value into 0 instead of throwing; a DBNull
            ' ProdWHBatchBinID gives Val("") = 0. BinLocationID and NonInventoryItem use the same
            ' pattern.
            typSalesOrderLine._ProdWHBatchBinID = Val(drDatarow("ProdWHBatchBinID").ToString)
            typSalesOrderLine._BinLocationID = Val(drDatarow("BinLocationID").ToString)
            ' When the unit has no conversion value, _UOMConvQty keeps its default.
            ' SaveSalesOrderLines multiplies quantities by this field to get stock-unit figures.
            If Not IsDBNull(drDatarow("UOMConvQty")) Then typSalesOrderLine._UOMConvQty = drDatarow("UOMConvQty")
            typSalesOrderLine._NonInventory = Val(drDatarow("NonInventoryItem").ToString)
            ' _OrigLineID records the database ID at load time. SaveSalesOrderLines later
            ' overwrites ID with the new identity but leaves this field alone.
            typSalesOrderLine._OrigLineID = drDatarow("ID")
' ExitHere sits inside the Try, so the early GoTo jumps reach the return without running the field
' assignments.
ExitHere:
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Rewrites every line of typSalesOrder. First all stored lines of the order are deleted, then
    ''' each line still in SalesOrderLines is inserted as a new row. Returns False as soon as the
    ''' delete or any insert reports failure, and later lines are not written. Statements that
    ''' already ran are handled as ExecTransaction handles them. The passed entity is changed in
    ''' place: line SalesOrderID, stock quantities, _IsDeleted and ID are all set here.
    ''' </summary>
    Shared Function SaveSalesOrderLines(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolResult As Boolean

        Try
            Dim intCount As Integer
            Dim strSQL As String = ""

            ' Because lines are deleted before being inserted, line IDs are not kept; each saved
            ' line gets a fresh ID from its insert.
            strSQL = GetSQL_Delete_SalesOrderLines_SalesOrderID(typSalesOrder.ID, typConnection)
            bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bolResult Then
                Return False
            End If

            ' If SalesOrderLines is Nothing, Length throws and the catch returns False. With zero
            ' lines the loop is skipped and the result of the delete is returned.
            For intCount = 0 To typSalesOrder.SalesOrderLines.Length - 1

                ' A line with no product (ProductID 0) is flagged deleted. It is therefore neither
                ' inserted nor given a new ID.
                If typSalesOrder.SalesOrderLines(intCount).ProductID = 0 Then
                    typSalesOrder.SalesOrderLines(intCount)._IsDeleted = True
                End If

                If Not typSalesOrder.SalesOrderLines(intCount)._IsDeleted Then
                    ' Each line is tied to the order's current ID here, so lines built before the
                    ' order had an ID are still inserted under it.
                    typSalesOrder.SalesOrderLines(intCount).SalesOrderID = typSalesOrder.ID
                    ' Quantities are converted into stock units with the line's unit conversion.
                    ' For example, QtyOrdered 5 in a unit with _UOMConvQty 12 gives SOHQtyOrdered
                    ' 60. A conversion of 0 gives 0.
                    typSalesOrder.SalesOrderLines(intCount).SOHQtyOrdered = typSalesOrder.SalesOrderLines(intCount).QtyOrdered * typSalesOrder.SalesOrderLines(intCount)._UOMConvQty
                    typSalesOrder.SalesOrderLines(intCount).SOHQtyShipped = typSalesOrder.SalesOrderLines(intCount).QtyShipped * typSalesOrder.SalesOrderLines(intCount)._UOMConvQty

                    ' On credit notes SOHQuantity follows the shipped quantity. On other orders it
                    ' takes the larger of ordered and shipped: ordered 5 and shipped 3 with
                    ' conversion 12 give 5 × 12 = 60, while ordered 2 and shipped 4 give 48.
                    If typSalesOrder.IsCreditNote = LANTAVIA.Enums.YesNoType.Yes Then
                        typSalesOrder.SalesOrderLines(intCount).SOHQuantity = typSalesOrder.SalesOrderLines(intCount).QtyShipped * typSalesOrder.SalesOrderLines(intCount)._UOMConvQty
                    Else
                        If typSalesOrder.SalesOrderLines(intCount).QtyOrdered > typSalesOrder.SalesOrderLines(intCount).QtyShipped Then
                            typSalesOrder.SalesOrderLines(intCount).SOHQuantity = typSalesOrder.SalesOrderLines(intCount).QtyOrdered * typSalesOrder.SalesOrderLines(intCount)._UOMConvQty
                        Else
                            typSalesOrder.SalesOrderLines(intCount).SOHQuantity = typSalesOrder.SalesOrderLines(intCount).QtyShipped * typSalesOrder.SalesOrderLines(intCount)._UOMConvQty
                        End If
                    End If


                    ' The insert is built after the stock quantities are set, so the statement
                    ' carries the values just computed.
                    strSQL = GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(intCount), typConnection)
                    bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If Not bolResult Then
                        Return False
                    End If

                    ' Identity is read straight after the insert so the entity carries its new
                    ' database ID. This depends on no other insert running on the same connector
                    ' in between.
                    typSalesOrder.SalesOrderLines(intCount).ID = typConnection.dbcConnector.Identity

                End If

            Next

        Catch ex As Exception
            ' Any exception is reported and makes the result False, even if some lines were
            ' already inserted.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bolResult = False
        End Try

        Return bolResult

    End Function

    ''' <summary>
    ''' Builds an INSERT for one line from the entity's values. The column list and the VALUES list
    ''' are matched by position, so a column added to one must go at the same place in the other. ID
    ''' is not listed; SaveSalesOrderLines reads the new value back through Identity.
    ''' </summary>
    Shared Function GetSQL_Insert_SalesOrderLine(ByVal typSalesOrderLine As LANTAVIA.Entities.cls_SalesOrderLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typSalesOrderLine
                strSQL = " INSERT INTO [SalesOrderLine_Template] "
                strSQL &= " ( "
                strSQL &= "  [SalesOrderID] "
                strSQL &= ", [LineNumber] "
                strSQL &= ", [LineTypeID] "
                strSQL &= ", [ProductID] "
                strSQL &= ", [ProductUOMID] "
                strSQL &= ", [QtyOrdered] "
                strSQL &= ", [SOHQtyOrdered] "
                strSQL &= ", [QtyShipped] "
                strSQL &= ", [SOHQtyShipped] "
                strSQL &= ", [BackOrderQty] "
                strSQL &= ", [LineCompleted] "
                strSQL &= ", [UnitCost] "
                strSQL &= ", [TaxID] "
                strSQL &= ", [ExciseID] "
                strSQL &= ", [ExciseUnit] "
                strSQL &= ", [ExciseRate] "
                strSQL &= ", [TaxRate] "
                strSQL &= ", [Tax] "
                strSQL &= ", [LineTotal] "
                strSQL &= ", [LineExtension] "
                strSQL &= ", [LocalLineExtension]"
                strSQL &= ", [Comment] "
                strSQL &= ", [Tint] "
                strSQL &= ", [InvoiceLineID] "
                strSQL &= ", [ConsolidPickingSlipID] "
                strSQL &= ", [SOHQuantity] "
                strSQL &= ", [DiscPercentage] "
                strSQL &= ", [DiscountAmount] "
                strSQL &= ", [UnitPrice] "
                strSQL &= ", [LocalUnitPrice] "
                strSQL &= ", [DespatchDate] "
                strSQL &= ", [ManualPrice] "
                strSQL &= ", [CataloguePrice] "
                strSQL &= ", [UnitPriceInclTax] "
                strSQL &= ", [ProductDesc] "
                strSQL &= ", [PromotionPriceID] "
                strSQL &= ", [KiloPriced] "
                strSQL &= ", [TotalWeightEntered] "
                strSQL &= ", [PricingEffectiveID] "
                strSQL &= ", [OnCostFreight] "
                strSQL &= ", [TotalWeight] "
                strSQL &= ", [TotalVolume] "
                strSQL &= ", [ManualCost] "

                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' Numbers are appended in their string form without quotes. Only text goes through
                ' Str2SQL, and only the despatch date goes through Date2SQL.
                strSQL &= "  " & .SalesOrderID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL &= ", " & .LineTypeID
                strSQL &= ", " & .ProductID
                strSQL &= ", " & .ProductUOMID
                strSQL &= ", " & .QtyOrdered
                strSQL &= ", " & .SOHQtyOrdered
                strSQL &= ", " & .QtyShipped
                strSQL &= ", " & .SOHQtyShipped
                strSQL &= ", " & .BackOrderQty
                strSQL &= ", " & .LineCompleted
                strSQL &= ", " & .UnitCost
                strSQL &= ", " & .TaxID
                strSQL &= ", " & .ExciseID
                strSQL &= ", " & .ExciseUnit
                strSQL &= ", " & .ExciseRate
                strSQL &= ", " & .TaxRate
                strSQL &= ", " & .Tax
                strSQL &= ", " & .LineTotal
                strSQL &= ", " & .LineExtension
                strSQL &= ", " & .LocalLineExtension
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Tint)
                strSQL &= ", " & .InvoiceLineID
                strSQL &= ", " & .ConsolidPickingSlipID
                strSQL &= ", " & .SOHQuantity
                strSQL &= ", " & .DiscPercentage
                strSQL &= ", " & .DiscountAmount
                strSQL &= ", " & .UnitPrice
                strSQL &= ", " & .LocalUnitPrice
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSQL &= ", " & .ManualPrice
                strSQL &= ", " & .CataloguePrice
                ' UnitPriceInclTax is written here, but Populate_SalesOrderLine does not read it
                ' back. On load, GetSQL_SalesOrderLine computes it again from the price and tax
                ' rate.
                strSQL &= ", " & .UnitPriceInclTax
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                strSQL &= ", " & .PromotionPriceID
                strSQL &= ", " & .KiloPriced
                strSQL &= ", " & .TotalWeightEntered
                strSQL &= ", " & .PricingEffectiveID
                strSQL &= ", " & .OnCostFreight
                strSQL &= ", " & .TotalWeight
                strSQL &= ", " & .TotalVolume
                strSQL &= ", " & .ManualCost

                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError with this method's name.
            ' The caller therefore executes that call instead of a half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every stored field of the line from the entity and finds the row
    ''' by .ID. ID must therefore hold the database ID, such as the identity set by
    ''' SaveSalesOrderLines. SaveSalesOrderLines itself never calls this builder; it always inserts.
    ''' </summary>
    Shared Function GetSQL_Update_SalesOrderLine(ByVal typSalesOrderLine As LANTAVIA.Entities.cls_SalesOrderLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typSalesOrderLine
                strSQL = " UPDATE [SalesOrderLine_Template] "
                strSQL &= " SET "
                strSQL &= " [SalesOrderID] = " & .SalesOrderID
                strSQL &= ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL &= ", [LineTypeID] = " & .LineTypeID
                strSQL &= ", [ProductID] = " & .ProductID
                strSQL &= ", [ProductUOMID] = " & .ProductUOMID
                strSQL &= ", [QtyOrdered] = " & .QtyOrdered
                strSQL &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                strSQL &= ", [QtyShipped] = " & .QtyShipped
                strSQL &= ", [SOHQtyShipped] = " & .SOHQtyShipped
                strSQL &= ", [BackOrderQty] = " & .BackOrderQty
                strSQL &= ", [LineCompleted] = " & .LineCompleted
                strSQL &= ", [UnitCost] = " & .UnitCost
                strSQL &= ", [TaxID] = " & .TaxID
                strSQL &= ", [ExciseID] = " & .ExciseID
                strSQL &= ", [ExciseUnit] = " & .ExciseUnit
                strSQL &= ", [ExciseRate] = " & .ExciseRate
                strSQL &= ", [TaxRate] = " & .TaxRate
                strSQL &= ", [Tax] = " & .Tax
                strSQL &= ", [LineExtension] = " & .LineExtension
                strSQL &= ", [LocalLineExtension] = " & .LocalLineExtension
                strSQL &= ", [LineTotal] = " & .LineTotal
                strSQL &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", [Tint] = " & typConnection.dbcConnector.Str2SQL(.Tint)
                strSQL &= ", [InvoiceLineID] = " & .InvoiceLineID
                strSQL &= ", [ConsolidPickingSlipID] = " & .ConsolidPickingSlipID
                strSQL &= ", [SOHQuantity] = " & .SOHQuantity
                strSQL &= ", [DiscPercentage] = " & .DiscPercentage
                strSQL &= ", [DiscountAmount] = " & .DiscountAmount
                strSQL &= ", [UnitPrice] = " & .UnitPrice
                strSQL &= ", [LocalUnitPrice] = " & .LocalUnitPrice
                strSQL &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSQL &= ", [ManualPrice] = " & .ManualPrice
                strSQL &= ", [CataloguePrice] = " & .CataloguePrice
                strSQL &= ", [UnitPriceInclTax] = " & .UnitPriceInclTax
                strSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                strSQL &= ", [PromotionPriceID] = " & .PromotionPriceID
                strSQL &= ", [KiloPriced] = " & .KiloPriced
                strSQL &= ", [TotalWeightEntered] = " & .TotalWeightEntered
                strSQL &= ", [PricingEffectiveID] = " & .PricingEffectiveID
                strSQL &= ", [OnCostFreight] = " & .OnCostFreight
                strSQL &= ", [TotalWeight] = " & .TotalWeight
                strSQL &= ", [TotalVolume] = " & .TotalVolume
                strSQL &= ", [ManualCost] = " & .ManualCost
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            ' Uses the same LogCriticalError fallback as the insert builder.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a delete of one line by its ID. The ID is a Long, so it is written as a plain number.
    ''' </summary>
    Shared Function GetSQL_Delete_SalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "DELETE FROM SalesOrderLine_Template WHERE ID = " & lSalesOrderLineID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a delete of all lines of one order. SaveSalesOrderLines runs it before inserting
    ''' again; for an order with no stored lines it deletes nothing.
    ''' </summary>
    Shared Function GetSQL_Delete_SalesOrderLines_SalesOrderID(ByVal lSalesOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "DELETE FROM SalesOrderLine_Template WHERE SalesOrderID = " & lSalesOrderID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the full line query. It joins each line to its order, warehouse stock, product,
    ''' units, tax and excise parameters and customer product codes, with texts in the current
    ''' language. The SELECT is wrapped in a derived table that reuses the name
    ''' SalesOrderLine_Template, and sCondition is appended after it unchanged. A condition such as
    ''' " WHERE [ID] = 5", or an ORDER BY, can therefore use any output column, computed ones
    ''' included.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bInclProductImage As Boolean = False) As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [SalesOrderLine_Template].[ID] "
            strSQL &= ", [SalesOrderLine_Template].[SalesOrderID] "
            strSQL &= ", [SalesOrderLine_Template].[LineNumber] "
            strSQL &= ", [SalesOrderLine_Template].[LineTypeID] "
            strSQL &= ", [SalesOrderLine_Template].[ProductID] "
            strSQL &= ", [SalesOrderLine_Template].[ProductUOMID] "
            strSQL &= ", [SalesOrderLine_Template].[QtyOrdered] "
            strSQL &= ", [SalesOrderLine_Template].[SOHQtyOrdered] "
            strSQL &= ", [SalesOrderLine_Template].[QtyShipped] "
            strSQL &= ", [SalesOrderLine_Template].[SOHQtyShipped] "
            strSQL &= ", [SalesOrderLine_Template].[BackOrderQty] "
            strSQL &= ", [SalesOrderLine_Template].[LineCompleted] "
            strSQL &= ", [SalesOrderLine_Template].[UnitCost] "
            strSQL &= ", [SalesOrderLine_Template].[LocalUnitPrice] "
            strSQL &= ", [SalesOrderLine_Template].[TaxID] "
            strSQL &= ", [SalesOrderLine_Template].[ExciseID] "
            strSQL &= ", [SalesOrderLine_Template].[ExciseUnit] "
            strSQL &= ", [SalesOrderLine_Template].[ExciseRate] "
            strSQL &= ", [SalesOrderLine_Template].[TaxRate] "
            strSQL &= ", [SalesOrderLine_Template].[Tax] "
            strSQL &= ", [SalesOrderLine_Template].[LineTotal] "
            strSQL &= ", [SalesOrderLine_Template].[LineExtension] "
            strSQL &= ", [SalesOrderLine_Template].[LocalLineExtension] "
            strSQL &= ", [SalesOrderLine_Template].[Comment] "
            strSQL &= ", [SalesOrderLine_Template].[Tint] "
            strSQL &= ", [SalesOrderLine_Template].[InvoiceLineID] "
            strSQL &= ", [SalesOrderLine_Template].[ConsolidPickingSlipID] "
            strSQL &= ", [SalesOrderLine_Template].[SOHQuantity] "
            strSQL &= ", [SalesOrderLine_Template].[DiscPercentage] "
            strSQL &= ", [SalesOrderLine_Template].[DiscountAmount] "
            strSQL &= ", [SalesOrderLine_Template].[UnitPrice] "
            strSQL &= ", [SalesOrderLine_Template].[DespatchDate] "
            strSQL &= ", [SalesOrderLine_Template].[ManualPrice] "
            strSQL &= ", [SalesOrderLine_Template].[CataloguePrice] "
            ' Columns this table does not store are returned as fixed values (0 or an empty
            ' string), so the result still has those column names.
            strSQL &= ", 0 AS VoucherID "
            ' WarehouseID comes from the order header, not the line. Populate_SalesOrderLine
            ' copies it onto the line entity.
            strSQL &= ", SalesOrder_Template.WarehouseID AS WarehouseID "
            strSQL &= ", 0 AS ConsignmentID "
            strSQL &= ", 0 AS OrigSalesOrderLineID "
            ' Sundry products show the description typed on the line. Other products show the
            ' current-language description, falling back to the product's own LongDescription when
            ' no translation row exists.
            strSQL &= ", CASE WHEN Product.SundryItem = 1 THEN "
            strSQL &= "       [SalesOrderLine_Template].[ProductDesc] "
            strSQL &= "ELSE "
            strSQL &= "       ISNULL(Product_ML.LongDescription, Product.LongDescription) "
            strSQL &= " END AS ProductDesc "
            strSQL &= ", [SalesOrderLine_Template].[ProductID] AS [OrigProductID] "
            strSQL &= ", [SalesorderLine_Template].[PromotionPriceID] "
            strSQL &= ", [SalesorderLine_Template].[UnitPriceDiscPerc] "
            strSQL &= ", [SalesOrderLine_Template].[KiloPriced] "
            strSQL &= ", [SalesOrderLine_Template].[TotalWeightEntered] "
            strSQL &= ", [SalesOrderLine_Template].[PricingEffectiveID] "
            strSQL &= ", [SalesOrderLine_Template].[OnCostFreight] "
            strSQL &= ", [SalesOrderLine_Template].[TotalWeight] "
            strSQL &= ", [SalesOrderLine_Template].[TotalVolume] "

            strSQL &= ", [SalesOrderLine_Template].[SystemPrice] "
            strSQL &= ", [SalesOrderLine_Template].[PromoDiscValue] "
            strSQL &= ", [SalesOrderLine_Template].[ManualCost] "

            strSQL &= ", '' as ColorRow "
            strSQL &= ", 0 AS ProductCostProvisionalFlag "
            strSQL &= ", 0 AS NonInventory "
            strSQL &= ", 0 AS PurchaseOrderLineID "
            strSQL &= ", '' AS PurchaseOrderNo "

            strSQL &= ", [Product].[KiloPriced] as ProductKiloPriced "
            strSQL &= ", [Product].[AlwaysPackaged] "
            strSQL &= ", [Product].[PackSize] "
            strSQL &= ", [Product].[NonInventoryItem] AS NonInventoryItem "
            strSQL &= ", [Product].[ProductGroupID] "
            strSQL &= ", [Product].[ProductStyleID] "
            ' ProductImage is added only on request. GetSalesOrderLine always passes False here.
            If bInclProductImage Then strSQL &= ", [Product].[ProductImage] "
            ' Populate_SalesOrderLine reads ProductCode, ProductUOMCode, TaxCode and ExciseCode by
            ' name, so these four columns must come out under those aliases.
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Excise", "Excise_ML", "ExciseCode")
            strSQL &= ", [Product].[TraceabilityID] "
            ' SundryItem is 0 when the product row is missing or its flag is null.
            strSQL &= ", ISNULL([Product].[SundryItem], 0) AS SundryItem "
            ' Populate_SalesOrderLine loads this into _UOMConvQty, which SaveSalesOrderLines
            ' multiplies line quantities by.
            strSQL &= ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            ' The Orig columns repeat the current line values under new names.
            ' Populate_SalesOrderLine loads them into the underscore Orig fields as a load-time
            ' snapshot.
            strSQL &= ", [SalesOrderLine_Template].[QtyOrdered] AS [OrigQtyOrdered] "
            strSQL &= ", [SalesOrderLine_Template].[DespatchDate] AS [OrigDespatchDate] "
            strSQL &= ", [SalesOrderLine_Template].[QtyShipped] AS [OrigQtyShipped] "
            strSQL &= ", [SalesOrderLine_Template].[UnitPrice] AS [OrigUnitPrice] "
            strSQL &= ", [SalesOrderLine_Template].[ManualPrice] AS [OrigManualPrice] "
            strSQL &= ", [SalesOrderLine_Template].[ProductUOMID] AS [OrigProductUOMID] "
            strSQL &= ", [SalesOrderLine_Template].[DiscPercentage] AS [OrigDiscPercentage] "
            ' Orders flagged as credit notes report 0 as OrigSOHQuantity; other orders report the
            ' stored SOHQuantity.
            strSQL &= ", CASE WHEN SalesOrder_Template.IsCreditNote = 1 THEN " & vbNewLine
            strSQL &= "       0 " & vbNewLine
            strSQL &= "  ELSE " & vbNewLine
            strSQL &= "       [SalesOrderLine_Template].[SOHQuantity]"
            strSQL &= "  END AS [OrigSOHQuantity] "
            strSQL &= ", WMS_ProdWH.BinLocationID "
            ' Available stock in stock units is SOH minus sales committed, manufacturing committed
            ' and stocktake quantities. For example, 100 − 20 − 5 − 10 = 65.
            strSQL &= ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"
            strSQL &= ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            strSQL &= ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            strSQL &= ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            strSQL &= ", [WMS_ProdWH].[StocktakeQty] "
            strSQL &= ", [WMS_ProdWH].[MinOrderQty] "
            strSQL &= ", [WMS_ProdWH].[OrderMultiple] "
            ' ProdWHBatchBinID is always 0 in this query, so entities loaded through it get
            ' _ProdWHBatchBinID 0.
            strSQL &= ", CAST(0 AS BigInt) AS ProdWHBatchBinID "
            ' DebitLine is 1 when the shipped quantity is zero or positive and 0 when it is
            ' negative.
            strSQL &= ", CASE WHEN [SalesOrderLine_Template].[QtyShipped] >= 0 THEN " & vbNewLine
            strSQL &= "       1 " & vbNewLine
            strSQL &= "  ELSE " & vbNewLine
            strSQL &= "       0 " & vbNewLine
            strSQL &= "  END AS DebitLine "
            strSQL &= ", 0 AS LitreUOMID "
            strSQL &= ", 0 AS LitreConversionQty "
            ' The tax-inclusive price is computed only for manually priced lines: UnitPrice 10
            ' with TaxRate 15 gives 10 × 1.15 = 11.50. All other lines get 0.00.
            strSQL &= ", CASE WHEN [SalesOrderLine_Template].[ManualPrice] = " & LANTAVIA.Enums.YesNoType.Yes & " THEN " &
                      " [SalesOrderLine_Template].[UnitPrice] * (1 + ([SalesOrderLine_Template].[TaxRate] / 100)) " &
                      " ELSE 0.00 END AS UnitPriceInclTax "
            ' ParamUOMID is the unit parameter ID from the alternate-unit row. ProductUOMID is
            ' that row's own ID.
            strSQL &= ", ProductUOM.UOMID AS ParamUOMID "
            strSQL &= ", ProductUOM_SOH.ID AS SOHProductUOMID "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam_SOH", "ProductUOMParam_SOH_ML", "SOHProductUOMCode")
            strSQL &= ", CustProd.ProductCode AS [CustProdCode] "
            strSQL &= ", CustProd.ProductDescription AS [CustProdDesc] "
            strSQL &= ", 0 AS RequiresDelivery "
            strSQL &= ", '' AS RequiresDeliveryDesc "

            strSQL &= " FROM [SalesOrderLine_Template] "
            strSQL &= " LEFT JOIN [SalesOrder_Template] ON SalesOrder_Template.ID = SalesOrderLine_Template.SalesOrderID"
            ' Stock figures come from the order's warehouse for this product, limited to
            ' PrincipalID -1. If no row matches, every WMS_ProdWH column is null.
            strSQL &= " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = SalesOrder_Template.WarehouseID "
            strSQL &= " AND WMS_ProdWH.ProductID = SalesOrderLine_Template.ProductID AND WMS_ProdWH.PrincipalID = "
            strSQL &= -1 & " )"
            strSQL &= " LEFT JOIN [Product] ON [Product].[ID] = " &
                                              "[SalesOrderLine_Template].[ProductID] "
            strSQL &= " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            ' Each translation join takes the handler's current language ID when the SQL is built,
            ' so the texts follow whichever language is current at that moment.
            strSQL &= " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            strSQL &= " [ProductUOM].[ID] = [SalesOrderLine_Template].[ProductUOMID]"
            strSQL &= " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON "
            strSQL &= " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]"
            strSQL &= " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            ' ProductUOM_SOH is the product's alternate-unit row for its SOH unit. It supplies
            ' SOHProductUOMID and SOHProductUOMCode.
            strSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM_SOH] ON "
            strSQL &= " [ProductUOM_SOH].[ProductID] = [Product].[ID] AND [ProductUOM_SOH].[UOMID] = [Product].[SOH_UOMID] "
            strSQL &= " LEFT JOIN [Param] AS [ProductUOMParam_SOH] ON [ProductUOMParam_SOH].[ID] = [ProductUOM_SOH].[UOMID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [ProductUOMParam_SOH_ML] ON "
            strSQL &= " ([ProductUOMParam_SOH_ML].[ParamID] = [ProductUOMParam_SOH].[ID]"
            strSQL &= " AND [ProductUOMParam_SOH_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            strSQL &= " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderLine_Template].[TaxID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            strSQL &= " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL &= " LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [SalesOrderLine_Template].[ExciseID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [Excise_ML] ON "
            strSQL &= " ([Excise_ML].[ParamID] = [Excise].[ID]"
            strSQL &= " AND [Excise_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' Customer product codes are joined only for the order's customer and only for active
            ' entries.
            strSQL &= " LEFT JOIN [WMS_CustomerProduct] AS [CustProd] ON (" & vbNewLine
            strSQL &= " [CustProd].[ProductID] = [Product].[ID] "
            strSQL &= " AND [CustProd].[Active] = " & LANTAVIA.Enums.YesNoType.Yes
            strSQL &= " AND [CustProd].[CustomerID] = SalesOrder_Template.CustomerID "
            strSQL &= " ) " & vbNewLine

            strSQL &= " ) AS [SalesOrderLine_Template] "
            strSQL &= sCondition

        Catch ex As Exception
            ' On failure this returns the LogCriticalError call instead of the SELECT, so a caller
            ' that opens it as a dataset gets that call's result.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns every line of an order as entities, in the grid statement's sort order. It loads
    ''' GetSalesOrderLinesDataset and populates each row by index. The array starts empty (upper
    ''' bound -1), so no rows or a reported dataset error give a zero-length array rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SalesOrderLine()

        Dim dtsDataset As DataSet
        Dim typSalesOrderLines(-1) As LANTAVIA.Entities.cls_SalesOrderLine

        Try

            ' Every column that Populate_SalesOrderLine reads without a presence check must also
            ' be in the grid statement stored under grdSalesOrderLines_Template.
            dtsDataset = GetSalesOrderLinesDataset(lSalesOrderID, typConnection, False)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ReDim typSalesOrderLines(dtsDataset.Tables(0).Rows.Count - 1)
                    For lCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' Populate_SalesOrderLine checks for an empty dataset again on each call,
                        ' and lCount selects the row.
                        typSalesOrderLines(lCount) = Populate_SalesOrderLine(dtsDataset, typConnection, lCount)
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLines

    End Function

    ''' <summary>
    ''' Looks up one line by database ID through the search-clause overload. [ID] resolves against
    ''' the derived table built by GetSQL_SalesOrderLine, and an unknown ID gives a blank entity.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SalesOrderLine
        Dim typSalesOrderLine As New LANTAVIA.Entities.cls_SalesOrderLine

        Try

            typSalesOrderLine = GetSalesOrderLine(" WHERE [ID] = " & lSalesOrderLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLine

    End Function

    ''' <summary>
    ''' Runs GetSQL_SalesOrderLine with sSearchClause appended and maps only the first row. Further
    ''' matches are ignored, and an empty result gives the blank entity Populate_SalesOrderLine
    ''' returns.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SalesOrderLine
        Dim typSalesOrderLine As New LANTAVIA.Entities.cls_SalesOrderLine

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_SalesOrderLine(typConnection, sSearchClause, False)
            typSalesOrderLine = Populate_SalesOrderLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLine

    End Function

    ''' <summary>
    ''' Loads the lines of one order for the grid named grdSalesOrderLines_Template, using that
    ''' grid's stored SQL and sort order. It then converts stock figures into each line's unit and
    ''' prepares the ID column for rows added in the grid. It returns Nothing only after an
    ''' exception; when a dataset error is reported, the dataset is still returned.
    ''' </summary>
    Public Shared Function GetSalesOrderLinesDataset(ByVal lSalesOrderTemplateID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bInclProdImage As Boolean = False) As DataSet

        Dim intCount As Integer
        Dim dtsDataset As DataSet
        Dim strSQL As String = ""
        Dim strGridName As String = "grdSalesOrderLines_Template"

        Try

            ' The SQL text and ORDER BY are read from stored grid information, not from this code.
            ' The %SalesOrderID% and %LangID% placeholders in that text are filled in below.
            Dim typSQLStatements As LANTAVIA.Entities.cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(strGridName), typConnection)

            ' Order_By is appended after the stored statement, so that statement must not end with
            ' its own ORDER BY.
            strSQL = typSQLStatements.SQL_Statement
            strSQL &= " ORDER BY " & typSQLStatements.Order_By

            ' Placeholders are replaced as plain text, so the order ID and the language ID go into
            ' the SQL as bare numbers.
            strSQL = strSQL.Replace("%SalesOrderID%", lSalesOrderTemplateID)
            strSQL = strSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result also goes to Case Else. The grid therefore still gets a table with
            ' the default, key and auto-increment setup, and the loops below do nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else

                    Dim lProductID As Long
                    Dim lProdUOMID As Long
                    Dim decAvailQty, decStockCommittedQty, decStockSOHQty, decStockOnOrderQty, decStocktakeQty As Decimal
                    Dim decAvailQty_Conv, decStockCommittedQty_Conv, decStockSOHQty_Conv, decStockOnOrderQty_Conv, decStocktakeQty_Conv, decUOMConvQty As Decimal

                    gcmlFunction.SetDefault(dtsDataset, "")
                    gcmlFunction.MakeDefault(dtsDataset, "")

                    ' Two views share one table: one is sorted by product to visit each product
                    ' once, the other by unit to visit each unit of that product once. Writing
                    ' through the second view changes the same rows the first view lists.
                    Dim dtvProduct As New DataView(dtsDataset.Tables(0))
                    Dim dtvProdUOM As New DataView(dtsDataset.Tables(0))

                    dtvProduct.Sort = "ProductID"
                    dtvProdUOM.Sort = "ProductUOMID"

                    For intCount = 0 To dtvProduct.Count - 1

                        ' lProductID starts at 0, so rows with ProductID 0 never enter this block
                        ' and keep their figures unconverted. Since the view is sorted, later rows
                        ' of the same product are skipped.
                        If dtvProduct(intCount)("ProductID") <> lProductID Then

                            ' The raw figures are read from the product's first row before any of
                            ' its rows are converted. Reading them after the writes below would
                            ' divide an already converted value again.
                            lProductID = dtvProduct(intCount)("ProductID")
                            decAvailQty = dtvProduct(intCount)("AvailQty")
                            decStockCommittedQty = dtvProduct(intCount)("StockCommittedQty")
                            decStockSOHQty = dtvProduct(intCount)("StockSOHQty")
                            decStockOnOrderQty = dtvProduct(intCount)("StockOnOrderQty")
                            decStocktakeQty = dtvProduct(intCount)("StocktakeQty")

                            dtvProdUOM.RowFilter = "ProductID = " & lProductID

                            ' AvailQty from the query is replaced by SOH minus committed; for
                            ' example, SOH 100 and committed 30 give 70. The stocktake quantity is
                            ' not subtracted here.
                            decAvailQty = decStockSOHQty - decStockCommittedQty
                            ' Resetting the unit per product makes the first unit row always
                            ' compute its conversion. Rows of the same unit then reuse that
                            ' result.
                            lProdUOMID = 0
                            For intCount2 = 0 To dtvProdUOM.Count - 1
                                If lProdUOMID <> dtvProdUOM(intCount2)("ProductUOMID") Then
                                    lProdUOMID = dtvProdUOM(intCount2)("ProductUOMID")
                                    decUOMConvQty = dtvProdUOM(intCount2)("UOMConvQty")
                                    If decUOMConvQty <> 0 Then
                                        ' Figures are held in stock units and divided into the
                                        ' line's unit. For example, SOH 120 with UOMConvQty 12
                                        ' shows as 10. A zero conversion gives zero figures to
                                        ' avoid division by zero.
                                        decAvailQty_Conv = decAvailQty / decUOMConvQty
                                        decStockCommittedQty_Conv = decStockCommittedQty / decUOMConvQty
                                        decStockSOHQty_Conv = decStockSOHQty / decUOMConvQty
                                        decStockOnOrderQty_Conv = decStockOnOrderQty / decUOMConvQty
                                        decStocktakeQty_Conv = decStocktakeQty / decUOMConvQty
                                    Else
                                        decAvailQty_Conv = 0
                                        decStockCommittedQty_Conv = 0
                                        decStockSOHQty_Conv = 0
                                        decStockOnOrderQty_Conv = 0
                                        decStocktakeQty_Conv = 0
                                    End If
                                End If

                                ' The converted figures are written to every row of the product,
                                ' including repeated lines in the same unit.
                                dtvProdUOM.Item(intCount2)("AvailQty") = decAvailQty_Conv
                                dtvProdUOM.Item(intCount2)("StockCommittedQty") = decStockCommittedQty_Conv
                                dtvProdUOM.Item(intCount2)("StockSOHQty") = decStockSOHQty_Conv
                                dtvProdUOM.Item(intCount2)("StockOnOrderQty") = decStockOnOrderQty_Conv
                                dtvProdUOM.Item(intCount2)("StocktakeQty") = decStocktakeQty_Conv

                            Next
                        End If

                    Next

                    ' AcceptChanges marks the written figures as unchanged, so these rows do not
                    ' count as edits in their row state or in GetChanges.
                    dtsDataset.AcceptChanges()

                    ' DefaultValue is cleared first because ADO.NET does not allow a column to
                    ' become auto-increment while it has a default value.
                    dtsDataset.Tables(0).Columns("ID").DefaultValue = Nothing
                    dtsDataset.Tables(0).Columns("ID").AutoIncrement = True
                    ' Rows added to the table get IDs counting up from the current tick count, an
                    ' 18-digit number.
                    dtsDataset.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

                    Dim dcfColumn(0) As DataColumn
                    dcfColumn(0) = dtsDataset.Tables(0).Columns("ID")
                    ' ID becomes the primary key, so rows can be found with Rows.Find and
                    ' duplicate IDs are rejected.
                    dtsDataset.Tables(0).PrimaryKey = dcfColumn

            End Select

            Return dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This line is reached only after an exception, so callers must handle Nothing.
        Return Nothing

    End Function
    ''' <summary>
    ''' Resolves a line for the lookup text box: by line ID, by order number, or not at all for
    ''' description searches, optionally limited to the product in sSearch1. It succeeds only when
    ''' exactly one row matches. It then returns the order number in sCode, the debtor number in
    ''' sDescription and the line ID in lID through the ByRef parameters. An order-number search on
    ''' an order with several lines fails unless sSearch1 narrows it to one line.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String,
                              ByRef sDescription As String,
                              sSearch1 As String, sSearch2 As String,
                              eSearch As AdvancedTextBox.eSearchField,
                              chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            sSQL &= "  [SalesOrderLine_Template].[ID] "
            sSQL &= ", [SalesOrder_Template].[OrderNo] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML",
                                                            "DebtorNo")

            sSQL &= " FROM "
            sSQL &= " [SalesOrderLine_Template] "
            sSQL &= " LEFT JOIN [SalesOrder_Template] ON [SalesOrder_Template].[ID] = [SalesOrderLine_Template].[SalesOrderID] "

            sSQL &= " LEFT JOIN Debtor ON Debtor.ID = SalesOrder_Template.CustomerID "
            sSQL &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            sSQL &= " AND Debtor_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID & ")"

            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQL &= " WHERE SalesOrderLine_Template.ID = " & lID
                Case AdvancedTextBox.eSearchField.Code
                    sSQL &= " WHERE SalesOrder_Template.OrderNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Case AdvancedTextBox.eSearchField.Description
                    ' Description searches get a condition on ID -1, so they return no row unless
                    ' a line has that ID.
                    sSQL &= " WHERE SalesOrderLine_Template.ID = -1 "
            End Select

            ' A positive numeric sSearch1 adds a product filter; blank or non-numeric text gives
            ' Val 0 and adds nothing. The AND needs one of the WHERE clauses above to have been
            ' added.
            If Val(sSearch1) > 0 Then sSQL &= " AND SalesOrderLine_Template.ProductID = " & Val(sSearch1)

            Dim dtsDetails As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    ' More than one match is treated as not found rather than picking one of them.
                    If dtsDetails.Tables(0).Rows.Count > 1 Then Return False

                    sCode = dtsDetails.Tables(0).Rows(0)("OrderNo")
                    ' DebtorNo goes through ToString, so a line whose order has no debtor returns
                    ' an empty description.
                    sDescription = dtsDetails.Tables(0).Rows(0)("DebtorNo").ToString
                    lID = dtsDetails.Tables(0).Rows(0)("ID")

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when DatasetIsEmpty returns a value none of the cases
        ' above handles.
        Return False

    End Function
End Class
