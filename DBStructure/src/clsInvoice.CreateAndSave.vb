' Turns the pre-invoices of an invoice run into invoices, adds run-type-specific fee, fuel levy
' and minimum-charge lines, and separately inserts or updates single invoices together with their
' lines and distributions. CreateInvoice works through the supplied array in order. For each
' pre-invoice it copies the pre-invoice and runs its status and delete SQL. It then adds WMS admin
' fee and fuel levy lines, or TMS admin fee and minimum-charge lines, and re-reads the header
' after each change. SaveInvoice sends a header to UpdateInvoice or InsertInvoice depending on its
' ID. Each writer begins, commits and rolls back its own transaction only when bInTransaction is
' False. Several shared fields are filled on first use and keep their values across later calls.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports LANTAVIA.Interfaces
Imports System.Web.HttpUtility
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports CommonLibrary
Imports System.Math
Imports System.Reflection


Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBStructure.Helpers
Imports LANTAVIAGrid
Imports LANTAVIA_DX_Controls

Partial Public Class clsInvoice
    Implements AdvancedTextBox.iGetDetails
    Implements IDisposable

    ' Module Level Variables

#Region "Functions"
    ''' <summary>
    ''' Returns True only when every pre-invoice in the array was converted and all follow-up steps
    ''' succeeded. The first failure ends the loop, so later pre-invoices are not attempted. An
    ''' empty array never enters the loop, leaves bRetVal False and ends in a rollback. When
    ''' bInTransaction is True the caller owns the transaction, so nothing here begins, commits or
    ''' rolls back, and the run's invoiced flag is set by SQL executed inside that same transaction.
    ''' </summary>
    Public Shared Function CreateInvoice(ByVal lInvRunID As Long, ByVal dteInvoiceDate As Date, ByVal typInvInfo() As cls_InvoiceInfo, ByVal prgProgress As LANTAVIA_DX_ProgressBar, ByVal lblProgress As LANTAVIA_DX_Label, ByVal _
    typConnection As IConnectionVars, Optional ByRef bInTransaction As Boolean = False) As Boolean
        '2018-04-09 ADDED OPTIONAL PARAMETER TO DISABLE DB TRANSACTION SINCE IT HAPPENS SEPERATELY PREVIOUSLY

        Dim sSQL As String = ""
        Dim i As Integer
        Dim bRetVal As Boolean = False

        Try
            ' Holds the header ID that CopyPreInvoiceToInvoice reports for the current
            ' pre-invoice; every header lookup later in the same iteration uses it.
            Dim lFMS_InvoiceID As Long
            Dim lCurrentInvoiceRunType As eInvoiceRunType

            Dim invoice As cls_FMS_InvoiceHeader
            ' Set only while the defaults are first read, so one decision applies to every WMS
            ' invoice in the call.
            Dim bFuelLevy As Boolean
            Dim dq_total As Decimal
            Dim oDefaultValues As clsDefaultValueVar

            Dim bAdminFeeApplied As Boolean

            ' Collects the final state of each processed header for the AUTO_UPDATE step after the
            ' loop.
            Dim lInvoices As New List(Of cls_FMS_InvoiceHeader)
            Dim decMinChargeAmount As Decimal
            Dim dDefaultTaxRate As Decimal

            Dim enVACalc As enumValueAddCalcType
            Dim decAdminFee As Decimal
            Dim decAdminFeeGST As Decimal

            ' A Nothing array returns False before any transaction is opened or any progress
            ' control is touched.
            If IsNothing(typInvInfo) = True Then Exit Function

            bFuelLevy = False

            ' The run type selects the status SQL and the extra charge lines. WMS invoices get an
            ' admin fee and a fuel levy, and TMS invoices get an admin fee and a minimum charge.
            ' BoxClientWMS gets only the WMS status update.
            lCurrentInvoiceRunType = clsInvoiceRun.GetInvoiceRunType(lInvRunID, typConnection)

            ' _lStatusEnteredID is a shared field, so the parameter lookup happens on the first
            ' call and the value is reused afterwards.
            If _lStatusEnteredID = 0 Then _lStatusEnteredID = typConnection.prmParameters.GetParamID("INVOICE_STATUS", _
                SearchParam_Types.NumField1, 0, SearchParam_SortByTypes.eOrderBy)

            ' The matching commit or rollback at the end is guarded by the same condition, so a
            ' caller-owned transaction is never ended here.
            If bInTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            prgProgress.Value = 0
            prgProgress.Maximum = typInvInfo.Length
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & typInvInfo.Length
            ' DoEvents lets the progress bar and label repaint while the long loop keeps the UI
            ' thread busy.
            Application.DoEvents()

            i = 0
            Do While i <= typInvInfo.Length - 1
                'put preinvoice into invoice screens
                bRetVal = CopyPreInvoiceToInvoice(typInvInfo(i).ID, dteInvoiceDate, lFMS_InvoiceID, typConnection)

                ' The status SQL is only built here. It is joined with the pre-invoice delete so
                ' both run in one ExecTransaction call, and only if the copy succeeded.
                Select Case lCurrentInvoiceRunType
                    Case eInvoiceRunType.TMS
                        'Set the TMS Status to billed so it appaers in DocChase
                        sSQL = GetSQL_UpdateTMSDocumentStatus(typInvInfo(i).ID, True, lFMS_InvoiceID, typConnection)

                    Case eInvoiceRunType.WMS, eInvoiceRunType.BoxClientWMS

                        'Get Param IDs If Not DONE YET.
                        If clsWMS_Variables._lCustOrdFinStatusID_PreInvoice = 0 Then Call clsWMS_Variables.Initialise(typConnection)

                        ' Both branches mark the source records as selected for invoicing and link
                        ' them to the new header ID. The consolidated flag only decides which of
                        ' the two SQL builders is used.
                        If typInvInfo(i).ConsolidateInv = YesNoType.eYes Then
                            sSQL = GetSQL_UpdateWMSStatusConsolidated(typInvInfo(i).ID, eCustOrdFinancialStatus.eSelected_For_Invoicing, lFMS_InvoiceID, typConnection)
                        Else
                            sSQL = GetSQL_UpdateWMSStatusDetail(typInvInfo(i).ID, eCustOrdFinancialStatus.eSelected_For_Invoicing, lFMS_InvoiceID, typConnection)
                        End If

                End Select

                'remove preInvoice                          
                sSQL = sSQL & GetSQL_DeletePreInvoice(typInvInfo(i).ID, typConnection)


                ' A failed copy skips the SQL entirely, and a failure from either step ends the
                ' loop with bRetVal False.
                If bRetVal = True Then bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bRetVal = False Then Exit Do

                ' Reset for each invoice, because both the WMS admin fee save and the TMS debtor
                ' fee lookup can set it.
                bAdminFeeApplied = False

                ' get fuel levy charge from the Invoice Lines created from these transport charges.
                Select Case lCurrentInvoiceRunType
                    Case eInvoiceRunType.TMS
                        '2017-09-01 We dont calculate Fuel Levy for TMS Invoices

                    Case eInvoiceRunType.WMS
                        ' Defaults are read only on the first WMS invoice of a call. The fuel levy
                        ' settings go into shared fields and persist into later calls. bFuelLevy
                        ' stays False unless CALCULATE_FUEL_LEVY equals the Yes row's ID.
                        If oDefaultValues Is Nothing Then
                            oDefaultValues = New clsDefaultValueVar(typConnection, "SERVICE_CHARGES")

                            If CLng(Val(oDefaultValues.GetValue("CALCULATE_FUEL_LEVY", EnumReturnValue.eValue))) = CDbl(clsYesNoVar.GetValue(typConnection, YesNoType.eYes, ReturnTypes.ID)) Then
                                bFuelLevy = True

                                _lFuelLevyTypeID = CLng((Val((oDefaultValues.GetValue("FUEL_LEVY_CHARGE", EnumReturnValue.eValue)))))

                                ' A zero fuel levy service code stops the run with a message.
                                If _lFuelLevyTypeID = 0 Then
                                    ' The message is shown and the loop ends with False, so the
                                    ' whole run rolls back when the transaction is owned here.
                                    typConnection.chlHandler.MLMsg_Handler("clsInvoice_1", MsgBoxStyle.Exclamation)
                                    bRetVal = False
                                    Exit Do
                                End If

                                ' The service description and UOM code are resolved from the IDs
                                ' just read and are kept in shared fields, along with the storage
                                ' charge codes.
                                _sFuelLevyDesc = typConnection.prmParameters.GetParamID("SERVICE_CODE", SearchParam_Types.ID, _lFuelLevyTypeID, SearchParam_SortByTypes.Description)


                                _lFuelLevyUOMID = CLng((Val((oDefaultValues.GetValue("FUEL_LEVY_UOM", EnumReturnValue.eValue)))))
                                _sFuelLevyUOMCode = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, _lFuelLevyUOMID, SearchParam_SortByTypes.TextField1)
                                _lDGStorageChargeID = CLng((Val((oDefaultValues.GetValue("DG_STORAGE_CODE", EnumReturnValue.eValue)))))
                                _lNonDGStorageChargeID = CLng((Val((oDefaultValues.GetValue("NON_DG_STORAGE_CODE", EnumReturnValue.eValue)))))
                                ' The minimum storage code is found by its text value "MS" on
                                ' SERVICE_CODE rather than through a default setting.
                                _lMinStorageChargeID = typConnection.prmParameters.GetParamID("SERVICE_CODE", SearchParam_Types.eTextField1, "MS", SearchParam_SortByTypes.eOrderBy)

                            End If
                            ' Looked up on the first WMS invoice of the call whether or not the
                            ' fuel levy is enabled; this is the SERVICE_CODE_TYPE row whose
                            ' NumField1 is 2.
                            _lTransportTypeID = CLng((Val(typConnection.prmParameters.GetParamID("SERVICE_CODE_TYPE", SearchParam_Types.NumField1, 2, SearchParam_SortByTypes.eOrderBy))))
                        End If

                        ' Re-read after the copy SQL has run so that NumField4 and NumField2
                        ' reflect the new header. A header whose NumField4 is 4 gets neither an
                        ' admin fee nor, through the check below, a fuel levy.
                        invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                        If invoice.NumField4 <> 4 Then
                            bRetVal = SaveWMSAdminFeeToInvoice(invoice, CType(invoice.NumField2, Long), bAdminFeeApplied, typConnection)
                            If bRetVal = False Then Exit Do
                        End If

                        ' An admin fee and a fuel levy on the same invoice are not allowed. This
                        ' case stops the whole run with a message instead of skipping the invoice.
                        If bAdminFeeApplied And bFuelLevy Then
                            typConnection.chlHandler.MLMsg_Handler("clsInvoice_2", MsgBoxStyle.Exclamation)
                            bRetVal = False
                            Exit Do
                        End If

                        ' check for fuel levy charge enabled.
                        If bFuelLevy = True Then
                            ' Re-read because the admin fee save may have changed the header since
                            ' the last read.
                            invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                            If invoice.NumField4 = 4 Then
                                Exit Select
                            End If

                            ' take the debtor load charges (i.e. from transport) from the invoice
                            dq_total = GetTotalTransportCharges(invoice.ID, typConnection)
                            ' A value of -1 is treated as a failure and aborts the run. A total of
                            ' zero or less leaves the Select instead, so that invoice simply gets
                            ' no levy line and the loop continues.
                            If dq_total = -1 Then
                                bRetVal = False
                                Exit Do
                            End If
                            If dq_total <= 0 Then Exit Select

                            ' The levy is based on the transport total dq_total, not on the full
                            ' invoice amount.
                            bRetVal = SaveFuelLevyCharge(invoice, CType(invoice.NumField2, Long), dq_total, typConnection)

                            If bRetVal = False Then Exit Do
                        End If

                End Select

                Select Case lCurrentInvoiceRunType
                    Case eInvoiceRunType.TMS
                        Dim bMinimumChargeApplied As Boolean = False
                        Dim lDebtorRecordType As Long
                        Dim strMinCharge As String = ""
                        ' Both lookups run again for every TMS invoice. Refreshing dDefaultTaxRate
                        ' matters because the steps below set it to zero when an invoice carries
                        ' no tax.
                        lDebtorRecordType = CLng((Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, 2, SearchParam_SortByTypes.eOrderBy))))
                        dDefaultTaxRate = clsTax.GetDefaultTaxRate(typConnection)

                        invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                        'do not calculate MinCharge for credit.
                        If invoice.Type_InvCred <> lDebtorRecordType Then
                            ' When GetDebtorTMSInvoiceAdminFee returns True it has filled
                            ' decAdminFee, enVACalc and strMinCharge, and those values are used in
                            ' the fee block below.
                            With invoice
                                'Get the Admin Fee value (and percentage) that is specific to this debtor from their POD record.
                                If GetDebtorTMSInvoiceAdminFee(.CustID, .DateField1, decAdminFee, enVACalc, strMinCharge, typConnection) Then bAdminFeeApplied = True

                                'Get the Min Charge specific to this debtor from their POD record.
                                If GetDebtorInvoiceMinimum(.CustID, .DateField1, decMinChargeAmount, typConnection) AndAlso System.Decimal.Add(.SubTotal, .TotalExtras) < decMinChargeAmount Then
                                    ' The minimum applies when SubTotal plus TotalExtras is below
                                    ' the debtor's minimum. For example, 80 + 5 = 85 against a
                                    ' minimum of 100 builds the update. An empty SQL string means
                                    ' no update and, later, no minimum-charge line.
                                    sSQL = GetSQL_UpdateInvoiceMinimum(.ID, .CustID, decMinChargeAmount, dDefaultTaxRate, typConnection)
                                    If sSQL <> "" Then
                                        bMinimumChargeApplied = True
                                        ' Runs at once so that the admin fee below is calculated
                                        ' on the header totals after the minimum has been applied.
                                        bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
                                        If bRetVal = False Then Exit Do
                                    End If
                                End If
                            End With

                            'Calculate Admin Fee percentage value
                            If bRetVal = True And bAdminFeeApplied = True Then

                                ' Re-read so that decTotalLessGST comes from the totals after the
                                ' minimum update.
                                invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                                ' Assigning Nothing to a Decimal makes it 0, so no GST is charged
                                ' on the fee for an untaxed invoice. The zero also carries into
                                ' the minimum-charge block for this same invoice.
                                If invoice.TotalTax = 0 Then dDefaultTaxRate = Nothing

                                Dim ilAdminFee As New cls_FMS_InvoiceLines
                                Dim lCount As Integer
                                ' The new line is appended after the existing lines by taking
                                ' LineID as the current line count plus one.
                                lCount = clsInvoiceLines.GetInvoiceLines(invoice.ID, typConnection).Count
                                Dim decFinancialRate As Decimal = dDefaultTaxRate
                                Dim decTotalLessGST As Decimal = invoice.TotalAmount - invoice.TotalTax
                                Dim decAdminFeeValue As Decimal

                                decAdminFeeValue = Nothing
                                ' FixedAmount and FixedPercentage both use decAdminFee as a money
                                ' amount. For Percentage, totals of 1100 with 100 tax and a fee of
                                ' 5 give 1000 × 5 / 100 = 50. Any other calculation type leaves
                                ' the fee at 0.
                                Select Case enVACalc
                                    Case enumValueAddCalcType.FixedAmount, enumValueAddCalcType.FixedPercentage
                                        decAdminFeeValue = decAdminFee

                                    Case enumValueAddCalcType.Percentage
                                        decAdminFeeValue = CDbl(decTotalLessGST) * (CDbl(decAdminFee) / 100)

                                End Select

                                decAdminFeeGST = 0
                                ' With a 10% rate, a fee of 50 gets 50 × 10 / 100 = 5 GST. The GST
                                ' stays 0 when the rate was cleared above.
                                If decFinancialRate > 0 Then
                                    decAdminFeeGST = gcmlFunction.RoundNumber(CDbl(decAdminFeeValue) * (CDbl(decFinancialRate) / 100), -1)
                                End If

                                With ilAdminFee
                                    .InvoiceHeaderID = invoice.ID
                                    .Qty = 1
                                    .LineID = lCount + 1
                                    ' A note text returned by the debtor fee lookup replaces the
                                    ' default line description.
                                    If strMinCharge = "" Then
                                        .Notes = "Invoice Administration Fee"
                                    Else
                                        .Notes = strMinCharge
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
                                    ' NumField2 holds the fee before tax, NumField3 its GST and
                                    ' Amount the total. NumField7 tags the line as an admin fee.
                                    .NumField2 = gcmlFunction.RoundNumber(decAdminFeeValue, 2)
                                    .NumField3 = decAdminFeeGST
                                    .Amount = gcmlFunction.RoundNumber(System.Decimal.Add(decAdminFeeValue, decAdminFeeGST), -1)
                                    .NumField4 = 0
                                    .NumField5 = 0
                                    .NumField6 = 0
                                    .NumField7 = clsEnums.enumInvLineTypes.AdminFee
                                    .NumField8 = invoice.CustID
                                    .DateField1 = Now
                                    .DateField2 = Now
                                End With

                                bRetVal = clsInvoiceLines.InsertFMS_InvoiceLines(ilAdminFee, typConnection)

                                'need to update the invoice 
                                If Not bRetVal Then Exit Do

                                ' The header totals are raised by the same rounded values written
                                ' to the line, so the line and the header agree.
                                With invoice
                                    .SubTotal = System.Decimal.Add(.SubTotal, gcmlFunction.RoundNumber(decAdminFeeValue, 2))
                                    .TotalTax = System.Decimal.Add(.TotalTax, decAdminFeeGST)
                                    .TotalAmount = System.Decimal.Add(.TotalAmount, gcmlFunction.RoundNumber(System.Decimal.Add(decAdminFeeValue, decAdminFeeGST), -1))

                                End With
                                bRetVal = clsInvoiceHeader.UpdateFMS_InvoiceHeader(invoice, typConnection)

                                ' need to update the invoice
                                If Not bRetVal Then Exit Do
                            End If

                            If bRetVal = True And bMinimumChargeApplied = True Then

                                ' Re-read so the line list and totals include the admin fee line
                                ' when one was added.
                                invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                                If invoice.TotalTax = 0 Then dDefaultTaxRate = Nothing
                                Dim ilInvoiceLine As New cls_FMS_InvoiceLines
                                Dim atlInvoiceLines() As cls_FMS_InvoiceLines
                                Dim lCount As Integer
                                Dim decGSTDivisor As Decimal
                                atlInvoiceLines = clsInvoiceLines.GetInvoiceLines(invoice.ID, typConnection)

                                ' The count includes any admin fee line, so the minimum-charge
                                ' line comes after it. The starting GST is InvoiceMinimum × rate
                                ' rounded to 2 places, which is 0 when the rate was cleared.
                                lCount = atlInvoiceLines.Count

                                'Calculate GST on Minimum Charge.
                                decGSTDivisor = gcmlFunction.RoundNumber(invoice.InvoiceMinimum * (dDefaultTaxRate / 100), 2)

                                'MinCharge GST might not equal the GST on the MinChargeAmount because the currency conversion from the inv line to the 
                                '   invoice is different to the exchange rate between the debtor currencyID and the system currencyID (parameters).
                                If dDefaultTaxRate > 0 Then
                                    ' The GST due on the debtor minimum, less the GST already on
                                    ' every line, is what this line must carry. For example, a
                                    ' minimum of 100 at 10% gives 10; if the lines already carry
                                    ' 8.5, this line gets 1.5.
                                    Dim decGSTAmount As Decimal
                                    decGSTAmount = CDbl(decMinChargeAmount) * (CDbl(dDefaultTaxRate) / 100)
                                    For Each InvLine As cls_FMS_InvoiceLines In atlInvoiceLines
                                        decGSTAmount = decGSTAmount - InvLine.NumField3
                                    Next

                                    'Do a final sanity check. Its likely that there may be a small rounding error
                                    If decGSTAmount <> decGSTDivisor Then
                                        ' When the two figures differ, the remainder computed from
                                        ' the lines wins and the change is written to the debug
                                        ' output.
                                        clsCommonFunctions.DebugWriteline(String.Format("Rounding error required {0} to be modified to {1}", decGSTDivisor, decGSTAmount))
                                        decGSTDivisor = decGSTAmount
                                    End If
                                End If

                                With ilInvoiceLine
                                    .InvoiceHeaderID = invoice.ID
                                    .Qty = 1
                                    .LineID = lCount + 1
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
                                    ' NumField2 holds the header's InvoiceMinimum before tax,
                                    ' NumField3 the GST settled above and Amount their sum.
                                    ' NumField7 tags the line as a minimum charge.
                                    .NumField2 = gcmlFunction.RoundNumber(invoice.InvoiceMinimum, 2)
                                    .NumField3 = decGSTDivisor
                                    .Amount = gcmlFunction.RoundNumber(System.Decimal.Add(invoice.InvoiceMinimum, decGSTDivisor), -1)
                                    .NumField4 = 0
                                    .NumField5 = 0
                                    .NumField6 = 0
                                    .NumField8 = invoice.CustID
                                    .NumField7 = clsEnums.enumInvLineTypes.InvoiceMinimumCharge
                                    .DateField1 = Now
                                    .DateField2 = Now
                                End With

                                bRetVal = clsInvoiceLines.InsertFMS_InvoiceLines(ilInvoiceLine, typConnection)

                                'need to update the invoice 
                                If Not bRetVal Then Exit Do

                            End If
                        End If
                End Select


                ' Every processed invoice is re-read so the list holds its final totals.
                invoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lFMS_InvoiceID, typConnection)
                lInvoices.Add(invoice)

                prgProgress.Increment(1)
                lblProgress.Text = (i + 1) & " / " & typInvInfo.Length
                Application.DoEvents()

                i = i + 1
            Loop

            ' Update the FMS Headers if they should be NoExport. Accounts should export these from the system.
            If bRetVal Then
                ' Runs only if the loop succeeded, and applies to every header of this run whose
                ' debtor's custom group has FlagField2 set to 1.
                sSQL = "UPDATE FMS_InvoiceHeader SET WasExported = 1 "
                sSQL &= " FROM FMS_InvoiceHeader "
                sSQL &= " INNER JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID "
                sSQL &= " INNER JOIN Param AS P_CustGroup ON P_CustGroup.ID = Debtor.CustomGroupID "
                sSQL &= " WHERE P_CustGroup.FlagField2 = 1"
                sSQL &= " AND FMS_InvoiceHeader.InvoiceRunID = " & lInvRunID

                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If


            ' When the AUTO_UPDATE preference is Yes, the IDs of all invoices created in this call
            ' go into a one-column table for the invoice update routine.
            If bRetVal AndAlso clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Dim dtbWMSInvoices As New DataTable("Table")
                With dtbWMSInvoices
                    .Columns.Add("ID", GetType(Long))
                End With
                For Each invoice In lInvoices
                    With dtbWMSInvoices
                        Dim row As DataRow = .NewRow
                        row.Item("ID") = invoice.ID

                        .Rows.Add(row)
                    End With
                Next
                ' Throwaway progress controls are passed in. The result replaces bRetVal, so a
                ' failed update causes a rollback of the whole run.
                bRetVal = clsInvoiceUpdate.GenerateInvoiceUpdate(dtbWMSInvoices, New ProgressBar, New Label, typConnection, True)
            End If

            prgProgress.Value = prgProgress.Maximum

            If bInTransaction = False Then
                ' A failed commit also leads to the rollback below.
                If bRetVal = True Then bRetVal = typConnection.dbcConnector.CommitTransaction
                If bRetVal = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The error handler is called only when the connector recorded an exception;
                    ' earlier failures have already shown their own message.
                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If

                If bRetVal Then
                    ' Runs after the commit and outside the transaction, so the invoices stay
                    ' committed even if this update returns False.
                    bRetVal = clsInvoiceRun.UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection)
                End If
            Else
                ' Inside a caller-owned transaction the flag update runs as part of it, and only
                ' on success.
                If bRetVal = True Then bRetVal = typConnection.dbcConnector.ExecTransaction(clsInvoiceRun.GetSQL_UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection))
            End If


        Catch ex As Exception
            ' Any exception counts as failure and rolls back only a transaction opened by this
            ' call.
            bRetVal = False
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Creates a new header with a generated invoice number, then inserts its lines and
    ''' distributions in a second batch that refers to the new ID. An optional automatic invoice
    ''' update follows. All of this shares one transaction unless the caller supplies one.
    ''' </summary>
    Public Shared Function InsertInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean


        Dim sSQL As String
        Dim sNewAutoNumber, sIvnoHeaderIDVar As String
        Dim bRetVal As Boolean = False
        Dim sPrefix As String
        Dim decTotalPacks As Decimal


        Try
            sSQL = ""
            sNewAutoNumber = " @InvNo "
            sIvnoHeaderIDVar = " @InvHeaderAutoID "
            Dim strAutonumber As String = ""


            sPrefix = clsWarehouse.GetOrderNumberPrefix_IfUsed(0, typConnection)

            If bInTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            ' Quote takes precedence, then credit note (service or not), then service invoice,
            ' then manual template, and otherwise INVOICE. For example, a credit note with the
            ' service flag draws from SERVICE_CREDITNOTE.
            With typInvoice
                If ._IsQuote Then
                    strAutonumber = "MANUAL_QUOTE"
                ElseIf ._IsCreditNotes Then
                    If ._IsServiceInvoiceCreditNote Then
                        strAutonumber = "SERVICE_CREDITNOTE"
                    Else
                        strAutonumber = "CREDIT_NOTES"
                    End If
                Else
                    If ._IsServiceInvoiceCreditNote Then
                        strAutonumber = "SERVICE_INVOICE"
                    ElseIf ._IsManualTemplate Then
                        strAutonumber = "MANUAL_TEMPLATE"
                    Else
                        strAutonumber = "INVOICE"
                    End If
                End If
            End With

            ' The number is generated and the header inserted in one batch. @InvNo is declared,
            ' set from the SQL expression returned by GenerateNumber, and passed to the header
            ' insert.
            sSQL = "DECLARE " & sNewAutoNumber & " AS Varchar(50) " & vbNewLine
            sSQL = sSQL & " SET " & sNewAutoNumber & " = (" & clsCommonFunctions.GenerateNumber(strAutonumber, typConnection, sPrefix, "", False, "", 0, False) & ")"
            sSQL = sSQL & clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, sNewAutoNumber, -1) & vbNewLine

            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            With typInvoice
                If bRetVal = True Then
                    ' Identity is read straight after that batch to get the new header ID, and the
                    ' generated number is read back onto the object.
                    .ID = typConnection.dbcConnector.Identity()
                    .InvoiceNo = clsInvoiceHeader.GetFMS_InvoiceHeader(.ID, typConnection).InvoiceNo

                    ' The second batch declares @InvHeaderAutoID with the new ID so that every
                    ' line and distribution insert refers to it.
                    sSQL = "DECLARE " & sIvnoHeaderIDVar & " AS BIGINT "
                    sSQL = sSQL & "SET " & sIvnoHeaderIDVar & " = " & typInvoice.ID

                    ' InvoiceLines and InvoiceDistributions must be arrays. Empty arrays leave a
                    ' batch with only the declaration, while a Nothing array throws and ends in
                    ' the Catch with a rollback.
                    For i As Integer = 0 To .InvoiceLines.Length - 1
                        sSQL = sSQL & clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoice.InvoiceLines(i), typConnection, sIvnoHeaderIDVar) & vbNewLine
                    Next

                    For i As Integer = 0 To .InvoiceDistributions.Length - 1
                        sSQL = sSQL & clsInvoiceDistribution.GetSQL_Insert_FMS_InvoiceDistribution(typInvoice.InvoiceDistributions(i), typConnection, sIvnoHeaderIDVar) & vbNewLine
                        ' Sums the distribution amounts. Any non-zero total stops the automatic
                        ' invoice update below.
                        decTotalPacks += typInvoice.InvoiceDistributions(i).Amount
                    Next

                    bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

                End If

            End With

            ' The automatic update runs only after a successful insert, with AUTO_UPDATE set to
            ' Yes, for a header that is neither a quote nor a manual template and has a zero
            ' distribution total. The plain And operators evaluate every operand.
            If (bRetVal = True) AndAlso clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) _
           And Not typInvoice._IsQuote And Not typInvoice._IsManualTemplate And decTotalPacks = 0 Then
                Dim dtbWMSInvoices As New DataTable("Table")
                With dtbWMSInvoices
                    .Columns.Add("ID", GetType(Long))
                End With
                With dtbWMSInvoices
                    Dim row As DataRow = .NewRow
                    row.Item("ID") = typInvoice.ID

                    .Rows.Add(row)
                End With
                bRetVal = clsInvoiceUpdate.GenerateInvoiceUpdate(dtbWMSInvoices, New ProgressBar, New Label, typConnection, True)
            End If

            'need to destroy it in here so its not commited 
            If bInTransaction = False Then
                ' On a failed commit or earlier failure the transaction is rolled back, the
                ' connector's error is reported, and False is returned.
                If bRetVal = True Then bRetVal = typConnection.dbcConnector.CommitTransaction
                If bRetVal = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            Return bRetVal

        Catch ex As Exception
            ' Any exception rolls back only a transaction opened by this call and returns False.
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the header and all of its children in one batch: it updates the header, deletes
    ''' every line and distribution, then re-inserts them from the object. Before each insert it
    ''' sets InvoiceHeaderID to the header's ID and passes an empty variable name instead of an SQL
    ''' variable.
    ''' </summary>
    Public Shared Function UpdateInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim sSQL As String = ""

            With typInvoice

                sSQL = sSQL & clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection) & vbNewLine
                sSQL = sSQL & clsInvoiceLines.GetSQL_Delete_FMS_InvoiceLines(typInvoice.ID, typConnection) & vbNewLine
                sSQL = sSQL & clsInvoiceDistribution.GetSQL_Delete_FMS_InvoiceDistribution(typInvoice.ID, typConnection) & vbNewLine

                'insert new records
                For i As Integer = 0 To .InvoiceLines.Length() - 1
                    typInvoice.InvoiceLines(i).InvoiceHeaderID = .ID 'set the invoiceHeaderID
                    sSQL = sSQL & clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoice.InvoiceLines(i), typConnection, "") & vbNewLine
                Next

                For i As Integer = 0 To .InvoiceDistributions.Length() - 1
                    typInvoice.InvoiceDistributions(i).InvoiceHeaderID = .ID 'set the invoiceHeaderID
                    sSQL = sSQL & clsInvoiceDistribution.GetSQL_Insert_FMS_InvoiceDistribution(typInvoice.InvoiceDistributions(i), typConnection, "") & vbNewLine
                Next

                ' In a caller's transaction the batch is only executed. Otherwise
                ' CompleteTransaction handles the whole transaction.
                If bInTransaction = True Then
                    bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    bRetVal = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If

            End With

            Return bRetVal

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. Nothing converts to False for a Boolean, and no
        ' rollback is attempted here.
        Return Nothing
    End Function

    Public Shared Function SaveInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = False

        Try

            ' An ID above zero means an existing header. Zero or a negative ID goes to
            ' InsertInvoice, which assigns a new ID.
            If typInvoice.ID > 0 Then
                bRetVal = UpdateInvoice(typInvoice, typConnection, bInTransaction)
            Else
                bRetVal = InsertInvoice(typInvoice, typConnection, bInTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal

    End Function


    ''' <summary>
    ''' Fills a list with invoice record types. The plain ListBox is cast to CheckedListBox, so any
    ''' other kind of ListBox raises a cast error that the Catch reports.
    ''' </summary>
    Public Shared Function FillInvoiceRecordTypesToCheckListbox(ByRef lstCheckListbox As ListBox, typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim dvDebtorRecType As DataView
            Dim strFilter As String = ""


            bRetVal = True

            dvDebtorRecType = typConnection.prmParameters.GetParamDataView("INVOICE_RECORD_TYPE", True, False)
            With dvDebtorRecType
                ' Keeps rows whose FlagField1 equals YesNoType.No. Without the warehouse module,
                ' rows with NumField1 of 4 or 5 are also excluded, and the result is sorted by
                ' NumField1.
                strFilter = strFilter & " FlagField1 = " & YesNoType.No
                If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.eWarehouse, typConnection, False) Then 'disable it if warehouse not there..
                    strFilter = strFilter & " AND NOT Numfield1 IN ( " & 4 & ", " & 5 & " ) "
                End If

                .RowFilter = strFilter
                .Sort = "NumField1"
            End With

            clsCommonFunctions.PopulateList(CType(lstCheckListbox, CheckedListBox), dvDebtorRecType, "Description", "ID", typConnection)

            bRetVal = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        FillInvoiceRecordTypesToCheckListbox = bRetVal
    End Function

    ''' <summary>
    ''' Same filter and sort as the ListBox overload, but the DevExpress checked list box is passed
    ''' straight to PopulateList without a cast.
    ''' </summary>
    Public Shared Function FillInvoiceRecordTypesToCheckListbox(ByRef lstCheckListbox As LANTAVIA_DX_CheckedListBox, typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim dvDebtorRecType As DataView
            Dim strFilter As String = ""


            bRetVal = True

            dvDebtorRecType = typConnection.prmParameters.GetParamDataView("INVOICE_RECORD_TYPE", True, False)
            With dvDebtorRecType
                strFilter = strFilter & " FlagField1 = " & YesNoType.No
                If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.eWarehouse, typConnection, False) Then 'disable it if warehouse not there..
                    strFilter = strFilter & " AND NOT Numfield1 IN ( " & 4 & ", " & 5 & " ) "
                End If

                .RowFilter = strFilter
                .Sort = "NumField1"
            End With

            clsCommonFunctions.PopulateList(lstCheckListbox, dvDebtorRecType, "Description", "ID", typConnection)

            bRetVal = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        FillInvoiceRecordTypesToCheckListbox = bRetVal
    End Function

#End Region


End Class
