' Shared helpers that store, load and carry out print requests kept in the PrintRequest table. The
' GetSQL_ builders produce statement text, which Insert and Update run through the connection's
' connector. GetPrintRequest builds a SELECT, runs it and passes the DataSet to
' Populate_PrintRequest, which maps one row onto a new cls_PrintRequest. Print takes a loaded
' request and routes it by DocumentType to the matching document printer, with one PrinterSettings
' object built from the printer name and copy count. Each method catches exceptions, hands them to
' the connection's error handler, and returns a default such as False, an empty string or a blank
' object.
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Drawing.Printing
Imports LogSystem

''' <summary>
''' Holds no state of its own: every member is Shared and takes the connection object, which
''' supplies both the database connector and the error handler.
''' </summary>
Public Class clsPrintRequest

    ''' <summary>
    ''' Maps row lRow (default 0) of the first table onto a new object. When the dataset is empty
    ''' the Select matches no case, so the caller gets a blank object rather than Nothing. An lRow
    ''' past the last row raises, and the Catch returns the object unfilled.
    ''' </summary>
    Public Shared Function Populate_PrintRequest(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
                                Optional ByVal lRow As Long = 0) As cls_PrintRequest

        Dim typPrintRequest As New cls_PrintRequest
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FALSE
                    With dtsDataset.Tables(0).Rows(lRow)
                        typPrintRequest.ID = .Item("ID")
                        typPrintRequest.DocumentID = .Item("DocumentID")
                        typPrintRequest.DocumentType = .Item("DocumentType")
                        ' Only the two date columns are checked for DBNull. A null in any other
                        ' column raises at its assignment; the Catch reports it, and the object
                        ' comes back holding only the fields set before that column.
                        If Not IsDBNull(.Item("RequestDate")) Then
                            typPrintRequest.RequestDate = CDate(.Item("RequestDate"))
                        End If
                        typPrintRequest.UserID = .Item("UserID")
                        typPrintRequest.PrinterAreaID = .Item("PrinterAreaID")
                        typPrintRequest.PrinterID = .Item("PrinterID")
                        typPrintRequest.Copies = .Item("Copies")
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typPrintRequest.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typPrintRequest.LastUpdatedBy = .Item("LastUpdatedBy")
                        typPrintRequest.DocumentLineID = .Item("DocumentLineID")
                        typPrintRequest.FromItemNo = .Item("FromItemNo")
                        typPrintRequest.ToItemNo = .Item("ToItemNo")
                    End With
                ' The connector signals a failed query through this third state, so the error
                ' reported is the connector's stored exception, not a thrown one.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrintRequest
    End Function

    ''' <summary>
    ''' Builds the statement with GetSQL_Update_PrintRequest and runs it. The result is True only
    ''' when ExecSQL succeeds; a False from the connector is reported with the connector's own
    ''' exception.
    ''' </summary>
    Public Shared Function UpdatePrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PrintRequest(typPrintRequest, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Deletes by ID alone, with the same statement shape that GetSQL_Delete_PrintRequest produces
    ''' from an object. A failed execution is reported through the handler and returned as False.
    ''' </summary>
    Public Shared Function DeletePrintRequest(ByVal lPrintRequestID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = " DELETE [PrintRequest] " & _
                    " WHERE [ID] = " & CStr(lPrintRequestID)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Adds a new row with the statement from GetSQL_Insert_PrintRequest. It returns only success
    ''' or failure, not the new row's ID.
    ''' </summary>
    Public Shared Function InsertPrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PrintRequest(typPrintRequest, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Leaves out ID, so the database assigns it, and leaves out LastUpdated and LastUpdatedBy. For
    ''' a request with DocumentID 15, UserID 3, PrinterID 7, PrinterAreaID 2, Copies 1 and zero line
    ''' and item numbers, the values read "( 15, &lt;type number&gt;, GetDate() , 3, 7, 2, 1, 0, 0,
    ''' 0 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPrintRequest
                sSQL = " INSERT INTO [PrintRequest] "

                sSQL += " ( "
                sSQL += "  [DocumentID] "
                sSQL += ", [DocumentType] "
                sSQL += ", [RequestDate] "
                sSQL += ", [UserID] "
                sSQL += ", [PrinterID] "
                sSQL += ", [PrinterAreaID] "
                sSQL += ", [Copies] "
                sSQL += ", [DocumentLineID] "
                sSQL += ", [FromItemNo] "
                sSQL += ", [ToItemNo] "
                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "
                sSQL += "  " & CStr(.DocumentID)
                ' CInt writes the enum's numeric value instead of its name, which is what
                ' Populate_PrintRequest reads back into DocumentType.
                sSQL += ", " & CStr(CInt(.DocumentType))
                ' The request date comes from the database server's clock at insert time; any
                ' RequestDate already set on the object is ignored.
                sSQL += ", GetDate() "
                sSQL += ", " & CStr(.UserID)
                sSQL += ", " & CStr(.PrinterID)
                sSQL += ", " & CStr(.PrinterAreaID)
                sSQL += ", " & CStr(.Copies)
                ' These three have no CStr, but the & operator converts them the same way, so the
                ' text matches the other columns.
                sSQL += ", " & .DocumentLineID
                sSQL += ", " & .FromItemNo
                sSQL += ", " & .ToItemNo
                sSQL += " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column except ID. RequestDate comes from the object through Date2SQL, so the
    ''' caller must have loaded or set it. LastUpdated is stamped by the server, and the object's
    ''' LastUpdated value is never sent.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPrintRequest
                sSQL = " UPDATE [PrintRequest] "
                sSQL += " SET "
                sSQL += "  [DocumentID] = " & CStr(.DocumentID)
                sSQL += ", [DocumentType] = " & CStr(CInt(.DocumentType))
                sSQL += ", [RequestDate] = " & typConnection.dbcConnector.Date2SQL(.RequestDate)
                sSQL += ", [UserID] = " & CStr(.UserID)
                sSQL += ", [PrinterID] = " & CStr(.PrinterID)
                sSQL += ", [PrinterAreaID] = " & CStr(.PrinterAreaID)
                sSQL += ", [Copies] = " & .Copies
                sSQL += ", [LastUpdatedBy] = " & CStr(.LastUpdatedBy)
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", DocumentLineID = " & .DocumentLineID
                sSQL += ", FromItemNo = " & .FromItemNo
                sSQL += ", ToItemNo = " & .ToItemNo
                ' The row is found by the object's ID only, so an object that never came from
                ' Populate_PrintRequest updates whichever row has its default ID, if one exists.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the text; nothing here runs it, unlike DeletePrintRequest.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [PrintRequest] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typPrintRequest.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name, so it must begin with a space and its
    ''' own keyword, for example " WHERE [ID] = 5". The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PrintRequest(ByVal typConnection As IConnectionVars, _
                                  Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  * "
            sSQL += " FROM [PrintRequest] "
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the String overload. An ID with no
    ''' matching row yields a blank object, not Nothing.
    ''' </summary>
    Public Shared Function GetPrintRequest(ByVal lPrintRequestID As Long, ByVal typConnection As IConnectionVars) As cls_PrintRequest

        Dim typPrintRequest As New cls_PrintRequest
        Try

            typPrintRequest = GetPrintRequest(" WHERE [ID] = " & CStr(lPrintRequestID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrintRequest
    End Function

    ''' <summary>
    ''' Populate_PrintRequest is called without a row index, so only the first row is mapped. A
    ''' clause matching several rows gives whichever one the database returns first.
    ''' </summary>
    Public Shared Function GetPrintRequest(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PrintRequest
        Dim typPrintRequest As New cls_PrintRequest

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_PrintRequest(typConnection, sSearchClause)
            typPrintRequest = Populate_PrintRequest(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrintRequest
    End Function

    ''' <summary>
    ''' Changes only the printer area and stamps LastUpdatedBy with the handler's current UserID.
    ''' Unlike Insert and Update, a False from ExecSQL is returned without being reported.
    ''' </summary>
    Public Shared Function ChangePrintingRequest_PrinterArea(ByVal lPrintRequestID As Long, _
                                                            ByVal lNewPrinterAreaID As Long, _
                                                            ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = "UPDATE PrintRequest "
            sSQL += " SET PrinterAreaID = " & CStr(lNewPrinterAreaID)
            sSQL += " , LastUpdatedBy = " & typConnection.chlHandler.UserID
            sSQL += " , LastUpdated = getdate() "
            sSQL += " WHERE ID = " & CStr(lPrintRequestID)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Dispatches one request to the printer for its document type and returns True once that
    ''' printer has been called. Most branches set True whether or not anything printed; only the
    ''' stock order receipt and customer order label branches take a result from the call. A type
    ''' with no branch returns False.
    ''' </summary>
    Public Shared Function Print(ByVal typPrintRequest As cls_PrintRequest, ByVal sPrinterName As String, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim pstPrinterSetting As New PrinterSettings()
            pstPrinterSetting.PrinterName = sPrinterName
            ' A copy count of zero or less leaves the PrinterSettings default. Copies above the
            ' Short range make CShort raise, which the Catch turns into a False result.
            If typPrintRequest.Copies > 0 Then
                pstPrinterSetting.Copies = CShort(typPrintRequest.Copies)
            End If
            ' Writes the request's user into the shared handler, so later calls on the same
            ' connection, such as ChangePrintingRequest_PrinterArea stamping LastUpdatedBy, use
            ' this user until it is changed again.
            If typPrintRequest.UserID > 0 Then
                typConnection.chlHandler.UserID = typPrintRequest.UserID
            End If
            With typPrintRequest
                Select Case .DocumentType
                    Case EnumPrintRequestDocumentType.Consignment
                        clsConsignment.PrintConsignment(.DocumentID, Nothing, pstPrinterSetting, typConnection)
                        bReturn = True


                    Case EnumPrintRequestDocumentType.PalletLoad
                        clsPalletLoadPrint.PrintPalletLoad(.DocumentID, typConnection, Nothing, pstPrinterSetting)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.SalesOrder
                        ' Each form branch follows the same order: criteria, printer settings,
                        ' legacy arguments, printer destination, then Print and Dispose. The
                        ' criterion key differs per report, for example SalesOrderID here.
                        Dim ifrSalesOrder As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.dlgSalesOrder)
                        ifrSalesOrder.Criteria("SalesOrderID") = .DocumentID
                        ifrSalesOrder.PrinterSettings = pstPrinterSetting
                        ifrSalesOrder.SetLegacyArguments(.DocumentID, Nothing, Nothing, pstPrinterSetting)
                        ifrSalesOrder.ReportDestination = enumLANTAVIAFormsOutputDestination.iXPrinter
                        ifrSalesOrder.Print()
                        ifrSalesOrder.Dispose()
                        bReturn = True

                    ' The number of label copies comes from the PACKAGE_LABEL_NUM_COPIES client
                    ' preference, not from the request. Math.Max raises a preference of 0 to 1 and
                    ' leaves 3 as 3.
                    Case EnumPrintRequestDocumentType.PackageLabel
                        Dim frmlabels As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Master_Label)
                        frmlabels.Criteria("ID") = .DocumentID
                        frmlabels.PrinterSettings = pstPrinterSetting
                        frmlabels.SetLegacyArguments(.DocumentID, False, True, sPrinterName, True)
                        frmlabels.ReportDestination = enumLANTAVIAFormsOutputDestination.iXPrinter
                        frmlabels.CopiesForPrinter = Math.Max(clsClientPreferences.GetClientPrefDefaultID("PACKAGE_LABEL_NUM_COPIES", typConnection), 1L)
                        frmlabels.CollateCopies = False
                        frmlabels.Print()
                        frmlabels.Dispose()
                        bReturn = True

                    ' Uses the same label report as PackageLabel but filters on PackageNumberID
                    ' instead of ID, with the same copy rule.
                    Case EnumPrintRequestDocumentType.PackageSerial
                        Dim frmSerials As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Master_Label)
                        frmSerials.Criteria("PackageNumberID") = .DocumentID
                        frmSerials.PrinterSettings = pstPrinterSetting
                        frmSerials.SetLegacyArguments(.DocumentID, False, True, sPrinterName, True)
                        frmSerials.ReportDestination = enumLANTAVIAFormsOutputDestination.iXPrinter
                        frmSerials.CopiesForPrinter = Math.Max(clsClientPreferences.GetClientPrefDefaultID("PACKAGE_LABEL_NUM_COPIES", typConnection), 1L)
                        frmSerials.CollateCopies = False
                        frmSerials.Print()
                        frmSerials.Dispose()
                        bReturn = True

                    Case EnumPrintRequestDocumentType.ConsignmentItem

                        ' The printer named in the request is replaced only when this client
                        ' preference is Yes (No when unset), a ConsignmentLabels preference
                        ' exists, and its printer name is not empty. Otherwise the request's
                        ' printer stays.
                        If clsClientPreferences.GetClientPrefYesNo("USE_PREFERENCES_IN_SERVER_PRINTS", typConnection, YesNoType.No) = YesNoType.Yes Then
                            Dim typPrinterPreference As cls_UserPrinterPreferences = clsUserPrinterPreferences.GetPrinterPreference_ReportItem(enumLANTAVIAFormsReportItem.ConsignmentLabels, typConnection)
                            If typPrinterPreference IsNot Nothing Then
                                If Not String.IsNullOrEmpty(typPrinterPreference.PrinterName) Then
                                    sPrinterName = typPrinterPreference.PrinterName
                                    pstPrinterSetting.PrinterName = sPrinterName
                                End If
                            End If
                        End If

                        Dim frmConsignmentItemLabel As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.ConsignmentLabels, enumLANTAVIAFormsOutputDestination.iXPrinter)
                        ' Both ID and ConsignmentID are given the same DocumentID, so the report
                        ' receives the consignment under either key.
                        frmConsignmentItemLabel.Criteria("ID") = .DocumentID
                        frmConsignmentItemLabel.Criteria("ConsignmentID") = .DocumentID
                        ' A line ID of zero or less adds no line filter, which prints labels for
                        ' every line of the consignment.
                        If .DocumentLineID > 0 Then
                            frmConsignmentItemLabel.Criteria("CustomerOrderLineID") = .DocumentLineID
                        End If
                        ' The item range is used only when both ends are positive and in order.
                        ' From 3 To 5 sends [3, 4, 5] as ItemNoSort; From 0, or To 2 with From 5,
                        ' sends no filter, so every item prints.
                        If .FromItemNo > 0 AndAlso .ToItemNo > 0 AndAlso .ToItemNo >= .FromItemNo Then
                            Dim lstNums As New List(Of Long)
                            For i As Integer = .FromItemNo To .ToItemNo
                                lstNums.Add(i)
                            Next
                            frmConsignmentItemLabel.Criteria("ItemNoSort") = lstNums
                        End If
                        frmConsignmentItemLabel.PrinterSettings = pstPrinterSetting
                        frmConsignmentItemLabel.SetLegacyArguments(.DocumentID, pstPrinterSetting)
                        frmConsignmentItemLabel.ReportDestination = enumLANTAVIAFormsOutputDestination.iXPrinter
                        frmConsignmentItemLabel.Print()
                        frmConsignmentItemLabel.Dispose()

                        bReturn = True

                    Case EnumPrintRequestDocumentType.ReturnsNote
                        Dim frmReturnsNote As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.dlgReturnsNote)
                        frmReturnsNote.Criteria("SalesOrderID") = .DocumentID
                        frmReturnsNote.PrinterSettings = pstPrinterSetting
                        frmReturnsNote.SetLegacyArguments(.DocumentID, False, Nothing, pstPrinterSetting)
                        frmReturnsNote.ReportDestination = enumLANTAVIAFormsOutputDestination.iXPrinter
                        frmReturnsNote.Print()
                        frmReturnsNote.Dispose()
                        bReturn = True

                    Case EnumPrintRequestDocumentType.DespatchDocket

                        Dim DespatchDocketFormatID As Long = 0
                        ' The docket format is taken from the principal that owns the customer
                        ' order, found by joining CustomerOrder to WMS_Principal.
                        Dim sSQL As String = "SELECT DespatchDocketFormatID FROM CustomerOrder INNER JOIN WMS_Principal ON WMS_Principal.ID = CustomerOrder.PrincipalID WHERE CustomerOrder.ID = " & .DocumentID
                        Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                        ' When the order has no matching principal row, the format stays 0, the
                        ' same value the job sheet branches pass.
                        If typConnection.dbcConnector.DatasetIsEmpty(dts) = TrueFalseErrorType.False Then
                            DespatchDocketFormatID = dts.Tables(0).Rows(0).Item("DespatchDocketFormatID")
                        End If
                        clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection, enumLANTAVIAFormsReportItem.CustomerOrder, "CustomerOrderID", .DocumentID, pstPrinterSetting, enumLANTAVIAFormsOutputDestination.iXPrinter, 1, DespatchDocketFormatID, Nothing)

                        bReturn = True

                    Case EnumPrintRequestDocumentType.StockOrderReceiptLabel

                        ' This is the only branch where the printer's own result decides success
                        ' at first.
                        Dim clsPSOR As New clsPrintStockOrderReceipt(typConnection)
                        bReturn = clsPSOR.PrintNew(.DocumentID, pstPrinterSetting)
                        If bReturn = False Then
                            ' The stock order is loaded only to put its order number into the
                            ' audit text, and only after printing has already failed.
                            Dim stoTemp As cls_StockOrder = clsStockOrder.GetStockOrder(.DocumentID, typConnection, True)
                            clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsStockOrderReceipt, EnumAuditLog_Action.Print, CStr(.DocumentID), "Stock Order Receipt : " & stoTemp.OrderNo & " - print labels On receipt failed.", typConnection, False)
                            bReturn = True   'don't repeat
                        End If

                    Case EnumPrintRequestDocumentType.BulkCustomerLabel
                        clsCustomerOrderBulkSlip.PrintConsignmentLabels(.DocumentID, typConnection, pstPrinterSetting)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.DocumentStorage_ThirdPartyInvoice
                        ' The Boolean from this call is discarded. The branch therefore returns
                        ' True even when no stored invoice was found and nothing printed.
                        PrintCustOrdDocumentStorageThirdPartyInvoice(.DocumentID, typConnection, pstPrinterSetting)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.Manifest
                        clsPrintManifest.PrintManifest(.DocumentID, typConnection, pstPrinterSetting)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.CustomerOrderLabels
                        ' Returns the label printer's result directly, so a False here comes back
                        ' from Print unchanged.
                        bReturn = clsCustomerOrderLabels.Print(.DocumentID, typConnection, pstPrinterSetting)

                    Case EnumPrintRequestDocumentType.GoodsIn
                        clsEPGDocument.PrintCustomerOrderEPGForms(.DocumentID, typConnection, pstPrinterSetting)
                        bReturn = True

                    ' The three job sheet branches differ only in the report item; each filters on
                    ' ID and passes format 0.
                    Case EnumPrintRequestDocumentType.JobSheet
                        clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection, enumLANTAVIAFormsReportItem.JobSheet, "ID", .DocumentID, pstPrinterSetting, enumLANTAVIAFormsOutputDestination.iXPrinter, 1, 0, Nothing)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.BuildJobSheet
                        clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection, enumLANTAVIAFormsReportItem.BT_JobSheet, "ID", .DocumentID, pstPrinterSetting, enumLANTAVIAFormsOutputDestination.iXPrinter, 1, 0, Nothing)
                        bReturn = True

                    Case EnumPrintRequestDocumentType.JobSheetInvoice
                        clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection, enumLANTAVIAFormsReportItem.JobSheetInvoice, "ID", .DocumentID, pstPrinterSetting, enumLANTAVIAFormsOutputDestination.iXPrinter, 1, 0, Nothing)
                        bReturn = True

                    ' An unhandled DocumentType leaves the result False without reporting
                    ' anything.
                    Case Else
                        ' add new printing options above this statement
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Prints the first third-party invoice stored for a customer order. The file is copied from
    ''' document storage to the temp folder under its original name, printed from there, and the
    ''' copy is deleted. Returns False when no document is found or any step raises, and True
    ''' otherwise.
    ''' </summary>
    Public Shared Function PrintCustOrdDocumentStorageThirdPartyInvoice(ByVal lCustOrderID As Long, ByVal typConnection As IConnectionVars, pstPrinterSetting As PrinterSettings) As Boolean
        Try

            Dim lDocID As Long = 0
            Dim dtsDocStorage As New DataSet
            Dim sFilename As String = ""
            Dim sDocStorageFolder As String = ""

            ' The category and reference type are passed explicitly, although they equal the
            ' defaults of GetDocumentStorageDTS.
            dtsDocStorage = GetDocumentStorageDTS(typConnection, lCustOrderID, "CUSTOMER_ORDER", "CO_TPI")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocStorage) = TrueFalseErrorType.False Then
                lDocID = dtsDocStorage.Tables(0).Rows(0).Item("ID")
                sFilename = dtsDocStorage.Tables(0).Rows(0).Item("Filename")
            End If


            ' lDocID stays 0 when the query found no stored document, so this early exit skips the
            ' file work.
            If lDocID = 0 Then
                Return False
            End If

            sDocStorageFolder = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage_CustOrder, typConnection)
            ' The stored file is named by its document ID with no extension. With a folder of
            ' C:\Store and ID 42, the source path becomes C:\Store\42.
            If Not sDocStorageFolder.EndsWith("\") Then
                sDocStorageFolder &= "\"
            End If
            sDocStorageFolder &= CStr(lDocID)

            ' GetTempPath already ends in a separator, so the stored filename is appended
            ' directly; it is also the only place the extension comes back.
            Dim sFilepath As String = System.IO.Path.GetTempPath() & sFilename

            ' The third argument lets an existing temp file of the same name be overwritten
            ' instead of making Copy raise.
            System.IO.File.Copy(sDocStorageFolder, sFilepath, True)

            ' The inner Finally deletes the temp copy even when printing raises. That exception
            ' then reaches the outer Catch and gives False.
            Try
                clsFilePrinting.PrintPDFFromServer(sFilepath, pstPrinterSetting, typConnection)
            Finally
                System.IO.File.Delete(sFilepath)
            End Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Looks up stored documents for one reference ID. The two Param joins turn the reference type
    ''' and category codes into their IDs. Because the WHERE tests RTYP.Code and DTYP.Code, rows
    ''' whose type or category has no Param entry drop out, just as an inner join would. On an
    ''' exception the empty DataSet created at the start is returned.
    ''' </summary>
    Public Shared Function GetDocumentStorageDTS(ByVal typConnection As IConnectionVars, ByVal lRefID As Long, _
                                                 Optional ByVal sReferenceType As String = "CUSTOMER_ORDER", _
                                                 Optional ByVal sDocumentCategory As String = "CO_TPI") As DataSet
        Dim dtsDocStorage As New DataSet
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT DOC.ID, DOC.Filename "
            sSQL += " From DocumentStorage DOC "
            sSQL += " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"
            sSQL += " LEFT Join Param DTYP on DTYP.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DTYP.ID = DOC.CategoryID"
            ' There is no ORDER BY, so the row PrintCustOrdDocumentStorageThirdPartyInvoice treats
            ' as first is whatever order the database returns.
            sSQL += " WHERE DOC.ReferenceID = " & lRefID
            ' Single quotes in the codes are doubled so they stay inside the SQL literal; a code
            ' of O'X becomes 'O''X'.
            sSQL += " AND RTYP.Code = '" & Replace(sReferenceType, "'", "''") & "'"
            sSQL += " AND DTYP.Code = '" & Replace(sDocumentCategory, "'", "''") & "'"
            dtsDocStorage = typConnection.dbcConnector.GetDataSet(sSQL)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDocStorage
    End Function
End Class
