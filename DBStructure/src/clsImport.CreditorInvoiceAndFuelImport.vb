' Imports creditor invoices and fuel card transactions from spreadsheet rows already loaded into
' _dtImportedData. The Prepare methods add typed working columns and register the file headings an
' import needs, the Process step parses and validates each row into those columns and writes any
' problems into the error-description column, and the Write methods turn the error-free rows into
' entity objects. For creditors, one invoice is built and left in ImportedClass; for fuel, each
' clean row is inserted as its own transaction. Calls must run in the order Prepare, Process,
' Write, because the Write methods read only the working columns and the error text. Exceptions go
' to the connection's error handler, and the method then returns False.
Imports System.IO
Imports System.Windows.Forms

Imports DevExpress.Spreadsheet
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraExport
Imports System.Data.OleDb
Imports DevExpress.XtraPrinting.Native.WebClientUIControl
Imports DevExpress.Utils.CommonDialogs.Internal
Imports LANTAVIA.Enums

Partial Public Class clsImport
    Implements IDisposable


    ''' <summary>
    ''' Builds a single creditor invoice from every imported row. Header fields come from the first
    ''' row, and each row adds one distribution line when _bImportLines is set. If any row carries
    ''' error text, it returns False without changing ImportedClass.
    ''' </summary>
    Private Function WriteCreditorInvoiceToClass() As Boolean
        ' These running sums collect the distribution lines. Dist holds gross, Net holds ex-tax,
        ' and GST holds the difference; they are used only when the header gross is zero.
        Dim LineTotalDist As Decimal, LineTotalGST As Decimal, LineTotalNet As Decimal
        Dim bReturn As Boolean = False

        Try
            Dim typInvoice As New LANTAVIA.Entities.cls_FMS_CreditorInvoice
            ' Stays True only for the first row, so later rows' header columns such as CR Code,
            ' dates and amounts are ignored even if they differ.
            Dim dfltLine As Boolean = True
            Dim iLine As Integer = 0
            For Each dr As DataRow In _dtImportedData.Rows

                ' Exit Try jumps past the ImportedClass assignment, so one bad row rejects the
                ' whole invoice.
                If dr(_sErrDescColumnName) <> "" Then
                    bReturn = False
                    Exit Try
                End If

                If dfltLine Then
                    typInvoice.CreditorID = dr("_CreditorID_")
                    typInvoice.InvoiceDate = dr("_InvoiceDate_")
                    typInvoice.GrossAmount = gcmlFunction.RoundNumber(dr("_Gross_"))
                    typInvoice.NettAmount = gcmlFunction.RoundNumber(dr("_Nett_"))
                    typInvoice.TaxAmount = gcmlFunction.RoundNumber(dr("_Tax_"))
                    typInvoice.Discount = gcmlFunction.RoundNumber(dr("_Discount_"))
                    ' The test looks for the file heading, but the value comes from the parsed
                    ' _DueDate_ column. Without that heading, DueDate keeps the entity's default.
                    If _dtImportedData.Columns.Contains("Due Date") Then
                        typInvoice.DueDate = dr("_DueDate_")
                    End If
                    ' In auto-invoice mode the file's invoice number is kept only as InvoiceRef,
                    ' and InvoiceNo is not set here.
                    If _bAutoInvoice Then
                        typInvoice.InvoiceRef = dr("Invoice No")
                    Else
                        typInvoice.InvoiceNo = dr("Invoice No")
                        If dr.Table.Columns.Contains("Invoice Ref") Then typInvoice.InvoiceRef = dr("Invoice Ref")
                    End If
                    If dr.Table.Columns.Contains("Reference") Then
                        typInvoice.Reference = dr("Reference")
                    End If
                    If _dtImportedData.Columns.Contains("BAS Category") Then
                        typInvoice.BasCategoryID = dr("_BASCategoryID_")
                    End If
                    ' Records the username of the connection's current user in Notes.
                    typInvoice.Notes = "Imported by " & clsUser.GetUser(_typConnection.chlHandler.UserID, _typConnection).Username
                    dfltLine = False
                End If

                If _bImportLines Then
                    ' Grows the array by one element on each row while keeping earlier lines, so
                    ' iLine is always both the new index and the count of lines so far.
                    ReDim Preserve typInvoice.InvoiceDistributions(0 To iLine)
                    typInvoice.InvoiceDistributions(iLine) = New LANTAVIA.Entities.cls_FMS_CreditorInvoiceDist
                    Dim iLineItem = typInvoice.InvoiceDistributions(iLine)

                    iLineItem.GL_LocationID = dr("_GLLocationID_")
                    iLineItem._GLLocation = dr("Location")
                    iLineItem.GL_AccountID = dr("_GLAccountID_")
                    iLineItem._GLAccountNo = dr("Account No")
                    iLineItem._GLAccountName = dr("_AccountName_")
                    ' The tax-inclusive path needs both the flag and the file column. For example,
                    ' an inclusive 110.00 at 10% gives Amount 110 / 1.1 = 100.00; at 0% the
                    ' inclusive amount is used unchanged.
                    If _bShowTaxInclusive And _dtImportedData.Columns.Contains("Tax Incl Amount") Then
                        iLineItem.TaxID = dr("_TaxCodeID_")
                        iLineItem.TaxInclAmount = gcmlFunction.RoundNumber(dr("_LineInclTaxAmt_"))
                        iLineItem._TaxCode = dr("Tax Code")
                        If dr("_TaxPerc_") = 0 Then
                            iLineItem.Amount = gcmlFunction.RoundNumber(iLineItem.TaxInclAmount)
                        Else
                            iLineItem.Amount = gcmlFunction.RoundNumber(iLineItem.TaxInclAmount / (1 + (dr("_TaxPerc_") / 100)), 2)
                        End If
                    Else
                        ' On this path TaxID, _TaxCode and TaxInclAmount are left unset, and only
                        ' the ex-tax line amount is taken.
                        iLineItem.Amount = gcmlFunction.RoundNumber(dr("_LineAmount_"))
                    End If
                    If _dtImportedData.Columns.Contains("Description") Then
                        iLineItem.Description = dr("Description")
                    End If

                    ' Without the tax-inclusive branch above, TaxInclAmount stays 0 and the line
                    ' amount counts as its gross, so these totals carry no GST for such lines.
                    Dim decLineGross As Decimal = If(iLineItem.TaxInclAmount = 0, iLineItem.Amount, iLineItem.TaxInclAmount)
                    ' Worked example: with an inclusive 110 and Amount 100, Dist grows by 110, Net
                    ' by 100 and GST by 10.
                    LineTotalDist += decLineGross
                    LineTotalNet += iLineItem.Amount
                    LineTotalGST += (decLineGross - iLineItem.Amount)

                    ' Clears only the local alias; the line object stays in the distributions
                    ' array.
                    iLineItem = Nothing
                    iLine += 1
                End If
            Next
            With typInvoice
                ' A zero header gross, from the file or its parse, means the totals are taken from
                ' the lines. If lines were not imported, all three stay zero. A non-zero gross
                ' keeps the file's header totals even when they differ from the line sums.
                If .GrossAmount = 0 Then
                    .GrossAmount = LineTotalDist
                    .TaxAmount = LineTotalGST
                    .NettAmount = LineTotalNet

                End If
            End With
            ' Set only after every row passed, so callers can read ImportedClass whenever this
            ' returns True.
            ImportedClass = typInvoice

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

#Region "Import Fuel Transaction data"

    ''' <summary>
    ''' Adds the typed fuel working columns and registers the working and essential column names.
    ''' Columns.Add throws on a duplicate name, so a second call against the same table fails into
    ''' the handler and returns False.
    ''' </summary>
    Private Function PrepareFuelTransactionColumns() As Boolean
        Dim bReturn As Boolean = False
        Try
            _dtImportedData.Columns.Add(New DataColumn("_VehID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_CPL_", GetType(System.String))) 'holds string because some providers show in cents, others in dollars
            _dtImportedData.Columns.Add(New DataColumn("_TranDate_", GetType(System.DateTime)))
            _dtImportedData.Columns.Add(New DataColumn("_TranFee_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_Total_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_GST_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_Litres_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_GLAccountID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_GLCostCentreID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_GLLocationID_", GetType(System.Int64)))

            _lstWorkingColumns.Add("_VehReg_")
            _lstWorkingColumns.Add("_CPL_")
            _lstWorkingColumns.Add("_TranDate_")
            _lstWorkingColumns.Add("_Total_")
            _lstWorkingColumns.Add("_GST_")
            _lstWorkingColumns.Add("_Litres_")
            _lstWorkingColumns.Add("_GLAccountID_")
            _lstWorkingColumns.Add("_GLCostCentreID_")
            _lstWorkingColumns.Add("_GLLocationID_")

            ' These are the file headings the fuel import expects. The Process step reads most of
            ' them directly, with Site Name and the transaction fee checked for presence before
            ' use.
            _lstEssentialColumns.Add("Vehicle Registration")
            _lstEssentialColumns.Add("Transaction Date")
            _lstEssentialColumns.Add("Transaction Time")
            _lstEssentialColumns.Add("Product Code")
            _lstEssentialColumns.Add("Odometer")
            _lstEssentialColumns.Add("CPL Price")
            _lstEssentialColumns.Add("Litres")
            _lstEssentialColumns.Add("Amount $ Incl. GST")
            _lstEssentialColumns.Add("Product GST")
            _lstEssentialColumns.Add("Site Name")
            _lstEssentialColumns.Add("Transaction Fee Incl. GST")
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Adds the parsed working columns that ProcessCreditorInvoiceImportData writes into and
    ''' WriteCreditorInvoiceToClass reads, so this must run first; the other file columns (Due
    ''' Date, Gross, Nett, Tax, Discount, Location, Account No, Tax Code, BAS Category ...) are
    ''' optional.
    ''' </summary>
    Private Function PrepareCreditorInvoiceColumns() As Boolean
        Dim bReturn As Boolean = False
        Try
            _dtImportedData.Columns.Add(New DataColumn("_CreditorID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_InvoiceDate_", GetType(System.DateTime)))
            _dtImportedData.Columns.Add(New DataColumn("_DueDate_", GetType(System.DateTime)))
            _dtImportedData.Columns.Add(New DataColumn("_BASCategoryID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_Gross_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_Nett_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_Tax_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_Discount_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_GLLocationID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_GLAccountID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_AccountName_", GetType(System.String)))
            _dtImportedData.Columns.Add(New DataColumn("_LineInclTaxAmt_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_TaxCodeID_", GetType(System.Int64)))
            _dtImportedData.Columns.Add(New DataColumn("_TaxPerc_", GetType(System.Decimal)))
            _dtImportedData.Columns.Add(New DataColumn("_LineAmount_", GetType(System.Decimal)))

            ' This loop re-lists the same fifteen names added as columns above, so a new working
            ' column must be added in both places.
            For Each sColumn As String In {"_CreditorID_", "_InvoiceDate_", "_DueDate_", "_BASCategoryID_", "_Gross_", "_Nett_", "_Tax_", "_Discount_",
                                           "_GLLocationID_", "_GLAccountID_", "_AccountName_", "_LineInclTaxAmt_", "_TaxCodeID_", "_TaxPerc_", "_LineAmount_"}
                _lstWorkingColumns.Add(sColumn)
            Next

            ' Only these three file headings are required for a creditor invoice; every other
            ' column is used only when present.
            _lstEssentialColumns.Add("CR Code")
            _lstEssentialColumns.Add("Invoice No")
            _lstEssentialColumns.Add("Invoice Date")
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Validates every fuel row and fills its working columns. Each row's error text is cleared
    ''' first, then any failures are appended to it. A row counts as valid only with no error text,
    ''' a fully configured vehicle, and at least iMinColumnCount successful checks. Returns True
    ''' only when no rows have problems and at least one is valid.
    ''' </summary>
    Private Function ProcessFuelTransactionImportData(Optional prgProgress As ProgressBar = Nothing) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' The checks that count are the vehicle match, total, GST, litres and CPL, which make
            ' five. The optional fee can add a sixth, and the date never counts.
            Dim iMinColumnCount As Integer = 5
            Dim sSQL As String = ""
            _lValidRows = 0
            _lProblemRows = 0
            sSQL = "SELECT Fleet.ID, Fleet.RegistrationNo" _
                    & ",fleet.GL_Location" _
                    & ",fleet.GL_CostCentreID" _
                    & ", fleet.GL_AccountID "
            sSQL &= " FROM [Fleet]"
            sSQL &= " JOIN PARAM AS StatusParam ON [StatusParam].[ID] = [Fleet].[FleetStatusID] "
            ' Candidate vehicles are those whose status parameter has NumField1 from 1 to 4 and
            ' FlagField1 equal to 0.
            sSQL &= " where (StatusParam.NumField1 >= " & 1 & " and StatusParam.NumField1 <= " & 4 & ")" _
                & " and StatusParam.FlagField1 = " & 0
            ' The fleet view is queried once and then reused on later calls; only its RowFilter
            ' changes per row.
            If _dtvFleet Is Nothing Then _dtvFleet = _typConnection.dbcConnector.GetDataView(sSQL)
            If prgProgress IsNot Nothing Then
                ' Starting at 1 with a maximum of rows + 1 lets one step per row end exactly at
                ' the maximum.
                prgProgress.Maximum = _dtImportedData.Rows.Count + 1
                prgProgress.Value = 1
            End If
            For Each dr As DataRow In _dtImportedData.Rows
                Dim iMatchedColumnCount As Integer = 0
                Dim bFleetOK As Boolean
                Dim sTranDate As String
                Dim sTranTime As String
                dr(_sErrDescColumnName) = ""
                sTranDate = dr("Transaction Date")
                sTranTime = dr("Transaction Time")
                ' Dates must be six characters laid out as yyMMdd. For example, "240315" with time
                ' "930" becomes "15/03/24 0930", which is parsed with dd/MM/yy HHmm. Any other
                ' length is rejected without attempting a parse.
                If sTranDate.Length = 6 Then
                    Dim _sDateTime As String = ""
                    Dim _dOutDate As DateTime
                    sTranTime = Microsoft.VisualBasic.Right("0000" & sTranTime, 4)
                    _sDateTime = sTranDate.Substring(4, 2) & "/" & sTranDate.Substring(2, 2) & "/" & sTranDate.Substring(0, 2)
                    _sDateTime &= " " & sTranTime
                    If ParseDate(_sDateTime, _dOutDate, New String() {"dd/MM/yy HHmm"}) Then
                        dr("_TranDate_") = _dOutDate
                    Else
                        AppendErrorDescColumn(dr, "Transaction Date/Time '" & _sDateTime & "' not parsed")
                    End If
                Else
                    AppendErrorDescColumn(dr, "Transaction Date '" & dr("Transaction Date") & "' not expected form")

                End If
                ' Exactly one matching registration is required; none or several both produce the
                ' "not matched" error.
                _dtvFleet.RowFilter = " [RegistrationNo] = " & _typConnection.dbcConnector.Str2RowFilter(dr("Vehicle Registration"))
                bFleetOK = False
                If _dtvFleet.Count = 1 Then
                    bFleetOK = True
                    dr("_VehID_") = _dtvFleet(0)("ID")
                    dr("_GLAccountID_") = _dtvFleet(0)("GL_AccountID")
                    dr("_GLCostCentreID_") = _dtvFleet(0)("GL_CostCentreID")
                    dr("_GLLocationID_") = _dtvFleet(0)("GL_Location")
                    ' A zero GL id marks the vehicle as incomplete. Each missing id adds its own
                    ' message, and the row fails even though the ids were copied.
                    If dr("_GLAccountID_") = 0 Then
                        AppendErrorDescColumn(dr, "GL Account not configured for Vehicle")
                        bFleetOK = False
                    End If
                    If dr("_GLCostCentreID_") = 0 Then
                        AppendErrorDescColumn(dr, "GL CostCentre not configured for Vehicle")
                        bFleetOK = False
                    End If
                    If dr("_GLLocationID_") = 0 Then
                        AppendErrorDescColumn(dr, "GL Location not configured for Vehicle")
                        bFleetOK = False
                    End If
                    If bFleetOK Then iMatchedColumnCount += 1
                Else
                    AppendErrorDescColumn(dr, "Vehicle Registration '" & dr("Vehicle Registration") & "' not matched")
                End If
                Dim dParsedAmt As Decimal
                ' The text form is parsed with the current culture's number rules, and dParsedAmt
                ' is reused for each of the following amount columns.
                If Decimal.TryParse(dr("Amount $ Incl. GST").ToString(), dParsedAmt) Then
                    dr("_Total_") = dParsedAmt
                    iMatchedColumnCount += 1
                Else
                    AppendErrorDescColumn(dr, "Total $ '" & dr("Amount $ Incl. GST") & "' not parsed")
                End If
                If Decimal.TryParse(dr("Product GST").ToString(), dParsedAmt) Then
                    dr("_GST_") = dParsedAmt
                    iMatchedColumnCount += 1
                Else
                    AppendErrorDescColumn(dr, "GST $ '" & dr("Product GST") & "' not parsed")
                End If
                If Decimal.TryParse(dr("Litres").ToString(), dParsedAmt) Then
                    dr("_Litres_") = dParsedAmt
                    iMatchedColumnCount += 1
                Else
                    AppendErrorDescColumn(dr, "Litres '" & dr("Litres") & "' not parsed")
                End If
                If Decimal.TryParse(dr("CPL Price").ToString(), dParsedAmt) Then
                    ' The parsed decimal is stored in the string-typed _CPL_ column; the Write
                    ' step later divides it by 100.
                    dr("_CPL_") = dParsedAmt
                    iMatchedColumnCount += 1
                Else
                    AppendErrorDescColumn(dr, "CPL Price '" & dr("CPL Price") & "' not parsed")
                End If
                ' The fee column is optional. If it is absent the fee is 0 with no error; if it is
                ' present but unparsable the fee is still 0, but the row fails.
                If dr.Table.Columns.Contains("Transaction Fee Incl. GST") Then
                    If Decimal.TryParse(dr("Transaction Fee Incl. GST").ToString(), dParsedAmt) Then
                        dr("_TranFee_") = dParsedAmt
                        iMatchedColumnCount += 1
                    Else
                        dr("_TranFee_") = 0
                        AppendErrorDescColumn(dr, "Transaction fee $ '" & dr("Transaction Fee Incl. GST") & "' not parsed")
                    End If
                Else
                    dr("_TranFee_") = 0
                End If
                ' The And here is not short-circuit, so all three conditions are evaluated for
                ' every row.
                If iMatchedColumnCount >= iMinColumnCount And bFleetOK And dr(_sErrDescColumnName) = "" Then
                    _lValidRows += 1
                Else
                    _lProblemRows += 1
                    ' Keeps only the first failing row's index. The index is not reset at the
                    ' start of this method, so an index from an earlier run persists.
                    If _lFirstRowIndexWithError = -1 Then
                        _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(dr)
                    End If
                End If
                If prgProgress IsNot Nothing Then
                    prgProgress.Value += 1
                    prgProgress.Invalidate()
                End If
            Next
            ' The equality tests bind tighter than And, so this reads as (no problem rows) And (at
            ' least one valid row).
            bReturn = _lProblemRows = 0 And _lValidRows > 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts one fuel transaction for each row with empty error text and stops at the first
    ''' failed insert. Rows inserted before the failure remain. The result is that of the last
    ''' insert, so it is False when no row qualified.
    ''' </summary>
    Private Function WriteFuelTransactionsFromImport(Optional prgProgress As ProgressBar = Nothing) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' These are parameter ids looked up by their NumField1 values: 3 for the odometer read
            ' type, -1 for the cancelled status and 2 for the reconciled status.
            Dim lodoTypeID As Long = _typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE", SearchParam_Types.type_Num1Field, 3, SearchParam_SortByTypes.NumField1)
            Dim lStatusCancelID As Long = _typConnection.prmParameters.GetParamID("FUEL_TRANSACTION_STATUS", SearchParam_Types.type_Num1Field, -1, SearchParam_SortByTypes.NumField1)
            Dim lStatusReconciledID As Long = _typConnection.prmParameters.GetParamID("FUEL_TRANSACTION_STATUS", SearchParam_Types.type_Num1Field, 2, SearchParam_SortByTypes.NumField1)
            If prgProgress IsNot Nothing Then
                prgProgress.Value = 0
                ' The maximum comes from _lValidRows as counted by the Process step, so that step
                ' must run first for the bar to fit.
                prgProgress.Maximum = _lValidRows
                prgProgress.Invalidate()
            End If
            For Each dr As DataRow In _dtImportedData.Rows
                If dr(_sErrDescColumnName) = "" Then
                    Dim cFuel_Transaction As New LANTAVIA.Entities.cls_TMS_FuelTransaction
                    With cFuel_Transaction
                        .TransDate = dr("_TranDate_")
                        .TypeID = 0
                        .DriverID = 0
                        .FleetID = dr("_VehID_")
                        ' Val reads the leading numeric part of the text and gives 0 for empty or
                        ' non-numeric odometer values.
                        .IndicatedOdomKms = Val(dr("Odometer").ToString)
                        .FuelTypeID = 0
                        .Litres = dr("_Litres_")
                        ' Converts the per-litre figure, so "189.9" becomes a Price of 1.899.
                        .Price = dr("_CPL_") / 100
                        .TotalPrice = dr("_Total_")
                        .TransFee = dr("_TranFee_")

                        .PaymentTypeID = 0
                        .AccountCardID = 0
                        .LocationID = 0
                        If dr.Table.Columns.Contains("Site Name") Then .LocationDesc = dr("Site Name")
                        .DepotID = 0
                        .Comment = "Imported for " & dr("Vehicle registration")
                        ' Every imported transaction is saved with the reconciled status.
                        .StatusID = lStatusReconciledID
                        cFuel_Transaction.LastUpdated = Now
                        ._OdoReadingTypeID = lodoTypeID
                        ._CancelledStatusID = lStatusCancelID
                        If prgProgress IsNot Nothing Then
                            prgProgress.Value += 1
                            prgProgress.Invalidate()
                        End If
                    End With
                    ' Each row is inserted in its own call with the same connection, so no single
                    ' batch covers the import.
                    bReturn = clsFuelTransaction.InsertTMS_FuelTransaction(cFuel_Transaction, _typConnection, 0, False)
                    If Not bReturn Then Exit Try
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

End Class
