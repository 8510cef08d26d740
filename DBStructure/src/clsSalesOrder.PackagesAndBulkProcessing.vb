' Supports packing and bulk processing of sales orders. Some shared methods only build SQL text,
' others run statements through typConnection.dbcConnector, and the checks report problems to the
' user through chlHandler. BulkDespatch moves Picked or Despatched orders to the Invoiced
' operational status and fills a caller-supplied cache with each updated order and its freshly
' read LastUpdated stamp. BulkInvoiceOrders can take that cache, reusing an entry only while its
' stamp still matches the database, then invoices the orders and routes the invoice IDs to
' printing or email. Both bulk methods remove skipped IDs from the caller's dictionary and share
' the lazily loaded _lLockTypeID with UnlockSalesOrder. Errors go to Err_Handler and end in a
' default return value rather than an exception.
Imports LANTAVIA.Interfaces
Imports System.Text
Imports System.Windows.Forms

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Raised by both bulk methods after each order the loop finishes handling, so a listener can
    ''' advance progress. An order whose update fails ends the loop before the event is raised for
    ''' it.
    ''' </summary>
    Public Event OrderUpdated As OrderUpdatedEventHandler
    Public Event PrintingStarted As PrintingStartedEventHandler
    Public Delegate Sub OrderUpdatedEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The handler receives a dictionary keyed by invoice ID; BulkInvoiceOrders always stores an
    ''' empty string as the value.
    ''' </summary>
    Public Delegate Sub PrintingStartedEventHandler(sender As Object, dPrintOrders As Dictionary(Of Long, String))

    ''' <summary>
    ''' Builds, without running it, a query that lists the quantity still unpacked for each batch
    ''' detail line of the order with SOHQtyShipped above zero. The query subtracts the summed
    ''' quantities on the order's undespatched packages that match the line's stock record. For
    ''' example, 10 shipped with 4 already packed gives 6. WarehouseID is echoed from the parameter
    ''' and PrincipalID is the constant -1. If building the text throws, the text built so far is
    ''' returned after Err_Handler runs.
    ''' </summary>
    Public Shared Function GetSQL_UnpackagedStock(ByVal lSalesOrderID As Long, ByVal lWarehouseID As Long,
                                                  ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            ' ISNULL is needed because the LEFT JOIN gives NULL when nothing is packed, and NULL
            ' minus anything is NULL. With it, 10 shipped and nothing packed gives 10.
            strSQL &= "  SalesOrderBatchDetail.SOHQtyShipped - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
            strSQL &= ", WMS_ProdWHBatchBin.ProductID " & vbNewLine
            strSQL &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
            strSQL &= ", " & -1 & " AS PrincipalID " & vbNewLine
            strSQL &= ", WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.GradeID " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SerialBatch " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.UseByDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.MfgDate " & vbNewLine
            strSQL &= " FROM SalesOrderBatchDetail " & vbNewLine
            strSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
            strSQL &= " LEFT JOIN ( " & vbNewLine
            strSQL &= "       SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
            strSQL &= "           , WMS_PackageLine.ProductID " & vbNewLine
            strSQL &= "           , WMS_PackageLine.SerialBatch " & vbNewLine
            strSQL &= "           , WMS_PackageLine.GradeID " & vbNewLine
            strSQL &= "           , WMS_Package.BinLocationID " & vbNewLine
            strSQL &= "           , WMS_PackageLine.UseByDate " & vbNewLine
            strSQL &= "           , WMS_PackageLine.MfgDate " & vbNewLine
            strSQL &= "       FROM SalesOrderPackage " & vbNewLine
            ' Only packages with IsDespatched = 0 count as packed here, so quantities in packages
            ' that have already gone are not subtracted.
            strSQL &= "       INNER JOIN WMS_Package ON (WMS_Package.ID = SalesOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine
            strSQL &= "       LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            strSQL &= "       WHERE SalesOrderID = " & lSalesOrderID & vbNewLine
            ' Grouping sums all package lines that share a bin, product, batch, grade and date
            ' pair into one row, so each stock record meets a single total rather than one row per
            ' package.
            strSQL &= "       GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch" & vbNewLine
            strSQL &= "       , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
            strSQL &= "   ) AS PackLines ON PackLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            strSQL &= "   AND PackLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            strSQL &= "   AND PackLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
            ' NULL = NULL is not true in SQL, so the explicit IS NULL pair lets batches without a
            ' use-by date still match. The trailing space keeps this fragment separate from the
            ' next one.
            strSQL &= "   AND (PackLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (PackLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "

            strSQL &= "   AND (PackLines.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (PackLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "

            ' A packed row with BinLocationID 0 matches the stock record in any bin. Otherwise the
            ' bins must be equal.
            strSQL &= "   AND (PackLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine
            strSQL &= " WHERE SalesOrderBatchDetail.SalesOrderID = " & lSalesOrderID & vbNewLine
            strSQL &= " AND SalesOrderBatchDetail.SOHQtyShipped > 0 " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Inserts one SalesOrderPackage row per package with CreatedAfterDespatch set to 1 and stops
    ''' at the first statement that returns False. An empty list runs no statement and returns the
    ''' default False. After an exception the method returns the last result obtained.
    ''' </summary>
    Public Shared Function SaveSalesOrderPackages(ByVal lSalesOrderID As Long, ByVal lstPackages As List(Of LANTAVIA.Entities.cls_WMS_Package),
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim strSQL As String
        Dim eRet As Boolean
        Try
            For i As Integer = 0 To lstPackages.Count - 1
                strSQL = "INSERT INTO SalesOrderPackage(SalesOrderID, PackageID, CreatedAfterDespatch)"
                strSQL &= " VALUES(" & lSalesOrderID & ", " & lstPackages(i).ID & ", " & 1 & ")"
                eRet = typConnection.dbcConnector.ExecTransaction(strSQL)
                If eRet = False Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' The lock type ID is looked up only while the shared _lLockTypeID is still 0, and
    ''' BulkDespatch reuses the value afterwards.
    ''' </summary>
    Public Shared Sub UnlockSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars)
        Try
            If _lLockTypeID = 0 Then
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", LANTAVIA.Enums.SearchParam_Types.XML, 91, LANTAVIA.Enums.SearchParam_SortByTypes.Numfield1)
            End If

            clsRecordLock.UnLockRecord(_lLockTypeID, lSalesOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Clears AssignedToID to 0 and stamps LastUpdated with the server time. It returns ExecSQL's
    ''' result, or False after an exception.
    ''' </summary>
    Public Shared Function UnAssignOrder(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSQL = " UPDATE SalesOrder SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lSalesOrderID
            Return typConnection.dbcConnector.ExecSQL(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the order header, then attaches its lines, package lines and extra charges. typRet is
    ''' replaced only after every step succeeds, so an exception yields a new, empty cls_SalesOrder
    ''' rather than a partly filled one.
    ''' </summary>
    Public Shared Function GetSalesOrderDetail(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SalesOrder
        Dim typRet As New LANTAVIA.Entities.cls_SalesOrder
        Try
            Dim typSalesOrder = GetSalesOrder(lSalesOrderID, typConnection, False)
            With typSalesOrder
                .SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(.ID, typConnection, True)
                .PackageLines = clsSalesOrderPackage.GetSalesOrderPackage(.ID, typConnection)
                clsSalesOrderExtraCharge.GetSalesOrderExtraCharges(typSalesOrder, typConnection)
            End With
            typRet = typSalesOrder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRet
    End Function

    ''' <summary>
    ''' Finds every SalesOrder row sharing the OrderNo of the given ID, which includes that record
    ''' itself, and keeps those whose status Numfield1 is at most the Despatched value. Lines are
    ''' loaded only when bGetLines is True and a record with an ID above 0 was populated.
    ''' </summary>
    Public Shared Function GetCurrentSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars,
                                                Optional ByVal bGetLines As Boolean = False) As LANTAVIA.Entities.cls_SalesOrder
        Dim typRet As New LANTAVIA.Entities.cls_SalesOrder
        Try
            Dim strSQL As String = ""
            strSQL &= " SELECT SO.* "
            strSQL &= " FROM SalesOrder AS SO "
            strSQL &= " INNER JOIN SalesOrder AS BO ON BO.OrderNo = SO.OrderNo AND BO.ID = " & lSalesOrderID
            strSQL &= " LEFT JOIN Param ON Param.ID = SO.OperationalStatusID "
            ' This filter is on a Param column, so rows with no matching Param are also dropped,
            ' because NULL <= n is never true.
            strSQL &= " WHERE Param.Numfield1 <= " & CInt(eSalesOrdPhysicalStatus.Despatched)
            typRet = clsSalesOrder.Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

            With typRet
                If bGetLines And .ID > 0 Then
                    .SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(.ID, typConnection, False)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRet
    End Function


    ''' <summary>
    ''' bNewBackOrder picks which stored procedure runs. Both procedures receive the same four
    ''' arguments in order: order ID, line ID, product UOM ID and quantity. The method returns False
    ''' when an exception occurs.
    ''' </summary>
    Public Shared Function CreateBackOrderLine(ByVal lSalesOrderID As Long, ByVal lSalesOrderLineID As Long, ByVal lProductUOMID As Long, ByVal dOrderQuantity As Double, ByVal bNewBackOrder As Boolean,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim eRet As Boolean = False
        Try
            Dim strSQL As String
            If bNewBackOrder Then
                strSQL = " EXEC [dbo].[SalesOrder_CreateBackOrder_WithLine] "
            Else
                strSQL = " EXEC [dbo].[SalesOrder_AddLineToOrder] "
            End If

            strSQL &= "  " & lSalesOrderID
            strSQL &= ", " & lSalesOrderLineID
            strSQL &= ", " & lProductUOMID
            strSQL &= ", " & dOrderQuantity

            eRet = typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Returns True only when CheckLock reports FALSE_ for every key. Any other result, error
    ''' included, counts as locked and adds a line built from the dictionary value, which is the
    ''' display text, and strExecuteby as it stands after the call. All locked orders are shown in
    ''' one message before False is returned.
    ''' </summary>
    Public Shared Function CheckSalesOrderLocks(ByVal dicSalesOrders As Dictionary(Of Long, String), typConnection As IConnectionVars) As Boolean
        Try
            Dim strMsg As New StringBuilder
            Dim lLockTypeID As Long
            Dim strExecuteby As String = ""
            lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", LANTAVIA.Enums.SearchParam_Types.XML, 91, LANTAVIA.Enums.SearchParam_SortByTypes.Numfield1)
            For Each lID In dicSalesOrders.Keys
                If clsRecordLock.CheckLock(lLockTypeID, lID, False, typConnection, strExecuteby, "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.FALSE_ Then
                    strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("stdLockedBy", {dicSalesOrders(lID), strExecuteby}))
                End If
            Next
            If strMsg.Length > 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_14", MsgBoxStyle.ApplicationModal, {strMsg.ToString})
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the orders whose TotalAmount differs from SubTotal + TotalExtraCharges + Tax. An empty
    ''' result returns True. Mismatches show a message and return False. A data set error goes to
    ''' Err_Handler and falls through to the final False.
    ''' </summary>
    Public Shared Function CheckSalesOrderTotals(ByVal dicSalesOrders As Dictionary(Of Long, String), typConnection As IConnectionVars) As Boolean
        Dim strSQL As String
        Try
            Dim strMsg As New StringBuilder
            strSQL = ""
            Dim ds As DataSet
            Dim strOutput As String = ""
            strSQL += " Select OrderNo, BackOrderNo from SalesOrder " & vbNewLine
            ' The keys are joined into a comma list, so IDs 12, 15 and 20 give "IN (12,15,20)".
            strSQL &= " WHERE ID in (" & String.Join(",", dicSalesOrders.Keys) & ") " & vbNewLine
            strSQL &= " AND TotalAmount <> (SubTotal + TotalExtraCharges + Tax) "

            ds = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE_
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE_
                    Dim i, iCount As Integer
                    ' At most ten orders are listed: 25 rows give iCount 9 (indexes 0 to 9), 4
                    ' rows give 3, and exactly 10 rows also give 9.
                    If ds.Tables(0).Rows.Count > 10 Then
                        iCount = 9
                    Else
                        iCount = ds.Tables(0).Rows.Count - 1
                    End If
                    For i = 0 To iCount
                        With ds.Tables(0).Rows(i)
                            strOutput = strOutput & (vbCrLf)
                            ' Each entry starts on a new line as OrderNo, a dash and BackOrderNo,
                            ' so order 1001 with back order 2 reads "1001-2".
                            strOutput = strOutput & (.Item("OrderNo") & "-" & .Item("BackOrderNo"))
                        End With
                    Next

                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_22", MsgBoxStyle.Exclamation, {strOutput})
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For each ID the full order is loaded and its physical status decides the action. Picked or
    ''' Despatched orders that are not locked get the Invoiced status, today's despatch date and the
    ''' back-order flag, then are saved and cached. Every other case, locked orders included, adds a
    ''' message and is excluded. Because the cache is cleared first, it must not be Nothing (that
    ''' ends in the Catch and False), and afterwards it holds only orders this call updated.
    ''' </summary>
    Public Function BulkDespatch(ByVal dicSalesOrders As Dictionary(Of Long, String), ByVal bAllowNegative As Boolean, typConnection As IConnectionVars,
                                 ByRef dicSalesOrderCache As Dictionary(Of Long, LANTAVIA.Entities.cls_SalesOrder)) As Boolean
        Try
            Dim strMsg As New StringBuilder
            Dim typSalesOrder As LANTAVIA.Entities.cls_SalesOrder
            Dim lstExclude As New List(Of Long)
            Dim eRet As Boolean = True
            Dim strExecuteBy As String = ""

            'get the locktypeid for SalesOrder
            If _lLockTypeID = 0 Then
                ' The ID is turned into a Long through Val on its string form before it is cached
                ' in the shared field.
                _lLockTypeID = CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", LANTAVIA.Enums.SearchParam_Types.XML, 91, LANTAVIA.Enums.SearchParam_SortByTypes.Numfield1).ToString))
            End If
            dicSalesOrderCache.Clear()

            For Each lID In dicSalesOrders.Keys

                'like Validate TP11512 we need to populate the full Sales Order but we will be 
                'updating the full sales order.
                typSalesOrder = GetSalesOrderDetail(lID, typConnection)

                'check status, and update if picked or dispatched
                Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS",
                                                typSalesOrder.OperationalStatusID,
                                                LANTAVIA.Enums.ReturnTypes.Numfield1, False)
                    Case eSalesOrdPhysicalStatus.Picked, eSalesOrdPhysicalStatus.Despatched
                        ' Any CheckLock result other than FALSE_ is treated as locked, so a failed
                        ' lock check also skips the order.
                        If clsRecordLock.CheckLock(_lLockTypeID, lID, False, typConnection, strExecuteBy, "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.FALSE_ Then
                            strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_21", {dicSalesOrders(lID), strExecuteBy}))
                            lstExclude.Add(lID)
                        Else
                            'Set status and date
                            typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Invoiced, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                            typSalesOrder.DespatchDate = Today
                            ' The flag is set before the save so it is already on the entity that
                            ' UpdateSalesOrder receives.
                            SetCreateBackOrderFlag(typSalesOrder, typConnection)
                            eRet = clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegative, typConnection, False, False, Nothing, Nothing, False)

                            ' A failed save ends the loop, so later orders are neither checked nor
                            ' removed. eRet stays False and the method returns False whatever
                            ' remains in the dictionary.
                            If eRet = False Then Exit For
                            ' LastUpdated is re-read after the save so the cached copy carries the
                            ' database stamp. BulkInvoiceOrders then reuses it unless the order
                            ' changes again.
                            typSalesOrder.LastUpdated = GetSalesOrderLastUpdated(lID, typConnection)
                            ' Keys in dicSalesOrders are unique and the cache was cleared, so Add
                            ' cannot meet a duplicate here.
                            dicSalesOrderCache.Add(lID, typSalesOrder)
                        End If
                    Case eSalesOrdPhysicalStatus.Invoiced
                        strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_15", {dicSalesOrders(lID)}))
                        lstExclude.Add(lID)
                    Case eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.Authorised
                        strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_16", {dicSalesOrders(lID)}))
                        lstExclude.Add(lID)
                    Case eSalesOrdPhysicalStatus.Purchasing
                        strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_17", {dicSalesOrders(lID)}))
                        lstExclude.Add(lID)
                    Case Else
                        strMsg.AppendLine(typConnection.chlHandler.GetMLMessage("clsSalesOrder_18", {dicSalesOrders(lID)}))
                        lstExclude.Add(lID)
                End Select

                RaiseEvent OrderUpdated(Me, New EventArgs())
            Next
            ' Removal waits until after the loop because changing a Dictionary while enumerating
            ' its Keys throws InvalidOperationException.
            For Each lID In lstExclude
                dicSalesOrders.Remove(lID)
            Next
            If strMsg.Length > 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_19", MsgBoxStyle.Exclamation, {strMsg.ToString})
            End If

            ' If every order was excluded the result is False even though no save failed.
            If dicSalesOrders.Count > 0 Then
                Return eRet
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets _CreateBackOrder to True only for a non-credit-note order that allows partial back
    ''' orders and has at least one line whose BackOrderQty is non-zero; negative values count too.
    ''' It never sets the flag to False. For example, lines with 0 and 3 on a partial-allowed order
    ''' set it, but a credit note returns at once.
    ''' </summary>
    Private Sub SetCreateBackOrderFlag(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder, ByVal typConnection As IConnectionVars)
        Dim bCreateBackOrder As Boolean
        Try
            If typSalesOrder.IsCreditNote = LANTAVIA.Enums.YesNoType.Yes Then
                Exit Sub
            End If

            For Each typLine In typSalesOrder.SalesOrderLines
                If typLine.BackOrderQty <> 0 Then
                    bCreateBackOrder = True
                    Exit For
                End If
            Next

            If bCreateBackOrder And typSalesOrder.AllowPartialBackorders = LANTAVIA.Enums.YesNoType.Yes Then
                typSalesOrder._CreateBackOrder = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Each order comes from the cache when present and unchanged, otherwise from the database.
    ''' Only orders whose financial status is Entered are invoiced; the rest are excluded and
    ''' removed from dicOrders after the loop. Invoice IDs collected during the loop are then
    ''' printed through PrintingStarted or emailed. The method returns True even when some or all
    ''' orders were excluded.
    ''' </summary>
    Public Function BulkInvoiceOrders(ByVal dicOrders As Dictionary(Of Long, String), ByVal bAllowNegative As Boolean, ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label,
                                  ByVal typConnection As IConnectionVars, Optional ByVal dicSalesOrderCache As Dictionary(Of Long, LANTAVIA.Entities.cls_SalesOrder) = Nothing) As Boolean
        Try
            Dim dPrintOrders As New Dictionary(Of Long, String)
            Dim datCheck As Date
            Dim typSalesOrder As LANTAVIA.Entities.cls_SalesOrder
            Dim lstExclude As New List(Of Long)
            Dim dicDespatchPackage As New Dictionary(Of Long, Long)
            Dim lstEmailOrder As New List(Of Long)
            ' The email mailing type ID is fetched once, before the loop, and reused in every
            ' customer's comms lookup.
            Dim lExportMailingTypeEmail As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Email, LANTAVIA.Enums.ReturnTypes.NumField1, False)

            ' Without a cache every order is loaded from the database.
            If dicSalesOrderCache Is Nothing Then
                dicSalesOrderCache = New Dictionary(Of Long, LANTAVIA.Entities.cls_SalesOrder)
            End If
            For Each lID In dicOrders.Keys
                If dicSalesOrderCache.ContainsKey(lID) Then
                    'retrieve sales order from cache
                    typSalesOrder = dicSalesOrderCache(lID)
                    'check lastupdated
                    datCheck = GetSalesOrderLastUpdated(lID, typConnection)
                    ' A cached order is kept only while its stored LastUpdated equals the database
                    ' value. Any edit since BulkDespatch cached it forces a fresh load.
                    If dicSalesOrderCache(lID).LastUpdated <> datCheck Then
                        typSalesOrder = GetSalesOrderDetail(lID, typConnection)
                    End If
                Else
                    typSalesOrder = GetSalesOrderDetail(lID, typConnection)
                End If

                ' The flag is cleared because BulkDespatch may have set it True on the cached
                ' entity, and this save must not carry it.
                typSalesOrder._CreateBackOrder = False

                If typSalesOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Entered, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then
                    'uncommitted
                    typSalesOrder.InvoiceDate = Today
                    ' A failed save returns False at once. Orders saved earlier stay saved,
                    ' dicOrders keeps its excluded IDs, and nothing is printed or emailed.
                    If clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, True, True, bAllowNegative, typConnection, False, False, Nothing, Nothing, False) = False Then
                        Return False
                    Else
                        If dicDespatchPackage.ContainsKey(typSalesOrder.CustomerID) Then
                        Else
                            ' The customer's comms details are looked up for the email mailing
                            ' type, and their DeliveryMethodID decides where the invoice goes.
                            Dim typDebtorCommsDetail As LANTAVIA.Entities.cls_DebtorCommsDetails = clsDebtorCommsDetails.GetDebtorCommsDetailsForInvoice(" Where DebtorID = " & typSalesOrder.CustomerID & " and ExportMailingtypeID = " & lExportMailingTypeEmail, typConnection)
                            ' GetEnum maps the stored method ID to an eInvoiceMethod value. Any
                            ' value not matched below, unknown ones included, falls to printing.
                            Dim lDeliveryMethodID As Integer = clsParamVar.GetEnum(typConnection, "INVOICE_METHOD", typDebtorCommsDetail.DeliveryMethodID, LANTAVIA.Enums.ReturnTypes.Numfield1, False)
                            Select Case lDeliveryMethodID
                                Case eInvoiceMethod.Print
                                    'if statements, print order but don't email
                                    dPrintOrders.Add(typSalesOrder.InvoiceID, "")
                                Case eInvoiceMethod.Email_Print
                                    'if statements, print and email invoices
                                    dPrintOrders.Add(typSalesOrder.InvoiceID, "")
                                    ' Email_Print puts the invoice ID in both the print dictionary
                                    ' and the email list.
                                    lstEmailOrder.Add(typSalesOrder.InvoiceID)
                                Case eInvoiceMethod.Email
                                    'if statements, email invoices
                                    lstEmailOrder.Add(typSalesOrder.InvoiceID)
                                Case Else
                                    'Print Invoices
                                    dPrintOrders.Add(typSalesOrder.InvoiceID, "")
                            End Select
                        End If
                    End If
                Else
                    ' Orders that are not financially Entered are skipped without a message; they
                    ' are only removed from the caller's dictionary.
                    lstExclude.Add(lID)
                End If
                RaiseEvent OrderUpdated(Me, New EventArgs())
            Next
            For Each lID In lstExclude
                dicOrders.Remove(lID)
            Next

            If dPrintOrders.Count > 0 Then
                ' Printing is requested once, for all collected invoices together, after every
                ' order has been handled.
                RaiseEvent PrintingStarted(Me, dPrintOrders)
            End If

            If lstEmailOrder.Count > 0 Then
                ' Emailing runs only when the Email module is installed. Otherwise the collected
                ' email list is dropped.
                If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Email, typConnection, False) Then
                    Dim typInvoice As New clsEmailLog.Invoice(typConnection)
                    typInvoice.EmailInvoice(lstEmailOrder)
                End If
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
