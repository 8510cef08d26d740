' Turns a sales order into a financial invoice or credit note and saves it. GetSalesOrderInvoice
' builds an unsaved header in memory, with one line per non-deleted order line, batch sublines,
' and one line per non-zero extra charge. CreateSalesOrderInvoice loads the full order when it is
' not supplied, calls GetSalesOrderInvoice, and then writes the header, lines and sublines. It
' also writes the order's back-reference, all inside one transaction that it or its caller owns.
' ReserveProFormaInvoiceNumber can run earlier to insert a bare pro forma header that claims a
' number; CreateSalesOrderInvoice then updates that header instead of inserting a new one. The
' shared fields cache parameter lookups for the life of the process, across every call and
' connection.
Option Explicit On
Option Compare Binary

Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class clsPreInvoice_SalesOrder
    ''' <summary>
    ''' Shared cache of parameter IDs. InitialiseVariables fills this one together with the credit
    ''' note, sales invoice run and excise duty IDs, and it uses only this field to decide whether
    ''' the lookup has been done.
    ''' </summary>
    Private Shared _lInvoiceTypeID As Long
    Private Shared _lCreditNoteTypeID As Long
    Private Shared _lSalesInvoiceTypeID As Long
    ''' <summary>
    ''' Filled on first use in CreateSalesOrderInvoice. While it is still zero, the lookup is
    ''' repeated on each call.
    ''' </summary>
    Private Shared _lInvoicedStatusID As Long
    ''' <summary>
    ''' Label written into TextField4 of every extra-charge invoice line. It is looked up on first
    ''' use and looked up again on each call while it stays empty.
    ''' </summary>
    Private Shared _sExtraCharge As String
    ''' <summary>
    ''' ID of the extra charge whose description receives the summed excise value. A value of zero
    ''' or less turns the substitution off.
    ''' </summary>
    Private Shared _lExciseDutyID As Long

    ''' <summary>
    ''' Will convert the supplied order to an invoice
    ''' </summary>
    Public Shared Function GetSalesOrderInvoice(ByVal typSalesOrder As cls_SalesOrder, _
                                                ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceHeader
        ' Any exception is reported through Err_Handler and the function then returns Nothing, so
        ' a caller gets either a complete header or Nothing.
        Try
            Call InitialiseVariables(typConnection)

            If _sExtraCharge = "" Then
                _sExtraCharge = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Description, "Extra Charge", SearchParam_SortByTypes.eSortText)
            End If

            'Declare variables
            Dim typInvoiceHeader As New cls_FMS_InvoiceHeader
            Dim sChargeCode As String = ""
            Dim sChargeDesc As String = ""
            Dim sAreaDesc As String = ""
            Dim clsCZone As New clsChargeZone
            Dim clsAreeaDiscription As New clsPickupDeliveryArea
            Dim i, j, lLineCount As Integer
            Dim decTotalExciseAmount As Decimal = 0
            Dim typSublines As New cls_FMS_InvoiceSublines
            Dim sPackDesc As String = ""

            ' Charge zone code and description are fetched by ID for TextField2 and TextField3.
            ' The destination area description on the next call goes into TextField4.
            Call clsCZone.GetDetails(typSalesOrder.ChargeZoneID, sChargeCode, sChargeDesc, "", "", eSearchField.BooleanField1, typConnection.chlHandler)

            Call clsAreeaDiscription.GetDetails(typSalesOrder.DestinationAreaID, sAreaDesc, "", "", "", eSearchField.BooleanField1, typConnection.chlHandler)

            With typInvoiceHeader
                ' A credit note gets the credit note record type and keeps the ID of the invoice
                ' it credits. Every other order gets the plain invoice record type.
                If typSalesOrder.IsCreditNote = YesNoType.eYes Then
                    .Type_InvCred = _lCreditNoteTypeID
                    .CreditNotesInvoiceID = typSalesOrder.CreditInvoiceID
                Else
                    .Type_InvCred = _lInvoiceTypeID ' sType
                End If
                .CustID = typSalesOrder.CustomerID
                .CustCode = typSalesOrder.Customer.DebtorNo
                .CustName = typSalesOrder.Customer.DebtorName
                .CustContact = typSalesOrder.Customer.OperationalContactPerson
                .CustAddrID = typSalesOrder.Customer.PostalAddressID
                .ReceiverID = typSalesOrder.DestinationID
                .ReceiverAddrID = typSalesOrder.DestinationAddressID 'shadow copy of delivery address from order to stop changes to delivery address from changing invoices generated but not posted
                ' Left truncates to 50 characters and returns shorter names unchanged.
                .ReceiverCode = Microsoft.VisualBasic.Left(typSalesOrder.DestinationName, 50)
                .TotalAmount = CDec(typSalesOrder.TotalAmount)
                .TotalTax = CDec(typSalesOrder.Tax)
                .SubTotal = CDec(typSalesOrder.SubTotal)
                .TotalExtras = CDec(typSalesOrder.TotalExtraCharges)
                .ConsolidateInv = YesNoType.eNo
                .Notes = typSalesOrder.Notes

                'Added LanguageID
                .LanguageID = typConnection.chlHandler.Language.CurrentLanguageID

                ' A credit note carries the bare order number. An invoice appends the back-order
                ' number; for example, order 1001 with back order 2 gives "1001-2".
                If typSalesOrder.IsCreditNote Then
                    .TextField1 = typSalesOrder.OrderNo
                Else
                    .TextField1 = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
                End If

                .TextField2 = sChargeCode ' Charge Zone Code
                .TextField3 = sChargeDesc ' Charge Zone Desc
                .TextField4 = sAreaDesc ' Destination Area Desc

                'This TextField has grown tentacles.
                '  There comes a time - to stop writing "customer reference" in different database fields.
                .TextField5 = typSalesOrder.CustomerReference
                .TextField6 = typSalesOrder.Reference
                .TextField7 = typSalesOrder.ConsignmentReference


                ' Instructions are capped at 500 characters.
                .TextField11 = Microsoft.VisualBasic.Left(typSalesOrder.Instructions, 500)
                .TextField13 = typSalesOrder.CustomerReference ' (for pickpack)

                'For Integration with Third-party
                .NumField1 = typSalesOrder.ID
                .NumField2 = typSalesOrder.SalesmanID
                .NumField3 = typSalesOrder.WarehouseID
                .NumField4 = typSalesOrder.ExciseDutyAmount
                .NumField5 = typSalesOrder.DeliveryRunID
                .NumField6 = typSalesOrder.DestinationAreaID
                .NumField7 = typSalesOrder.DispatchBinID
                .NumField8 = typSalesOrder.CarrierID
                .NumField9 = CDbl(typSalesOrder.IsDirectInvoice)
                ' Same run-type value that ReserveProFormaInvoiceNumber stores in NumField10.
                ' NumField1 above holds the order ID, as it does on a pro forma header.
                .NumField10 = _lSalesInvoiceTypeID

                'Added SOM dates for invoice reporting
                .DateField1 = typSalesOrder.InvoiceDate
                .DateField2 = typSalesOrder.DespatchDate
                .DateField3 = typSalesOrder.OrderDate
                .ExchangeRate = CDbl(typSalesOrder.ExchangeRate)
                .CurrencyID = typSalesOrder.CurrencyID

            End With

            ' Starts from an empty array (upper bound -1, Length 0), so each loop below can append
            ' by growing the array one slot at a time.
            ReDim typInvoiceHeader.InvoiceLines(-1)

            For i = 0 To typSalesOrder.SalesOrderLines.Length - 1
                With typSalesOrder.SalesOrderLines(i)
                    ' Deleted order lines are skipped, so invoice line positions need not match
                    ' order line positions.
                    If Not ._IsDeleted Then
                        lLineCount = typInvoiceHeader.InvoiceLines.Length
                        ' ReDim Preserve adds one slot and keeps the lines already built.
                        ' lLineCount is the index of the new slot.
                        ReDim Preserve typInvoiceHeader.InvoiceLines(lLineCount)

                        ' ExciseUnit is summed over non-deleted lines without multiplying by
                        ' quantity. The total is used only to fill the %V1% placeholder of the
                        ' excise duty charge below.
                        decTotalExciseAmount += .ExciseUnit

                        typInvoiceHeader.InvoiceLines(lLineCount) = New cls_FMS_InvoiceLines
                        typInvoiceHeader.InvoiceLines(lLineCount).TextField1 = ._ProductCode
                        typInvoiceHeader.InvoiceLines(lLineCount).TextField2 = Microsoft.VisualBasic.Left(._ProductDesc, 100)
                        typInvoiceHeader.InvoiceLines(lLineCount).TextField3 = ._ProductUOMCode

                        typInvoiceHeader.InvoiceLines(lLineCount).TextField4 = .LineNumber
                        'By setting Excise Code, can remove excise amount from printouts
                        If .ExciseRate > 0 Then
                            typInvoiceHeader.InvoiceLines(lLineCount).TextField5 = ._ExciseCode
                        Else
                            typInvoiceHeader.InvoiceLines(lLineCount).TextField5 = ""
                        End If
                        ' The zero check also prevents division by zero. Example: 24 shipped in
                        ' packs of 6 with UOM EA gives a quotient of 4, which is rounded by
                        ' RoundNumber and formatted as "4 x 6 EA"; with no pack size, TextField6
                        ' is left unset.
                        If ._PackSize <> 0 Then
                            sPackDesc = CStr(Mod_GlobalVariables.gcmlFunction.RoundNumber(.QtyShipped / ._PackSize, -1)) & " x "
                            sPackDesc += CStr(._PackSize) & " " & ._ProductUOMCode
                            typInvoiceHeader.InvoiceLines(lLineCount).TextField6 = sPackDesc
                        End If
                        ' NumField1 holds the line total, NumField2 the tax and NumField3 the
                        ' extension. The extra-charge lines below follow the same layout, with tax
                        ' included in NumField1 and excluded from NumField3.
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField1 = .LineTotal
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField2 = .Tax
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField3 = .LineExtension
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField4 = .QtyShipped
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField5 = CDbl(.UnitPrice)
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField6 = .DiscountAmount
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField7 = .QtyOrdered
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField8 = .TaxID
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField9 = .ProductID
                        typInvoiceHeader.InvoiceLines(lLineCount).NumField10 = .BackOrderQty

                        typInvoiceHeader.InvoiceLines(lLineCount).Notes = .Comment ' adding line remarks into invoice

                        ' Every line starts with an empty subline array, so the insert loop in
                        ' CreateSalesOrderInvoice finds Length 0 when there are no batches.
                        ReDim typInvoiceHeader.InvoiceLines(lLineCount).InvoiceSublines(-1)

                        For j = 0 To .BatchDetailLines.Count - 1
                            ' lLineCount is reused here as the next subline index. The last
                            ' invoice line is always the one appended just above for this order
                            ' line.
                            lLineCount = typInvoiceHeader.InvoiceLines(typInvoiceHeader.InvoiceLines.Length - 1).InvoiceSublines.Length
                            ' Batch details with an empty SerialBatch produce no subline.
                            If .BatchDetailLines(j).SerialBatch <> "" Then

                                ReDim Preserve typInvoiceHeader.InvoiceLines(typInvoiceHeader.InvoiceLines.Length - 1).InvoiceSublines(lLineCount)
                                typSublines = New cls_FMS_InvoiceSublines

                                typSublines.NumField1 = .BatchDetailLines(j).QtyOrdered
                                typSublines.NumField2 = .BatchDetailLines(j).QtyShipped
                                typSublines.NumField3 = .BatchDetailLines(j).GradeID
                                typSublines.TextField1 = .BatchDetailLines(j).SerialBatch
                                typSublines.TextField2 = .BatchDetailLines(j)._GradeCode
                                ' Use-by and manufacture dates are stored as text in the short
                                ' date format given by the connection's FormatDate.
                                typSublines.TextField3 = typConnection.mlpProcessor.FormatDate(.BatchDetailLines(j).UseByDate, "DATE_Short")
                                typSublines.TextField4 = typConnection.mlpProcessor.FormatDate(.BatchDetailLines(j).MfgDate, "DATE_Short")

                                typInvoiceHeader.InvoiceLines(typInvoiceHeader.InvoiceLines.Length - 1).InvoiceSublines(lLineCount) = typSublines

                            End If
                        Next 'from batchdetails core array
                    End If
                End With
            Next 'from salesorderlines

            ' Extra charges are added unless the client preference EXCLUDE_EXTRA_CHARGES equals
            ' Yes.
            If clsClientPreferences.GetClientPrefDefaultID("EXCLUDE_EXTRA_CHARGES", typConnection) <> clsYesNoVar.Yes(typConnection) Then
                For i = 0 To typSalesOrder.SalesOrderExtraCharges.Length - 1
                    With typSalesOrder.SalesOrderExtraCharges(i)
                        ' Zero charges are skipped. Negative charges are kept.
                        If .ChargeTotal <> 0 Then
                            lLineCount = typInvoiceHeader.InvoiceLines.Length
                            ReDim Preserve typInvoiceHeader.InvoiceLines(lLineCount)

                            typInvoiceHeader.InvoiceLines(lLineCount) = New cls_FMS_InvoiceLines

                            ' Extra-charge lines never carry sublines, but the array must exist
                            ' for the insert loop to read its Length.
                            ReDim typInvoiceHeader.InvoiceLines(lLineCount).InvoiceSublines(-1)

                            typInvoiceHeader.InvoiceLines(lLineCount).TextField4 = _sExtraCharge

                            ' Only the configured excise duty charge gets the substitution.
                            ' Example: ExciseUnit values of 1.5 and 2.25 turn "%V1%" into "3.75".
                            If (_lExciseDutyID > 0) And (_lExciseDutyID = .ChargeID) Then
                                typInvoiceHeader.InvoiceLines(lLineCount).TextField2 = ._ChargeDesc.Replace("%V1%", CStr(decTotalExciseAmount))
                            Else
                                typInvoiceHeader.InvoiceLines(lLineCount).TextField2 = ._ChargeDesc
                            End If

                            ' Gross amount equals charge minus discount plus tax; for example,
                            ' charge 100, discount 10 and tax 9 give 99 in NumField1, 9 in
                            ' NumField2 and 90 in NumField3.
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField1 = CDbl(.ChargeTotal - .DiscAmount + .Tax)
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField2 = CDbl(.Tax)
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField3 = CDbl(.ChargeTotal - .DiscAmount)
                            ' Shipped and ordered quantities are both 1, so the charge reads as
                            ' one unit priced at ChargeTotal.
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField4 = 1
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField5 = .ChargeTotal
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField6 = .DiscAmount
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField7 = 1
                            typInvoiceHeader.InvoiceLines(lLineCount).NumField8 = .ChargeTaxID
                        End If
                    End With
                Next 'from salesorderextracharges
            End If
            Return typInvoiceHeader
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been reported.
        Return Nothing
    End Function

    Private Shared Sub InitialiseVariables(ByVal typConnection As IConnectionVars)
        Try
            ' Nothing compared with a Long means 0, so a zero invoice type result makes all four
            ' lookups run again on the next call.
            If _lInvoiceTypeID = Nothing Then
                ' Val turns a non-numeric or empty parameter result into 0, so a missing parameter
                ' leaves its ID at zero instead of raising an error.
                _lInvoiceTypeID = CLng(Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.eEquals, 1, SearchParam_SortByTypes.eSortInteger)))
                _lCreditNoteTypeID = CLng(Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.eEquals, 2, SearchParam_SortByTypes.eSortInteger)))
                _lSalesInvoiceTypeID = CLng(Val(typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", SearchParam_Types.eEquals, 7, SearchParam_SortByTypes.eSortInteger)))
                ' The excise duty charge is located by its NumField1 value, not by an equality
                ' search.
                _lExciseDutyID = CLng(Val(typConnection.prmParameters.GetParamID("SALES_EXTRA_CHARGES", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.eSortInteger)))
            End If
        Catch ex As Exception
            ' The failure is reported and swallowed. The fields keep whatever values were assigned
            ' before it, and the caller carries on with them.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Will create a financial invoice from the sales order provided
    ''' </summary>
    ''' <param name="bFromTransaction">Flag saying if this action is part of a wider transaction scope</param>
    Public Shared Function CreateSalesOrderInvoice(ByVal lSalesOrderID As Long, _
                                            ByVal typConnection As IConnectionVars, _
                                            Optional ByRef typSalesOrder As cls_SalesOrder = Nothing, _
                                            Optional ByVal bFromTransaction As Boolean = False) As Boolean
        ' bOK starts False. Each later stage runs only when every earlier stage succeeded.
        Dim bOK As Boolean
        Dim typHdr As New cls_FMS_InvoiceHeader 'The invoice
        Dim sSQL As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim dsLines As DataSet
        Dim dsBatches As DataSet
        Dim dsCharges As DataSet
        Dim typSOLine As cls_SalesOrderLine
        Dim typBD As cls_SalesOrderBatchDetail
        Dim dvBatches As DataView
        ' True only while this call owns an open transaction, so the Catch block rolls back only a
        ' transaction this call began.
        Dim bTxnOpen As Boolean = False

        Try

            If _lInvoicedStatusID = 0 Then
                _lInvoicedStatusID = CLng(Val(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.eEquals, 5, SearchParam_SortByTypes.eSortInteger)))
            End If

            ' The order graph is loaded only when no order, or an order with ID 0, is passed. A
            ' supplied saved order is used as is, so it must already carry its lines, batches and
            ' charges. Because the parameter is ByRef, the loaded order is handed back to the
            ' caller.
            If typSalesOrder Is Nothing OrElse typSalesOrder.ID = 0 Then
                typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
                ' An order that cannot be found returns False without reporting an error.
                If typSalesOrder.ID = 0 Then
                    Return False
                End If

                'retrieve the data in lower level detail
                '  need more Data for an invoice
                dsLines = clsSalesOrderLine.GetSalesOrderLinesDataset(typSalesOrder.ID, typConnection, False, False, False)
                dsBatches = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection, False)
                dsCharges = clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection)

                ' Only an error result aborts. An empty dataset goes on with zero lines, because
                ' the ReDim below then gives an empty array.
                If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                ReDim typSalesOrder.SalesOrderLines(dsLines.Tables(0).Rows.Count - 1)

                'build sales order lines collection
                For i = 0 To dsLines.Tables(0).Rows.Count - 1
                    typSOLine = clsSalesOrderLine.Populate_SalesOrderLine(dsLines, i, typConnection, False)
                    typSalesOrder.SalesOrderLines(i) = typSOLine
                    ' A new view over the shared batch table is made for each line and filtered by
                    ' that line's ID. This attaches each batch detail only to the order line it
                    ' belongs to.
                    dvBatches = New DataView(dsBatches.Tables(0))
                    dvBatches.RowFilter = "SalesOrderLineID = " & typSOLine.ID
                    For j = 0 To dvBatches.Count - 1
                        typBD = clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvBatches, typConnection, j)
                        typSalesOrder.SalesOrderLines(i).BatchDetailLines.Add(typBD)
                    Next j
                Next i

                'populate extra charges
                Call clsSalesOrderExtraCharge.PopulateSalesOrderExtraCharges(dsCharges, typSalesOrder, typConnection)

            End If

            ' The invoice is built in memory before any transaction starts, so its parameter and
            ' detail lookups run outside the transaction.
            typHdr = GetSalesOrderInvoice(typSalesOrder, typConnection)

            'With SOM Integration we could potentially be here without an open transaction
            If Not bFromTransaction Then
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Return False
                End If
                bTxnOpen = True
            End If

            ' A reserved pro forma header is reused. Its row is updated to draft status with the
            ' order's data, and the number already claimed is kept.
            If typSalesOrder.ProFormaInvoiceID > 0 Then
                'If there is a ProFormaInvoiceID available we must use the available number
                Dim clsInvHeader As New clsInvoiceHeader
                typHdr.ID = typSalesOrder.ProFormaInvoiceID
                ' InvoiceNo is read back so that the update writes the reserved number rather than
                ' an empty one.
                Call clsInvHeader.GetDetails(typHdr.ID, typHdr.InvoiceNo, "", "", "", eSearchField.BooleanField1, typConnection.chlHandler)

                typHdr.StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.eDB, typConnection) 'Invoice is now ready to be worked on, updated to Draft Invoice
                sSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typHdr, typConnection)

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                'Apply warehouse prefix to number
                Dim sNoPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)

                Dim sInvoiceVar As String = " @InvNo "
                ' Declares a SQL variable in the same batch. The SET below fills it from the
                ' number generator, and the header insert then reads it, so the number is drawn
                ' and used in one ExecTransaction call.
                sSQL &= "DECLARE " & sInvoiceVar & " AS Varchar(50) " & Chr(13) & Chr(10)

                If typSalesOrder.IsCreditNote Then
                    ' With a warehouse prefix in use, the credit note auto-number code goes in
                    ' front of it; for example, code X and warehouse prefix W1 give XW1.
                    If sNoPrefix <> "" Then
                        sNoPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "CREDIT_NOTES", ReturnTypes.ID, False, False) & sNoPrefix
                    End If
                    sSQL &= " SET " & sInvoiceVar & " = (" & clsCommonFunctions.GenerateNumber("CREDIT_NOTES", typConnection, sNoPrefix, "", False, "", 0, False) & ")"
                Else 'add a record in the invoice table and generate number
                    If sNoPrefix <> "" Then
                        sNoPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "INVOICE", ReturnTypes.ID, False, False) & sNoPrefix
                    End If
                    sSQL &= " SET " & sInvoiceVar & " = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, sNoPrefix, "", False, "", 0, False) & ")"
                End If

                'Add invoice status based on document history preference
                sSQL = sSQL & clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typHdr, typConnection, sInvoiceVar, -1)

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK Then
                    'Get id of the new invoice
                    typHdr.ID = typConnection.dbcConnector.Identity
                    typSalesOrder.InvoiceID = typHdr.ID
                End If
            End If


            'Insert new invoice lines for the new invoice
            If bOK Then
                sSQL = ""

                ' Each line is inserted on its own so its identity can be read and given to its
                ' sublines. The first failure stops both loops and leaves bOK False.
                For i = 0 To typHdr.InvoiceLines.Length - 1
                    typHdr.InvoiceLines(i).InvoiceHeaderID = typHdr.ID
                    sSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typHdr.InvoiceLines(i), typConnection, "")

                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL) 'insert into InvoiceLines Table
                    If Not bOK Then
                        Exit For
                    End If

                    'Get new line's id
                    typHdr.InvoiceLines(i).ID = typConnection.dbcConnector.Identity

                    With typHdr.InvoiceLines(i)
                        For j = 0 To .InvoiceSublines.Length - 1
                            .InvoiceSublines(j).InvoiceLineID = .ID
                            sSQL = InvoiceSubline.GetSQL_Insert_FMS_InvoiceSublines(.InvoiceSublines(j), typConnection)

                            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If Not bOK Then
                                ' This leaves only the subline loop. The check after End With then
                                ' leaves the line loop too.
                                Exit For
                            End If
                        Next
                    End With

                    If Not bOK Then
                        Exit For
                    End If
                Next
            End If


            'Update the sales order with the new invoice
            If bOK Then
                With typSalesOrder
                    ' The in-memory order is updated to match the row written below, including
                    ' clearing ProFormaInvoiceID now that the reserved header has become the real
                    ' invoice.
                    .InvoiceID = typHdr.ID
                    .FinancialStatusID = _lInvoicedStatusID 'Invoiced status
                    .ProFormaInvoiceID = 0 'Set the ProFormaInvoiceID to zero as we no longer need that ID
                    sSQL = " UPDATE SalesOrder SET InvoiceID = " & typHdr.ID
                    sSQL = sSQL & ", FinancialStatusID = " & _lInvoicedStatusID
                    sSQL = sSQL & ", ProFormaInvoiceID = 0 "
                    ' The row is chosen by lSalesOrderID, not typSalesOrder.ID, so a caller
                    ' passing an order must pass its matching ID too.
                    sSQL = sSQL & " WHERE ID = " & lSalesOrderID

                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End With
            End If

            'Automatically update totals if Auto Update is ON
            If bOK And clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' GenerateInvoiceUpdate takes a table of invoice IDs. Here it gets a single row
                ' holding this invoice's ID, plus a new ProgressBar and Label that are never
                ' shown.
                Dim dt As New DataTable("Table")
                dt.Columns.Add("ID", GetType(Long))
                Dim r As DataRow = dt.NewRow
                r.Item("ID") = typHdr.ID
                dt.Rows.Add(r)

                bOK = clsInvoiceUpdate.GenerateInvoiceUpdate(dt, New ProgressBar, New Label, typConnection, True)
            End If

            'If everything OK, reserve the invoice number and then the invoice is visible to user.
            If Not bFromTransaction Then
                ' Cleared before commit or rollback so that an exception from here on does not
                ' roll back a second time in the Catch block.
                bTxnOpen = False
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If

                ' Covers both a failed stage and a failed commit. Either way the whole invoice is
                ' rolled back and the connector's last error is reported.
                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' When the caller owns the transaction, the exception is only reported, and rollback
            ' is left to the caller.
            If bTxnOpen Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try

        'All done so we return
        Return bOK

    End Function

    ''' <summary>
    ''' Inserts a pro forma header with no lines to claim an invoice or credit note number, then
    ''' links it to the order through ProFormaInvoiceID. CreateSalesOrderInvoice later fills in and
    ''' updates that same header.
    ''' </summary>
    Public Shared Function ReserveProFormaInvoiceNumber(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            Dim typInvoice As New cls_FMS_InvoiceHeader

            Call InitialiseVariables(typConnection)

            typInvoice.Type_InvCred = _lInvoiceTypeID
            ' Status is set to pro forma so the reserved header stays apart from draft invoices
            ' until CreateSalesOrderInvoice changes it.
            typInvoice.StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.eProFormaInvoice, typConnection)
            typInvoice.NumField1 = typSalesOrder.ID
            typInvoice.NumField10 = _lSalesInvoiceTypeID

            'Start transaction, if not within one
            If Not bWithinTxn Then
                ' bOK carries the result of BeginTransaction. If the transaction cannot start,
                ' every later statement is skipped and False is returned.
                bOK = typConnection.dbcConnector.BeginTransaction()
            Else
                bOK = True
            End If

            'Insert Header as proforma - this creates proforma number
            Dim sNoPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection)

            Dim sInvoiceVar As String = " @InvNo "
            sSQL &= "DECLARE " & sInvoiceVar & " AS Varchar(50) " & Chr(13) & Chr(10)

            ' Number series and prefix follow the same rules as in CreateSalesOrderInvoice, so a
            ' reserved number matches what a direct invoice would have received.
            If typSalesOrder.IsCreditNote Then
                If sNoPrefix <> "" Then
                    sNoPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "CREDIT_NOTES", ReturnTypes.ID, False, False) & sNoPrefix
                End If
                sSQL &= " SET " & sInvoiceVar & " = (" & clsCommonFunctions.GenerateNumber("CREDIT_NOTES", typConnection, sNoPrefix, "", False, "", 0, False) & ")"
            Else 'add a record in the invoice table and generate number
                If sNoPrefix <> "" Then
                    sNoPrefix = clsParamVar.GetValue(typConnection, "AUTO_NUMBER", ReturnTypes.Code, "INVOICE", ReturnTypes.ID, False, False) & sNoPrefix
                End If
                sSQL &= " SET " & sInvoiceVar & " = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, sNoPrefix, "", False, "", 0, False) & ")"
            End If

            'Add invoice status based on document history preference
            sSQL = sSQL & clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, sInvoiceVar, typInvoice.StatusID)

            'Within the above transaction being valid, attempt insert
            If bOK Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Proforma created happily, then record it as a reserved number, and save the back-refs at each end.
            If bOK Then
                ' Identity of the header just inserted. It is stored on both the caller's order
                ' object and the SalesOrder row, so the two ends stay linked.
                typInvoice.ID = typConnection.dbcConnector.Identity
                typSalesOrder.ProFormaInvoiceID = typInvoice.ID

                sSQL = " UPDATE SalesOrder SET ProFormaInvoiceID = " & typInvoice.ID
                sSQL = sSQL & " WHERE ID = " & typSalesOrder.ID

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Finished, commit happy or unhappy.
            If Not bWithinTxn Then
                ' Only a transaction this call began is committed or rolled back here. With
                ' bWithinTxn True, the caller decides based on the returned flag.
                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            Return bOK

        Catch ex As Exception
            ' The exception is reported and False is returned. Transaction handling is left to the
            ' code that called this method.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
