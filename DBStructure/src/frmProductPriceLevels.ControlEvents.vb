' Builds the price-level grid and handles the form's controls for listing, editing, saving,
' exporting and printing product prices per price level. SetTableStyle adds one price column per
' price level, plus an optional "<ID>_GSTInc" column, and stores the levels in _typPriceLevel. The
' cell-change handlers read _typPriceLevel, so SetTableStyle must run before any price is edited.
' When a price cell changes, CellValueChanged passes control to Price_ValueChanged, which writes
' the matching GST-inclusive or base price into the same row, with _bIsLoading blocking re-entry
' during that write. Filter controls either list rows at once through ListData or only call
' ShowFinger and wait for the list to be requested.
Imports System.ComponentModel
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraPrinting
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIAGrid

Partial Public Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form


    ''' <summary>
    ''' Columns are bound by field name, so the grid's data source must supply every name used here,
    ''' including the per-level ID and "&lt;ID&gt;_GSTInc" names. The two ID columns get width 0,
    ''' which keeps them in the row data without showing them.
    ''' </summary>
    Private Sub SetTableStyle()
        Try
            ' Stays empty unless product styles are used, where it receives the configured row
            ' colour.
            Dim strPriceLevelColour As String = ""

            'Product ID
            Dim txtCol_ProductId As New DataGridTextColumn()
            txtCol_ProductId.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_ProductId, "ProductID", "", 0, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            'UOM ID
            Dim txtCol_UOMId As New DataGridTextColumn()
            txtCol_UOMId.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_UOMId, "UOMID", "", 0, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            'Product code
            Dim txtCol_Code As New DataGridTextColumn()
            txtCol_Code.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_Code, "ProductCode", "Product Code", 100, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            'Product description
            Dim txtCol_Name As New DataGridTextColumn()
            txtCol_Name.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_Name, "ProductDesc", "Product Description", 130, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            'Product group code
            Dim txtCol_GroupName As New DataGridTextColumn()
            txtCol_GroupName.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_GroupName, "ProductGroup", "Product Group", 90, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            'UOM
            Dim txtCol_DefaultUnit As New DataGridTextColumn()
            txtCol_DefaultUnit.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_DefaultUnit, "UOM", "Unit", 60, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            Dim txtEffectiveDate As New DataGridTextColumn()
            txtEffectiveDate.ReadOnly = True
            gcmlFunction.SetGridCol(txtEffectiveDate, "EffectiveDate", "Effective Date", 80, grdPriceLevel, HorizontalAlignment.Center, "", 1)
            ' Short-date format from the language settings, not a fixed pattern, so the date
            ' displays per the user's locale.
            txtEffectiveDate.Format = _typConnection.chlHandler.Language.Formats("Date_Short")

            'Last In Cost
            Dim txtCol_ActualCost As New DataGridTextColumn()
            txtCol_ActualCost.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_ActualCost, "LastCost", "Last Cost", 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
            txtCol_ActualCost.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
            ' An empty NullText shows a product with no cost as a blank cell rather than a null
            ' marker.
            txtCol_ActualCost.NullText = ""

            'Product Cost
            Dim txtCol_Cost As New DataGridTextColumn()
            txtCol_Cost.ReadOnly = True
            gcmlFunction.SetGridCol(txtCol_Cost, "ProductCost", "Std Cost", 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
            txtCol_Cost.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
            txtCol_Cost.NullText = ""

            'Get price levels
            _typPriceLevel = clsPriceLevel.GetPriceLevels(_typConnection)

            'For each price level set a price column with the correct format
            For iPrice As Integer = 0 To _typPriceLevel.Length - 1

                Dim txtCol_Price As New DataGridTextColumn()
                ' The field name is the price level's ID and the header is its code, so a level
                ' with ID 3 is bound to column "3". Price_ValueChanged depends on this naming.
                gcmlFunction.SetGridCol(txtCol_Price, _typPriceLevel(iPrice).ID, _typPriceLevel(iPrice).Code, 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
                txtCol_Price.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")


                ' The setting is read on every pass of the loop, so either every level gets a
                ' GST-inclusive column or none does.
                If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                    'As tax applies on a product basis, add column with _GSTInc for each price level
                    Dim txtPriceLevelGST As New DataGridTextColumn()
                    ' The "_GSTInc" suffix is how Price_ValueChanged tells a GST-inclusive column
                    ' from a base one, by looking for the underscore.
                    gcmlFunction.SetGridCol(txtPriceLevelGST, _typPriceLevel(iPrice).ID & "_GSTInc", _typPriceLevel(iPrice).Code & "GST Inc", 80, grdPriceLevel, HorizontalAlignment.Right, "", 1)
                    txtPriceLevelGST.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")

                End If

            Next

            If _bUseProductStyles Then

                ' The row colour comes from a system parameter and falls back to "Beige" when none
                ' is set.
                strPriceLevelColour = _typConnection.prmParameters.GetParamID("LANTAVIA_SYSTEM_COLOUR", SearchParam_Types.Combo, "PRICE_LEVELS_PRODUCT_STYLE", SearchParam_SortByTypes.Default)
                If strPriceLevelColour = "" Then strPriceLevelColour = "Beige"

                pnlLegendStyle.BackColor = gcmlFunction.GetColour(strPriceLevelColour)
                ' Rows whose IsProductStyle value is "1" are painted in the chosen colour, and the
                ' legend panel shows the same colour so users can read it.
                grdPriceLevel.ColourField = "IsProductStyle"
                grdPriceLevel.SetColourValues("1", strPriceLevelColour)
                grdPriceLevel.ColourRows = True

            End If

            ' Runs after all columns and colour settings are in place so the grid picks them up in
            ' one pass.
            grdPriceLevel.ReApplyGridColumnStyles()


        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub grdPriceLevel_Resize(sender As Object, e As EventArgs) Handles grdPriceLevel.Resize
        Try
            ' Hands the description column's index and 100 to the shared resize helper, so layout
            ' on resize is decided there rather than here.
            gcmlFunction.ResizeGrid(grdPriceLevel, grdPriceLevel.ColIndex("ProductDesc"), 100)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub grdPriceLevel_CurrentCellChanged(sender As Object, e As EventArgs) Handles grdPriceLevel.CurrentCellChanged
        Try
            ' Rows at or past _lMaxRows count as new rows, and ChangeReadonlyGrid switches the
            ' grid's editability to match.
            Dim bIsNewRow As Boolean = grdPriceLevel.CurrentRowIndex >= _lMaxRows

            clsCommonFunctions.ChangeReadonlyGrid(grdPriceLevel, bIsNewRow, _typConnection)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub gdvPriceLevel_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvPriceLevel.CellValueChanged
        Try
            ' Skips changes made while loading, in view mode, or before any data is bound, so only
            ' user edits lead to price recalculation.
            If _bIsLoading Or _eMode = enumFormOpeningMode.VIEW_MODE Or grdPriceLevel.DataSource Is Nothing Then Exit Sub
            ' Set before Price_ValueChanged writes the partner column. That write changes a cell
            ' again, and without the flag this handler would fire again and recompute the first
            ' column from the rounded second.
            _bIsLoading = True

            If gdvPriceLevel.ActiveEditor IsNot Nothing Then
                ' Closing the editor commits the typed value to the row, so Price_ValueChanged
                ' reads the new figure and not the previous one.
                gdvPriceLevel.CloseEditor()
            End If

            'Fill price wise gst inclusive or price should go into first and second list since in price level column we have two types(base price and GSTInc price)
            Dim lBasePrice As New List(Of String)
            Dim lPricewiseGSTInclusive As New List(Of String)
            ' Base column names are the level IDs as text, and GST-inclusive names add "_GSTInc",
            ' mirroring how SetTableStyle named the columns. Edits to any other column, such as
            ' costs, match neither list and are ignored.
            lBasePrice.AddRange(_typPriceLevel.Select(Function(typLine) typLine.ID.ToString).ToList)
            lPricewiseGSTInclusive.AddRange(_typPriceLevel.Select(Function(typLine) typLine.ID.ToString & "_GSTInc").ToList)

            If lBasePrice.Contains(e.Column.FieldName) Then
                'Which is nothing but base price (GST Exclusive) item price level field  
                Price_ValueChanged(sender, New EventArgs)
            End If

            If lPricewiseGSTInclusive.Contains(e.Column.FieldName) Then
                'Which is nothing but GST Inclusive item price level field
                Price_ValueChanged(sender, New EventArgs)
            End If

            ' Cleared on both the normal and the error path so later edits are not blocked.
            _bIsLoading = False

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Converts the price in the focused cell to its counterpart using the default tax rate and
    ''' writes the result into the paired column of the same row. For example, with a 10% rate and 2
    ''' decimals, 110 entered in "3_GSTInc" becomes 110 / 1.10 = 100.00 in "3", and 100 entered in
    ''' "3" becomes 110.00 in "3_GSTInc".
    ''' </summary>
    Private Sub Price_ValueChanged(sender As Object, e As EventArgs)
        Try
            Dim decNew As Decimal
            Dim decCurrentValue As Decimal
            Dim strPriceHeader As String
            Dim strColumHeader As String

            ' A negative row index means no row is current, so there is nothing to convert.
            If grdPriceLevel.CurrentRowIndex < 0 Then Exit Sub

            ' The number of decimals for the result comes from a default value, and 2 is used when
            ' it reads as 0.
            Dim iResult As Integer = CInt(_typDefaultValueVar.GetValue_DefaultValue("PRECISIONS_FOR_RESULT"))
            If iResult = 0 Then iResult = 2

            ' The cell value is read with 6 decimals, matching the CurrencySix display format,
            ' before being rounded to iResult decimals.
            decCurrentValue = gcmlFunction.GetValue(grdPriceLevel.Item(grdPriceLevel.CurrentCell).ToString, 6)

            strPriceHeader = gdvPriceLevel.FocusedColumn.FieldName
            decNew = gcmlFunction.RoundNumber(decCurrentValue / (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), iResult)

            ' An underscore after the first character marks a GST-inclusive column. The base
            ' column's name is the text before the underscore, so "3_GSTInc" maps to "3".
            If strPriceHeader.IndexOf("_") > 0 Then
                'Calculate the base price
                decNew = gcmlFunction.RoundNumber(decCurrentValue / (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), iResult)
                strColumHeader = strPriceHeader.Substring(0, strPriceHeader.IndexOf("_"))
            Else
                'Calculate GST inclusive price
                decNew = gcmlFunction.RoundNumber(decCurrentValue * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), iResult)
                strColumHeader = strPriceHeader & "_GSTInc"
            End If

            'Update the matching price column
            CType(grdPriceLevel.DataSource, DataView)(grdPriceLevel.CurrentRowIndex).Item(strColumHeader) = decNew

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            SaveProductPriceLevels()

            ' Closing goes through btnExit so the same exit path runs. If saving throws, control
            ' jumps to the Catch and the form stays open.
            If _bExitOnUpdate Then btnExit.PerformClick()

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnPreviewResult_Click(sender As Object, e As EventArgs) Handles btnPreviewResult.Click
        Try
            Me.Cursor = Cursors.WaitCursor

            FillPriceToGrid()

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' Outside the Try so the wait cursor is reset even when FillPriceToGrid fails, since the
        ' Catch handles the error and does not rethrow.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Try
            clsExportClass.ExportFile(grdPriceLevel, Me.Text, _typConnection)
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        Try
            If _iPrintObject IsNot Nothing Then
                _iPrintObject.Print(Me, grdPriceLevel, enumPaperLayoutType.Landscape, CType(_typConnection.chlHandler, Handler), "", Nothing)
            Else
                ' Thrown inside the Try so a missing print object is reported through the same
                ' Err_Handler as any print failure.
                Throw New System.Exception("No print object has been set")
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnListProduct_Click(sender As Object, e As EventArgs) Handles btnListProducts.Click
        Try
            ListData()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub txtProduct_ID_Changed(sender As Object, e As EventArgs) Handles txtProduct.ID_Changed, txtProductStyle.ID_Changed
        Try
            ' Choosing a product, or a product style, lists its rows immediately. Without a
            ' product or style only ShowFinger is called, and the list waits until it is requested.
            If txtProduct.ID > 0 OrElse txtProductStyle.ID > 0 Then
                ListData()
            Else
                ShowFinger()
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub txtProductGroup_ID_Changed(sender As Object, e As EventArgs) Handles txtProductGroup.ID_Changed
        Try
            ShowFinger()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub txtReportGroup_ID_Changed(sender As Object, e As EventArgs) Handles txtReportGroup.ID_Changed
        Try
            ShowFinger()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Only a chosen product lists rows here. A product style alone does not, unlike the product
    ''' and style handler above.
    ''' </summary>
    Private Sub txtUOM_ID_Changed(sender As Object, e As EventArgs) Handles txtUOM.ID_Changed
        Try
            If txtProduct.ID > 0 Then
                ListData()
            Else
                ShowFinger()
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Select All and Unselect All are kept mutually exclusive. Clearing chkUnselectAll raises its
    ''' handler, but that handler acts only when checked, so the rows are not touched twice.
    ''' </summary>
    Private Sub chkSelectAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectAll.CheckedChanged
        Try
            If chkSelectAll.Checked Then
                chkUnselectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub chkUnselectAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkUnselectAll.CheckedChanged
        Try
            If chkUnselectAll.Checked Then
                chkSelectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub chkPriceByProductStyle_CheckedChanged(sender As Object, e As EventArgs) Handles chkPriceByProductStyle.CheckedChanged
        Try
            ' The colour legend is visible only while pricing by product style is on.
            pnlLegendStyle.Visible = chkPriceByProductStyle.Checked
            lblLegendStyle.Visible = chkPriceByProductStyle.Checked

            ' The grid is relisted only when it already holds rows, so toggling the option on an
            ' empty grid does not start a search.
            If grdPriceLevel.DataSource IsNot Nothing AndAlso CType(grdPriceLevel.DataSource, DataView).Count > 0 Then
                ListData()
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets Selected to 1 or 0 on every row of the selection grid based only on chkSelectAll. When
    ''' called from Unselect All, chkSelectAll has just been cleared, so every row gets 0.
    ''' </summary>
    Private Sub ChangeCheckStatus()
        Try
            For Each drLine As DataRowView In CType(grdPriceLevelSelect.DataSource, IEnumerable)
                If chkSelectAll.Checked Then
                    drLine("Selected") = 1
                Else
                    drLine("Selected") = 0
                End If
            Next
            ' The rows are changed through the DataRowView, so the grid is refreshed to show the
            ' new check states.
            grdPriceLevelSelect.RefreshDataSource()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub rdoIncreaseBy_CheckedChanged(sender As Object, e As EventArgs) Handles rdoIncreaseBy.CheckedChanged
        Try
            With rdoIncreaseBy
                If .Checked Then
                    ' Passes the radio button's Top so the amount box and type panel move beside
                    ' the chosen option.
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub rdoDecreaseBy_CheckedChanged(sender As Object, e As EventArgs) Handles rdoDecreaseBy.CheckedChanged
        Try
            With rdoDecreaseBy
                If .Checked Then
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub rdoSetAmountTo_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSetAmountTo.CheckedChanged
        Try
            With rdoSetAmountTo
                If .Checked Then
                    PricingMethodTypeChanged(.Top, True)
                End If
            End With
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Lines up the amount field and unit panel with the chosen radio button. A button at Top 50
    ''' puts txtAmount at 48 and pnlType at 36. "Set amount to" forces dollars and disables percent,
    ''' and the other options enable percent again.
    ''' </summary>
    Private Sub PricingMethodTypeChanged(iTop As Integer, Optional bIsSetAmountTo As Boolean = False)
        Try

            If bIsSetAmountTo Then
                rdoDollars.Checked = True
                rdoPercents.Enabled = False
            Else
                rdoPercents.Enabled = True
            End If
            txtAmount.Top = (iTop - 2)
            pnlType.Top = (iTop - 14)

        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' A left click in the list clears both bulk options, so neither stays ticked once a single
    ''' item has been changed by hand.
    ''' </summary>
    Private Sub lstCheckStatus_MouseUp(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = MouseButtons.Left Then
                chkSelectAll.Checked = False
                chkUnselectAll.Checked = False
            End If
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' A new effective date does not relist by itself. It only calls ShowFinger, like the group
    ''' filters.
    ''' </summary>
    Private Sub dtpEffectiveDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            ShowFinger()
        Catch ex As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Uses the form's Tag as a flag to switch the background between gray and black on each
    ''' double-click. With no Tag set, the first double-click gives black.
    ''' </summary>
    Private Sub frmProgress_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles frmProgress.DoubleClick
        If Me.Tag = "1" Then
            Me.BackColor = Color.Gray
            Me.Tag = ""
        Else
            Me.BackColor = Color.Black
            Me.Tag = "1"
        End If
    End Sub

End Class
