' Builds and runs the SQL behind warehouse capture for purchase orders. It works out received
' stock that is not yet packed, links packages to an order, unlocks orders, and moves confirmed
' orders on through a single transaction. It also prints to PDF, totals quantities received on
' earlier orders and back orders, blocks re-activation while an earlier order's costs are not
' updated, resets trolley records for batched lines, and loads auto-print instructions. The two
' shared lock fields are filled lazily by ConfirmForecast and reused for the life of the process.
' Failures are reported through typConnection.chlHandler.Err_Handler and surface as False, zero or
' Nothing.
Imports CentralHandlerLibrary
Imports Multilingual
Imports LANTAVIA
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraEditors.TextEdit

Partial Public Class clsPurchaseOrder

    Implements AdvancedTextBox.iGetDetails


    'Customer Specifics
    Private Shared _lLockTypeID As Long
    ''' <summary>
    ''' Together with _lLockTypeID, this caches the PURCHASE_ORDER record-lock type. ConfirmForecast
    ''' fills both the first time the ID is still 0, and every later call in the process reuses
    ''' them.
    ''' </summary>
    Private Shared _sLockTypeDesc As String

#Region "Warehouse Data Capturing Functions"

    ''' <summary>
    ''' Returns SQL text and does not run it. The query gives one row per batch detail of the order
    ''' that still has stock on hand received, with the quantity reduced by whatever already sits on
    ''' undespatched packages linked to the order. WarehouseID and PrincipalID come back as constant
    ''' columns, so every row carries the same warehouse and -1.
    ''' </summary>
    Public Shared Function GetSQL_UnpackagedStock(ByVal lPurchaseOrderID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            ' Example: 10 received and 4 on matching packages gives 6. With no matching package
            ' row, ISNULL turns the missing sum into 0, giving 10. If more was packed than
            ' received, the result is negative.
            sSQL &= "  PurchaseOrderBatchDetail.SOHQtyReceived - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
            sSQL &= ", PurchaseOrderLine.ProductID " & vbNewLine
            sSQL &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
            sSQL &= ", " & -1 & " AS PrincipalID " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.BinLocationID " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.GradeID " & vbNewLine
            sSQL &= ", ISNULL(PurchaseOrderBatchDetail.SerialBatch,'') AS SerialBatch " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.UseByDate " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.MfgDate " & vbNewLine

            sSQL &= " FROM PurchaseOrderBatchDetail " & vbNewLine
            sSQL &= " LEFT JOIN PurchaseOrderLine ON PurchaseOrderLine.ID = PurchaseOrderBatchDetail.PurchaseOrderLineID " & vbNewLine
            sSQL &= " LEFT JOIN ( " & vbNewLine
            ' The Incoming Stock may have been allocated in full or part to a Trolley so take into account the lines
            ' already packaged when returning the stock resulting in under or over stock
            sSQL &= "     SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
            sSQL &= "      , WMS_PackageLine.ProductID " & vbNewLine
            sSQL &= "      , WMS_PackageLine.SerialBatch " & vbNewLine
            sSQL &= "      , WMS_PackageLine.GradeID " & vbNewLine
            sSQL &= "      , WMS_Package.BinLocationID " & vbNewLine
            sSQL &= "      , WMS_PackageLine.UseByDate " & vbNewLine
            sSQL &= "      , WMS_PackageLine.MfgDate " & vbNewLine
            sSQL &= "    FROM PurchaseOrderPackage " & vbNewLine
            ' Only packages not yet despatched count against the received stock; despatched ones
            ' are ignored.
            sSQL &= "    INNER JOIN WMS_Package ON (WMS_Package.ID = PurchaseOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine
            sSQL &= "    LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            sSQL &= "    WHERE PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            ' Grouping sums the package quantities per bin, product, batch, grade and dates, so
            ' each combination yields a single total to subtract.
            sSQL &= "    GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch "
            sSQL &= "    , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
            sSQL &= " ) AS PackLines ON PackLines.ProductID = PurchaseOrderLine.ProductID " & vbNewLine

            sSQL &= " AND PackLines.SerialBatch = PurchaseOrderBatchDetail.SerialBatch " & vbNewLine
            sSQL &= " AND PackLines.GradeID = PurchaseOrderBatchDetail.GradeID " & vbNewLine
            ' Plain equality is never true when both sides are NULL, so the date columns are
            ' matched NULL to NULL explicitly; otherwise undated batches would never find their
            ' packed quantity.
            sSQL &= " AND (PackLines.UseByDate = PurchaseOrderBatchDetail.UseByDate OR (PackLines.UseByDate IS NULL AND PurchaseOrderBatchDetail.UseByDate IS NULL)) " & vbNewLine
            sSQL &= " AND (PackLines.MfgDate = PurchaseOrderBatchDetail.MfgDate OR (PackLines.MfgDate IS NULL AND PurchaseOrderBatchDetail.MfgDate IS NULL)) " & vbNewLine
            ' A package bin of 0 matches the batch detail whatever bin that detail is in.
            sSQL &= " AND (PackLines.BinLocationID = PurchaseOrderBatchDetail.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine

            sSQL &= " WHERE PurchaseOrderBatchDetail.PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            ' Batch details with nothing received, or with a zero or negative received quantity,
            ' are left out entirely.
            sSQL &= " AND PurchaseOrderBatchDetail.SOHQtyReceived > 0 " & vbNewLine

        Catch ex As Exception
            ' On failure the caller gets an EXEC LogCriticalError statement naming this method, so
            ' running the returned text logs the problem instead of selecting stock.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


#End Region


    ''' <summary>
    ''' Inserts one PurchaseOrderPackage link per package through ExecTransaction and stops at the
    ''' first insert that fails. The return value is the outcome of the last insert attempted. An
    ''' empty list runs no insert and returns False.
    ''' </summary>
    Public Shared Function SavePurchaseOrderPackages(ByVal lPurchaseOrderID As Long, ByVal lstPackages As List(Of cls_WMS_Package), typConnection As IConnectionVars) As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            For intCount As Integer = 0 To lstPackages.Count - 1
                sSQL = "INSERT INTO PurchaseOrderPackage(PurchaseOrderID, PackageID)"
                sSQL &= " VALUES(" & lPurchaseOrderID & ", " & lstPackages(intCount).ID & ")"
                SavePurchaseOrderPackages = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not SavePurchaseOrderPackages Then
                    Exit For
                End If
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the PURCHASE_ORDER lock type ID on every call rather than using the cached field,
    ''' then releases the lock on this order through clsRecordLock.
    ''' </summary>
    Public Shared Sub UnlockPurchaseOrder(lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars)

        Try

            'Customer Specifics
            Call clsRecordLock.UnLockRecord(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.CODE, CStr(clsRecordLockTypeVar.eRecordLockType.PURCHASE_ORDER), SearchParam_SortByTypes.CODE), lPurchaseOrderID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Moves an order on from CONFIRMED: it refuses if the status has changed or the record is
    ''' locked, then chooses FORECAST or PRE_AUTHORISED. One transaction then sets the status and
    ''' today's order date, reverses the lines' on-order quantities as they stood under the old
    ''' status, and re-applies them to OnOrderQty. Any failed step rolls everything back.
    ''' </summary>
    Public Shared Function ConfirmForecast(lPurchaseOrderID As Long, typConnection As IConnectionVars) As Boolean

        Try

            Dim lNewStatusID As Long
            Dim sSQL As String = ""
            Dim bTransaction As Boolean
            Dim tcvSOF As cls_PurchaseOrder
            Dim sLockUserName As String = ""
            Dim bRequiresAuth As Boolean

            tcvSOF = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, True)

            clsPurchaseOrderLine.PopulatePurchaseOrderLines(tcvSOF, typConnection, False)

            If tcvSOF.StatusID <> clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.CONFIRMED, typConnection, ReturnTypes.CODE) Then
                typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrder_1", MsgBoxStyle.Exclamation) 'Order can no longer be confirmed!
                ConfirmForecast = False
                Exit Function
            End If

            'Customer Specifics
            If _lLockTypeID = 0 Then
                ' Val converts the parameter lookup to a number. The description is then fetched
                ' by that ID for the locked-record message. If the lookup yields 0, both are
                ' fetched again on the next call.
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.CODE, CStr(clsRecordLockTypeVar.eRecordLockType.PURCHASE_ORDER), SearchParam_SortByTypes.CODE))
                _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.ID, _lLockTypeID, SearchParam_SortByTypes.DESCRIPTION)
            End If
            ' The refusal message names the lock type, the order as OrderNo-BackOrderNo, and
            ' sLockUserName.
            If clsRecordLock.CheckLock(_lLockTypeID, lPurchaseOrderID, False, typConnection, sLockUserName, "", 0) Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, {_sLockTypeDesc, tcvSOF.OrderNo & "-" & tcvSOF.BackOrderNo, sLockUserName})
                ConfirmForecast = False
                Exit Function
            End If

            'Check if we have to use the approval method or not
            If clsClientPreferences.GetClientPrefDefaultID("PURCH_REQUIRE_AUTH", typConnection) = clsYesNoVar.Yes(typConnection) Then
                bRequiresAuth = True
            End If

            'Get the default ID assuming we are not using the approval method
            lNewStatusID = Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.FORECAST, typConnection, ReturnTypes.CODE))

            If bRequiresAuth Then
                'Get the running user to check authorisation level
                Dim objUser As cls_User = clsUser.GetUser(typConnection.chlHandler.UserID, typConnection)

                'Get the RecordID of the authorisation settings for the user in the parameter table.
                Dim tcvPO As cls_Param = typConnection.prmParameters.GetParamClass("PURCHASE_ORDER_AUTH_LEVEL", SearchParam_SortByTypes.CODE, objUser.AuthorisationLevelID)

                'Get the max amount the user can authorise (stored in the NumField1 (user-defined))
                Dim dAuthAmount As Decimal = tcvPO.NumField1

                'Get the option to authorise $0 orders (stored in FlagField1 (user-defined))
                Dim bAuthZeros As Boolean = tcvPO.FlagField1 = 1

                ' The user's authorisation level sets a limit. Example: with NumField1 = 1000, a
                ' total of 800 is pre-authorised and 1500 stays FORECAST. A total of 0 is
                ' pre-authorised only when FlagField1 is 1. A negative total never qualifies.
                If (tcvSOF.TotalAmount > 0 And tcvSOF.TotalAmount <= CType(dAuthAmount, Double)) Or (tcvSOF.TotalAmount = 0 And bAuthZeros) Then
                    'this user can change authorise the purchase
                    lNewStatusID = Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.PRE_AUTHORISED, typConnection, ReturnTypes.CODE))
                End If
            End If


            ' Every later step runs only while bTransaction is still True, so the first failure
            ' skips the remaining steps and falls through to the rollback below.
            bTransaction = typConnection.dbcConnector.BeginTransaction

            'Change the status to 'Forecast'
            sSQL = "UPDATE PurchaseOrder SET StatusID = " & lNewStatusID
            sSQL &= ", OrderDate = " & typConnection.dbcConnector.Date2SQL(Today)
            sSQL &= " WHERE ID = " & lPurchaseOrderID

            If bTransaction Then bTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bTransaction Then
                ' tcvSOF was loaded before the UPDATE, so the rollback SQL is built from the old
                ' status and order type. It therefore reverses what that old status had put on
                ' order.
                sSQL = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(lPurchaseOrderID, tcvSOF.StatusID, tcvSOF.OrderTypeID, typConnection, True)
                bTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' False selects OnOrderQty rather than FcstOnOrderQty for the re-applied quantities.
            If bTransaction Then bTransaction = ReApplyCommittments(tcvSOF, False, typConnection)

            If bTransaction Then bTransaction = typConnection.dbcConnector.CommitTransaction
            ' The connector's error is cleared after being reported so a later operation on the
            ' same connection does not report it again.
            If Not bTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            ConfirmForecast = bTransaction


        Catch ex As Exception
            ' An exception anywhere in the sequence also rolls back, so a partly applied status
            ' change is not committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ConfirmForecast = False
        End Try

    End Function

    ''' <summary>
    ''' Confirms the orders in list order, each in its own transaction, and stops at the first
    ''' failure. Orders confirmed before that failure stay committed. An empty list returns False
    ''' because bResult is never set.
    ''' </summary>
    Public Shared Function ConfirmForecasts(ByVal lstOrders As List(Of Long), typConnection As IConnectionVars) As Boolean

        Try
            Dim bResult As Boolean


            For intCount As Integer = 0 To lstOrders.Count - 1
                bResult = ConfirmForecast(lstOrders(intCount), typConnection)

                If Not bResult Then
                    Exit For
                End If
            Next

            ConfirmForecasts = bResult


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ConfirmForecasts = False
        End Try


    End Function

    ''' <summary>
    ''' Uses the order passed in when given, otherwise loads its details. It then hands both the ID
    ''' and the order to clsPrintPurchaseOrder. An exception leaves the return value at its default
    ''' of False.
    ''' </summary>
    Public Shared Function PrintPurchaseOrderToPDF(ByVal lPurchaseOrderID As Long, ByVal sPdfOutputFolder As String, _
    sFilename As String, typConnection As IConnectionVars, Optional ByVal typPurchaseOrder As cls_PurchaseOrder = Nothing) As Boolean

        Dim bResult As Boolean = False
        Dim typClsPrintPurchaseOrder As clsPrintPurchaseOrder

        Try
            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, False)
            End If

            typClsPrintPurchaseOrder = New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)

            bResult = typClsPrintPurchaseOrder.PrintPurchaseOrderToPDF(lPurchaseOrderID, sPdfOutputFolder, sFilename, typConnection, typPurchaseOrder)
            GC.Collect()
            GC.Collect()



            PrintPurchaseOrderToPDF = bResult


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Totals QtyReceived for the given line and for lines whose OrigPurchaseOrderLineID points
    ''' back to it, together with the receipted-status and lExceptID filters. A zero ID returns 0
    ''' without querying.
    ''' </summary>
    Public Shared Function GetPurchaseOrderQuantityReceived(ByVal lOrigPurchaseOrderLineID As Long, ByVal lExceptID As Long, typConnection As IConnectionVars) As Decimal

        Dim dReturn As Decimal = 0

        Try

            Dim sSQL As String = ""
            Dim DS As DataSet
            Dim tRecords As TrueFalseErrorType

            If lOrigPurchaseOrderLineID = 0 Then
                Return 0
            End If

            sSQL = "SELECT SUM(QtyReceived) AS QtyReceived FROM PurchaseOrderLine "
            sSQL &= "INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= "WHERE PurchaseOrderLine.ID = " & lOrigPurchaseOrderLineID _
                & " OR PurchaseOrderLine.OrigPurchaseOrderLineID = " & lOrigPurchaseOrderLineID
            sSQL &= " AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ReturnTypes.NumField1, False)
            sSQL &= " AND PurchaseOrder.ID <> " & lExceptID
            DS = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check for records
            tRecords = typConnection.dbcConnector.DatasetIsEmpty(DS)

            If tRecords = TrueFalseErrorType.Error_Has_Occured Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf tRecords = TrueFalseErrorType.False_Result Then
                'No records
                'Do nothing just return zero
                Exit Try

            ElseIf tRecords = TrueFalseErrorType.True_Result Then

                ' SUM over no matching rows still returns one row holding NULL, so this check is
                ' what turns "nothing received" into 0.
                If Not IsDBNull(DS.Tables(0).Rows(0)("QtyReceived")) Then
                    dReturn = DS.Tables(0).Rows(0)("QtyReceived")
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetPurchaseOrderQuantityReceived = dReturn

    End Function

    ''' <summary>
    ''' Returns QtyOrdered of the line with this ID. A zero ID, no row, or an error all end with the
    ''' Decimal default of 0.
    ''' </summary>
    Public Shared Function GetOrigProductOrderedQty(ByVal lOrigPurchaseOrderLineID As Long, typConnection As IConnectionVars) As Decimal

        Try

            Dim sSQL As String = ""
            Dim DS As DataSet
            Dim tRecords As TrueFalseErrorType

            If lOrigPurchaseOrderLineID = 0 Then
                Return 0
            End If

            sSQL = "SELECT QtyOrdered FROM PurchaseOrderLine WHERE ID = " & lOrigPurchaseOrderLineID
            DS = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check for records
            tRecords = typConnection.dbcConnector.DatasetIsEmpty(DS)

            If tRecords = TrueFalseErrorType.Error_Has_Occured Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf tRecords = TrueFalseErrorType.False_Result Then
                'No records
                'Do nothing just return zero
                Exit Try

            ElseIf tRecords = TrueFalseErrorType.True_Result Then
                Return DS.Tables(0).Rows(0)("QtyOrdered")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Aggregates what earlier receipted orders sharing this OrderNo received, per UOM, cost, tax,
    ''' product, promotion and product group. Only an error returns Nothing; a query with no rows
    ''' still gives an empty DataView.
    ''' </summary>
    Public Shared Function GetOrigQtysReceived(sOrderNo As String, lCurrrentOrderID As Long, typConnection As IConnectionVars) As DataView

        GetOrigQtysReceived = Nothing
        Dim DS As DataSet
        Dim tRecords As TrueFalseErrorType
        Dim sSQL As String = ""

        Try

            sSQL = "SELECT SUM(PurchaseOrderLine.QtyReceived) AS QtyReceived "
            sSQL &= ", ProdAltUOM.UOMID  AS UOMID "
            sSQL &= ", PurchaseOrderLine.UnitCost "
            sSQL &= ", PurchaseOrderLine.TaxID "
            sSQL &= ", PurchaseOrderLine.ProductID "
            sSQL &= ", PurchaseOrderLine.PromotionPriceID "
            sSQL &= ", Product.ProductGroupID "

            ' A constant ID of 0 is added to every row, so no aggregated row carries a real line
            ' ID.
            sSQL &= ", 0 AS ID "

            sSQL &= " FROM PurchaseOrder "
            sSQL &= " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID "
            sSQL &= " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            sSQL &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = PurchaseOrderLine.ProductUOMID "

            sSQL &= " WHERE PurchaseOrder.OrderNo = " & typConnection.dbcConnector.Str2SQL(sOrderNo)
            sSQL &= " AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ReturnTypes.NumField1, False)
            ' Only orders with a lower ID than the current one count as earlier deliveries of the
            ' same order number.
            sSQL &= " AND PurchaseOrder.ID < " & lCurrrentOrderID
            sSQL &= " AND QtyReceived <> 0 "
            ' ProductUOMID is grouped on but not selected, so two lines with the same UOMID but
            ' different ProductUOMID come back as separate rows.
            sSQL &= " GROUP BY PurchaseOrderLine.ProductUOMID, ProdAltUOM.UOMID, PurchaseOrderLine.UnitCost"
            sSQL &= ", PurchaseOrderLine.TaxID, PurchaseOrderLine.ProductID, PurchaseOrderLine.PromotionPriceID, Product.ProductGroupID"

            DS = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check for records
            tRecords = typConnection.dbcConnector.DatasetIsEmpty(DS)

            If tRecords = TrueFalseErrorType.Error_Has_Occured Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                GetOrigQtysReceived = New DataView(DS.Tables(0))
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Looks for other orders flagged CostsNotUpdated that received any of this order's products
    ''' before this order's receipt date. It warns about the first such product and returns False;
    ''' it returns True when there are none. Errors and exceptions return False.
    ''' </summary>
    Public Shared Function CheckForCostsNotUpdatedInPreviousOrder(typPurchaseOrder As cls_PurchaseOrder, typConnection As IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            Dim DS As DataSet
            Dim bFirst As Boolean = True

            sSQL = "SELECT MIN(PurchaseOrder.ReceiptDate) AS ReceiptDate, PurchaseOrderLine.ProductID, Product.Code AS ProductCode "
            sSQL &= " FROM PurchaseOrderLine "
            sSQL &= " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            ' Convert.ToInt32(True) is 1, so this matches orders whose CostsNotUpdated flag is
            ' set.
            sSQL &= " WHERE PurchaseOrder.CostsNotUpdated = " & Convert.ToInt32(True)
            sSQL &= " AND PurchaseOrderLine.ProductID IN ("
            For Each typPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                If Not bFirst Then sSQL &= ","
                sSQL &= typPurchaseOrderLine.ProductID
                bFirst = False
            Next
            sSQL &= ") "
            sSQL &= " AND PurchaseOrder.ID <> " & typPurchaseOrder.ID
            ' Time of day is dropped, so only orders received on an earlier calendar day match,
            ' not ones from the same day.
            sSQL &= " AND PurchaseOrder.ReceiptDate < " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)
            sSQL &= " GROUP BY PurchaseOrderLine.ProductID, Product.Code "

            DS = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check for records
            Dim tRecords As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(DS)

            If tRecords = TrueFalseErrorType.Error_Has_Occured Then
                'Error

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False

            ElseIf tRecords = TrueFalseErrorType.False_Result Then
                'No records

            ElseIf tRecords = TrueFalseErrorType.True_Result Then

                For Each dr As DataRow In DS.Tables(0).Rows
                    ' MIN gives the earliest receipt date per product, and that date is what the
                    ' message shows. The method returns at the first product reported.
                    If Not IsDBNull(dr("ReceiptDate")) Then
                        'A previous order for this product had not been updated with the
                        'final costs and is now being re-activated
                        'You must first update the costs for the product '{0}' on PO '{1}'
                        typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrder_4", MsgBoxStyle.Exclamation, {dr("ProductCode").ToString, typConnection.mlpProcessor.FormatDate(dr("ReceiptDate"), "DATE_Short")})
                        Return False
                    End If
                Next

            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' For every batch detail on a batched line, finds the trolley whose SerialNo equals the
    ''' batch's SerialBatch, resets it to be available at the order's warehouse, and saves it. The
    ''' process stops with False as soon as a trolley is still out or awaiting a credit note.
    ''' </summary>
    Public Shared Function CreateTrolleyRecords(typPurchaseOrder As cls_PurchaseOrder, typConnection As IConnectionVars) As Boolean

        Dim objTrolleys As List(Of cls_Product)
        Dim bResult As Boolean = True

        Try

            Dim lTrolleyTypeID As Long
            Dim objClsDefaultValues As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' The trolley product type comes from the WMS_GEN_DEFAULTS default values; Val turns
            ' the returned value into a number.
            lTrolleyTypeID = Val(objClsDefaultValues.GetValue("TROLLEY_TYPE", EnumReturnValue.ID))

            objTrolleys = clsProduct.GetProductList(typConnection, "WHERE ProductTypeID = " & lTrolleyTypeID, False, True)

            'Loop through the purchase order lines and for each quantity create a new trolley record if not already
            ' created else return an error saying that the trolley already exists

            For Each typPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines.Where(Function(x) x.Batched).ToList

                ' Need to cater for when the same batched trolley is on more than one line from the same purchase order,
                'So loop through each batched line and create as many trolleys as required according to the qty of the batch
                For Each typPurchaseOrderBatchDetail As cls_PurchaseOrderBatchDetail In typPurchaseOrderLine.BatchDetailLines

                    Dim typTrolley As cls_WMS_Trolley = clsTrolley.GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(typPurchaseOrderBatchDetail.SerialBatch), typConnection)

                    ' A non-zero AddressID or a pending credit note is taken to mean the trolley
                    ' is still with a customer. Trolleys saved earlier in the loop are not undone
                    ' here.
                    If typTrolley.AddressID <> 0 Or typTrolley.RequiresCreditNote = 1 Then
                        'Trolley has not been returned
                        'Trolley {0} has not been returned. Please return the trolley using the Sales Return Process and then create the PO
                        typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrder_5", MsgBoxStyle.Exclamation, {typPurchaseOrderBatchDetail.SerialBatch})
                        Return False
                    End If

                    'Update the trolley record
                    typTrolley.SerialNo = typPurchaseOrderBatchDetail.SerialBatch
                    typTrolley.WarehouseID = typPurchaseOrder.WarehouseID
                    typTrolley.DebtorID = 0
                    typTrolley.ReceiverID = 0
                    typTrolley.AddressID = 0
                    typTrolley.ProductID = 0
                    typTrolley.Capacity = 0
                    typTrolley.CurrentLevel = 0
                    typTrolley.Active = YesNoType.Yes
                    typTrolley.SalesOrderID = 0
                    typTrolley.LastChecked = Now
                    typTrolley.RequiresCreditNote = 0
                    typTrolley.RequiresLastRead = 0
                    typTrolley.ReturnConsignmentID = 0
                    typTrolley.TrolleyProductID = typPurchaseOrderLine.ProductID

                    bResult = clsTrolley.SaveWMS_Trolley_InTxn(typTrolley, typConnection)

                Next

            Next

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Puts the order's lines back on the warehouse's on-order quantities (FcstOnOrderQty when
    ''' bIsForecast, else OnOrderQty) from the lines as saved now, the counterpart of
    ''' clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines; a sundry order puts nothing on
    ''' order. In the caller's open transaction. False on a failure.
    ''' </summary>
    Private Shared Function ReApplyCommittments(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bIsForecast As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.SundryOrder) Then Return True
            Return typConnection.dbcConnector.ExecTransaction(clsPurchaseOrderLine.GetSQL_OnOrderQty("+", typPurchaseOrder.ID, If(bIsForecast, "FcstOnOrderQty", "OnOrderQty")))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the order's auto-print instructions: the active instructions flagged IsAutoPrint for
    ''' its warehouse or for every warehouse (WarehouseID 0), in their sort order, print position 2
    ''' into _AutoPrintInstruction2 and the others into _AutoPrintInstruction1, one a line.
    ''' </summary>
    Public Shared Sub GetPurchaseOrder_AutoPrintInstructions(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars)
        Try
            typPurchaseOrder._AutoPrintInstruction1 = ""
            typPurchaseOrder._AutoPrintInstruction2 = ""
            Dim dtsInstructions As DataSet = typConnection.dbcConnector.GetDataSet(clsPurchaseOrderInstruction.GetSQL_PurchaseOrderInstruction(typConnection,
                " WHERE [Active] = 1 AND [IsAutoPrint] = " & CInt(YesNoType.Yes) & " AND [WarehouseID] IN (0, @WarehouseID) ORDER BY [Sorting], [ID] "), "Table", New Hashtable From {{"@WarehouseID", typPurchaseOrder.WarehouseID}})
            ' DatasetIsEmpty returning _False means rows exist, so only that case fills the text.
            ' An empty result leaves both instructions blank, and an error is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsInstructions)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For Each drInstruction As DataRow In dtsInstructions.Tables(0).Rows
                        ' Val of the text treats a blank or NULL PrintPosition as 0, so such rows
                        ' go to _AutoPrintInstruction1. Example: rows A (position 1), B (position
                        ' 2) and C (blank) give A and C on two lines in 1, and B in 2.
                        If Val(drInstruction("PrintPosition").ToString) = 2 Then
                            ' A line break is added only before the second and later entries, so
                            ' neither string starts or ends with one.
                            typPurchaseOrder._AutoPrintInstruction2 &= If(typPurchaseOrder._AutoPrintInstruction2 = "", "", vbCrLf) & drInstruction("Instruction").ToString
                        Else
                            typPurchaseOrder._AutoPrintInstruction1 &= If(typPurchaseOrder._AutoPrintInstruction1 = "", "", vbCrLf) & drInstruction("Instruction").ToString
                        End If
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
