' Builds a third-party document entity from a customer order. The public function creates the
' document and fills its header from the order, from client preferences and from parameter
' lookups. It then clears the document's line list and passes each order line, with the same
' document, to a private helper that appends one converted line. Exceptions in either method go to
' the connection's error handler rather than propagating, so the function still returns the
' document after a caught error, possibly only partly filled. Two delegate types at the end give
' the signatures for order-processing events.
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

    Public Shared Function PopulateThirdPartyDocumentFromOrder(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ThirdPartyDocument
        Dim typThirdPartyDocument As New LANTAVIA.Entities.cls_ThirdPartyDocument

        Try
            With typThirdPartyDocument

                Dim sWarehouse As String = ""
                .BillToAccount = ""
                .CreatePDF = 1
                .Currency = ""
                .DateCreated = Date.Today
                .DiscountPercent = 0
                .DiscountTotal = 0
                .DocumentStorageCatID = 0

                ' The storage category is read from the DOCUMENT_STORAGE_CATEGORY parameter for
                ' the CO_TPI entry, and this replaces the zero assigned just above.
                .DocumentStorageCatID = CLng(clsParamVar.GetNumericValue(typConnection, "DOCUMENT_STORAGE_CATEGORY", ReturnTypes.ID, "CO_TPI", ReturnTypes.ID, False, False))
                .DueDateText = ""

                'Check client preference to store data in the Header Note oe the Footer.
                If clsClientPreferences.GetClientPrefDefaultID("ALT_TPIPRINTFORMAT_CSV", typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                    ' When the ALT_TPIPRINTFORMAT_CSV preference equals the Yes ID, both notes
                    ' come from multilingual messages, with the job reference formatted into the
                    ' footer. Otherwise the header is empty and the footer carries the order's
                    ' instructions.
                    .HeaderNote = typConnection.chlHandler.GetMLMessage("clsProcessCustomerOrder_TPIHeaderNote")
                    .FooterNote = typConnection.chlHandler.GetMLMessage("clsProcessCustomerOrder_TPIFooterNote", typCustomerOrder.JobReference)
                Else
                    .HeaderNote = ""
                    .FooterNote = typCustomerOrder.Instructions
                End If

                .LastUpdated = Date.Today

                .LinkedToDocReference = 1

                .OurDebtorID = typCustomerOrder.CustomerID
                .OurDocReferenceID = typCustomerOrder.ID

                ' The reference type is taken from NumField1 of DOC_STORAGE_REF_TYPE entry 18.
                .OurDocReferenceType = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", 18, ReturnTypes.NumField1, False)

                .SubTotal = 0
                .DiscountTotal = 0

                ' An unset Date has year 1, so this test treats that value as no delivery date and
                ' falls back to today.
                If typCustomerOrder.DeliveryDate.Year > 1 Then
                    .InvoiceDate = typCustomerOrder.DeliveryDate
                Else
                    .InvoiceDate = Today
                End If

                ' With ALT_TPI_REFERENCE_FIELDS set to Yes, the invoice number is the customer
                ' reference and the order number is the order reference. Otherwise the invoice
                ' number is the job reference and the order number is the customer reference.
                If clsClientPreferences.GetClientPrefDefaultID("ALT_TPI_REFERENCE_FIELDS", typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then
                    .InvoiceNumber = typCustomerOrder.CustomerReference
                    .OrderNumber = typCustomerOrder.Reference
                Else
                    .InvoiceNumber = typCustomerOrder.JobReference
                    .OrderNumber = typCustomerOrder.CustomerReference
                End If

                ' The warehouse ID is resolved against WMS_Warehouse, and sWarehouse is passed in
                ' so the lookup can fill it. It starts as an empty string.
                Call clsCommonFunctions.GetDetail(typCustomerOrder.WarehouseID, sWarehouse, "", AdvancedTextBox.eSearchField.ForignKey, "WMS_Warehouse", "Code", "Description", False, "", typConnection.chlHandler, "")
                .Warehouse = sWarehouse
                .BillToAddressID = 0
                ' Bill-to and destination both copy the order's destination name and address, and
                ' both address IDs are zero.
                .BillToName = typCustomerOrder.DestinationName
                .BillToAddress.Address = typCustomerOrder.DestinationAddress.Address
                .BillToAddress.Suburb = typCustomerOrder.DestinationAddress.Suburb
                .BillToAddress.Postcode = typCustomerOrder.DestinationAddress.Postcode
                .BillToAddress.StateID = typCustomerOrder.DestinationAddress.StateID
                .BillToAddress._StateCode = typCustomerOrder.DestinationAddress._StateCode
                .BillToContactName = ""
                .BillToTelephoneNo = ""
                .DestinationAddressID = 0
                .DestinationName = typCustomerOrder.DestinationName
                .DestinationAddress.Address = typCustomerOrder.DestinationAddress.Address
                .DestinationAddress.Suburb = typCustomerOrder.DestinationAddress.Suburb
                .DestinationAddress.Postcode = typCustomerOrder.DestinationAddress.Postcode
                .DestinationAddress._StateCode = typCustomerOrder.DestinationAddress._StateCode
                .DestinationAddress.StateID = typCustomerOrder.DestinationAddress.StateID

                'Populate Lines 
                .ThirdPartyDocumentLines.Clear()

                ' The line list was cleared first, so the document ends up with one line per
                ' successfully converted order line, in order.
                For Each tLine In typCustomerOrder.CustomerOrderLines
                    Call PopulateThirdPartyDocumentLine(tLine, typThirdPartyDocument, typConnection)
                Next

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typThirdPartyDocument
    End Function

    ''' <summary>
    ''' Converts a single order line into a document line and appends it to the given document's
    ''' line list.
    ''' </summary>
    Private Shared Sub PopulateThirdPartyDocumentLine(ByVal typOrderLine As LANTAVIA.Entities.cls_CustomerOrderLine, ByVal typThirdPartyDocument As LANTAVIA.Entities.cls_ThirdPartyDocument, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            Dim typThirdPartLine As New LANTAVIA.Entities.cls_ThirdPartyDocumentLine

            Dim CommonFunctions = New CommonFunctions With {.CurrentCulture = typConnection.chlHandler.Language.CurrentCulture}

            With typThirdPartLine
                ' Only product code, description and ordered quantity are carried over.
                .ProductNumber = typOrderLine._ProductCode
                .ProductDescription = typOrderLine._ProductDesc
                .Quantity = typOrderLine.QtyOrdered
            End With

            ' The add happens last, so an exception while copying fields skips only this line. The
            ' caller's loop then continues with the next order line.
            typThirdPartyDocument.ThirdPartyDocumentLines.Add(typThirdPartLine)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "Events"

    ''' <summary>
    ''' Event signature carrying the lists of processed and skipped order IDs, a Long-to-Long
    ''' dictionary, the pick-slip and label printer names, and a list of bulk pick slip IDs.
    ''' </summary>
    Public Delegate Sub AllOrdersProcessedEventHandler(ByVal sender As Object, ByVal lstCustomerOrders As List(Of Long), ByVal lstOrdersSkipped As List(Of Long), ByVal dicCustOrderConsignments As Generic.Dictionary(Of Long, Long), ByVal sPickSlipPrinterName As String, ByVal sLabelPrinterName As String, ByVal lstBulkPickSlipsCreated As List(Of Long))
    ''' <summary>
    ''' Per-order event signature with no data beyond the standard EventArgs.
    ''' </summary>
    Public Delegate Sub OrderProcessedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

#End Region

End Class
