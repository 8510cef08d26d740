' Applies a bulk price change to the product price-level grid for each price level ticked in the
' selection grid, and can also fill a tax-inclusive copy of each new price. FillPriceToGrid reads
' the amount, the decimal count and the mode from the form, works out each new price, passes it
' through GetCustomisedRoundingResult for last-digit rounding rules, and writes it into the
' level's column and its "_GSTInc" column. _bIsLoading is held True while the grid is written and
' is reset at the end. chkApplyGridPct switches between two modes: per-level discount or markup
' read from the selection grid, or the manual increase, decrease and set-amount controls, which
' its CheckedChanged handler disables and clears.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Partial Public Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Each selected level row supplies Level (1-based; minus 1 gives the index into
    ''' _typPriceLevel), DiscountLevel (used as it is, as the index of the level a discount is taken
    ''' from), DefaultDiscount and MarkUpPercent. Every product row in grdPriceLevel then gets a new
    ''' price in that level's column.
    ''' </summary>
    Private Sub FillPriceToGrid()
        Try
            Dim decPriceUp As Decimal = 0
            Dim intDecimals As Integer = 0
            Dim decNewPrice As Decimal = 0
            Dim decPrice As Decimal = 0
            Dim decMarkUp As Decimal = 0
            Dim iLvl As Integer = 0
            Dim iCostPriceCol As Integer = 0
            Dim iMarkUpIndex As Integer
            Dim iDiscIndex As Integer
            Dim dtbViewR As DataView

            dtbViewR = gdvPriceLevelSelect.DataSource
            ' The filter only serves this count check. The loop below tests Selected on each row
            ' itself, and the filter is cleared again on each normal way out.
            dtbViewR.RowFilter = "Selected = 1"
            If dtbViewR.Count < 1 Then
                dtbViewR.RowFilter = ""
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_1", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            decPriceUp = gcmlFunction.GetValue(txtAmount.Text, 6)

            If chkApplyGridPct.Checked = True Then
                ' Grid-percent mode overwrites level prices from each level's discount or markup,
                ' so it asks first. Any answer but Yes leaves the grid unchanged.
                If _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
                    dtbViewR.RowFilter = ""
                    Exit Try
                End If
            End If

            ' Lets pending window messages, such as repainting after the dialog closes, run before
            ' the long loop starts.
            Application.DoEvents()

            ' The combo's index is the decimal count itself: index 0 rounds to whole units and
            ' index 3 to three places. With nothing selected, 2 is used.
            If cmbRoundToNoOfDecimal.SelectedIndex < 0 Then
                intDecimals = 2
            Else
                intDecimals = cmbRoundToNoOfDecimal.SelectedIndex
            End If

            _bIsLoading = True 'Set is loading to true so the price will evaluate so it wont trigger the event from the grid control to calculate the price

            decPriceUp = gcmlFunction.GetValue(txtAmount.Text, 6)

            iCostPriceCol = grdPriceLevel.ColIndex("ProductCost")

            ' Walks the whole selection source rather than the filtered view, so the Selected test
            ' below is what limits the work.
            For Each Row As System.Data.DataRowView In grdPriceLevelSelect.DataSource
                If Row("Selected") <> 0 Then
                    iLvl = Row("Level") - 1
                    iDiscIndex = Row("DiscountLevel")
                    ' A DBNull or non-numeric value makes the conversion throw, so a missing
                    ' discount or markup counts as 0.
                    Try
                        decPrice = Row("DefaultDiscount")
                    Catch ex As Exception
                        decPrice = 0
                    End Try
                    Try
                        decMarkUp = Row("MarkUpPercent")
                    Catch ex As Exception
                        decMarkUp = 0
                    End Try

                    With grdPriceLevel
                        If chkApplyGridPct.Checked Then
                            ' A level with neither a discount nor a markup is left untouched in
                            ' this mode.
                            If decPrice = 0 And decMarkUp = 0 Then Continue For
                            ' Discount wins when both are set. The base is the price already in
                            ' the DiscountLevel column, not the cost: with 20.00 there and
                            ' DefaultDiscount 10, 20 - 2 gives 18.00 in this level's column.
                            If decPrice <> 0 Then
                                For iRowIndex As Integer = 0 To .Rows_Count - 1
                                    Dim currentValue As Decimal = gcmlFunction.GetValue(.Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iDiscIndex).ID)).ToString(), 6)
                                    decNewPrice = Math.Round((currentValue - (currentValue * (decPrice / 100))), intDecimals)
                                    decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                    ' In this mode a zero result, such as from an empty or zero
                                    ' base, is not written, so the level keeps its old price.
                                    If decNewPrice <> 0 Then
                                        .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        ' The tax-inclusive value comes from the rounded ex-tax
                                        ' price: 18.00 at a 10% default rate gives 19.80. The
                                        ' setting is read again for each product row.
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    End If
                                Next
                            Else
                                ' Markup path, used only when there is no discount: the base is
                                ' ProductCost, so a cost of 10.00 with MarkUpPercent 25 gives
                                ' 12.50.
                                For iRowIndex As Integer = 0 To .Rows_Count - 1
                                    Dim currentValue As Decimal = Val(.Item(iRowIndex, iCostPriceCol).ToString)
                                    decNewPrice = Math.Round((currentValue + (currentValue * (decMarkUp / 100))), intDecimals)
                                    decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                    If decNewPrice <> 0 Then
                                        .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            ' Manual mode works on each level's own current price and uses the
                            ' amount from txtAmount. Val returns 0 for an empty or non-numeric
                            ' cell, and unlike grid-percent mode a zero result is written. If none
                            ' of the three mode buttons is checked, no prices change.
                            If rdoIncreaseBy.Checked = True Then
                                If rdoPercents.Checked = True Then
                                    ' Percent increase: 10.00 with an amount of 5 gives 10.50.
                                    For iRowIndex As Integer = 0 To .Rows_Count - 1
                                        Dim currentValue As Decimal = Val(.Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)).ToString)
                                        decNewPrice = Math.Round((currentValue + (currentValue * (decPriceUp / 100))), intDecimals)
                                        decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                        .Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    Next
                                ElseIf rdoDollars.Checked = True Then
                                    ' Dollar increase adds the amount itself: 10.00 plus 1.25
                                    ' gives 11.25.
                                    For iRowIndex As Integer = 0 To .Rows_Count - 1
                                        decNewPrice = Math.Round(Val(.Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)).ToString) + decPriceUp, intDecimals)
                                        decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                        .Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    Next
                                End If
                            ElseIf rdoDecreaseBy.Checked = True Then
                                If rdoPercents.Checked = True Then
                                    ' Percent decrease: 10.00 with an amount of 5 gives 9.50.
                                    For iRowIndex As Integer = 0 To .Rows_Count - 1
                                        Dim currentValue As Decimal = Val(.Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)).ToString)
                                        decNewPrice = Math.Round((currentValue - (currentValue * (decPriceUp / 100))), intDecimals)
                                        decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                        .Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    Next
                                ElseIf rdoDollars.Checked = True Then
                                    For iRowIndex As Integer = 0 To .Rows_Count - 1
                                        ' Dollar decrease subtracts the amount itself: 10.00 minus
                                        ' 1.25 gives 8.75.
                                        decNewPrice = Math.Round(Val(.Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)).ToString) - decPriceUp, intDecimals)
                                        decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                        .Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                        If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                            decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                            .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                        End If
                                    Next
                                End If
                            ElseIf rdoSetAmountTo.Checked = True Then
                                For iRowIndex As Integer = 0 To .Rows_Count - 1
                                    ' Every product row gets the same amount, so its rounded value
                                    ' and its tax-inclusive value are the same for all rows.
                                    decNewPrice = Math.Round(decPriceUp, intDecimals)
                                    decNewPrice = GetCustomisedRoundingResult(decNewPrice, intDecimals)
                                    .Item(iRowIndex, .ColIndex(_typPriceLevel(iLvl).ID)) = decNewPrice
                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                        decNewPrice = gcmlFunction.RoundNumber(decNewPrice * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100)), intDecimals)
                                        .Item(iRowIndex, grdPriceLevel.ColIndex(_typPriceLevel(iLvl).ID & "_GSTInc")) = decNewPrice
                                    End If
                                Next
                            End If
                        End If
                    End With
                End If
            Next

            dtbViewR.RowFilter = ""

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Sits outside the Try, so the flag is reset on every way out, including the early exits
        ' and after an error has been reported.
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' Adjusts only the last shown digit of an amount the caller has already rounded, using the
    ''' rule stored in _typRounding for that digit. The result is set to decAmount first, so the
    ''' amount comes back unchanged when chkRounding is off, when NearestValue equals the digit,
    ''' when the direction is neither up nor down, or when anything throws.
    ''' </summary>
    Private Function GetCustomisedRoundingResult(decAmount As Decimal, intDecimals As Integer) As Decimal
        GetCustomisedRoundingResult = decAmount
        Dim RoundingCentsVal As Integer = 0
        Try
            If chkRounding.Checked = False Then
                Exit Function
            Else
                Dim lNoOfDigit As Long
                ' The unit is whatever the last printed digit stands for. "12.34" has length 5
                ' with "." at position 3, so the unit is 1/10^(5-3) = 0.01. With no "." the unit
                ' is 1. This runs after Math.Round, so the digit used is the one left by
                ' intDecimals, the number of decimals the caller rounded to.
                Dim strAmount As String = decAmount.ToString("F" & intDecimals)
                lNoOfDigit = strAmount.Length
                ' The last character is the digit being rounded: 12.37 gives 7, and with no
                ' decimals 125 gives 5.
                RoundingCentsVal = Val(strAmount.Substring(lNoOfDigit - 1))
                Dim iNoChars As Decimal = InStrRev(strAmount, ".")
                If iNoChars > 0 Then
                    iNoChars = 1 / (10 ^ (lNoOfDigit - iNoChars))
                Else
                    iNoChars = 1
                End If

                ' Up: a NearestValue above the digit moves up within the same ten (12.37 with 9
                ' gives 12.39). A NearestValue below the digit carries into the next ten (12.37
                ' with 5 adds 8 units, giving 12.45).
                With _typRounding(RoundingCentsVal)
                    If .DirectionID = _typRoundingDirectionVar._lRoundingDirectionID_Up Then
                        Select Case .NearestValue
                            Case Is < RoundingCentsVal
                                GetCustomisedRoundingResult = decAmount + (((10 + (.NearestValue - RoundingCentsVal))) * iNoChars)
                            Case Is > RoundingCentsVal
                                GetCustomisedRoundingResult = decAmount + (((.NearestValue - RoundingCentsVal)) * iNoChars)
                        End Select
                    ' Down mirrors this: a NearestValue below the digit moves down within the ten
                    ' (12.37 with 5 gives 12.35). A NearestValue above the digit drops into the
                    ' previous ten (12.33 with 9 subtracts 4 units, giving 12.29).
                    ElseIf .DirectionID = _typRoundingDirectionVar._lRoundingDirectionID_Down Then
                        Select Case .NearestValue
                            Case Is > RoundingCentsVal
                                GetCustomisedRoundingResult = decAmount - (((10 - (.NearestValue - RoundingCentsVal))) * iNoChars)
                            Case Is < RoundingCentsVal
                                GetCustomisedRoundingResult = decAmount + (((.NearestValue - RoundingCentsVal))) * iNoChars
                        End Select
                    End If
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Sub chkActive_CheckedChanged(sender As Object, e As EventArgs) Handles chkActive.CheckedChanged
        ShowFinger()
    End Sub

    ''' <summary>
    ''' Grid-percent mode takes its numbers from the selection grid, so the manual mode buttons and
    ''' the amount box are disabled while it is on. Turning it off enables them again without
    ''' restoring the cleared values.
    ''' </summary>
    Private Sub chkApplyGridPct_CheckedChanged(sender As Object, e As EventArgs) Handles chkApplyGridPct.CheckedChanged
        Try
            Dim bEnable As Boolean = True
            If chkApplyGridPct.Checked = True Then bEnable = False
            If bEnable = False Then
                ' _bInitialised is False only while the radio buttons and the amount are cleared,
                ' so anything that tests it sees the form as not initialised during these resets.
                _bInitialised = False
                rdoIncreaseBy.Checked = False
                rdoDecreaseBy.Checked = False
                txtAmount.Text = ""
                _bInitialised = True
            End If
            rdoDecreaseBy.Enabled = bEnable
            rdoIncreaseBy.Enabled = bEnable
            rdoSetAmountTo.Enabled = bEnable
            rdoPercents.Enabled = bEnable
            rdoDollars.Enabled = bEnable
            txtAmount.Enabled = bEnable
            ' The selection grid's formatting rules are applied again after every toggle, on or
            ' off.
            PriceLevelSelectionGrid_ApplyCellFormattingRules()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
