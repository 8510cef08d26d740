' Decides whether a sales order may be reversed, and carries out the package and commitment work
' that goes with a reversal. IsOrderValidToReverse runs a fixed chain of guards. Each failed guard
' shows a message and returns False. Along the way it may set the order's _CreateStockInWMS and
' _WMSPrincipalID fields, and when the create flag is set it calls
' CheckStockLevelsInWMSForReversal to confirm that WMS holds the stock being put back.
' UpdateSalesOrderPackages rewrites the order's package, batch-detail and pallet-load rows in up
' to two transactions, and ReApplyCommittments hands off to clsSalesOrderLine. Option Compare Text
' makes string comparisons here case-insensitive.
Option Compare Text

Imports DBStructure.clsSalesOrderLine

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails
#Region "Module-Level Private Methods"
    ''' <summary>
    ''' Returns True only when every guard passes, checked in this order: record lock, physical
    ''' status, financial status, later back orders, stocktake, WMS stock, related purchase order.
    ''' lStatusID is the financial status the order must hold. typRelatedPurchaseOrder may be
    ''' Nothing or have ID 0, and then its checks are skipped. Any exception is reported and the
    ''' function falls through to False.
    ''' </summary>
    Private Shared Function IsOrderValidToReverse(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder,
                                                 ByVal lStatusID As Long,
                                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                 ByVal typRelatedPurchaseOrder As LANTAVIA.Entities.cls_PurchaseOrder) As Boolean
        Try
            Dim strLockedBy As String = ""
            Dim strDescription As String = ""
            ' CheckLock returns TRUE_CASE when the order is locked, and the message shows who
            ' holds the lock. ERR_DB returns False without a message. FALSE_CASE matches no
            ' branch, so the checks continue.
            Select Case clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                                      LANTAVIA.Enums.SearchParam_Types.SPT_PARAMVAR,
                                                                                      "91",
                                                                                      LANTAVIA.Enums.SearchParam_SortByTypes.SPST_ENUMVAR))),
                                           typSalesOrder.ID, False, typConnection, strLockedBy, strDescription, 0)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERR_DB
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE_CASE
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strLockedBy)
                    Return False
            End Select

            Dim eStatus As eSalesOrdPhysicalStatus = clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)
            ' An order that has been partly or fully despatched, or that is cancelled, cannot be
            ' reversed.
            If eStatus = eSalesOrdPhysicalStatus.PARTIAL_DESPATCH Or eStatus = eSalesOrdPhysicalStatus.DESPATCHED Or eStatus = eSalesOrdPhysicalStatus.CANCELLED Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_1", MsgBoxStyle.Exclamation,
                                                       typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            ' The order's financial status must equal the caller's lStatusID exactly. Any other
            ' status stops the reversal.
            If typSalesOrder.FinancialStatusID <> lStatusID Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_2", MsgBoxStyle.Exclamation,
                                                       typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            ' Even a matching status is rejected when it equals the ID stored in NumField1 of the
            ' SALES_ORDER_FINANCIAL_STATUS parameter. If a caller passes that same ID as
            ' lStatusID, this step and the one above together reject every order.
            If typSalesOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", LANTAVIA.Enums.SearchParam_Types.SPT_PARAMVAR, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_4", MsgBoxStyle.Exclamation,
                                                       typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            ' Looks for any later back order of the same order number that is not cancelled.
            ' BackOrderNo is cast to Int, so "10" ranks above "9". For example, reversing 1000-2
            ' is blocked while a live 1000-3 exists, but 1000-1 does not block it.
            Dim strSQL As String = "SELECT TOP 1 ID FROM SalesOrder" &
                                   " WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typSalesOrder.OrderNo)

            strSQL &= " AND CAST(BackOrderNo AS Int) > " & Val(typSalesOrder.BackOrderNo)
            strSQL &= " AND OperationalStatusID <> " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.CANCELLED, typConnection)
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty returns TRUE_CASE when no later back order exists, and the checks
            ' continue. FALSE_CASE means one was found, so the reversal is refused.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERR_DB
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE_CASE
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE_CASE
                    typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_3", MsgBoxStyle.Exclamation,
                                                           typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                    Return False
            End Select

            'Make sure we populate the warehouse
            Call PopulateWarehouse(typSalesOrder, typConnection)
            ' A warehouse that is under stocktake blocks the reversal.
            If typSalesOrder._WarehouseInStocktake Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_5", MsgBoxStyle.Exclamation,
                                                       typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            'Some statuses we need stock pushed in to WMS
            Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typSalesOrder.OperationalStatusID, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                ' For these three physical statuses only, the order is marked for stock creation
                ' in WMS. Every condition must hold: the client preference links IMS products to
                ' WMS, the destination area equals the configured WMS warehouse area, and the
                ' customer has a principal with ID above 0.
                Case eSalesOrdPhysicalStatus.SELLER_REQUEST_STOCK,
                         eSalesOrdPhysicalStatus.AWAITING_STOCK,
                         eSalesOrdPhysicalStatus.SHIP_OK
                    If clsClientPreferences.GetClientPrefDefaultID("LINK_IMS_PRODUCTS_TO_WMS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        Dim lWarehouseAreaID As Long = clsClientPreferences.GetClientPrefDefaultID("WMS_WAREHOUSE_AREA", typConnection)
                        'We need to create this in wms
                        Dim lPrincipalID As Long = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typSalesOrder.CustomerID, True).ID
                        If typSalesOrder.DestinationAreaID = lWarehouseAreaID And lPrincipalID > 0 Then
                            typSalesOrder._CreateStockInWMS = True
                            typSalesOrder._WMSPrincipalID = lPrincipalID
                        End If
                    End If
            End Select

            ' The flag is read whatever set it, so a _CreateStockInWMS that was already True on
            ' entry also triggers the WMS stock check.
            If typSalesOrder._CreateStockInWMS Then
                If Not CheckStockLevelsInWMSForReversal(typSalesOrder, typConnection) Then Return False
            End If
            'check to see if the associated purchase order has been received
            If typRelatedPurchaseOrder IsNot Nothing AndAlso typRelatedPurchaseOrder.ID > 0 Then
                ' The related purchase order matters only once it is Receipted. Reversing then
                ' means its stock comes back out, so the reversal must not drive stock negative
                ' unless that is allowed and the user confirms.
                If clsParamVar.GetEnum(typConnection, "PURCHASE_ORDER_STATUS", typRelatedPurchaseOrder.StatusID, LANTAVIA.Enums.ReturnTypes.NumField1, False) =
                        ePurchaseOrderStatus.Receipted Then
                    'the purchase order has been recieved
                    Dim strContext As String = ""
                    Dim strWHCode As String = ""
                    Dim bAllowNeg As Boolean = clsClientPreferences.GetClientPrefDefaultID("ALLOW_NEGATIVE",
                                                                                       typConnection) = clsYesNoVar.Yes(typConnection)
                    ' WouldReversalMakeStockNegative fills strContext with the detail shown in
                    ' both messages below.
                    If clsPurchaseOrder.WouldReversalMakeStockNegative(typRelatedPurchaseOrder.ID,
                                                                   strContext,
                                                                   typConnection) Then
                        ' strDescription is reused from the lock check, so it is cleared before
                        ' GetDetail fills it along with the warehouse code.
                        strDescription = ""
                        clsCommonFunctions.GetDetail(typRelatedPurchaseOrder.WarehouseID, strWHCode, strDescription, AdvancedTextBox.eSearchField.SEARCH_CODE,
                                                      "WMS_Warehouse", "Code", "Description", False, "",
                                                      typConnection.chlHandler, "")
                        ' When negative stock is allowed, the user is asked, and answering No
                        ' aborts. When it is not allowed, the reversal is refused outright.
                        If bAllowNeg Then
                            If typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_25", MsgBoxStyle.Question + MsgBoxStyle.YesNo, typRelatedPurchaseOrder.OrderNo & "-" &
                        typRelatedPurchaseOrder.BackOrderNo, strWHCode, strContext) = MsgBoxResult.No Then Return False
                        Else
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_27", MsgBoxStyle.Exclamation, typRelatedPurchaseOrder.OrderNo & "-" &
                                                   typRelatedPurchaseOrder.BackOrderNo, strWHCode, strContext)
                            Return False
                        End If
                    End If
                    ' A receipted purchase order also requires AUTO_RECEIVE_REPLENISH_PURCH_ORDER
                    ' to be Yes, even when stock would stay non-negative.
                    If clsClientPreferences.GetClientPrefDefaultID("AUTO_RECEIVE_REPLENISH_PURCH_ORDER",
                                                   typConnection) <> clsYesNoVar.Yes(typConnection) Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_26", MsgBoxStyle.Exclamation, typRelatedPurchaseOrder.OrderNo &
                                                           "-" &
                                                           typRelatedPurchaseOrder.BackOrderNo)
                        Return False
                    End If
                End If
            End If

            Return True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError,
                                            MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been reported.
        Return False
    End Function

    ''' <summary>
    ''' Returns True when WMS holds at least the shipped quantity for every batch detail line of the
    ''' order. Otherwise it lists each short line in one message and returns False. Each row of the
    ''' query is a batch detail line whose matching WMS stock is below SOHQtyShipped.
    ''' </summary>
    Private Shared Function CheckStockLevelsInWMSForReversal(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim strContext As String = ""
            strSQL &= "SELECT Product.Code AS ProductCode " & vbNewLine
            strSQL &= ", P_Grade.Code AS GradeCode " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SerialBatch " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.UseByDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.MfgDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SOHQtyShipped " & vbNewLine
            strSQL &= ", WMSStock.SOHQty " & vbNewLine
            strSQL &= ", WMS_BinLocation.Code AS BinCode" & vbNewLine
            strSQL &= "FROM  " & vbNewLine
            strSQL &= vbTab & "SalesOrder " & vbNewLine
            strSQL &= "INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = SalesOrder.ID " & vbNewLine
            strSQL &= "INNER JOIN SalesOrderBatchDetail ON SalesOrderBatchDetail.SalesOrderLineID = SalesOrderLine.ID " & vbNewLine
            strSQL &= "INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID " & vbNewLine
            ' The inner join to WMS_Principal means lines appear only when the customer has a
            ' principal.
            strSQL &= "INNER JOIN WMS_Principal ON WMS_Principal.CustomerID = SalesOrder.CustomerID " & vbNewLine
            strSQL &= "LEFT JOIN Param AS P_Grade ON P_Grade.ID = SalesOrderBatchDetail.GradeID " & vbNewLine
            ' The product-warehouse record for the principal supplies the bin, and the stock row
            ' must sit in that same bin.
            strSQL &= "LEFT JOIN WMS_ProdWH AS WMSProductWarehouse ON WMSProductWarehouse.ProductID = Product.WMSProductID AND WMSProductWarehouse.WarehouseID = SalesOrder.WarehouseID " & vbNewLine
            strSQL &= vbTab & "AND WMSProductWarehouse.PrincipalID = WMS_Principal.ID " & vbNewLine
            strSQL &= "LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMSProductWarehouse.BinLocationID " & vbNewLine
            strSQL &= "LEFT JOIN WMS_ProdWHBatchBin AS WMSStock ON WMSStock.PrincipalID = WMS_Principal.ID " & vbNewLine
            strSQL &= "AND WMSStock.ProductID = Product.WMSProductID " & vbNewLine
            strSQL &= "AND WMSStock.WarehouseID = SalesOrder.WarehouseID " & vbNewLine
            strSQL &= "AND WMSStock.BinLocationID = WMSProductWarehouse.BinLocationID " & vbNewLine
            ' ISNULL lets a missing batch or date match a missing one, with '1900-01-01' standing
            ' in for null dates. GradeID uses plain equality, so a null grade never finds a stock
            ' row.
            strSQL &= "AND ISNULL(WMSStock.Serial_Batch, '') = ISNULL(SalesOrderBatchDetail.SerialBatch, '') " & vbNewLine
            strSQL &= "AND ISNULL(WMSStock.MfgDate, '1900-01-01') = ISNULL(SalesOrderBatchDetail.MfgDate, '1900-01-01') " & vbNewLine
            strSQL &= "AND ISNULL(WMSStock.UseByDate, '1900-01-01') = ISNULL(SalesOrderBatchDetail.UseByDate, '1900-01-01') " & vbNewLine
            strSQL &= "AND WMSStock.GradeID = SalesOrderBatchDetail.GradeID " & vbNewLine
            ' A missing stock row counts as 0. For example, 10 shipped against 6 on hand is
            ' listed, while 10 against 10 is not.
            strSQL &= "WHERE ISNULL(WMSStock.SOHQty, 0) < SalesOrderBatchDetail.SOHQtyShipped " & vbNewLine
            strSQL &= "AND SalesOrder.ID  = " & typSalesOrder.ID

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim strMessage As String
            ' FALSE_CASE means rows were found, which are shortfalls. TRUE_CASE has no branch and
            ' reaches Return True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERR_DB
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE_CASE
                    'Build the context (diff across lines
                    For Each drRow As DataRow In ds.Tables(0).Rows
                        If strContext <> "" Then
                            strContext &= vbNewLine
                        End If
                        ' The message template depends on the data. A manufacture date selects the
                        ' dated template. Without one, a non-empty serial batch selects the batch
                        ' template, and otherwise the no-traceability template is used.
                        ' Placeholders without data become empty.
                        If Not IsDBNull(drRow("MfgDate")) Then
                            strMessage = typConnection.chlHandler.GetMLMessage("clsSalesOrder_WithMfgAndUseByDate")
                        Else
                            If drRow.Item("SerialBatch").ToString <> "" Then
                                strMessage = typConnection.chlHandler.GetMLMessage("clsSalesOrder_WithSerialBatch")
                            Else
                                strMessage = typConnection.chlHandler.GetMLMessage("clsSalesOrder_NoTraceability")
                            End If
                        End If
                        strMessage = Replace(strMessage, "%ProductCode%", drRow.Item("ProductCode").ToString)
                        strMessage = Replace(strMessage, "%SerialBatch%", drRow.Item("SerialBatch").ToString)
                        If Not IsDBNull(drRow("MfgDate")) Then
                            ' Dates are written as day without a leading zero, two-digit month and
                            ' four-digit year.
                            strMessage = Replace(strMessage, "%MfgDate%", CDate(drRow.Item("MfgDate")).ToString("d/MM/yyyy"))
                        Else
                            strMessage = Replace(strMessage, "%MfgDate%", "")
                        End If
                        If Not IsDBNull(drRow("UseByDate")) Then
                            strMessage = Replace(strMessage, "%UseByDate%", CDate(drRow.Item("UseByDate")).ToString("d/MM/yyyy"))
                        Else
                            strMessage = Replace(strMessage, "%UseByDate%", "")
                        End If
                        strMessage = Replace(strMessage, "%BinCode%", drRow.Item("BinCode").ToString)
                        strContext &= strMessage
                    Next
                    ' Credit notes get their own message text. Both cases refuse the reversal.
                    If typSalesOrder.IsCreditNote = LANTAVIA.Enums.YesNoType.YESNO_YES Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_24", MsgBoxStyle.Exclamation, strContext)
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_23", MsgBoxStyle.Exclamation, strContext)
                    End If
                    Return False
            End Select
            Return True
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError,
                                            MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resets the order's packages for a reversal. With a bin above 0, batch details and packages
    ''' are moved to that bin. Without a bin but with bRemoveAfterDespPackages set, packages created
    ''' after despatch are deleted. Otherwise nothing is changed at this stage. A second transaction
    ''' then runs in every case. It runs only if the first succeeded, and it is separate from the
    ''' first, so the first can commit while the second fails. The result is held in the function
    ''' name, so an exception leaves it False.
    ''' </summary>
    Private Shared Function UpdateSalesOrderPackages(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder,
                                                     ByVal lBinLocationID As Long,
                                                     ByVal bRemoveAfterDespPackages As Boolean,
                                                     ByVal bFromPalletloadReverse As Boolean,
                                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            If lBinLocationID > 0 Then
                ' Points each batch detail to the WMS batch-bin record in the chosen bin that has
                ' the same warehouse, product, batch, grade and dates, where null dates match
                ' null. The UPDATE with a join changes only matched rows, so unmatched ones keep
                ' their old ProdWHBatchBinID.
                strSQL = "UPDATE SalesOrderBatchDetail SET SalesOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbNewLine
                strSQL &= "FROM SalesOrderBatchDetail " & vbNewLine
                strSQL &= "INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.WarehouseID = " & typSalesOrder.WarehouseID & vbNewLine
                strSQL &= " AND WMS_ProdWHBatchBin.ProductID = SalesOrderBatchDetail.ProductID " & vbNewLine
                strSQL &= " AND WMS_ProdWHBatchBin.Serial_Batch = SalesOrderBatchDetail.SerialBatch " & vbNewLine
                strSQL &= " AND WMS_ProdWHBatchBin.GradeID = SalesOrderBatchDetail.GradeID " & vbNewLine
                strSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = SalesOrderBatchDetail.UseByDate "
                strSQL &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND SalesOrderBatchDetail.UseByDate IS NULL))" & vbNewLine
                strSQL &= " AND (WMS_ProdWHBatchBin.MfgDate = SalesOrderBatchDetail.MfgDate "
                strSQL &= "     OR (WMS_ProdWHBatchBin.MfgDate IS NULL AND SalesOrderBatchDetail.MfgDate IS NULL))" & vbNewLine
                strSQL &= " AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID & vbNewLine
                strSQL &= " WHERE SalesOrderBatchDetail.SalesOrderID = " & typSalesOrder.ID & vbNewLine & vbNewLine
                ' Every package linked to the order is moved to the chosen bin.
                strSQL &= "UPDATE WMS_Package SET BinLocationID = " & lBinLocationID & vbNewLine
                strSQL &= "FROM WMS_Package INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID "
                strSQL &= "WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID
                UpdateSalesOrderPackages = typConnection.dbcConnector.ExecTransaction(strSQL)
            ElseIf bRemoveAfterDespPackages Then
                ' Without a bin, and when asked, packages created after despatch are removed. Their package
                ' numbers are freed first because that update finds them through WMS_Package.
                ' Their lines are deleted before the packages themselves.
                strSQL = " UPDATE WMS_PackageNumber SET StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.FREE, typConnection, LANTAVIA.Enums.ReturnTypes.ID) & vbNewLine
                ' PackageID 0 detaches each freed number from its package.
                strSQL &= ", PackageID = 0 " & vbNewLine
                strSQL &= " FROM WMS_Package " & vbNewLine
                strSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strSQL &= " INNER JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = WMS_Package.PackageNumberID " & vbNewLine
                strSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbNewLine
                ' Only packages with CreatedAfterDespatch set to 1 are touched, and all others are
                ' kept.
                strSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine
                strSQL &= " DELETE FROM WMS_PackageLine " & vbNewLine
                strSQL &= " FROM WMS_PackageLine " & vbNewLine
                strSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_PackageLine.PackageID " & vbNewLine
                strSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbNewLine
                strSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine
                strSQL &= " DELETE FROM WMS_Package " & vbNewLine
                strSQL &= " FROM WMS_Package " & vbNewLine
                strSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbNewLine
                strSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine
                UpdateSalesOrderPackages = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                ' No first-stage change, but the shared batch below still runs.
                UpdateSalesOrderPackages = True
            End If
            ' Clears the despatched and reserved flags on every package still linked to the order.
            ' The bin comes from the batch-bin records of the package's lines, and when there is
            ' none, ISNULL keeps the package's current bin. Packages deleted above no longer match
            ' the join.
            strSQL = "UPDATE WMS_Package SET IsDespatched = " & 0 & ", IsReserved = " & 0
            strSQL &= " , BinLocationID = ISNULL(BinLines.BinLocationID, WMS_Package.BinLocationID) " & vbNewLine
            strSQL &= " FROM WMS_Package INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
            strSQL &= " LEFT JOIN (SELECT DISTINCT SalesOrderBatchDetail.PackageID, WMS_ProdWHBatchBin.BinLocationID FROM SalesOrderBatchDetail "
            strSQL &= " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            strSQL &= " WHERE SalesOrderID = " & typSalesOrder.ID & " AND PackageID > 0) AS BinLines ON BinLines.PackageID = WMS_Package.ID "
            strSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbNewLine
            ' Pallet counts are adjusted here except when called from a pallet-load reversal. Each
            ' load loses one pallet per load line that carries this order's packages, for example
            ' 5 with 2 such lines becomes 3. The decrement must run before the delete because it
            ' counts those lines.
            If Not bFromPalletloadReverse Then
                strSQL &= " UPDATE WMS_PalletLoad SET NumPallets = WMS_PalletLoad.NumPallets - PalletLines.NumPallets "
                strSQL &= " FROM WMS_PalletLoad "
                strSQL &= " INNER JOIN ( "
                strSQL &= "   SELECT PalletLoadID, Count(*)  AS NumPallets "
                strSQL &= "   FROM WMS_PalletLoadLine "
                strSQL &= "   WHERE PackageID IN(SELECT PackageID FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & ") " & vbNewLine
                strSQL &= "   GROUP BY PalletLoadID "
                strSQL &= " ) AS PalletLines ON PalletLines.PalletLoadID = WMS_PalletLoad.ID " & vbNewLine
                strSQL &= " DELETE FROM WMS_PalletLoadLine WHERE PackageID IN(SELECT PackageID FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & ") " & vbNewLine
            End If
            ' The link rows are removed last because every earlier statement finds the order's
            ' packages through SalesOrderPackage.
            strSQL &= " DELETE FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & vbNewLine
            If UpdateSalesOrderPackages Then
                UpdateSalesOrderPackages = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError,
                                            MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes line commitments by passing the order ID and its current operational status to
    ''' clsSalesOrderLine. An exception is reported and gives False.
    ''' </summary>
    Private Shared Function ReApplyCommittments(ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder,
                                                ByVal bIsForecast As Boolean,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Return clsSalesOrderLine.ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError,
                                                 MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

End Class
