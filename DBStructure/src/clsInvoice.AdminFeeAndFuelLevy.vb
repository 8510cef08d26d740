' Adds admin-fee and fuel-levy charges to a saved invoice: each creates a one-line WMS service
' charge, converts it into an invoice line with a subline, adds that line's amounts to the header
' totals and writes line, subline and header through the connector's ExecTransaction, in that
' order. The fuel levy is a percentage of a transport total summed by a UNION ALL query over the
' invoice's customer order, stock receipt and service charge lines. Two shared IDs are looked up
' lazily on first use and reused by later calls in the process. The file also copies a stored
' signature image into a caller's hashtable and reads a debtor's print format ID for an invoice.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsInvoice
    Implements System.IDisposable, AdvancedTextBox.iGetDetails


#Region "Data Members"
    ''' <summary>
    ''' Shared cache for the fuel levy charge's warehouse; 0 means not loaded yet, and
    ''' SaveFuelLevyCharge then fills it from the WH_DEF key of WMS_GEN_DEFAULTS.
    ''' </summary>
    Private Shared _lDefaultWarehouseID As Long 'Used during the creation of the fuel levy service charge
    ''' <summary>
    ''' Shared cache filled by GetFuelLevyRate; if both of its lookups give 0 it stays 0 and the
    ''' lookups run again on the next call.
    ''' </summary>
    Private Shared _lFuelLevyPricingCodeID As Long 'Used during the creation of the fuel levy service charge

#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set after the first Dispose call; neither branch of Dispose(Boolean) releases anything, so
    ''' later calls only set the flag again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If
        Me.disposedValue = True
    End Sub

#End Region


#Region "Admin Fee"
    ''' <summary>
    ''' Returns False when the admin fee warehouse preference is missing, when a step fails or on an
    ''' exception. Returns True with bWillApplyAdminFee False when the debtor has no admin fee, and
    ''' True with the flag True when the charge, line, subline and header update all succeed.
    ''' </summary>
    Private Shared Function SaveWMSAdminFeeToInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal lPrincipalID As Long, ByRef bWillApplyAdminFee As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim objServiceCharge As New LANTAVIA.Entities.cls_WMS_ServiceCharge
            Dim typInvoiceLine As cls_FMS_InvoiceLines
            Dim strSQL As String = ""
            Dim strLatestChargeNo As String = ""
            Dim decAdminFeeValue As Decimal
            Dim typAdminFeeType As enumValueAddCalcType
            Dim decSubTotalToCharge As Decimal
            Dim lAdminFeeTypeID As Long
            ' A result of 0 is treated as the preference not being set, and no charge is made.
            Dim lAdminFeeWHID As Long = clsClientPreferences.GetClientPrefDefaultID("ADMIN_FEE_WAREHOUSE", typConnection)
            If lAdminFeeWHID = 0 Then
                ' Clears the connector's stored error before the user is shown the multilingual
                ' warning.
                typConnection.dbcConnector.ClearErrorException()
                typConnection.chlHandler.MLMsg_Handler("AdminFeeWarehouseNotSet", MsgBoxStyle.Exclamation)
                Return False
            End If
            ' Reset before the debtor lookup, so a True return with this flag False tells the
            ' caller no fee applies.
            bWillApplyAdminFee = False
            ' When the lookup returns False, the debtor has no admin fee and the invoice is left
            ' as it is, which still counts as success.
            If GetDebtorWMSInvoiceAdminFee(typInvoice.CustID, typInvoice.DateField1, decAdminFeeValue, typAdminFeeType, typConnection, lAdminFeeTypeID) = False Then
                Return True
            End If
            bWillApplyAdminFee = True
            ' Standard and Flat charge the configured value unchanged. Percentage applies it to
            ' the invoice total excluding tax. Any other type leaves the subtotal at 0 and Notes
            ' unset.
            Select Case typAdminFeeType
                Case enumValueAddCalcType.Standard, enumValueAddCalcType.Flat
                    decSubTotalToCharge = decAdminFeeValue
                    objServiceCharge.Notes = typConnection.chlHandler.GetMLMessage("AdminFeeFlatRateMessage", typInvoice.InvoiceNo,
                                                                                   typConnection.mlpProcessor.FormatNumber(decSubTotalToCharge, "Currency"))
                Case enumValueAddCalcType.Percentage
                    ' Example: a value of 5 with TotalAmount 1100 and TotalTax 100 gives 5 / 100 *
                    ' (1100 - 100) = 50.
                    decSubTotalToCharge = (CDbl(decAdminFeeValue) / 100) * (typInvoice.TotalAmount - typInvoice.TotalTax)
                    objServiceCharge.Notes = typConnection.chlHandler.GetMLMessage("AdminFeePercentMessage", typConnection.mlpProcessor.FormatNumber(decAdminFeeValue, "Percentage"),
                                                                                   typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(decSubTotalToCharge, "Currency"))
            End Select


            objServiceCharge.InvoiceID = typInvoice.ID
            objServiceCharge.PrincipalID = lPrincipalID
            objServiceCharge.DebtorID = typInvoice.CustID
            objServiceCharge.WarehouseID = lAdminFeeWHID
            objServiceCharge.ChargeDate = Today
            objServiceCharge.StatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced
            ' Tax is worked out from the already rounded subtotal. With a subtotal of 50 and a
            ' default rate of 10, Tax is 5 and ChargeTotal is 55.
            objServiceCharge.SubTotal = gcmlFunction.RoundNumber(decSubTotalToCharge)
            objServiceCharge.Tax = gcmlFunction.RoundNumber(objServiceCharge.SubTotal * (clsTax.GetDefaultTaxRate(typConnection) / 100))
            objServiceCharge.ChargeTotal = objServiceCharge.SubTotal + objServiceCharge.Tax

            ' The charge has exactly one line, quantity 1, whose rate and total equal the
            ' subtotal, so the line and the charge header agree.
            ReDim objServiceCharge.ServiceChargeLines(0)
            objServiceCharge.ServiceChargeLines(0) = New LANTAVIA.Entities.cls_WMS_ServiceChargeLine
            With objServiceCharge.ServiceChargeLines(0)
                .ChargeTypeID = lAdminFeeTypeID
                .ChargeQuantity = 1
                .ChargeRate = objServiceCharge.SubTotal
                .LineTotal = objServiceCharge.SubTotal
                .Tax = objServiceCharge.Tax
                ' Looks up the TAX parameter whose reference is "G"; Val turns a non-numeric
                ' result into 0.
                .TaxID = Val(typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ExactMatch, "G", SearchParam_SortByTypes.ReferenceNo))
                .UOMID = 0
                ' The line description comes from the SERVICE_CODE parameter whose ID is the admin
                ' fee type.
                ._ChargeTypeDesc = clsParamVar.GetValue(typConnection, "SERVICE_CODE", ReturnTypes.ID, lAdminFeeTypeID, ReturnTypes.Description)
                ._UOMCode = ""
            End With
            ' An empty charge number means the insert failed. bResult then stays False and the
            ' invoice is not touched.
            strLatestChargeNo = clsServiceCharge.InsertWMS_ServiceCharge(objServiceCharge, e_SystemType.WMS, typConnection, True)
            If strLatestChargeNo <> "" Then
                objServiceCharge.ServiceChargeNo = strLatestChargeNo
                bResult = True
                'prev included in invoice pre-creation (in disbursements ribbon)
                Dim typPreInvoiceServiceCharge As cls_FMS_PreInvoiceLines = clsPreInvoice_ServiceCharge.GetInvoiceLines_Consolidated(objServiceCharge, typConnection)
                ' Points the consolidated pre-invoice line at this invoice, so the invoice line
                ' built from it belongs to this header.
                typPreInvoiceServiceCharge.PreInvoiceHeaderID = typInvoice.ID
                typInvoiceLine = clsInvoiceLines.Populate_FMS_InvoiceLines(typPreInvoiceServiceCharge, typConnection)
                With typInvoice
                    ' The new line's Amount and NumField2, NumField3 and NumField4 are added to
                    ' the header's total, subtotal, tax and extras before the header is rewritten.
                    .TotalAmount += typInvoiceLine.Amount
                    .SubTotal += typInvoiceLine.NumField2
                    .TotalTax += typInvoiceLine.NumField3
                    .TotalExtras += typInvoiceLine.NumField4
                    .NumField3 = objServiceCharge.ID    'Store in case its needed in future in copying admin fee applicable invoices
                    ' SaveFuelLevyCharge writes these same two header fields, holding a percentage
                    ' in NumField5 rather than an amount, so the later of the two calls leaves its
                    ' values.
                    .NumField5 = decSubTotalToCharge    'Store in case its needed in future in copying admin fee applicable invoices
                End With
                strSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoiceLine, typConnection)
                ' The line must be inserted first: its identity is read right after this call and
                ' becomes the subline's InvoiceLineID.
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bResult = True Then
                    'Get its identity and insert the sublines
                    typInvoiceLine.ID = typConnection.dbcConnector.Identity
                    ' Only the first subline of the populated line is inserted.
                    typInvoiceLine.InvoiceSublines(0).InvoiceLineID = typInvoiceLine.ID
                    strSQL = clsInvoiceSubLines.GetSQL_Insert_FMS_InvoiceSublines(typInvoiceLine.InvoiceSublines(0), typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If bResult = True Then
                    ' The header update comes last, so the stored totals include the line just
                    ' added.
                    strSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If
            Return bResult
        Catch Ex As Exception
            ' Any exception is reported as critical and the method returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region "Fuel Levy"
    ''' <summary>
    ''' Follows the same steps as SaveWMSAdminFeeToInvoice but takes its base from decTransCharges.
    ''' It returns True without creating anything when the debtor's levy rate is 0, and False when
    ''' an insert or update fails or an exception occurs.
    ''' </summary>
    Private Shared Function SaveFuelLevyCharge(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal lPrincipalID As Long, ByVal decTransCharges As Decimal, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim objServiceCharge As New LANTAVIA.Entities.cls_WMS_ServiceCharge
            Dim typInvoiceLine As cls_FMS_InvoiceLines
            Dim strSQL As String = ""
            Dim strLatestChargeNo As String = ""
            Dim decFuelLevyPerc As Decimal
            ' The default warehouse is read only while the shared cache is 0; after that every
            ' fuel levy uses the cached ID.
            If _lDefaultWarehouseID = 0 Then
                Dim typDefValues As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
                _lDefaultWarehouseID = Val(typDefValues.GetValue("WH_DEF", EnumReturnValue.Key))
            End If

            'Get its debtor pricing value
            decFuelLevyPerc = GetFuelLevyRate(typInvoice.CustID, typConnection)
            ' Comparing a Decimal to Nothing tests it against 0. GetFuelLevyRate returns 0 when no
            ' pricing is found or on error, so these cases add no levy.
            If decFuelLevyPerc = Nothing Then
                Return True
            End If

            objServiceCharge.InvoiceID = typInvoice.ID
            objServiceCharge.PrincipalID = lPrincipalID
            objServiceCharge.DebtorID = typInvoice.CustID
            objServiceCharge.WarehouseID = _lDefaultWarehouseID
            objServiceCharge.ChargeDate = Today
            objServiceCharge.StatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced
            ' Example: transport charges of 400 at a 12.5 rate give a subtotal of 50. A default
            ' tax rate of 10 then gives Tax 5 and ChargeTotal 55.
            objServiceCharge.SubTotal = gcmlFunction.RoundNumber(decTransCharges * (decFuelLevyPerc / 100))
            objServiceCharge.Tax = gcmlFunction.RoundNumber(objServiceCharge.SubTotal * (clsTax.GetDefaultTaxRate(typConnection) / 100))
            objServiceCharge.ChargeTotal = objServiceCharge.SubTotal + objServiceCharge.Tax
            objServiceCharge.Notes = typConnection.chlHandler.GetMLMessage("FuelLevyMessage", typConnection.mlpProcessor.FormatNumber(decTransCharges, "Currency"),
                                                                           typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(decFuelLevyPerc, "Percentage"))

            ReDim objServiceCharge.ServiceChargeLines(0)
            objServiceCharge.ServiceChargeLines(0) = New LANTAVIA.Entities.cls_WMS_ServiceChargeLine
            With objServiceCharge.ServiceChargeLines(0)
                ' The type, unit of measure, description and unit code come from the class's
                ' shared fuel levy values rather than from a parameter lookup.
                .ChargeTypeID = _lFuelLevyTypeID
                .ChargeQuantity = 1
                .ChargeRate = objServiceCharge.SubTotal
                .LineTotal = objServiceCharge.SubTotal
                .Tax = objServiceCharge.Tax
                .TaxID = Val(typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ExactMatch, "G", SearchParam_SortByTypes.ReferenceNo))
                .UOMID = _lFuelLevyUOMID
                ._ChargeTypeDesc = _sFuelLevyDesc
                ._UOMCode = _sFuelLevyUOMCode
            End With
            strLatestChargeNo = clsServiceCharge.InsertWMS_ServiceCharge(objServiceCharge, e_SystemType.WMS, typConnection, True)
            If strLatestChargeNo <> "" Then
                objServiceCharge.ServiceChargeNo = strLatestChargeNo
                bResult = True
                'prev included in invoice pre-creation (in disbursements ribbon)
                Dim typPreInvoiceServiceCharge As cls_FMS_PreInvoiceLines = clsPreInvoice_ServiceCharge.GetInvoiceLines_Consolidated(objServiceCharge, typConnection)
                typPreInvoiceServiceCharge.PreInvoiceHeaderID = typInvoice.ID
                typInvoiceLine = clsInvoiceLines.Populate_FMS_InvoiceLines(typPreInvoiceServiceCharge, typConnection)
                With typInvoice
                    .TotalAmount += typInvoiceLine.Amount
                    .SubTotal += typInvoiceLine.NumField2
                    .TotalTax += typInvoiceLine.NumField3
                    .TotalExtras += typInvoiceLine.NumField4
                    .NumField3 = objServiceCharge.ID    'Store in case its needed in future in copying fuel levy applicable invoices
                    ' Holds the rate, not the charged amount, unlike the admin fee, which stores
                    ' its subtotal here.
                    .NumField5 = decFuelLevyPerc        'Store in case its needed in future in copying fuel levy applicable invoices
                End With
                strSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoiceLine, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If bResult = True Then
                    'Get its identity and insert the sublines
                    typInvoiceLine.ID = typConnection.dbcConnector.Identity
                    typInvoiceLine.InvoiceSublines(0).InvoiceLineID = typInvoiceLine.ID
                    strSQL = clsInvoiceSubLines.GetSQL_Insert_FMS_InvoiceSublines(typInvoiceLine.InvoiceSublines(0), typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
                If bResult = True Then
                    strSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If
            Return bResult
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the debtor's fuel levy in the pricing tables as of today with no quantity break,
    ''' and returns the match's FixedValue. Returns 0, the Decimal default, when the lookup is not
    ''' True or throws.
    ''' </summary>
    Private Shared Function GetFuelLevyRate(ByVal lCustID As Long, typConnection As IConnectionVars) As Decimal
        Try
            Dim typPrcSearch As New LANTAVIA.Entities.cls_PricingSearch
            If _lFuelLevyPricingCodeID = 0 Then
                ' The first source for the pricing code is NumField5 of the SERVICE_CODE parameter
                ' for the fuel levy type.
                _lFuelLevyPricingCodeID = Val(clsParamVar.GetValue(typConnection, "SERVICE_CODE", ReturnTypes.ID, _lFuelLevyTypeID, ReturnTypes.NumField5).ToString)
            End If
            If _lFuelLevyPricingCodeID = 0 Then
                ' When that gives 0, it falls back to the PRICING_CODE parameter whose reference
                ' is "FUEL".
                _lFuelLevyPricingCodeID = Val(typConnection.prmParameters.GetParamID("PRICING_CODE", SearchParam_Types.ExactMatch, "FUEL", SearchParam_SortByTypes.ReferenceNo))
            End If
            With typPrcSearch
                .PricingCodeID = _lFuelLevyPricingCodeID
                .PricingTableID_1 = lCustID
                .SearchDate = Today
                .IsQuantityBreak = 0
            End With
            ' GetDebtorPricingValues fills typPrcSearch, so FixedValue is read from the same
            ' object after a True result.
            If clsPricing.GetDebtorPricingValues(typPrcSearch, typConnection.chlHandler, typConnection.prmParameters) = TrueFalseErrorType.True Then
                Return typPrcSearch.FixedValue
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "Fuel Levy - Totals"
    ''' <summary>
    ''' Sums the invoice's transport-type line totals as the base for the fuel levy. The outer
    ''' filter drops the fuel levy type, so an existing levy line is not charged again, and drops
    ''' the three storage charge types. Returns -1 on a database error and 0 when nothing is found.
    ''' Example: transport lines of 300 and 100 plus a 50 fuel levy line sum to 400.
    ''' </summary>
    Private Shared Function GetTotalTransportCharges(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As Decimal
        Try
            Dim myDataSet As DataSet
            Dim strSQL As String = ""
            Dim errType As TrueFalseErrorType

            ' Each inner query returns LineTotal, ChargeTypeID and ServiceCodeTypeID in that
            ' order, which the UNION ALL needs and the outer WHERE uses.
            strSQL = "SELECT SUM(LineTotal) AS LineTotal FROM ( "
            strSQL = strSQL & GetCustomerOrderDetails(lInvoiceID, typConnection)
            ' UNION ALL keeps equal rows, so two lines with the same amount and type are both
            ' counted, where UNION would merge them into one.
            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & GetStockReceiptDetails(lInvoiceID, typConnection)
            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & GetServiceChargeDetails(lInvoiceID, typConnection)
            strSQL = strSQL & " ) AS Lines "
            strSQL = strSQL & " WHERE ServiceCodeTypeID = " & _lTransportTypeID
            strSQL = strSQL & " AND ChargeTypeID <> " & _lFuelLevyTypeID
            strSQL = strSQL & " AND ChargeTypeID <> " & _lDGStorageChargeID
            strSQL = strSQL & " AND ChargeTypeID <> " & _lNonDGStorageChargeID
            strSQL = strSQL & " AND ChargeTypeID <> " & _lMinStorageChargeID

            myDataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            errType = typConnection.dbcConnector.DatasetIsEmpty(myDataSet)
            ' A database error returns -1. An empty result exits and returns the default 0.
            If errType = TrueFalseErrorType.Error_ Then
                Return -1
            ElseIf errType <> TrueFalseErrorType.False Then
                Exit Function
            End If
            ' SUM over no matching rows still returns one row holding NULL; in that case the
            ' function falls through and returns 0.
            If IsDBNull(myDataSet.Tables(0).Rows(0)("LineTotal")) = False Then
                Return myDataSet.Tables(0).Rows(0)("LineTotal")
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds two selects joined by UNION ALL: customer order lines and their extra charges, for
    ''' invoice lines marked as customer order sales invoice lines, whose NumField1 holds the order
    ''' ID. On an exception it returns an EXEC LogCriticalError statement in place of the selects.
    ''' </summary>
    Private Shared Function GetCustomerOrderDetails(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "SELECT CustomerOrderLine.LineTotal"
            strSQL = strSQL & ", CustomerOrderLine.ChargingMethodID AS ChargeTypeID "
            ' NumField2 of the charge's Param row is the service code type that
            ' GetTotalTransportCharges compares with the transport type.
            strSQL = strSQL & ", Param.NumField2 AS ServiceCodeTypeID "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN CustomerOrderLine ON ("
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = CustomerOrderLine.CustomerOrderID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.CustomerOrderSalesInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = CustomerOrderLine.ChargingMethodID "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID


            strSQL = strSQL & " UNION ALL "


            strSQL = strSQL & "SELECT CustomerOrderExtraCharges.ChargeTotal AS LineTotal"
            strSQL = strSQL & ", CustomerOrderExtraCharges.ChargeID AS ChargeTypeID "
            strSQL = strSQL & ", Param.NumField2 AS ServiceCodeTypeID "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN CustomerOrderExtraCharges ON ("
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = CustomerOrderExtraCharges.CustomerOrderID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.CustomerOrderSalesInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = CustomerOrderExtraCharges.ChargeID "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds two selects joined by UNION ALL: stock order lines, matched on ServiceID, and stock
    ''' order extra charges, for invoice lines marked as stock order purchase invoice lines. It has
    ''' the same three columns and the same fallback statement on error as GetCustomerOrderDetails.
    ''' </summary>
    Private Shared Function GetStockReceiptDetails(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = "SELECT StockOrderLine.LineTotal "
            strSQL = strSQL & ", StockOrderLine.ServiceID AS ChargeTypeID "
            strSQL = strSQL & ", Param.NumField2 AS ServiceCodeTypeID "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN StockOrderLine ON ("
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = StockOrderLine.StockOrderID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.StockOrderPurchaseInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = StockOrderLine.ServiceID "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

            strSQL = strSQL & " UNION ALL "

            strSQL = strSQL & "SELECT StockOrderExtraCharges.ChargeTotal AS LineTotal "
            strSQL = strSQL & " , StockOrderExtraCharges.ChargeID AS ChargeTypeID "
            strSQL = strSQL & " , Param.NumField2 AS ServiceCodeTypeID "
            strSQL = strSQL & " FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN StockOrderExtraCharges ON ( "
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = StockOrderExtraCharges.StockOrderID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.StockOrderPurchaseInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = StockOrderExtraCharges.ChargeID "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Selects the lines of WMS service charges on the invoice, including charges such as the admin
    ''' fee or fuel levy added above; which of them count is left to the outer filter.
    ''' </summary>
    Private Shared Function GetServiceChargeDetails(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = "SELECT WMS_ServiceChargeLine.LineTotal "
            strSQL = strSQL & " , WMS_ServiceChargeLine.ChargeTypeID "
            strSQL = strSQL & " , Param.Numfield2 AS ServiceCodeTypeID "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN WMS_ServiceChargeLine ON ("
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = WMS_ServiceChargeLine.ServiceChargeID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = WMS_ServiceChargeLine.ChargeTypeID "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the same three-column select for service credit lines linked through ServiceCreditID,
    ''' on invoice lines marked as service credit invoice lines.
    ''' </summary>
    Private Shared Function GetServiceCreditDetails(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = "SELECT WMS_ServiceCreditLine.LineTotal "
            strSQL = strSQL & " , WMS_ServiceCreditLine.ChargeTypeID "
            strSQL = strSQL & " , Param.Numfield2 AS ServiceCodeTypeID "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & " FMS_InvoiceLines "
            strSQL = strSQL & " INNER JOIN WMS_ServiceCreditLine ON ("
            strSQL = strSQL & " FMS_InvoiceLines.NumField1 = WMS_ServiceCreditLine.ServiceCreditID "
            strSQL = strSQL & " AND FMS_InvoiceLines.NumField7 = " & clsEnums.enumInvLineTypes.WMS_ServiceCreditInvoice & ")"
            strSQL = strSQL & " INNER JOIN Param ON Param.ID = WMS_ServiceCreditLine.ChargeTypeID  "
            strSQL = strSQL & " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

#End Region

#Region " Debtor Signature "
    ''' <summary>
    ''' Stores the invoice's signature image bytes in the caller's hashtable under sHashKey,
    ''' replacing any value already there. The table is unchanged for an empty key, an invoice ID
    ''' below 1, a record ID below 0 or an image with no content.
    ''' </summary>
    Public Shared Sub SetInvoiceSignature(ByVal lInvoiceID As Long, ByRef _hstImages As Hashtable, ByVal sHashKey As String, typConnection As IConnectionVars)
        Try
            If sHashKey = "" OrElse lInvoiceID < 1 Then Exit Sub
            Dim objSignatureImage As cls_SignatureImage = clsSignatureImage.GetSignatureImage(" WHERE InvoiceID = " & lInvoiceID, typConnection)
            If objSignatureImage.ID < 0 Then Exit Sub
            If IsNothing(objSignatureImage.ImageContent) Then Exit Sub
            _hstImages(sHashKey) = objSignatureImage.ImageContent
            objSignatureImage = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Debtor-related Invoice Config"
    ''' <summary>
    ''' Joins the invoice header to its debtor and returns the debtor's WMS invoice printing format
    ''' ID. Returns 0, the Long default, when the invoice is not found or on error; a database error
    ''' is reported with the connector's stored exception.
    ''' </summary>
    Public Shared Function GetDebtorWMSInvoicePrintFormatID(ByVal lInvoiceID As Long, typConnection As IConnectionVars) As Long
        Try
            Dim strSQL As String = ""
            Dim myDataSet As DataSet
            Dim errType As TrueFalseErrorType
            strSQL = "SELECT Debtor.WMSInvoicePrintingFormatID FROM FMS_InvoiceHeader INNER JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID WHERE FMS_InvoiceHeader.ID = " & lInvoiceID
            myDataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            errType = typConnection.dbcConnector.DatasetIsEmpty(myDataSet)
            If errType = TrueFalseErrorType.Error_ Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            ElseIf errType <> TrueFalseErrorType.False Then
                Exit Function
            End If
            ' A DBNull value here cannot convert to Long; the exception is caught and reported,
            ' and the function returns 0.
            Return myDataSet.Tables(0).Rows(0)("WMSInvoicePrintingFormatID")
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
