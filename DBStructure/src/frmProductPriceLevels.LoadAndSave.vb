' Builds a filtered SQL query that lists saleable product/unit-of-measure rows with their cost and
' one price column per price level, binds the result to the price grid, and writes edited prices
' back in one transaction. GetSQL_ProductPricing turns the form's filters into SQL text.
' LoadDataToGrid runs that SQL and binds the grid, and ListData is the guarded entry point to it.
' SaveProductPriceLevels walks the bound DataView, turns each price column of each row into save
' statements, commits, and then reloads through LoadDataToGrid. ShowFinger, HideFinger and the
' timer tick drive a hint beside the list button, which is hidden once data has been bound.
Imports LANTAVIA.Interfaces.ReportServer
Imports System.Drawing.Printing
Imports LANTAVIAGrid
Imports AdvancedTextBox
Imports System.Text
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Returns an empty string when the form is not yet initialised. When bIsLoading is True, a
    ''' PAU.ID = -1 filter is added, so the grid gets the full column layout but only rows whose ID
    ''' is -1.
    ''' </summary>
    Private Function GetSQL_ProductPricing(ByVal bIsLoading As Boolean) As String
        Dim sSQL As New StringBuilder
        Try
            ' This only ever sets the flag to True. Nothing here resets it, so it stays set once
            ' the default value has matched Yes.
            If _typDefaultValueVar.GetValue_DefaultValue("PRICE_SALES_AND_ALTSALES_UOM_ONLY") = clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.YesNoVar_Yes, LANTAVIA.Enums.ReturnTypes.ID) Then
                _bPriceSalesAndAltSalesUOMsOnly = True
            End If
            If _bInitialised Then
                ' Always True here, so the cost columns below are converted to each row's unit of
                ' measure.
                Dim bProductCodeIsLargestDescendingUOM As Boolean ' For performance reasons we only do this if we need to.
                bProductCodeIsLargestDescendingUOM = True
                ' Pricing by style wraps the per-product query in a derived table called Lines and
                ' groups it, so all products of one style collapse to one row per style, UOM and
                ' date. For example, two products of style 7 priced 10 and 12 at one level give a
                ' single row with ProductID -7 and price 12.
                If chkPriceByProductStyle.Checked Then
                    sSQL.AppendLine("SELECT ")
                    sSQL.AppendLine("   ProductID ")
                    sSQL.AppendLine(" , UOMID ")
                    sSQL.AppendLine(" , ProductCode ")
                    sSQL.AppendLine(" , ProductDesc ")
                    sSQL.AppendLine(" , ProductGroup ")
                    sSQL.AppendLine(" , IsProductStyle ")
                    sSQL.AppendLine(" , ProductStyleID ")
                    sSQL.AppendLine(" , UOM ")
                    sSQL.AppendLine(" , EffectiveDate ")
                    sSQL.AppendLine(" , MAX(ProductCost) AS ProductCost ")
                    sSQL.AppendLine(" , MAX([LastCost]) AS LastCost ")
                    For Each price_level As cls_PriceLevel In _typPriceLevel
                        ' Each price-level column is named by the level's ID alone.
                        ' SaveProductPriceLevels depends on this, because it saves only columns
                        ' whose names are numeric.
                        sSQL.AppendLine(" , MAX([" & price_level.ID & "]) AS [" & price_level.ID & "] ")
                        sSQL.AppendLine(" , MAX([" & price_level.ID & "_GSTInc]) AS [" & price_level.ID & "_GSTInc] ")
                    Next

                    sSQL.AppendLine("FROM (")
                End If

                sSQL.AppendLine(" SELECT ")
                If chkPriceByProductStyle.Checked Then
                    ' Style rows get the negated style ID, so they cannot collide with product
                    ' IDs. The save path negates the value again to recover the style ID.
                    sSQL.AppendLine("  CASE WHEN P.ProductstyleID > 0 THEN P.ProductStyleID * -1 ELSE P.ID END AS [ProductID] ")
                    sSQL.AppendLine(", CASE WHEN P.ProductstyleID > 0 THEN ProductStyle.Code ELSE P.Code END As [ProductCode]  ")
                    sSQL.AppendLine(",CASE WHEN P.ProductstyleID > 0 THEN ProductStyle.Description ELSE P.LongDescription END As [ProductDesc] ")
                    sSQL.AppendLine(",CASE WHEN P.ProductStyleID > 0 THEN 1 ELSE 0 END AS IsProductStyle ")
                    sSQL.AppendLine(", P.ProductStyleID ")
                Else
                    sSQL.AppendLine("   P.ID As [ProductID] ")
                    sSQL.AppendLine("  ,P.Code As [ProductCode] ")
                    sSQL.AppendLine("  ,P.LongDescription As [ProductDesc] ")
                    sSQL.AppendLine("  ,0 AS IsProductStyle ")
                    sSQL.AppendLine("  ,0 AS ProductStyleID ")
                End If
                sSQL.AppendLine("  ,PAU.UOMID As [UOMID]  ")
                ' Added product group ml table.
                sSQL.AppendLine("  ,CASE WHEN PG_ML.ID IS NULL THEN PG.Code ELSE PG_ML.Code END As [ProductGroup]  ")
                sSQL.AppendLine("  ,CASE WHEN U_ML.ID IS NULL THEN U.Code ELSE U_ML.Code END As [UOM] ")
                sSQL.AppendLine("  ,PPL.EffectiveDate AS [EffectiveDate] ")
                If bProductCodeIsLargestDescendingUOM Then
                    ' The cost is converted only when it is nonzero, so the conversion function is
                    ' not called for missing or zero costs.
                    sSQL.AppendLine("  ,CASE WHEN ISNULL(PCost.CostPrice, 0) <> 0 THEN  [dbo].[ConvertToProductUOM] ( P.ID, PAU.UOMID, PCost.CostPrice) ELSE 0 END As [ProductCost] ")
                Else
                    sSQL.AppendLine("  ,ISNULL(PCost.CostPrice, 0) As [ProductCost] ")
                End If
                ' With the last-purchase display method, an item that is both made and bought
                ' takes the sum of its production cost parts when it was last produced after it
                ' was last purchased, and its last purchase cost otherwise. Made-only items use
                ' production cost, and everything else uses last purchase cost.
                If _lLastPurchaseCostID = Val(clsCostDisplayMethodVar.GetValue(LANTAVIA.Enums.EnumCostDiplayMethod.CostDisplayMethod_LastPurchase, _typConnection, LANTAVIA.Enums.ReturnTypes.ID)) Then
                    If bProductCodeIsLargestDescendingUOM Then
                        ' This opening bracket pairs with the closing "END ))" below, which wraps
                        ' the whole CASE in the UOM conversion.
                        sSQL.AppendLine(" , ( dbo.ConvertToProductUOM( P.ID , PAU.UOMID ")
                    End If
                    sSQL.AppendLine(",  CASE WHEN [P].MakeItem = 1 AND [P].BuyItem = 1 THEN ")
                    sSQL.AppendLine("       CASE WHEN P.LastProductionDate > P.LastPurchaseDate THEN ")
                    sSQL.AppendLine("           P.LastLabourCost + P.LastOverheadCost + P.LastMaterialCost + P.LastExternalProcCost ")
                    sSQL.AppendLine("       ELSE ")
                    sSQL.AppendLine("           ISNULL(P.LastPurchaseCost, 0) ")
                    sSQL.AppendLine("       END ")
                    sSQL.AppendLine("   WHEN [P].MakeItem = 1 THEN ")
                    sSQL.AppendLine("      P.LastLabourCost + P.LastOverheadCost + P.LastMaterialCost + P.LastExternalProcCost ")
                    sSQL.AppendLine("   WHEN [P].BuyItem = 1 THEN ")
                    sSQL.AppendLine("      ISNULL(P.LastPurchaseCost, 0)")
                    sSQL.AppendLine("   ELSE ")
                    sSQL.AppendLine("      ISNULL(P.LastPurchaseCost, 0) ")
                    If Not bProductCodeIsLargestDescendingUOM Then sSQL.AppendLine("  END AS  [LastCost]  ")
                    If bProductCodeIsLargestDescendingUOM Then sSQL.AppendLine("   END )) AS [LastCost] ")
                Else
                    If Not bProductCodeIsLargestDescendingUOM Then sSQL.AppendLine(" , ISNULL(P.LastLandedCost,0) As [LastCost] ")
                    If bProductCodeIsLargestDescendingUOM Then sSQL.AppendLine(" , CASE WHEN ISNULL(P.LastLandedCost,0) = 0 THEN 0 ELSE (dbo.ConvertFromProductUOM(P.ID, PAU.UOMID, P.LastLandedCost)) END As [LastCost] ")
                End If
                For lIndx As Integer = 0 To _typPriceLevel.Length - 1
                    ' A product/UOM pair with no matching price-level row shows a price of 0.
                    sSQL.AppendLine("  , CASE WHEN PPL.ProductID IS NULL THEN 0.000000 ELSE PPL.[" & _typPriceLevel(lIndx).ID & "] END AS [" & _typPriceLevel(lIndx).ID & "] ")
                    ' The tax-inclusive column multiplies the price by 1 + rate/100. With a
                    ' default rate of 10 the factor is 1.1, so a price of 20 shows as 22.
                    sSQL.AppendLine("  , CASE WHEN PPL.ProductID IS NULL THEN 0.000000 ELSE PPL.[" & _typPriceLevel(lIndx).ID & "] * " & 1 + clsTax.GetDefaultTaxRate(_typConnection) / 100 & " END AS [" & _typPriceLevel(lIndx).ID & "_GSTInc] ")
                Next
                sSQL.AppendLine(" FROM  [ProdAltUOM] AS [PAU] ")
                sSQL.AppendLine("   LEFT JOIN [Product] AS [P] ON [P].ID = [PAU].ProductID ")
                sSQL.AppendLine("   LEFT JOIN ProductStyle ON ProductStyle.ID = P.ProductStyleID")
                sSQL.AppendLine("   LEFT JOIN [ProductCost] AS [PCost] ON ")
                sSQL.AppendLine("   ( ")
                sSQL.AppendLine("          P.ID = PCost.ProductID ")
                ' Picks the most recent cost record effective on or before the selected effective
                ' date.
                sSQL.AppendLine("          AND PCost.[ID] = (SELECT TOP 1 [ID] FROM [ProductCost] PCost_IN WHERE PCost_IN.ProductID = P.ID AND [EffectiveDate] <= " & _typConnection.dbcConnector.Date2SQL(gcmlFunction.GetCalendarDate(dtpEffectiveDate)) & " ORDER BY EffectiveDate DESC) ")
                sSQL.AppendLine("   ) ")
                sSQL.AppendLine("   LEFT JOIN [Param] AS [U] ON [PAU].UOMID = U.ID ")
                ' The language-specific code is joined here and preferred in the CASE above
                ' whenever a translation exists for the current language.
                sSQL.AppendLine("   LEFT JOIN [Param_ML] AS [U_ML] ON (U.ID = U_ML.ID AND U_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ") ")
                sSQL.AppendLine("   LEFT JOIN [Param] AS [PG] ON P.ProductGroupID = PG.ID ")
                sSQL.AppendLine("   LEFT JOIN [Param_ML] AS [PG_ML] ON (PG.ID = PG_ML.ID AND PG_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")")
                ' The inner join limits rows to products in the chosen report group, and it is
                ' added only when a group is selected.
                If txtReportGroup.ID > 0 Then
                    sSQL.AppendLine("   INNER JOIN [ProdReportGroup] AS [PRG] ON ")
                    sSQL.AppendLine("   ( ")
                    sSQL.AppendLine("         PAU.ProductID = PRG.ProductID ")
                    sSQL.AppendLine("         AND PRG.GroupID = " & txtReportGroup.ID)
                    sSQL.AppendLine("   ) ")
                End If
                sSQL.AppendLine("   LEFT JOIN ")
                sSQL.AppendLine("   ( ")
                ' The price-level subquery for the effective date is matched on both product and
                ' UOM, so each unit of measure carries its own prices.
                sSQL.AppendLine(clsProductPriceLevel.GetSQL_ProductPriceLevels(_typPriceLevel, gcmlFunction.GetCalendarDate(dtpEffectiveDate), _typConnection))
                sSQL.AppendLine("   ) AS [PPL] ON (PAU.ProductID = PPL.ProductID AND PAU.UOMID = PPL.UOMID) ")

                ' Only active, saleable alternative units of non-excluded products belonging to
                ' the current principal are listed.
                sSQL.AppendLine(" WHERE PAU.Active = 1")
                sSQL.AppendLine("   AND P.PrincipalID = " & WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection))
                sSQL.AppendLine("   AND P.NonSaleableItem = 0")
                sSQL.AppendLine("   AND PAU.Saleable = 1")
                ' Each lookup filter is applied only when its ID is greater than zero, so an empty
                ' lookup means no restriction.
                If txtProductGroup.ID > 0 Then sSQL.AppendLine("   AND P.ProductGroupID = " & txtProductGroup.ID)
                If txtProduct.ID > 0 Then sSQL.AppendLine("   AND P.ID = " & txtProduct.ID)
                If txtProductStyle.ID > 0 Then sSQL.AppendLine(" AND P.ProductStyleID = " & txtProductStyle.ID)
                If txtUOM.ID > 0 Then sSQL.AppendLine("   AND PAU.UOMID = " & txtUOM.ID)
                If bIsLoading Then sSQL.AppendLine("   AND PAU.ID = -1 ")
                If chkActive.Checked Then sSQL.AppendLine("   AND P.Active = 1")
                If _bPriceSalesAndAltSalesUOMsOnly Then
                    ' Limits rows to each product's sales UOM or to units flagged as alternative
                    ' sales units.
                    sSQL.AppendLine("  AND ( PAU.UOMID = P.Sales_UOMID OR PAU.IsAltSalesUOM = 1 )")
                End If
                If chkPriceByProductStyle.Checked Then
                    sSQL.AppendLine(") as Lines")
                    ' Groups by every non-aggregated column of the outer select, so the MAX values
                    ' are computed per style or product, UOM and date.
                    sSQL.AppendLine("GROUP BY ProductID, UOMID, ProductCode, ProductDesc, ProductGroup, UOM, EffectiveDate, IsProductStyle, ProductStyleID")
                    sSQL.AppendLine("ORDER BY ProductCode")
                Else
                    sSQL.AppendLine(" ORDER BY P.[Code] ")
                End If
            End If
        Catch ex As Exception
            ' On error the message is reported and whatever SQL was built so far is returned.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL.ToString
    End Function
    ''' <summary>
    ''' _lMaxRows records the row count returned by the query.
    ''' </summary>
    Private Sub LoadDataToGrid(Optional ByVal bIsLoading As Boolean = False)
        Try
            Dim dvData As DataView
            Dim sSQL As String = ""
            Dim bPreviousIsLoadingState As Boolean
            bPreviousIsLoadingState = _bIsLoading
            sSQL = GetSQL_ProductPricing(bIsLoading)
            dvData = _typConnection.dbcConnector.GetDataView(sSQL)
            _lMaxRows = dvData.Count
            ' _bIsLoading is held True while the data source is assigned. It is then restored to
            ' its earlier value rather than to False, so a load that happens during another load
            ' keeps the outer state.
            _bIsLoading = True
            grdPriceLevel.DataSource = dvData
            _bIsLoading = bPreviousIsLoadingState
            ' Once data is shown, the hint that prompts the user to list products is removed.
            HideFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing until the form is initialised, and hides the progress form that a save leaves
    ''' visible.
    ''' </summary>
    Private Sub ListData()
        Try
            If _bInitialised = False Then Exit Sub
            LoadDataToGrid()
            frmProgress.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub SaveProductPriceLevels()
        Try
            ' ValidateForm returns True unless it raises an error.
            If ValidateForm() = False Then Exit Try
            ' Asks for confirmation, showing the row count and effective date. No is the default
            ' button, and any answer other than Yes cancels.
            If _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_3", vbQuestion + vbYesNo + vbDefaultButton2, grdPriceLevel.Rows_Count, gcmlFunction.GetCalendarDate(dtpEffectiveDate)) <> MsgBoxResult.Yes Then Exit Try
            Me.Cursor = Cursors.WaitCursor
            Dim sSQL As String = ""
            Dim lProdID As Long
            Dim lPriceLevelID As Long
            Dim lUOMID As Long
            Dim sEffectiveDate As String = ""
            Dim decPrice As Decimal
            Dim bResult As Boolean = True
            sEffectiveDate = _typConnection.dbcConnector.Date2SQL(gcmlFunction.GetCalendarDate(dtpEffectiveDate))
            With grdPriceLevel
                frmProgress.ProgressBarMaximum = .Rows_Count
                frmProgress.ProgressBarValue = 0
                frmProgress.Visible = True
                _typConnection.dbcConnector.BeginTransaction()
                ' Each row becomes one batch of statements with one statement per numeric-named
                ' column. For price levels 1 and 2, the columns "1" and "2" are saved, while
                ' "1_GSTInc", "ProductID" and similar columns are skipped.
                For Each row As DataRowView In CType(grdPriceLevel.DataSource, DataView)
                    sSQL = ""
                    For Each col As DataColumn In row.DataView.Table.Columns
                        If IsNumeric(col.ColumnName) Then
                            lProdID = Val(row("ProductID"))
                            lPriceLevelID = Val(col.ColumnName)
                            lUOMID = Val(row("UOMID").ToString)
                            decPrice = Val(row(col.ColumnName).ToString)
                            ' When styles are in use, a style row's negative ID is negated back,
                            ' so ProductID -7 saves prices for style 7.
                            If _bUseProductStyles AndAlso Val(row("IsProductStyle").ToString) = 1 Then
                                sSQL = sSQL & clsProductPriceLevel.GetSQL_SaveProductStylePriceLevels(lProdID * -1, lUOMID, lPriceLevelID, sEffectiveDate, decPrice, _typConnection) & vbNewLine
                            Else
                                sSQL = sSQL & clsProductPriceLevel.GetSQL_SaveProductPriceLevel(lProdID, lUOMID, lPriceLevelID, sEffectiveDate, decPrice, _typConnection) & vbNewLine
                            End If
                        End If
                    Next
                    ' Each row's batch runs inside the single transaction, and the first failure
                    ' stops the loop.
                    bResult = _typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then
                        Exit For
                    Else
                        frmProgress.ProgressBarValue += 1
                        ' DoEvents lets the progress bar repaint during a long save.
                        Application.DoEvents()

                    End If
                Next
                ' The commit is attempted only if every row succeeded. Any failed row or failed
                ' commit rolls back all rows.
                If bResult = True Then bResult = _typConnection.dbcConnector.CommitTransaction
                If bResult = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), vbCritical)
                Else
                    ' Reloads the grid so it shows prices as stored for the effective date.
                    LoadDataToGrid()
                    _typConnection.chlHandler.MLMsg_Handler("stdSaved", vbInformation)
                End If

                frmProgress.ProgressBarValue = frmProgress.ProgressBarMaximum
            End With
        Catch ex As Exception
            ' An exception also rolls back the open transaction.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            _typConnection.dbcConnector.RollbackTransaction()
        End Try
        ' Outside the Try, so the cursor is restored on success, cancellation and error alike.
        Me.Cursor = Cursors.Default
    End Sub
    Private Function ValidateForm() As Boolean
        ValidateForm = False
        Try
            ValidateForm = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Either shows the moving pointer image and starts its timer, or pulses the list button,
    ''' depending on _bUseShowFinger.
    ''' </summary>
    Public Sub ShowFinger()
        Try
            If _bUseShowFinger Then
                picHandPointer.Visible = True
                tmrHandPointer.Enabled = True
            Else
                btnListProducts.StartPulsing()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Reverses ShowFinger for whichever hint style is in use.
    ''' </summary>
    Public Sub HideFinger()
        Try
            If _bUseShowFinger Then
                tmrHandPointer.Enabled = False
                picHandPointer.Visible = False
            Else
                btnListProducts.StopPulsing
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the pointer 2 pixels per tick and reverses direction outside a band from 2 to 14
    ''' pixels right of the button. For a button with Left 100 and Width 80, the band is 182 to 194.
    ''' </summary>
    Private Sub tmrHandPointer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrHandPointer.Tick
        Try
            Dim lHandStartPosition As Integer = btnListProducts.Left + btnListProducts.Width + 2
            Dim lHandEndPosition As Integer = btnListProducts.Left + btnListProducts.Width + 14
            If picHandPointer.Location.X < lHandStartPosition Then
                _bMovement = True
            ElseIf picHandPointer.Location.X > lHandEndPosition Then
                _bMovement = False
            End If


            If _bMovement = False Then
                picHandPointer.Left = picHandPointer.Left - 2
            Else
                picHandPointer.Left = picHandPointer.Left + 2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

End Class
