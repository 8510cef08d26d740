' Explodes manufacturing formulas into the component stock needed to make a set of products. Each
' component gets one results row holding its stock on hand, graded, work-in-progress and on-order
' quantities, and the resulting balance. GetRequiredStock and GetProductRequiredStock reset the
' shared state and then call ProcessProduct for each finished product. ProcessProduct walks the
' formula lines, scales each one, and either creates a row through AddProductToResults or adds
' onto the existing row. It recurses into a component's own formula when that component must be
' made. Warehouse records are cached per run in _dicProdWH and drawn down as lines consume stock,
' so processing order affects the balances.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.InterfacesWin
Imports CommonLibrary

Public Class clsVALLATROStockRequired

	''' <summary>
	''' Raised once per search row in GetRequiredStock, including rows skipped for having no
	''' formula, so listeners can count progress against the row total.
	''' </summary>
	Public Event ProcessedRecord(sender As Object, e As EventArgs)
	Public Event FinishedProcessing(sender As Object, e As FinishedEventArgs)
	''' <summary>
	''' Used for every warehouse lookup in ProcessProduct, including nested formula levels.
	''' </summary>
	Private _lWarehouseID As Long
	Private _dteEffectiveDate As Date
	Private _dtvResults As DataView
	''' <summary>
	''' When True, a component is only exploded into its own formula for the part its available
	''' stock cannot cover, and that stock is drawn down as it is used.
	''' </summary>
	Private _bUseExistingStock As Boolean
	''' <summary>
	''' When True, work-in-progress counts as available alongside stock on hand, both in the
	''' recursion test and in the Balance column.
	''' </summary>
	Private _bIncludeWIPInCalc As Boolean
       Private _typSTKClientPrefs As clsDefaultValueVar
       ''' <summary>
       ''' Only ever switched to True, by the client preference read in ProcessProduct; nothing here
       ''' sets it back to False.
       ''' </summary>
       Private _bReduceSOHbyGraded As Boolean = False
       ''' <summary>
       ''' Cache of warehouse records per component product ID for one run. Because the cached
       ''' SOHQty and WIPQty are reduced as lines consume them, later lines and later finished
       ''' products see only the stock that is left.
       ''' </summary>
       Private _dicProdWH As New Dictionary(Of Long, cls_WMS_ProdWH)

       ''' <summary>
       ''' Carries the finished results view to FinishedProcessing listeners.
       ''' </summary>
       Public Class FinishedEventArgs
		Inherits System.EventArgs
		Private _dtvResults As DataView

		Public Property Results() As DataView
			Get
				Return _dtvResults
			End Get
			Set(ByVal value As DataView)
				_dtvResults = value
			End Set
		End Property

	End Class

	''' <summary>
	''' Returns the accumulated results view. On an exception it reports through Err_Handler and
	''' returns no view.
	''' </summary>
	Public Function GetRequiredStock(lWarehouseID As Long, dteEffectiveDate As Date, dtvSearchProducts As DataView, bUseExistingStock As Boolean, bIncludeWIPInCalc As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
		Try

			Dim typFinishedEventArgs As New FinishedEventArgs
			Dim i As Integer
			Dim dtrvRecord As DataRowView

			_dtvResults = InitialiseDataview(typConnection)
			_lWarehouseID = lWarehouseID
			_dteEffectiveDate = dteEffectiveDate
			_bUseExistingStock = bUseExistingStock
               _bIncludeWIPInCalc = bIncludeWIPInCalc
               ' A fresh cache per call, so stock consumed in a previous run does not carry over.
               _dicProdWH = New Dictionary(Of Long, cls_WMS_ProdWH)

               For i = 0 To dtvSearchProducts.Count - 1
				dtrvRecord = dtvSearchProducts.Item(i)
				' Only products with a formula can be exploded. Any other product is reported by
				' code and description and contributes nothing.
				If dtrvRecord.Item("FormulaID") > 0 Then
					ProcessProduct(CType(dtrvRecord.Item("ProductID"), Long), CType(dtrvRecord.Item("RequiredQty"), Decimal), CType(dtrvRecord.Item("ParamUOMID"), Long), CType(dtrvRecord.Item("FormulaID"), Long), typConnection)
				Else
                       typConnection.chlHandler.MLMsg_Handler("clsVALLATROStockRequired_3", vbExclamation,
                                                                    {CStr(dtrvRecord.Item("ProductCode")),
                                                                     CStr(dtrvRecord.Item("ProductDesc"))})
				End If
				dtrvRecord = Nothing
				RaiseEvent ProcessedRecord(Me, New EventArgs)
			Next
			typFinishedEventArgs.Results = _dtvResults
			' ProcessProduct leaves the view filtered to the last component it touched, so the
			' filter is cleared here. The event args hold this same view object, so the cleared
			' filter and the sort apply to it too.
			_dtvResults.RowFilter = ""
			_dtvResults.Sort = "ProductDesc"
			RaiseEvent FinishedProcessing(Me, typFinishedEventArgs)
               Return (_dtvResults)
           Catch exException As Exception

               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, vbCritical)

           End Try
       End Function
	''' <summary>
	''' Explodes one product for a single unit in its stock-on-hand unit of measure, ignoring
	''' existing stock. On any failure it returns the fresh, empty view.
	''' </summary>
	Public Function GetProductRequiredStock(lWarehouseID As Long, lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bSupressErrors As Boolean = False) As DataView

		Dim strSQL As String = ""
		Dim dstSOHUOM As DataSet
		Dim lSOHUOMID As Long
		Dim lFormulaID As Long

		Try

			strSQL = ""
			_dtvResults = InitialiseDataview(typConnection)
			_lWarehouseID = lWarehouseID
			_dteEffectiveDate = Today
			' _bIncludeWIPInCalc is not reset here, so it keeps whatever value an earlier
			' GetRequiredStock call left on this instance.
			_bUseExistingStock = False
               _dicProdWH = New Dictionary(Of Long, cls_WMS_ProdWH)

               strSQL = "SELECT SOH_UOMID, FormulaID FROM Product " &
					"WHERE ID = " & lProductID

			dstSOHUOM = typConnection.dbcConnector.GetDataSet(strSQL)
			' DatasetIsEmpty is tri-state. ErrorOccurred is reported as an error, False means the
			' product row exists, and True means no product matched the ID.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSOHUOM)
				Case TrueFalseErrorType.ErrorOccurred
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
					GoTo ErrorHandler

				Case TrueFalseErrorType.False
					lSOHUOMID = CType(dstSOHUOM.Tables.Item(0).Rows.Item(0).Item("SOH_UOMID"), Long)
					lFormulaID = CType(dstSOHUOM.Tables.Item(0).Rows.Item(0).Item("FormulaID"), Long)
					' A product without a formula has nothing to explode; the message can be
					' suppressed and the empty view is returned either way.
					If lFormulaID = 0 Then
						If Not bSupressErrors Then
                              typConnection.chlHandler.MLMsg_Handler("clsVALLATROStockRequired_1", vbExclamation)
                           End If
                           GoTo ErrorHandler
					End If

				Case TrueFalseErrorType.True
					If Not bSupressErrors Then
                          typConnection.chlHandler.MLMsg_Handler("clsVALLATROStockRequired_2", vbExclamation)
                       End If
                       GoTo ErrorHandler
			End Select

			' A quantity of 1 in the product's SOH unit makes the results read as requirements per
			' unit.
			ProcessProduct(lProductID, 1, lSOHUOMID, lFormulaID, typConnection)

			_dtvResults.RowFilter = ""
			_dtvResults.Sort = "ProductDesc"

			Return (_dtvResults)

		Catch exException As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, vbCritical)
			GoTo ErrorHandler

		End Try

ErrorHandler:
		Return _dtvResults
	End Function

	''' <summary>
	''' Adds the component requirements for decQtyRequired of one product, given in lParamUOMID, to
	''' the results, and recurses for components that have their own formula. An exception is
	''' reported and the remaining formula lines of this call are skipped.
	''' </summary>
	Private Sub ProcessProduct(lProductID As Long, decQtyRequired As Decimal, lParamUOMID As Long, lFormulaID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars)

		Dim decFormulaBaseQty As Decimal
		Dim typFormula As cls_VALLATRO_Formula
		Dim dtvWastage As DataView
		Dim decNeededQty As Decimal
           Dim typWH_Product As cls_WMS_ProdWH
           Dim decOnOrderQty As Decimal
		Dim lWarehouseRowID As Long
           Dim decTargetAmount As Decimal
           Dim decPackQty As Decimal
           Dim lParamtersUOMID As Long
           Dim bIsPortionFormula As Boolean
           Dim typProdAltUOM As cls_ProdAltUOM
           Dim decDefaultQuantity As Decimal


           Try
               lWarehouseRowID = -1
               typProdAltUOM = New cls_ProdAltUOM
               Dim typTotalGRD As Decimal
               typTotalGRD = 0
               ' Preferences are reloaded on every call, including each recursive one.
               _typSTKClientPrefs = New clsDefaultValueVar(typConnection, "STOCK_REQUIRED")
               If CLng(Val(_typSTKClientPrefs.GetValue("SOH_REDUCE_BY_GRADED_STOCK", EnumReturnValue.Value))) = clsYesNoVar.GetValue(typConnection, YesNoType.ppE_Yes, ReturnTypes.ID) Then
                   _bReduceSOHbyGraded = True
               End If

               typFormula = clsFormula.GetVALLATRO_Formula(lFormulaID, typConnection, False, False)
               ' Converts the requested quantity into the formula's unit of measure before any
               ' scaling.
               decNeededQty = clsUnitOfMeasure.GetUnitOfMeasureQty(lParamUOMID, typFormula.UOMID, lProductID, decQtyRequired, typConnection)
               decFormulaBaseQty = typFormula.BaseQty

               ' A default target amount marks a portion product. The needed quantity is scaled by
               ' declared over target weight, so 10 units with declared 0.5 and target 0.25 become
               ' 20.
               If clsProduct.GetDefaultProductTargetAmount(lWarehouseRowID, lProductID, typProdAltUOM, typConnection) Then
                   bIsPortionFormula = True
                   decNeededQty *= (CDec(typProdAltUOM.DeclaredWeight) / CDec(typProdAltUOM.TargetWeight))
               Else
                   bIsPortionFormula = False
               End If

               ' Number of formula batches. For example, 50 needed with a base quantity of 10
               ' gives 5. With a zero base it stays 0, so ordinary lines then need nothing.
               If decFormulaBaseQty > 0 Then
                   decDefaultQuantity = (decNeededQty / decFormulaBaseQty)
               End If

               dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula(lFormulaID, typConnection)

               For iLoop As Integer = 0 To typFormula.FormulaLines.Count - 1
                   With typFormula.FormulaLines.Item(iLoop)
                       ' Only top-level, non-added, non-heading lines count. Packaging and
                       ' pre-pack lines count only when their parent product is the product being
                       ' made.
                       If (.TopLevel = 0 And Not ._IsAddedFormula And .MixHeading = YesNoType.ppE_No) AndAlso
                               ((.IsPackaging = YesNoType.ppE_No And .IsPrePack = YesNoType.ppE_No) Or
                                (lProductID > 0 And .ParentProductID = lProductID)) Then

                           ' Graded quantity is fetched only on the first lookup of a component,
                           ' and it is only used when AddProductToResults creates that component's
                           ' row.
                           typTotalGRD = 0

                           If _dicProdWH.ContainsKey(.ProductID) Then
                               typWH_Product = _dicProdWH.Item(.ProductID)
                           Else
                               typWH_Product = clsProductWarehouse.GetWMS_ProdWH(_lWarehouseID, lWarehouseRowID, .ProductID, typConnection)
                               ' Graded stock is only looked up when there is stock on hand to
                               ' grade.
                               If typWH_Product.SOHQty > 0 Then
                                   typTotalGRD = clsProductWarehouse.getGradedQty(typWH_Product.WarehouseID, typWH_Product.ProductID, typConnection)
                               End If
                               If _bReduceSOHbyGraded Then
                                   typWH_Product.SOHQty -= typTotalGRD
                               End If
                               _dicProdWH.Add(.ProductID, typWH_Product)
                           End If
                           ' Wastage rows are matched on both the formula line and the finished
                           ' product, since one formula can have different wastage per finished
                           ' product.
                           dtvWastage.RowFilter = "FormulaLineID = " & .ID & " AND FinishedProductID = " & lProductID

                           If dtvWastage.Count > 1 Then
                               clsCommonFunctions.DebugWriteline("Too many records")
                               decTargetAmount = CType(dtvWastage.Item(0).Item("TargetAmount"), Decimal)
                           ElseIf dtvWastage.Count = 1 And Not .IsPackaging = YesNoType.ppE_Yes And Not .IsPrePack = YesNoType.ppE_Yes Then
                               decTargetAmount = CType(dtvWastage.Item(0).Item("TargetAmount"), Decimal)
                           End If
                           If .IsPackaging = YesNoType.ppE_Yes Or .IsPrePack = YesNoType.ppE_Yes Then
                               ' The product's alternative unit is resolved once per call and
                               ' reused for every packaging line.
                               If lParamtersUOMID = 0 Then
                                   lParamtersUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lWarehouseRowID, lProductID, lParamUOMID).ID
                               End If
                               ' Packaging scales with the requested quantity in stock units
                               ' rather than with formula batches.
                               decPackQty = .Quantity * clsUnitOfMeasure.GetStockOnHandUOMQty(lParamtersUOMID, decQtyRequired, typConnection)
                           Else
                               If bIsPortionFormula AndAlso dtvWastage.Count > 0 Then
                                   ' Portion scaling uses the target-to-declared ratio, so target
                                   ' 0.26, declared 0.25, base 10 and 5 batches give 1.04 × 10 × 5
                                   ' = 52. The result is then converted from formula units to line
                                   ' units.
                                   decPackQty = ((decTargetAmount / CDec(typProdAltUOM.DeclaredWeight)) * decFormulaBaseQty) * decDefaultQuantity
                                   decPackQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typFormula.UOMID, .UOMID, .ProductID, decPackQty, typConnection)
                               Else
                                   ' An ordinary line needs its per-batch quantity times the batch
                                   ' count, for example 2 × 5 = 10.
                                   decPackQty = .Quantity * decDefaultQuantity
                               End If
                           End If

                           decPackQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductID, .UOMID, decPackQty, typConnection)

                           If dtvWastage.Count > 0 AndAlso dtvWastage.Item(0).Item("Wastage") > 0 Then
                               ' Wastage is a percentage uplift, so 10 with 5 wastage becomes
                               ' 10.5.
                               decPackQty = decPackQty + decPackQty * (dtvWastage.Item(0).Item("Wastage") / 100)
                           End If
                           ' Quantities above 10 keep 3 decimals and smaller ones keep 4, so small
                           ' amounts are not rounded away.
                           If decPackQty > 10 Then
                               decPackQty = gcmlFunction.RoundNumber(decPackQty, 3)
                           Else
                               decPackQty = gcmlFunction.RoundNumber(decPackQty, 4)
                           End If
                           ' After either branch below, the filter leaves this component's row at
                           ' Item(0). The later reads of FormulaID and ParamUOMID rely on that.
                           _dtvResults.RowFilter = "ProductID = " & .ProductID
                           If (_dtvResults.Count > 0) Then
                               _dtvResults.Item(0).Item("NeededQty") += decPackQty
                               _dtvResults.Item(0).Item("Balance") -= decPackQty
                           Else
                               AddProductToResults(.ProductID, decPackQty, typWH_Product, typTotalGRD, typConnection)
                           End If

                           ' A line with no sub-formula of its own inherits the component
                           ' product's formula, which makes the component eligible for recursion.
                           If .OtherFormulaID = 0 AndAlso Val(_dtvResults.Item(0).Item("FormulaID").ToString) > 0 Then
                               .OtherFormulaID = CLng(_dtvResults.Item(0).Item("FormulaID"))
                           End If

                           ' Despite its name, this holds the stock available to cover the line:
                           ' stock on hand, plus WIP when included.
                           decOnOrderQty = typWH_Product.SOHQty
                           If _bIncludeWIPInCalc Then
                               decOnOrderQty += typWH_Product.WIPQty
                           End If

                           ' Recurses when the component has a formula and stock is either ignored
                           ' or short. When stock is used, only the shortfall is made: 30 needed
                           ' against 12 available recurses for 18 and zeroes the cached stock.
                           If (Not _bUseExistingStock Or decPackQty > decOnOrderQty) And .OtherFormulaID > 0 Then
                               If _bUseExistingStock And decOnOrderQty > 0 Then
                                   decPackQty -= decOnOrderQty
                                   typWH_Product.SOHQty = 0.0
                                   If _bIncludeWIPInCalc Then
                                       typWH_Product.WIPQty = 0.0
                                   End If
                               End If

                               ' The row's ParamUOMID is the component's SOH unit, matching the
                               ' unit decPackQty was converted to above.
                               ProcessProduct(.ProductID, decPackQty, CType(_dtvResults.Item(0).Item("ParamUOMID"), Long), .OtherFormulaID, typConnection)
                           ElseIf _bUseExistingStock Then

                               If _bIncludeWIPInCalc Then
                                   If typWH_Product.WIPQty > 0.0 Then
                                       ' WIP is consumed first. With 5 WIP and 8 needed, WIP drops
                                       ' to 0 and 3 is left to take from stock on hand.
                                       decOnOrderQty = typWH_Product.WIPQty
                                       typWH_Product.WIPQty -= CType(decPackQty, Double)
                                       If typWH_Product.WIPQty < 0.0 Then typWH_Product.WIPQty = 0.0
                                       decPackQty -= decOnOrderQty
                                       If decPackQty < 0 Then decPackQty = 0
                                   End If
                               End If

                               ' Stock on hand can go below zero here when a component with no
                               ' formula is short.
                               typWH_Product.SOHQty -= CType(decPackQty, Double)
                           End If

                       End If
                   End With
               Next
           Catch exException As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, vbCritical)

           End Try
       End Sub
	''' <summary>
	''' Creates the results row for a component the first time it is needed. The stock figures come
	''' from the cached record as it stands before this line's consumption is deducted.
	''' </summary>
	Private Sub AddProductToResults(lProductID As Long, decSOHQtyRequired As Decimal, typProdWH As cls_WMS_ProdWH, decGRDQty As Decimal, typConnection As LANTAVIA.Interfaces.IConnectionVars)

		Dim drwNewRow As DataRow
		Dim typProduct As cls_Product

		Try

			typProduct = clsProduct.GetProduct(typConnection, lProductID, False, True)
			drwNewRow = _dtvResults.Table.NewRow()

			drwNewRow.Item("ProductID") = lProductID
			drwNewRow.Item("ProductCode") = typProduct.Code
			drwNewRow.Item("ProductDesc") = typProduct.LongDescription
			drwNewRow.Item("NeededQty") = decSOHQtyRequired
			drwNewRow.Item("SOHQty") = gcmlFunction.RoundNumber(typProdWH.SOHQty, 3)
               drwNewRow.Item("GRDQty") = gcmlFunction.RoundNumber(decGRDQty, 3)
               drwNewRow.Item("WIPQty") = gcmlFunction.RoundNumber(typProdWH.WIPQty, 3)

               If _bIncludeWIPInCalc Then
                   ' Balance is the available stock minus the requirement. Later lines for the
                   ' same product subtract from it in ProcessProduct without re-rounding.
                   drwNewRow.Item("Balance") = gcmlFunction.RoundNumber(typProdWH.SOHQty + typProdWH.WIPQty - CType(decSOHQtyRequired, Double), 3)
               Else
                   drwNewRow.Item("Balance") = gcmlFunction.RoundNumber(typProdWH.SOHQty - CType(decSOHQtyRequired, Double), 3)
               End If
               drwNewRow.Item("UOMID") = clsProdAltUOM.GetProductSOH_UOMID(typConnection, lProductID)
               ' The product's SOH unit is stored as ParamUOMID so that recursion into this
               ' component's formula receives quantities in the unit they were converted to.
               drwNewRow.Item("ParamUOMID") = typProduct.SOH_UOMID
               drwNewRow.Item("UOMCode") = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, typProduct.SOH_UOMID, ReturnTypes.Code, False, False)
			' Purchase and manufacturing orders are combined into one on-order figure; neither
			' affects Balance.
			drwNewRow.Item("OnOrderQty") = gcmlFunction.RoundNumber(typProdWH.OnOrderQty + typProdWH.MFGOnOrderQty, 3)
			' The product's formula ID is what lets ProcessProduct explode this component further.
			drwNewRow.Item("FormulaID") = typProduct.FormulaID
			_dtvResults.Table.Rows.Add(drwNewRow)

		Catch exException As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, vbCritical)

		End Try

	End Sub
	''' <summary>
	''' Builds an empty results table. These column names are the ones ProcessProduct,
	''' AddProductToResults and the two public methods filter, sort and write to.
	''' </summary>
	Private Function InitialiseDataview(typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

		Dim dtbProductsToUse As New DataTable("Table")
		Dim wrkColumns As DataColumnCollection

		Try

			wrkColumns = dtbProductsToUse.Columns

			With wrkColumns
				.Add(New DataColumn("ProductID", GetType(Long)))
				.Add(New DataColumn("ProductCode", GetType(String)))
				.Add(New DataColumn("ProductDesc", GetType(String)))
				.Add(New DataColumn("NeededQty", GetType(Decimal)))
                   .Add(New DataColumn("SOHQty", GetType(Decimal)))
                   .Add(New DataColumn("GRDQty", GetType(Decimal)))
                   .Add(New DataColumn("WIPQty", GetType(Decimal)))
                   .Add(New DataColumn("Balance", GetType(Decimal)))
				.Add(New DataColumn("OnOrderQty", GetType(Decimal)))
				.Add(New DataColumn("UOMID", GetType(Long)))
				.Add(New DataColumn("ParamUOMID", GetType(Long)))
				.Add(New DataColumn("UOMCode", GetType(String)))
				.Add(New DataColumn("FormulaID", GetType(Long)))
			End With

			Return New DataView(dtbProductsToUse)


		Catch exException As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, vbCritical)

		End Try

	End Function

End Class
