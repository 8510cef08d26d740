' Turns pre-invoices into invoices inside one database transaction and adds the charges each run
' type needs. CreateInvoice drives the loop: for each pre-invoice it calls
' CopyPreInvoiceToInvoice, then runs the status SQL for the billed consignments or warehouse
' documents and the SQL from GetSQL_DeletePreInvoice as one batch. Warehouse runs may then add an
' admin fee and a fuel levy. Interim transport runs may add the debtor's admin fee and top the
' invoice up to the debtor's minimum, both read through GetDebtorInvoiceFee by fee kind. Shared
' fields cache parameter IDs across calls. The work is committed only when every step succeeded
' and is rolled back otherwise, unless the caller owns the transaction.
Option Strict Off
Option Explicit On

Imports AdvancedTextBox
Imports System.Convert
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsInvoice
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Shared caches that live for the whole process, not per call; 0 means not yet loaded. The
    ''' Entered status ID is loaded by whichever of CreateInvoice or CopyPreInvoiceToInvoice runs
    ''' first, each through its own lookup.
    ''' </summary>
    Private Shared _lStatusEnteredID As Long
    ''' <summary>
    ''' The fuel levy fields are reloaded by each CreateInvoice call that reaches a WMS invoice
    ''' while CALCULATE_FUEL_LEVY is Yes, so later calls see current settings. Otherwise they keep
    ''' whatever an earlier call left.
    ''' </summary>
    Private Shared _lFuelLevyTypeID As Long
    Private Shared _sFuelLevyDesc As String
    Private Shared _lFuelLevyUOMID As Long
    Private Shared _sFuelLevyUOMCode As String
    ''' <summary>
    ''' Set by each CreateInvoice call that reaches a WMS invoice, from the SERVICE_CODE_TYPE
    ''' parameter of type 2, whether or not the levy is on.
    ''' </summary>
    Private Shared _lTransportTypeID As Long
    ''' <summary>
    ''' The two storage charge IDs come from the SERVICE_CHARGES default values. The minimum storage
    ''' charge comes from the service code "MS".
    ''' </summary>
    Private Shared _lDGStorageChargeID As Long
    Private Shared _lNonDGStorageChargeID As Long
    Private Shared _lMinStorageChargeID As Long

#Region "Object Procedures"

    ''' <summary>
    ''' Converts each pre-invoice in typInvInfo to an invoice and returns True only if every step
    ''' succeeded. With bInTransaction False it begins, commits or rolls back its own transaction
    ''' and then sets the run's invoiced flag. With True it leaves all of that to the caller and
    ''' only adds the flag update to the open transaction. A Nothing array returns False before any
    ''' database work.
    ''' </summary>
    Public Shared Function CreateInvoice(ByVal lInvRunID As Long, ByVal dteInvoiceDate As Date, ByVal typInvInfo() As cls_InvoiceInfo, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As IConnectionVars, Optional ByRef bInTransaction As Boolean = False) As Boolean

        ' Starts False, so an empty array never enters the loop and ends in a rollback with False
        ' returned.
        Dim bResult As Boolean = False

        ' Set by CopyPreInvoiceToInvoice for each pre-invoice and used by every later step of that
        ' iteration.
        Dim lNewInvID As Long
        ' Stays False unless the warehouse settings turn the levy on; it is loaded once per call
        ' together with defValues.
        Dim bIncludeFuelLevy As Boolean
        ' These are filled by GetDebtorTMSInvoiceAdminFee and GetDebtorInvoiceMinimum for the
        ' current invoice. They only mean something when those calls return True.
        Dim enCalcType As enumValueAddCalcType
        Dim dcmMinimumAmt As Decimal
        Dim dcmAdminFee As Decimal

        Try
            If IsNothing(typInvInfo) = True Then
                Return False
            End If

            Dim strSQL As String = ""
            Dim i As Integer = 0
            ' Read once; the run type chooses both the status SQL and the extra charges for every
            ' pre-invoice.
            Dim enRunType As eInvoiceRunType = clsInvoiceRun.GetInvoiceRunType(lInvRunID, typConnection)
            ' Stays Nothing until the first WMS invoice, so default values are loaded at most once
            ' per call.
            Dim defValues As clsDefaultValueVar = Nothing
            Dim dcmTotalChargesToCalcLevyOn As Decimal
            Dim invoice As cls_FMS_InvoiceHeader = Nothing
            Dim bIsDebtorGuarantor As Boolean = False
            ' Every created header is collected here for the optional auto update after the loop.
            Dim dtInvoiceHeaders As New List(Of cls_FMS_InvoiceHeader)

            ' Loaded lazily into the shared field; later calls skip the lookup.
            If _lStatusEnteredID = 0 Then
                _lStatusEnteredID = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.eSearchBy_Type, 0, SearchParam_SortByTypes.eSearchByType))
            End If

            ' Only the owner of the transaction begins it. With bInTransaction True, every
            ' statement joins the caller's transaction.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            prgProgress.Value = 0
            prgProgress.Maximum = typInvInfo.Length()
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & typInvInfo.Length
            ' Lets the form repaint the progress controls before the loop starts.
            System.Windows.Forms.Application.DoEvents()

            For i = 0 To typInvInfo.Length() - 1

                ' Creates the header, lines and sublines. The pre-invoice still exists until the
                ' delete SQL below runs.
                bResult = CopyPreInvoiceToInvoice(typInvInfo(i).ID, dteInvoiceDate, lNewInvID, typConnection)

                ' added if statement to create sql to update tms status
                Select Case enRunType
                    ' Transport runs move the pre-invoice's consignments to Invoiced and link them
                    ' to the new invoice.
                    Case eInvoiceRunType.InterimTMSPreInvoice
                        strSQL = GetSQL_UpdateTMSDocumentStatus(typInvInfo(i).ID, True, lNewInvID, typConnection)

                    Case eInvoiceRunType.WMS, eInvoiceRunType.WMS_Deliveries
                        ' Initialise master customer order financial status if it hasn't yet been done
                        If clsWMS_Variables._lCustOrdFinStatusID_PreInvoice = 0 Then clsWMS_Variables.Initialise(typConnection)
                        ' Both branches produce the same statements, since
                        ' GetSQL_UpdateWMSStatusDetail just calls
                        ' GetSQL_UpdateWMSStatusConsolidated.
                        If typInvInfo(i).ConsolidateInv = YesNoType.Yes Then
                            strSQL = GetSQL_UpdateWMSStatusConsolidated(typInvInfo(i).ID, eCustOrdFinancialStatus.Invoiced, lNewInvID, typConnection)
                        Else
                            strSQL = GetSQL_UpdateWMSStatusDetail(typInvInfo(i).ID, eCustOrdFinancialStatus.Invoiced, lNewInvID, typConnection)
                        End If
                End Select

                ' Set delete statement
                strSQL &= GetSQL_DeletePreInvoice(typInvInfo(i).ID, typConnection)

                ' The status update and delete run as one batch, and only if the copy worked, so a
                ' failed copy never deletes its pre-invoice.
                If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                ' Any failure stops the loop with bResult False. When this method owns the
                ' transaction, the rollback after the loop then undoes every invoice made so far.
                If Not bResult Then Exit For

                'add new code to calculate fuel levies if required
                Select Case enRunType
                    ' Only WMS runs get the admin fee and fuel levy; WMS_Deliveries runs only get
                    ' the status update above.
                    Case eInvoiceRunType.WMS
                        ' Settings are read on the first WMS invoice of the call and reused for
                        ' the rest.
                        If defValues Is Nothing Then
                            defValues = New clsDefaultValueVar(typConnection, "SERVICE_CHARGES")
                            ' The setting holds an ID, so it is compared with the ID of the Yes
                            ' value rather than with a literal.
                            If CLng(Val(defValues.GetValue("CALCULATE_FUEL_LEVY", enumReturnValue.eRet_ID))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                                bIncludeFuelLevy = True
                                ' set the fuel levy type 
                                _lFuelLevyTypeID = Val(defValues.GetValue("FUEL_LEVY_CHARGE", enumReturnValue.eRet_ID))
                                ' Without a levy charge type no levy can be charged, so the run
                                ' stops with the clsInvoice_1 message.
                                If _lFuelLevyTypeID = 0 Then
                                    typConnection.chlHandler.MLMsg_Handler("clsInvoice_1", MsgBoxStyle.Exclamation)
                                    bResult = False
                                    Exit For
                                End If
                                ' The levy's description and unit of measure are resolved here
                                ' once per call and kept in the shared fields.
                                _sFuelLevyDesc = typConnection.prmParameters.GetParamID("SERVICE_CODE", SearchParam_Types.eSearchBy_ID, _lFuelLevyTypeID, SearchParam_SortByTypes.eSearchByCode)
                                _lFuelLevyUOMID = Val(defValues.GetValue("FUEL_LEVY_UOM", enumReturnValue.eRet_ID))
                                _sFuelLevyUOMCode = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.eSearchBy_ID, _lFuelLevyUOMID, SearchParam_SortByTypes.eSearchByID)

                                ' get storage charges ids from def values
                                _lDGStorageChargeID = Val(defValues.GetValue("DG_STORAGE_CODE", enumReturnValue.eRet_ID))
                                _lNonDGStorageChargeID = Val(defValues.GetValue("NON_DG_STORAGE_CODE", enumReturnValue.eRet_ID))

                                _lMinStorageChargeID = CLng(typConnection.prmParameters.GetParamID("SERVICE_CODE", SearchParam_Types.eSearchBy_Code, "MS", SearchParam_SortByTypes.eSearchByType))

                            End If

                            ' get the charge type of transport from the database
                            _lTransportTypeID = Val(typConnection.prmParameters.GetParamID("SERVICE_CODE_TYPE", SearchParam_Types.eSearchBy_Type, 2, SearchParam_SortByTypes.eSearchByType))
                        End If
                        ' Reset for each invoice because the variable is declared outside the
                        ' loop. The check below reads it after SaveWMSAdminFeeToInvoice.
                        bIsDebtorGuarantor = False
                        invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)

                        ' only add when not a tax invoice (type 4)
                        If invoice.NumField4 <> 4 Then
                            ' Passes the header's NumField2 along with the header; a failed save
                            ' stops the whole run.
                            bResult = SaveWMSAdminFeeToInvoice(invoice, invoice.NumField2, bIsDebtorGuarantor, typConnection)
                            If Not bResult Then Exit For
                        End If

                        ' A guarantor debtor with the fuel levy on is refused with the
                        ' clsInvoice_2 message, which ends the run.
                        If bIsDebtorGuarantor And bIncludeFuelLevy Then
                            typConnection.chlHandler.MLMsg_Handler("clsInvoice_2", MsgBoxStyle.Exclamation)
                            bResult = False
                            Exit For
                        End If

                        ' No levy configured, so this invoice needs nothing more.
                        If Not bIncludeFuelLevy Then Exit Select

                        ' get the invoice header
                        invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)
                        ' Same type check as for the admin fee, now on the fresh header.
                        If invoice.NumField4 = 4 Then Exit Select

                        ' calculate the fuel levy amount
                        dcmTotalChargesToCalcLevyOn = GetTotalTransportCharges(invoice.ID, typConnection)
                        ' if return is -1 then error has occured, false, else >=0
                        If dcmTotalChargesToCalcLevyOn = -1 Then
                            bResult = False
                            Exit For
                        ElseIf dcmTotalChargesToCalcLevyOn <= 0 Then
                            ' Zero transport charges give no levy, but the invoice is kept.
                            Exit Select
                        End If
                        ' The levy receives the total from GetTotalTransportCharges rather than
                        ' the invoice subtotal.
                        bResult = SaveFuelLevyCharge(invoice, invoice.NumField2, dcmTotalChargesToCalcLevyOn, typConnection)
                        If Not bResult Then
                            Exit For
                        End If

                    ' Interim transport runs test the minimum first, on totals without the admin
                    ' fee. The fee is then worked out on totals that already include any minimum
                    ' raise.
                    Case eInvoiceRunType.InterimTMSPreInvoice

                        Dim bHasMinimumCharge As Boolean = False
                        Dim bHasFuelLevyLine As Boolean = False
                        ' Record type ID from the INVOICE_RECORD_TYPE parameter of type 2. Headers
                        ' of that type get neither the fee nor the minimum.
                        Dim lRecTypeInv As Long = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.eSearchBy_Type, 2, SearchParam_SortByTypes.eSearchByType))
                        ' Default tax rate in percent, used for both extras. It is set to 0 below
                        ' when the header carries no tax.
                        Dim dcmITCVatRate As Decimal = clsTax.GetDefaultTaxRate(typConnection)
                        Dim sLineDesc As String = ""

                        ' get the invoice header
                        invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)
                        If invoice.Type_InvCred <> lRecTypeInv Then
                            ' get admin fee and invoice minimums for customer

                            ' get the tms invoice administration fee for the fuel levy threshold
                            If GetDebtorTMSInvoiceAdminFee(invoice.CustID, invoice.DateField1, dcmAdminFee, enCalcType, sLineDesc, typConnection) Then
                                bHasFuelLevyLine = True
                            End If

                            'get invoice minimums for customer as at invoice date
                            If GetDebtorInvoiceMinimum(invoice.CustID, invoice.DateField1, dcmMinimumAmt, typConnection) Then
                                ' compare invoice total to min value
                                If invoice.SubTotal + invoice.TotalExtras < dcmMinimumAmt Then
                                    strSQL = GetSQL_UpdateInvoiceMinimum(invoice.ID, invoice.CustID, dcmMinimumAmt, dcmITCVatRate, typConnection)
                                    ' An empty string means GetSQL_UpdateInvoiceMinimum found
                                    ' nothing to raise, so no minimum line is added later.
                                    If strSQL <> "" Then
                                        bHasMinimumCharge = True
                                        ' run the update query
                                        bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                                        If Not bResult Then Exit For
                                    End If
                                End If
                            End If

                            ' The fee line is built only after the minimum update has run, so a
                            ' percentage fee is worked from the raised totals.
                            If bResult And bHasFuelLevyLine Then
                                ' get the invoice header
                                invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)
                                ' A header with no tax gets an untaxed fee.
                                If invoice.TotalTax = 0 Then dcmITCVatRate = 0

                                Dim objFMS_InvoiceLine As New cls_FMS_InvoiceLines
                                ' Existing lines are counted so the new line is numbered after
                                ' them.
                                Dim iCount As Integer = clsInvoiceLines.GetInvoiceLines(invoice.ID, typConnection).Count
                                ' Percent fees use the total without tax. Example: TotalAmount
                                ' 1150, TotalTax 150 and fee 2.5 give 1000 × 2.5 / 100 = 25.
                                Dim dcmSubTotalBeforeVat = invoice.TotalAmount - invoice.TotalTax
                                Dim dcmAdminFeeToCharge As Decimal = 0
                                ' get enum value calc and calc the amount
                                Select Case enCalcType
                                    ' Value and XeroCode charge the stored amount as it is. Any
                                    ' other calc type leaves the charge at 0.
                                    Case enumValueAddCalcType.Value, enumValueAddCalcType.XeroCode
                                        dcmAdminFeeToCharge = dcmAdminFee
                                    Case enumValueAddCalcType.Percent
                                        dcmAdminFeeToCharge = dcmSubTotalBeforeVat * (dcmAdminFee / 100.0)
                                End Select

                                ' calc vat for administration fee
                                Dim dcmAdminFeeVat As Decimal = 0
                                ' Example: a fee of 25 at 15 percent gives 3.75 tax before
                                ' rounding.
                                If dcmITCVatRate > 0 Then
                                    dcmAdminFeeVat = gcmlFunction.RoundNumber(dcmAdminFeeToCharge * (dcmITCVatRate / 100.0), -1)
                                End If
                                ' clear the int values from the invoice line object
                                With objFMS_InvoiceLine
                                    .InvoiceHeaderID = invoice.ID
                                    .Qty = 1
                                    .LineID = iCount + 1
                                    ' The fee row's Description is used; an empty one falls back
                                    ' to the fixed text.
                                    If sLineDesc = "" Then
                                        .Notes = "Invoice Administration Fee"
                                    Else
                                        .Notes = sLineDesc
                                    End If

                                    .TextField1 = ""
                                    .TextField2 = ""
                                    .TextField3 = ""
                                    .TextField4 = ""
                                    .TextField5 = ""
                                    .TextField6 = ""
                                    .TextField7 = ""
                                    .TextField8 = ""
                                    .TextField9 = ""
                                    .NumField1 = 0
                                    ' Net goes in NumField2, tax in NumField3 and gross in Amount.
                                    ' The minimum line uses the same layout, and its tax check
                                    ' sums NumField3 over all lines.
                                    .NumField2 = gcmlFunction.RoundNumber(dcmAdminFeeToCharge, 2)
                                    .NumField3 = dcmAdminFeeVat
                                    .Amount = gcmlFunction.RoundNumber(dcmAdminFeeToCharge + dcmAdminFeeVat, -1)
                                    .NumField4 = 0
                                    .NumField5 = 0
                                    .NumField6 = 0
                                    ' Kind code 4 here and 3 on the minimum line tell the two
                                    ' added lines apart.
                                    .NumField7 = 4
                                    .NumField8 = invoice.CustID
                                    .DateField1 = Now
                                    .DateField2 = Now
                                End With

                                ' store invoice line
                                bResult = clsInvoiceLines.InsertFMS_InvoiceLines(objFMS_InvoiceLine, typConnection)
                                If Not bResult Then Exit For

                                ' now update the invoice header file recs
                                With invoice
                                    ' The header totals grow by the same rounded values as the
                                    ' line, so header and lines stay in step.
                                    .SubTotal += gcmlFunction.RoundNumber(dcmAdminFeeToCharge, 2)
                                    .TotalTax += dcmAdminFeeVat
                                    .TotalAmount += gcmlFunction.RoundNumber(dcmAdminFeeToCharge + dcmAdminFeeVat, -1)
                                End With

                                ' update header
                                bResult = clsInvoiceHeader.UpdateFMS_InvoiceHeader(invoice, typConnection)

                                If Not bResult Then
                                    Exit For
                                End If
                            End If

                            ' The minimum SQL already raised the header, so this step only adds
                            ' the matching line and leaves the header totals alone.
                            If bResult And bHasMinimumCharge Then

                                ' get the invoice header
                                invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)
                                ' Re-read to get InvoiceMinimum, which holds the shortfall, and
                                ' the totals after any fee line.
                                If invoice.TotalTax = 0 Then dcmITCVatRate = 0

                                ' insert min invoice line first then recalc the total amount
                                Dim objFMS_InvoiceLine As New cls_FMS_InvoiceLines
                                ' The line list now includes any fee line, so its tax takes part
                                ' in the check below.
                                Dim colFMS_InvoiceLines() As cls_FMS_InvoiceLines = clsInvoiceLines.GetInvoiceLines(invoice.ID, typConnection)
                                Dim iCount As Integer = colFMS_InvoiceLines.Count
                                ' Tax on the shortfall at the default rate, rounded to 2 places.
                                Dim dcmVATAmt As Decimal = gcmlFunction.RoundNumber(invoice.InvoiceMinimum * (dcmITCVatRate / 100), 2)
                                ' On a taxed invoice, the line's tax becomes the tax on the full
                                ' minimum less the tax already on all lines, so line taxes add up
                                ' to the minimum's tax. Example at 15 percent: a minimum of 100
                                ' gives 15. Lines carrying 10.49 leave 4.51, which replaces the
                                ' 4.50 computed on a 30 shortfall.
                                If dcmITCVatRate > 0 Then
                                    Dim vatCheck As Decimal = dcmMinimumAmt * (dcmITCVatRate / 100.0)
                                    For Each objectInvLine In colFMS_InvoiceLines
                                        vatCheck -= objectInvLine.NumField3
                                    Next
                                    If vatCheck <> dcmVATAmt Then
                                        CommonLibrary.clsCommonFunctions.DebugWriteline(String.Format("Rounding error required {0} to be modified to {1}", dcmVATAmt, vatCheck))
                                        dcmVATAmt = vatCheck
                                    End If
                                End If

                                ' clear the int values from the invoice line object
                                With objFMS_InvoiceLine
                                    .InvoiceHeaderID = invoice.ID
                                    .Qty = 1
                                    .LineID = iCount + 1
                                    .Notes = "Invoice Minimum Charge"
                                    .TextField1 = ""
                                    .TextField2 = ""
                                    .TextField3 = ""
                                    .TextField4 = ""
                                    .TextField5 = ""
                                    .TextField6 = ""
                                    .TextField7 = ""
                                    .TextField8 = ""
                                    .TextField9 = ""
                                    .NumField1 = 0
                                    ' The net amount is the shortfall, not the whole minimum; the
                                    ' gross adds the tax chosen above.
                                    .NumField2 = gcmlFunction.RoundNumber(invoice.InvoiceMinimum, 2)
                                    .NumField3 = dcmVATAmt
                                    .Amount = gcmlFunction.RoundNumber(invoice.InvoiceMinimum + dcmVATAmt, -1)
                                    .NumField4 = 0
                                    .NumField5 = 0
                                    .NumField6 = 0
                                    .NumField8 = invoice.CustID
                                    .NumField7 = 3
                                    .DateField1 = Now
                                    .DateField2 = Now
                                End With

                                ' store invoice line
                                bResult = clsInvoiceLines.InsertFMS_InvoiceLines(objFMS_InvoiceLine, typConnection)
                                If Not bResult Then
                                    Exit For
                                End If
                            End If
                        End If

                End Select

                ' For run types that never read a header, invoice is Nothing or still holds the
                ' previous pre-invoice's header. It is loaded for the new invoice before being
                ' listed.
                If invoice Is Nothing OrElse invoice.ID <> lNewInvID Then invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lNewInvID, typConnection)
                dtInvoiceHeaders.Add(invoice)

                ' update progress
                prgProgress.Increment(1)
                ' The count is one-based: after the first pre-invoice the label reads "1 / n".
                lblProgress.Text = CStr(i + 1) & " / " & typInvInfo.Length
                System.Windows.Forms.Application.DoEvents()

            Next i

            ' The auto update runs only when every pre-invoice succeeded, and before the commit. A
            ' False result from it therefore also rolls back the new invoices when this method
            ' owns the transaction.
            If bResult Then
                ' if auto update option is set then run auto update invoice now
                If clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    ' The update takes a one-column table of invoice IDs, built from the headers
                    ' collected in the loop.
                    Dim dtInvoiceIDs As New DataTable("Table")
                    dtInvoiceIDs.Columns.Add("ID", GetType(Long))
                    For Each objHeader In dtInvoiceHeaders
                        Dim lNewRow As DataRow = dtInvoiceIDs.NewRow()
                        lNewRow("ID") = objHeader.ID
                        dtInvoiceIDs.Rows.Add(lNewRow)
                    Next

                    ' Fresh controls are passed, so the update's progress is not shown on this
                    ' method's bar and label.
                    bResult = clsInvoiceUpdate.GenerateInvoiceUpdate(dtInvoiceIDs, New ProgressBar(), New Label(), typConnection, True)
                End If
            End If

            ' The bar is filled even when the loop stopped early.
            prgProgress.Value = prgProgress.Maximum
            If bInTransaction = False Then
                ' A commit is attempted only on success; a failed commit also leads to the
                ' rollback below.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The database error is reported only when the connector holds one.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
                ' In own-transaction mode, the invoiced flag is set only after the commit, through
                ' a separate call.
                If bResult Then bResult = clsInvoiceRun.UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection)
            Else ' If in a bigger transaction then just update the invoice run flag
                ' In nested mode, the flag update joins the caller's transaction, so it commits or
                ' rolls back with everything else.
                If bResult Then
                    ' do not commit rollback as in a big transaction.
                    strSQL = clsInvoiceRun.GetSQL_UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection)
                    ' run the update query
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If


        Catch ex As Exception
            ' Any exception returns False. Only the owner of the transaction rolls it back; a
            ' caller's transaction is left for the caller to end.
            bResult = False
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bResult
    End Function
#End Region
#Region "Pre-invoice to invoice"

    ''' <summary>
    ''' Makes an invoice of a pre-invoice: the header (numbered from the INVOICE series, dated
    ''' dteInvoiceDate, status Entered), its lines and their sublines. lNewInvID returns the new
    ''' invoice's ID. Runs in the caller's transaction; the pre-invoice itself stays
    ''' (GetSQL_DeletePreInvoice removes it).
    ''' </summary>
    Public Shared Function CopyPreInvoiceToInvoice(ByVal lPreInvoiceID As Long, ByVal dteInvoiceDate As Date, ByRef lNewInvID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        ' Cleared first, so any failure returns 0 as the new ID.
        lNewInvID = 0
        Try
            Dim typPre As cls_FMS_PreInvoiceHeader = clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(lPreInvoiceID, typConnection)
            ' A missing pre-invoice, or one without a customer, returns False without a message.
            If typPre Is Nothing OrElse typPre.CustID = 0 Then Return False
            ' The run ID is read straight from the pre-invoice table in a separate query.
            Dim dtsRun As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [InvoiceRunID] FROM [FMS_PreInvoiceHeader] WHERE [ID] = @PreInvoiceID", "Table", New Hashtable From {{"@PreInvoiceID", lPreInvoiceID}})
            ' Same lazy shared cache as in CreateInvoice, here looked up by the Entered status
            ' value.
            If _lStatusEnteredID = 0 Then _lStatusEnteredID = clsParamVar.GetID(typConnection, "INVOICE_STATUS", eInvoiceStatus.Entered)

            Dim typInvoice As New cls_FMS_InvoiceHeader
            With typInvoice
                .ConsolidateInv = typPre.ConsolidateInv
                .CustAddrID = typPre.CustAddrID
                .CustCode = typPre.CustCode
                .CustContact = typPre.CustContact
                .CustID = typPre.CustID
                .CustName = typPre.CustName
                .DateField1 = dteInvoiceDate
                .DateField2 = typPre.DateField2
                .LanguageID = typPre.LanguageID
                .Notes = typPre.Notes
                .NumField1 = typPre.NumField1
                .NumField2 = typPre.NumField2
                .NumField3 = typPre.NumField3
                .NumField4 = typPre.NumField4
                .NumField5 = typPre.NumField5
                .NumField6 = typPre.NumField6
                .NumField7 = typPre.NumField7
                .NumField8 = typPre.NumField8
                .NumField9 = typPre.NumField9
                .NumField10 = typPre.NumField10
                .SubTotal = typPre.SubTotal
                ' Of the text fields, only TextField1 and TextField5 are carried over.
                .TextField1 = typPre.TextField1
                .TextField5 = typPre.TextField5
                .TotalAmount = typPre.TotalAmount
                .TotalExtras = typPre.TotalExtras
                .TotalTax = typPre.TotalTax
                .Type_InvCred = typPre.Type_InvCred
                .StatusID = _lStatusEnteredID
                ' Every new invoice starts as Entered and not yet updated.
                .InvoiceUpdated = YesNoType.No
                ' InvoiceRunID is set only when the pre-invoice row exists and its run ID is not
                ' NULL.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsRun) = TrueFalseErrorType.False AndAlso Not IsDBNull(dtsRun.Tables(0).Rows(0)("InvoiceRunID")) Then
                    .InvoiceRunID = CLng(dtsRun.Tables(0).Rows(0)("InvoiceRunID"))
                End If
            End With

            ' The number is generated and the header inserted in one SQL batch: the number SQL
            ' fills @InvNo and the insert uses it.
            Dim sSQL As String = "DECLARE @InvNo AS Varchar(50) " & vbNewLine
            sSQL &= " SET @InvNo = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, clsWarehouse.GetOrderNumberPrefix_IfUsed(0, typConnection), "", False, "", 0, False) & ")"
            sSQL &= clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, " @InvNo ", -1) & vbNewLine
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then Return False
            ' Read right after the header insert, before any line insert, so the ID belongs to the
            ' header.
            lNewInvID = typConnection.dbcConnector.Identity()

            ' Each pre-invoice line is copied, then its sublines are copied by one INSERT ...
            ' SELECT under the new line's ID.
            For Each typPreLine As cls_FMS_PreInvoiceLines In clsPreInvoiceLines.GetPreInvoiceLines(lPreInvoiceID, typConnection)
                Dim typLine As cls_FMS_InvoiceLines = clsInvoiceLines.Populate_FMS_InvoiceLines(typPreLine, typConnection)
                typLine.InvoiceHeaderID = lNewInvID
                bOK = typConnection.dbcConnector.ExecTransaction(clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typLine, typConnection))
                If Not bOK Then Exit For
                ' The new line's ID links the copied sublines to it.
                Dim lNewLineID As Long = typConnection.dbcConnector.Identity()
                sSQL = " INSERT INTO [FMS_InvoiceSublines] ([InvoiceLineID], [LineID], [TextField1], [TextField2], [TextField3], [TextField4], [TextField5], [NumField1], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6], [NumField7], [DocumentLineID]) "
                sSQL &= " SELECT @InvoiceLineID, [LineID], [TextField1], [TextField2], [TextField3], [TextField4], [TextField5], [NumField1], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6], [NumField7], [DocumentLineID] "
                sSQL &= " FROM [FMS_PreInvoiceSublines] WHERE [PreInvoiceLineID] = @PreInvoiceLineID"
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@InvoiceLineID", lNewLineID}, {"@PreInvoiceLineID", typPreLine.ID}})
                If Not bOK Then Exit For
            Next
            ' The connector's error is reported here. A False result leaves the rollback to the
            ' caller.
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Removes a pre-invoice with its lines and sublines.
    ''' </summary>
    Public Shared Function GetSQL_DeletePreInvoice(ByVal lPreInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        ' Children go first. Sublines are found through the lines, so they must be deleted while
        ' the lines still exist, and lines must go before the header.
        Dim sSQL As String = " DELETE FROM [FMS_PreInvoiceSublines] WHERE [PreInvoiceLineID] IN (SELECT [ID] FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID & ") " & vbNewLine
        sSQL &= " DELETE FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID & vbNewLine
        sSQL &= " DELETE FROM [FMS_PreInvoiceHeader] WHERE [ID] = " & lPreInvoiceID & vbNewLine
        Return sSQL
    End Function

    ''' <summary>
    ''' The consignments a transport pre-invoice bills (its lines' NumField1) move to Invoiced
    ''' against lInvoiceID (bInvoiced), or back to PreInvoice without an invoice.
    ''' </summary>
    Public Shared Function GetSQL_UpdateTMSDocumentStatus(ByVal lPreInvoiceID As Long, ByVal bInvoiced As Boolean, ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        Dim eStatus As eConsignFinStatus = If(bInvoiced, eConsignFinStatus.Invoiced, eConsignFinStatus.PreInvoice)
        Dim lStatusID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", CInt(eStatus), ReturnTypes.NumField1, False)
        ' Reverting sets InvoiceID to 0. Consignment IDs are the lines' NumField1 cast to BIGINT;
        ' for example, lines with NumField1 12 and 15 update consignments 12 and 15.
        Return " UPDATE [TMS_Consignment] SET [FinancialStatusID] = " & lStatusID & ", [InvoiceID] = " & If(bInvoiced, lInvoiceID, 0) &
               " WHERE [ID] IN (SELECT CAST([NumField1] AS BIGINT) FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID & ") " & vbNewLine
    End Function

    ''' <summary>
    ''' The warehouse documents a pre-invoice bills (its lines' NumField1; NumField7 says which kind,
    ''' clsEnums.enumInvLineTypes) take the financial status eStatus: customer orders, service
    ''' charges and credits.
    ''' </summary>
    Private Shared Function GetSQL_UpdateWMSStatus(ByVal lPreInvoiceID As Long, ByVal eStatus As eCustOrdFinancialStatus, ByVal typConnection As IConnectionVars) As String
        ' {0} is filled with a line kind, so each document table only matches lines of its own
        ' kind.
        Dim sDocuments As String = "(SELECT CAST([NumField1] AS BIGINT) FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID & " AND [NumField7] = {0})"
        Dim lOrderStatusID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", CInt(eStatus), ReturnTypes.NumField1, False)
        Dim lChargeStatusID As Long
        ' Service charge status IDs come from clsWMS_Variables' shared values, which CreateInvoice
        ' initialises before first use. Any status other than Invoiced or PreInvoice maps to
        ' ReadyForInvoice.
        Select Case eStatus
            Case eCustOrdFinancialStatus.Invoiced
                lChargeStatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced
            Case eCustOrdFinancialStatus.PreInvoice
                lChargeStatusID = clsWMS_Variables._lServChargeFinStatusID_PreInvoice
            Case Else
                lChargeStatusID = clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice
        End Select
        ' Two statements: customer orders from CustomerOrderSalesInvoice lines, and service
        ' charges from WMS_ServiceChargeInvoice lines.
        Dim sSQL As String = " UPDATE [CustomerOrder] SET [FinancialStatusID] = " & lOrderStatusID & " WHERE [ID] IN " & String.Format(sDocuments, CInt(clsEnums.enumInvLineTypes.CustomerOrderSalesInvoice)) & vbNewLine
        sSQL &= " UPDATE [WMS_ServiceCharge] SET [StatusID] = " & lChargeStatusID & " WHERE [ID] IN " & String.Format(sDocuments, CInt(clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice)) & vbNewLine
        Return sSQL
    End Function

    ''' <summary>
    ''' For a consolidated pre-invoice: see GetSQL_UpdateWMSStatus; the service charges it bills are
    ''' also linked to the invoice.
    ''' </summary>
    Public Shared Function GetSQL_UpdateWMSStatusConsolidated(ByVal lPreInvoiceID As Long, ByVal eStatus As eCustOrdFinancialStatus, ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        ' Only service charges get the InvoiceID link; customer orders just change status.
        Return GetSQL_UpdateWMSStatus(lPreInvoiceID, eStatus, typConnection) &
               " UPDATE [WMS_ServiceCharge] SET [InvoiceID] = " & lInvoiceID & " WHERE [ID] IN (SELECT CAST([NumField1] AS BIGINT) FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID &
               " AND [NumField7] = " & CInt(clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice) & ") " & vbNewLine
    End Function

    ''' <summary>
    ''' For a pre-invoice of single documents: see GetSQL_UpdateWMSStatusConsolidated.
    ''' </summary>
    Public Shared Function GetSQL_UpdateWMSStatusDetail(ByVal lPreInvoiceID As Long, ByVal eStatus As eCustOrdFinancialStatus, ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        ' Returns exactly the consolidated SQL, so both kinds of pre-invoice are handled the same
        ' way.
        Return GetSQL_UpdateWMSStatusConsolidated(lPreInvoiceID, eStatus, lInvoiceID, typConnection)
    End Function

#End Region

#Region "Admin fee and minimum charge"

    ''' <summary>
    ''' The debtor's fee of kind iFeeType (1 transport admin fee, 2 warehouse admin fee, 3 invoice
    ''' minimum) in force at dteDate ([DebtorInvoiceFee]: the latest EffectiveDate on or before it).
    ''' False when the debtor has none.
    ''' </summary>
    Private Shared Function GetDebtorInvoiceFee(ByVal lDebtorID As Long, ByVal dteDate As Date, ByVal iFeeType As Integer, ByRef decAmount As Decimal, ByRef eCalcType As enumValueAddCalcType,
                                                ByRef sDescription As String, ByRef lChargeTypeID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' TOP 1 with EffectiveDate descending picks the latest fee dated on or before dteDate.
            Dim sSQL As String = " SELECT TOP 1 [Amount], [CalcType], [Description], [ChargeTypeID] FROM [DebtorInvoiceFee] "
            sSQL &= " WHERE [DebtorID] = @DebtorID AND [FeeType] = @FeeType AND [EffectiveDate] <= @Date"
            sSQL &= " ORDER BY [EffectiveDate] DESC "
            ' A date in or before 1900 is sent as NULL. A comparison with NULL matches no row, so
            ' the result is False.
            Dim dtsFee As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@DebtorID", lDebtorID}, {"@FeeType", iFeeType}, {"@Date", If(dteDate.Year > 1900, CObj(dteDate), DBNull.Value)}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFee)
                Case TrueFalseErrorType.False
                    With dtsFee.Tables(0).Rows(0)
                        decAmount = CDec(.Item("Amount"))
                        eCalcType = CType(CInt(.Item("CalcType")), enumValueAddCalcType)
                        sDescription = .Item("Description").ToString
                        ' Val over the text gives 0 for a NULL charge type.
                        lChargeTypeID = CLng(Val(.Item("ChargeTypeID").ToString))
                    End With
                    ' A fee found with an amount of 0 counts as none.
                    Return decAmount <> 0
                ' An empty result returns False quietly; only a query error is reported.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The transport invoice admin fee of the debtor at dteDate: its amount, how it is worked out
    ''' and the line text.
    ''' </summary>
    Public Shared Function GetDebtorTMSInvoiceAdminFee(ByVal lDebtorID As Long, ByVal dteDate As Date, ByRef decAdminFee As Decimal, ByRef eCalcType As enumValueAddCalcType, ByRef sLineDesc As String, ByVal typConnection As IConnectionVars) As Boolean
        ' Fee kind 1. The literal 0 passed for the charge type means that value is discarded.
        Return GetDebtorInvoiceFee(lDebtorID, dteDate, 1, decAdminFee, eCalcType, sLineDesc, 0, typConnection)
    End Function

    ''' <summary>
    ''' The warehouse invoice admin fee of the debtor at dteDate, with the service charge type it is
    ''' charged under.
    ''' </summary>
    Public Shared Function GetDebtorWMSInvoiceAdminFee(ByVal lDebtorID As Long, ByVal dteDate As Date, ByRef decAdminFee As Decimal, ByRef eCalcType As enumValueAddCalcType, ByVal typConnection As IConnectionVars, ByRef lAdminFeeTypeID As Long) As Boolean
        ' Fee kind 2; the description is discarded.
        Return GetDebtorInvoiceFee(lDebtorID, dteDate, 2, decAdminFee, eCalcType, "", lAdminFeeTypeID, typConnection)
    End Function

    ''' <summary>
    ''' The least an invoice of the debtor dated dteDate may come to before tax.
    ''' </summary>
    Public Shared Function GetDebtorInvoiceMinimum(ByVal lDebtorID As Long, ByVal dteDate As Date, ByRef decMinimum As Decimal, ByVal typConnection As IConnectionVars) As Boolean
        ' Fee kind 3; the calc type and description are discarded, and only the amount is used.
        Return GetDebtorInvoiceFee(lDebtorID, dteDate, 3, decMinimum, enumValueAddCalcType.Undefined, "", 0, typConnection)
    End Function

    ''' <summary>
    ''' Raises an invoice to its minimum: InvoiceMinimum takes the shortfall (decMinimum less
    ''' SubTotal and TotalExtras), the subtotal and total grow by it and, on an invoice that carries
    ''' tax, the tax by the shortfall at decTaxRate percent. Empty when there is no shortfall.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceMinimum(ByVal lInvoiceID As Long, ByVal lDebtorID As Long, ByVal decMinimum As Decimal, ByVal decTaxRate As Decimal, ByVal typConnection As IConnectionVars) As String
        Try
            Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            ' Example: minimum 500, SubTotal 300 and TotalExtras 50 give a shortfall of 150.
            Dim decShortfall As Decimal = decMinimum - CDec(typInvoice.SubTotal) - CDec(typInvoice.TotalExtras)
            ' There is nothing to raise when the invoice is missing, belongs to another debtor or
            ' already reaches the minimum.
            If typInvoice.ID = 0 OrElse typInvoice.CustID <> lDebtorID OrElse decShortfall <= 0 Then Return ""
            ' Tax is added only on invoices that already carry tax. Example at 15 percent: 150 ×
            ' 15 / 100 = 22.50.
            Dim decTax As Decimal = If(typInvoice.TotalTax = 0, 0D, gcmlFunction.RoundNumber(decShortfall * decTaxRate / 100, 2))
            ' InvoiceMinimum is overwritten with the shortfall, while the totals are added to and
            ' TotalExtras is left unchanged. Example: TotalAmount grows by 150 + 22.50 = 172.50.
            Dim sSQL As String = " UPDATE [FMS_InvoiceHeader] SET [InvoiceMinimum] = " & CStr(decShortfall)
            sSQL &= ", [SubTotal] = [SubTotal] + " & CStr(decShortfall)
            sSQL &= ", [TotalTax] = [TotalTax] + " & CStr(decTax)
            sSQL &= ", [TotalAmount] = [TotalAmount] + " & CStr(decShortfall + decTax)
            sSQL &= " WHERE [ID] = " & lInvoiceID & vbNewLine
            Return sSQL
        Catch ex As Exception
            ' An exception is reported and an empty string returned, which CreateInvoice treats as
            ' no minimum line.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

#End Region

End Class
