Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Data.SqlClient
Imports CommonLibrary

Public Class clsSalesOrderAutoDespatch

#Region "Shared Declarations"

    Private Shared _typClientPref_WMSDefault As clsDefaultValueVar

#End Region

    Public Shared Function DespatchSalesOrder(ByVal lSalesOrderID As Long, ByVal bRemoveRecordlocks As Boolean, ByVal typConnection As IConnectionVars, ByRef bWasAbletoPick As Boolean) As Boolean
        Try
            Dim typSalesOrder As cls_SalesOrder
            Dim bAllowNegative As Boolean
            Dim sWho As String = ""
            Dim sSQL As String = ""

            'Get the Current SO Info
            typSalesOrder = clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)


            'Is SO Already Despatched
            If typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.eORDER_DESPATCHED, ReturnTypes.NumField1, False) Then
                ' An order that is already despatched returns True without touching locks or
                ' bWasAbletoPick.
                Return True
            Else
                'Get The Preference for whether we have to stop when NEGATIVES happen
                If _typClientPref_WMSDefault Is Nothing Then
                    ' The preference is cached in a shared field on first use and reused for
                    ' every later call and connection in the process, so changes are not seen
                    ' until restart.
                    _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
                End If

                bAllowNegative = (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection))

                'If ok to override record lock then remove the record lock 
                If bRemoveRecordlocks = True Then
                    ' This removes the sales-order lock for this order whoever holds it.
                    sSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.eSALES_ORDER, ReturnTypes.NumField1, False)
                    sSQL = sSQL & " AND ReferenceID = " & lSalesOrderID
                    typConnection.dbcConnector.ExecSQL(sSQL)
                Else
                    'Record Lock Check
                    Dim eCheck As eRecordLockType = eRecordLockType.eSALES_ORDER
                    ' Any result other than eFalse, whether locked or an error, aborts. sWho
                    ' names the lock holder as returned by CheckLock.
                    If clsRecordLock.CheckLock(eCheck, lSalesOrderID, False, typConnection, sWho, "", 0) <> TrueFalseErrorType.eFalse Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_1", MsgBoxStyle.Exclamation, {typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo, sWho})
                        Return False
                    End If
                End If

                'Auto Generate the PICK for the Sales Order
                If AutoGeneratePick(typSalesOrder, False, typConnection) = True Then
                    ' This is set before the save, so it stays True even if UpdateSalesOrder
                    ' fails. It is never set to False here, so the caller must initialise it.
                    bWasAbletoPick = True
                    ' This overrides the AWAITING_DESPATCH status that AutoGeneratePick just
                    ' set.
                    typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.eORDER_DESPATCHED, ReturnTypes.NumField1, False)
                    typSalesOrder.DespatchDate = Now
                    Return clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegative, typConnection, False, False, Nothing, Nothing, False)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached when the pick fails or an exception was handled.
        Return False

    End Function

    Public Shared Function DespatchSalesOrder_FromPurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bRemoveRecordlocks As Boolean, ByVal typConnection As IConnectionVars, ByRef bWasAbletoPick As Boolean) As Boolean
        Try
            Dim typSalesOrder As cls_SalesOrder
            Dim bAllowNegative As Boolean
            Dim sWho As String = ""
            Dim sSQL As String = ""


            'no sales order to despatch
            If typPurchaseOrder.SalesOrderID = 0 Then
                Return True
            End If

            'Get the Current SO Info
            typSalesOrder = clsSalesOrder.GetSalesOrderDetail(typPurchaseOrder.SalesOrderID, typConnection)


            'Is SO Already Despatched
            If typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.eORDER_DESPATCHED, ReturnTypes.NumField1, False) Then
                Return True
            Else
                'Get The Preference for whether we have to stop when NEGATIVES happen
                If _typClientPref_WMSDefault Is Nothing Then
                    _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
                End If

                bAllowNegative = (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection))

                'If ok to override record lock then remove the record lock 
                If bRemoveRecordlocks = True Then
                    sSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.eSALES_ORDER, ReturnTypes.NumField1, False)
                    sSQL = sSQL & " AND ReferenceID = " & typPurchaseOrder.SalesOrderID
                    typConnection.dbcConnector.ExecSQL(sSQL)
                Else
                    'Record Lock Check
                    Dim eCheck As eRecordLockType = eRecordLockType.eSALES_ORDER
                    If clsRecordLock.CheckLock(eCheck, typPurchaseOrder.SalesOrderID, False, typConnection, sWho, "", 0) <> TrueFalseErrorType.eFalse Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_1", MsgBoxStyle.Exclamation, {typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo, sWho})
                        Return False
                    End If
                End If

                'Auto Generate the PICK for the Sales Order
                If AutoGeneratePick_FromPurchaseOrder(typSalesOrder, typPurchaseOrder, False, typConnection) = True Then
                    bWasAbletoPick = True
                    typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.eORDER_DESPATCHED, ReturnTypes.NumField1, False)
                    typSalesOrder.DespatchDate = Now

                    Return clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegative, typConnection, False, True, Nothing, Nothing, False)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' This loads the order, picks and saves it with the status left at AWAITING_DESPATCH. It
    ''' returns False if the pick fails, through Exit Function with bOK still False.
    ''' </summary>
    Public Shared Function GenerateSalesOrderPick(ByVal lSalesOrderID As Long, ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim typSalesOrder As cls_SalesOrder
            Dim bNegativesOK As Boolean

            ' Get the sales order header and line information
            typSalesOrder = clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)

            'Make sure we can actually create a pick for everything on the order.
            If AutoGeneratePick(typSalesOrder, bRequirePackage, typConnection) = False Then
                'we get a message from the function if it can't be done, so just leave now here
                Exit Function
            End If

            'Get the Preference for whether we allow negatives on a order
            If _typClientPref_WMSDefault Is Nothing Then
                _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If

            If CLng(Val(_typClientPref_WMSDefault.GetValue("ALLOW_NEGATIVE", EnumReturnValue.eValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.eYES, ReturnTypes.ID) Then
                'we can allow negatives
                bNegativesOK = True
            Else
                'we cannot allow negatives
                bNegativesOK = False
            End If

            'if we get here the order can be completed so we commit the change and let the user work further on it
            bOK = clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, False, False, bNegativesOK, typConnection, False, False, Nothing, Nothing, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function


    ''' <summary>
    ''' Picks into the given object only. Nothing is saved, so the caller must call
    ''' UpdateSalesOrder.
    ''' </summary>
    Public Shared Function GenerateSalesOrderPick(ByVal typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try


            'Make sure we can actually create a pick for everything on the order.
            If AutoGeneratePick(typSalesOrder, bRequirePackage, typConnection) = False Then
                'we get a message from the function if it can't be done, so just leave now here
            Else
                bOK = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function


    ''' <summary>
    ''' performs the pick generation for the given sales order with no user interaction
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="bRequirePackage"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AutoGeneratePick(ByRef typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        Dim bOK As Boolean = False

        Try
            Dim bAllowNegative As Boolean

            If _typClientPref_WMSDefault Is Nothing Then
                _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If

            bAllowNegative = (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection))

            With typSalesOrder
                .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.eAWAITING_DESPATCH, typConnection)
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                'create a new list which will contain the replaced package lines, this is needed to avoid enumeration exceptions
                Dim lstSalesOrderPackages As New List(Of cls_SalesOrderPackage)
                lstSalesOrderPackages.AddRange(lstSalesOrderPackages)

                'Now import the data into the Sales Order Line.
                For iCounter As Integer = 0 To .SalesOrderLines.Length - 1
                    With .SalesOrderLines(iCounter)

                        'if we didn't shipped anything then use the order qty
                        .QtyShipped = If(.QtyShipped = 0, .QtyOrdered, .QtyShipped)
                        .SOHQtyShipped = If(.SOHQtyShipped = 0, .SOHQtyOrdered, .SOHQtyShipped)
                        ' The back order is cleared because the whole shipped quantity is to
                        ' be picked now.
                        .BackOrderQty = 0

                        ' populate the line with the matching pick bins
                        If PopulateLine(lstSalesOrderPackages, iCounter, typSalesOrder, bRequirePackage, typConnection, bAllowNegative) = False Then
                            'we cannot insert any other pick in the line, so leave this method
                            Exit Function
                        End If
                    End With
                Next

                'after the loop pick detail's are all OK, they can be added to the order
                .PackageLines.Clear()
                .PackageLines.AddRange(lstSalesOrderPackages)

            End With

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' performs the pick generation for the given sales order with no user interaction
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="bRequirePackage"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AutoGeneratePick_FromPurchaseOrder(ByRef typSalesOrder As cls_SalesOrder,
                                                 ByRef typPurchaseOrder As cls_PurchaseOrder,
                                                 ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        Dim bOK As Boolean = False
        Try
            ' This relies on the shared preference already being loaded.
            ' DespatchSalesOrder_FromPurchaseOrder loads it before calling here.
            Dim bAllowNegative As Boolean = (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection))
            Dim typNewPOL As cls_PurchaseOrderLine
            Dim typSOBD As New cls_SalesOrderBatchDetail

            Dim dvPOBD As DataView = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")

            ' A view that exists but has no rows does not stop the run. Linked lines then get
            ' QtyShipped 0.
            If dvPOBD Is Nothing OrElse dvPOBD.Table Is Nothing Then
                'exit out nothing got posted
                Return False
            End If

            With typSalesOrder
                .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.eAWAITING_DESPATCH, typConnection)
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                ' The purchase-order path builds no package lines, so the order ends with
                ' none.
                .PackageLines.Clear()

                'Now import the data into the Sales Order Line.
                For iCounter As Integer = 0 To .SalesOrderLines.Length - 1
                    With .SalesOrderLines(iCounter)
                        .QtyShipped = .QtyOrdered
                        .SOHQtyShipped = .SOHQtyOrdered
                        .BackOrderQty = 0
                        .BatchDetailLines.Clear()

                        ' The line was never linked to a purchase order, so it ships nothing.
                        If .PurchaseOrderLineID = 0 Then
                            'created before SO linkage - no PO receipted - remove the PURCHASED TO SIZE
                            .QtyShipped = 0

                        ElseIf Not (.NonInventory = YesNoType.eYES Or ._NonInventory = YesNoType.eYES) Then
                            'Linked to a PO
                            'Get the qty received against the SO and build the SOBD lines from there
                            typNewPOL = clsPurchaseOrderLine.GetPurchaseOrderLine(.PurchaseOrderLineID, False, typConnection)
                            ' The shared view is narrowed to this line's receipts.
                            ' Populate_PurchaseOrderBatchDetail reads by index within the
                            ' filtered view.
                            dvPOBD.RowFilter = "PurchaseOrderLineID = " & .PurchaseOrderLineID

                            Dim iii As Integer = 0
                            typNewPOL.BatchDetailLines.Clear()
                            For iii = 0 To dvPOBD.Count - 1
                                typNewPOL.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dvPOBD, typConnection, iii))
                            Next

                            ' The line ships what was received on the purchase order, not what
                            ' was ordered. For example, ordered 10 and received 8 ships 8.
                            .QtyShipped = typNewPOL.QtyReceived

                            If .QtyShipped <> 0 Then
                                .SOHQtyShipped = typNewPOL.SOHQtyReceived


                                'get the qty of each batch and integrate the SOBD for the line
                                For Each typPOBD As cls_PurchaseOrderBatchDetail In typNewPOL.BatchDetailLines
                                    typSOBD = New cls_SalesOrderBatchDetail
                                    With typSOBD
                                        ' ID 0 marks a new batch detail record.
                                        .ID = 0
                                        .SalesOrderID = typSalesOrder.SalesOrderLines(iCounter).SalesOrderID
                                        .ProductID = typSalesOrder.SalesOrderLines(iCounter).ProductID
                                        .SerialBatch = typPOBD.SerialBatch
                                        .SerialBatchID = 0
                                        .GradeID = typPOBD.GradeID
                                        .MfgDate = typPOBD.MfgDate
                                        .UseByDate = typPOBD.UseByDate
                                        .ProductID = typNewPOL.ProductID
                                        .ProdWHBatchBinID = 0

                                        .QtyOrdered = typPOBD.QtyOrdered
                                        .QtyShipped = typPOBD.QtyReceived
                                        .SOHQtyOrdered = typPOBD.SOHQtyOrdered
                                        .SOHQtyShipped = typPOBD.SOHQtyReceived

                                        ._BinLocationID = typPOBD.BinLocationID
                                        ' The bin row is resolved from product, order
                                        ' warehouse, bin, grade, batch and dates.
                                        .ProdWHBatchBinID = clsProductWarehouseBatchBin.GetProdWHBatchBin(.ProductID, typSalesOrder.WarehouseID, ._BinLocationID, .GradeID, .SerialBatch, .MfgDate, .UseByDate, typConnection).ID
                                        clsCommonFunctions.DebugWriteline("pick_fromPurchaseOrder(210) prodWhBatchBinID " & .ProdWHBatchBinID)
                                    End With
                                    typSalesOrder.SalesOrderLines(iCounter).BatchDetailLines.Add(typSOBD)
                                Next


                            End If
                        End If

                    End With
                Next

            End With

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Collects the package ID of every entry in the list, not just one line. Duplicates are
    ''' kept, and an exception yields an empty list.
    ''' </summary>
    Private Shared Function GetExistingPackageID(ByRef lstSalesOrderPackages As List(Of cls_SalesOrderPackage), typConnection As IConnectionVars) As List(Of Long)
        Dim arlPackages As New List(Of Long)
        Try
            Dim alPackages As New List(Of Long)
            ' get a list of packages already assigned on this line
            For Each typSalesOrderPackage As cls_SalesOrderPackage In lstSalesOrderPackages
                alPackages.Add(typSalesOrderPackage.PackageID)
            Next
            arlPackages = alPackages

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arlPackages
    End Function

    ''' <summary>
    ''' Gets a dataview containing the reservations that the given sales order makes against prodwharehousebatchbins.
    ''' This is used to match reserved stock against that which is available, giving the true available stock.
    ''' </summary>
    ''' <param name="typSalesOrder">
    ''' The sales order to consider
    ''' </param>
    ''' <param name="typConnection">
    ''' the open database connection
    ''' </param>
    ''' <returns>
    ''' a view containing reservations for the Sales Order for the various product warehouse batch bins the sales order reserves
    ''' </returns>
    ''' <remarks></remarks>
    Private Shared Function PopulateReservations(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As DataView

        Dim dvReservations As New DataView
        Try

            Dim dtrRow As DataRow
            ' Initialise the reservations view to receive rows.
            dvReservations = clsSalesOrderPickBin.InitialiseReservationsView(typConnection)

            ' Populate the reservations view.
            For Each typSalesOrderLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines

                For Each typBatch As cls_SalesOrderBatchDetail In typSalesOrderLine.BatchDetailLines

                    dtrRow = dvReservations.Table.NewRow
                    ' Current and original bin, package and SOH quantity are both carried for
                    ' each batch detail.
                    dtrRow.Item("ProdWHBatchBinID") = typBatch.ProdWHBatchBinID
                    dtrRow.Item("PackageID") = typBatch.PackageID
                    dtrRow.Item("SOHQtyShipped") = typBatch.SOHQtyShipped
                    dtrRow.Item("OrigProdWHBatchBinID") = typBatch._OrigProdWHBatchBinID
                    dtrRow.Item("OrigPackageID") = typBatch._OrigPackageID
                    dtrRow.Item("OrigSOHQtyShipped") = typBatch._OrigSOHQtyShipped

                    dvReservations.Table.Rows.Add(dtrRow)

                Next

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the view (even if no rows were processed.
        Return dvReservations

    End Function


    Private Shared Function PopulateLine(ByRef lstSalesOrderPackages As List(Of cls_SalesOrderPackage), ByVal iSalesOrderLineIndex As Integer, ByRef typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bPickNegative As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim arlPackages As New List(Of Long)
            Dim dsPickBins As DataSet
            Dim dvPickBins As DataView
            Dim decAvailUnpickedQty As Decimal
            Dim typLine As cls_SalesOrderLine

            With typSalesOrder.SalesOrderLines(iSalesOrderLineIndex)
                typLine = typSalesOrder.SalesOrderLines(iSalesOrderLineIndex)
                'we will add the bin and stock level for each stock back to the pick/autofill view for further use
                'their is a link back to the SO line so we can work out if the pick fully satisfies the line

                'no need to read pick bins for non inventory items
                If .NonInventory = YesNoType.eYES Or ._NonInventory = YesNoType.eYES Then
                    Return True
                End If

                'this is our stock quantity available to pick, free of reservations as we already have reservations in context. This gives us the actual free stock
                decAvailUnpickedQty = .SOHQtyShipped

                'the list of batches
                Dim lstBatches As New List(Of cls_SalesOrderBatchDetail)

                ' First handle any lines which have batches with serials/batches
                For iCounter As Integer = 0 To .BatchDetailLines.Count - 1

                    'Get the current picks/reservations
                    dvPickBins = PopulateReservations(typSalesOrder, typConnection)

                    'Get the packageID's added against the current line for adding / subtracting stock from quantity available 
                    arlPackages = GetExistingPackageID(lstSalesOrderPackages, typConnection)

                    dsPickBins = clsSalesOrderPickBin.GetPickBins(
                        typSalesOrder.OrderDate,
                        arlPackages,
                        .ProductID,
                        .QtyShipped,
                        .WarehouseID,
                        dvPickBins,
                        typConnection,
                        .BatchDetailLines(iCounter).SerialBatchID,
                        bRequirePackage,
                        bPickNegative,
                        -1, -1, False, False, 0, False, False, 0)

                    ' With no pick bins the line fails at once. The default-bin fallback
                    ' further down is only reached when GetPickBins returned rows.
                    If typConnection.dbcConnector.DatasetIsEmpty(dsPickBins) = TrueFalseErrorType.eTrue Then
                        Return False
                    End If

                    Dim newLineBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dsPickBins.Tables(0)),
                        .SOHQtyShipped, bRequirePackage, ._UOMConvQty, .ID, typConnection, .BatchDetailLines(iCounter), bPickNegative)

                    ' Packages are added to the shared list even if this line later fails.
                    ' AutoGeneratePick only applies that list to the order after every line
                    ' succeeds.
                    lstSalesOrderPackages.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, newLineBatchDetails, typConnection))

                    ' Put the pick bins into the result list
                    lstBatches.AddRange(newLineBatchDetails)

                Next

                'Then handle any lines where batches are not specified
                If TotalLineShippedEqualToTotalBatchShipped(lstBatches, .QtyShipped, typConnection) = False Then

                    'Get the current picks/reservations
                    dvPickBins = PopulateReservations(typSalesOrder, typConnection)

                    ' Get a packageID's added against the current line for adding / subtracting stock from quantity available 
                    arlPackages = GetExistingPackageID(lstSalesOrderPackages, typConnection)

                    dsPickBins = clsSalesOrderPickBin.GetPickBins(
                        typSalesOrder.OrderDate,
                        arlPackages,
                        .ProductID,
                        .SOHQtyShipped,
                        .WarehouseID,
                        dvPickBins,
                        typConnection,
                        0,
                        bRequirePackage,
                        bPickNegative,
                        -1, -1, False, False, 0, False, False, 0)

                    If typConnection.dbcConnector.DatasetIsEmpty(dsPickBins) = TrueFalseErrorType.eTrue Then
                        Return False
                    End If

                    Dim newLineBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dsPickBins.Tables(0)),
                        .SOHQtyShipped, bRequirePackage, ._UOMConvQty, .ID, typConnection, Nothing, bPickNegative)

                    lstSalesOrderPackages.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, newLineBatchDetails, typConnection))

                    ' Put the pick bins into the result list

                    If TotalLineShippedEqualToTotalBatchShipped(newLineBatchDetails, .QtyShipped, typConnection) = False Then
                        'Pick From Default Bin IF POSSIBLE
                        'IF Permitted by Preferences
                        'IF SO BIN DESPATCH LOCATION IS NOT NULL
                        'IF SO LINE BIN LOCATION IS NOT NULL USE THAT
                        'OTHERWISE USE THE DEFAULT LOCATION FROM PRODUCT PLANT TABLE
                        'IF THERE IS A RECORD FOR THE PRODUCT FOR THAT BIN LOCATION THEN THAT IS OK



                        If (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)) Then

                            Dim typProdWH As cls_WMS_ProdWH
                            ' If either the line bin or the order despatch location is zero,
                            ' the line bin is replaced with the product-warehouse default
                            ' before the fallback pick is made.
                            If typSalesOrder.SalesOrderLines(iSalesOrderLineIndex)._BinLocationID = 0 _
                            Or typSalesOrder._WarehouseDespatchLocationID = 0 Then

                                typProdWH = clsProductWarehouse.GetWMS_ProdWH(typSalesOrder.WarehouseID, -1, typLine.ProductID, typConnection)
                                typSalesOrder.SalesOrderLines(iSalesOrderLineIndex)._BinLocationID = typProdWH.BinLocationID
                            End If

                            ' This adds one detail for the shortfall against the line or
                            ' default bin.
                            newLineBatchDetails.AddRange(AddPickFromDefaultBin(typSalesOrder, typSalesOrder.SalesOrderLines(iSalesOrderLineIndex), newLineBatchDetails, typConnection))
                        End If
                    End If

                    lstBatches.AddRange(newLineBatchDetails)
                End If

                'If we managed to process the line completely then we can add the generated pick to the line
                If TotalLineShippedEqualToTotalBatchShipped(lstBatches, .QtyShipped, typConnection) = True Then
                    .BatchDetailLines = lstBatches
                    bOK = True
                    clsCommonFunctions.DebugWriteline("OK to Pick SO/Product:" & typSalesOrder.OrderNo & " " & ._ProductCode)
                Else
                    clsCommonFunctions.DebugWriteline("Cannot Pick SO/Product:" & typSalesOrder.OrderNo & " " & ._ProductCode)

                    Exit Function 'one of the bins has not been populated
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function


    Public Shared Function AutoPickLine(ByVal typLine As cls_SalesOrderLine, ByVal typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bPickNegative As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim arlPackages As New List(Of Long)

            If _typClientPref_WMSDefault Is Nothing Then
                _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If

            Dim dsPickBins As DataSet
            Dim dvPickBins As DataView
            Dim decAvailUnpickedQty As Decimal

            With typLine
                'we will add the bin and stock level for each stock back to the pick/autofill view for further use
                'their is a link back to the SO line so we can work out if the pick fully satisfies the line

                'no need to read pick bins for non inventory items
                If .NonInventory = YesNoType.eYES Or ._NonInventory = YesNoType.eYES Then
                    Return True
                End If

                'this is our stock quantity available to pick, free of reservations as we already have reservations in context. This gives us the actual free stock
                decAvailUnpickedQty = .SOHQtyShipped

                'the list of batches
                Dim lstBatches As New List(Of cls_SalesOrderBatchDetail)

                ' First handle any lines which have batches with serials/batches
                For iCounter As Integer = 0 To .BatchDetailLines.Count - 1

                    'Get the current picks/reservations
                    dvPickBins = PopulateReservations(typSalesOrder, typConnection)

                    'Get the packageID's added against the current line for adding / subtracting stock from quantity available 
                    arlPackages = GetExistingPackageID(typSalesOrder.PackageLines, typConnection)

                    dsPickBins = clsSalesOrderPickBin.GetPickBins(
                        typSalesOrder.OrderDate,
                        arlPackages,
                        .ProductID,
                        .QtyShipped,
                        .WarehouseID,
                        dvPickBins,
                        typConnection,
                        .BatchDetailLines(iCounter).SerialBatchID,
                        bRequirePackage,
                        bPickNegative,
                        -1, -1, False, False, 0, False, False, 0)

                    If typConnection.dbcConnector.DatasetIsEmpty(dsPickBins) = TrueFalseErrorType.eTrue Then
                        Return False
                    End If

                    Dim newLineBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dsPickBins.Tables(0)),
                        .SOHQtyShipped, bRequirePackage, ._UOMConvQty, .ID, typConnection, .BatchDetailLines(iCounter), bPickNegative)

                    ' Unlike PopulateLine, packages go straight onto the order here. They stay
                    ' there even if this line fails afterwards.
                    typSalesOrder.PackageLines.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, newLineBatchDetails, typConnection))
                    ' Put the pick bins into the result list
                    lstBatches.AddRange(newLineBatchDetails)

                Next

                'Then handle any lines where batches are not specified
                If TotalLineShippedEqualToTotalBatchShipped(lstBatches, .QtyShipped, typConnection) = False Then

                    'Get the current picks/reservations
                    dvPickBins = PopulateReservations(typSalesOrder, typConnection)

                    'Get the packageID's added against the current line for adding / subtracting stock from quantity available 
                    arlPackages = GetExistingPackageID(typSalesOrder.PackageLines, typConnection)

                    dsPickBins = clsSalesOrderPickBin.GetPickBins(
                        typSalesOrder.OrderDate,
                        arlPackages,
                        .ProductID,
                        .SOHQtyShipped,
                        .WarehouseID,
                        dvPickBins,
                        typConnection,
                        0,
                        bRequirePackage,
                        bPickNegative,
                        -1, -1, False, False, 0, False, False, 0)


                    If typConnection.dbcConnector.DatasetIsEmpty(dsPickBins) = TrueFalseErrorType.eTrue Then
                        Return False
                    End If

                    Dim newLineBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dsPickBins.Tables(0)),
                        .SOHQtyShipped, bRequirePackage, ._UOMConvQty, .ID, typConnection, Nothing, bPickNegative)

                    typSalesOrder.PackageLines.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, newLineBatchDetails, typConnection))

                    ' Put the pick bins into the result list

                    If TotalLineShippedEqualToTotalBatchShipped(newLineBatchDetails, .QtyShipped, typConnection) = False Then
                        'Pick From Default Bin IF POSSIBLE
                        'IF Permitted by Preferences
                        'IF SO BIN DESPATCH LOCATION IS NOT NULL
                        'IF SO LINE BIN LOCATION IS NOT NULL USE THAT
                        'OTHERWISE USE THE DEFAULT LOCATION FROM PRODUCT PLANT TABLE
                        'IF THERE IS A RECORD FOR THE PRODUCT FOR THAT BIN LOCATION THEN THAT IS OK



                        If (_typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)) Then
                            ' No default-location substitution is done here, unlike
                            ' PopulateLine. The line's own bin, or the order's despatch
                            ' location, is used as it stands.
                            newLineBatchDetails.AddRange(AddPickFromDefaultBin(typSalesOrder, typLine, newLineBatchDetails, typConnection))
                        End If
                    End If

                    lstBatches.AddRange(newLineBatchDetails)
                End If

                'If we managed to process the line completely then we can add the generated pick to the line
                If TotalLineShippedEqualToTotalBatchShipped(lstBatches, .QtyShipped, typConnection) = True Then
                    .BatchDetailLines = lstBatches
                    bOK = True
                    clsCommonFunctions.DebugWriteline("OK to Pick SO/Product:" & typSalesOrder.OrderNo & " " & ._ProductCode)
                Else
                    clsCommonFunctions.DebugWriteline("Cannot Pick SO/Product:" & typSalesOrder.OrderNo & " " & ._ProductCode)

                    Exit Function 'one of the bins has not been populated
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    'ALLOW NEGATIVES IS IMPLIED, AS PREFERENCE SET AT STARTUP
    Private Shared Function AddPickFromDefaultBin(
                                          ByVal typSalesOrder As cls_SalesOrder,
                                          ByVal typLine As cls_SalesOrderLine,
                                          ByVal lstBatches As List(Of cls_SalesOrderBatchDetail),
                                          ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderBatchDetail)

        Dim arrBatches As New List(Of cls_SalesOrderBatchDetail)

        Try
            Dim typBatchDetail As New cls_SalesOrderBatchDetail
            Dim decQtyAvail As Decimal
            ' The shortfall is the line quantity less what existing details for this line
            ' already ship. For example, a line of 10 with details totalling 6 gives 4.
            decQtyAvail = typLine.QtyShipped
            For Each typExistingBatch As cls_SalesOrderBatchDetail In lstBatches
                If typExistingBatch.SalesOrderLineID = typLine.ID Then
                    decQtyAvail -= typExistingBatch.QtyShipped
                End If
            Next

            Dim lngDespatchLocationID As Long
            Dim lngProdWHBatchBinID As Long


            ' The line's bin is preferred. The order's despatch location is used only when the
            ' line has none.
            lngDespatchLocationID = typLine._BinLocationID
            If lngDespatchLocationID = 0 _
            Then lngDespatchLocationID = typSalesOrder._WarehouseDespatchLocationID

            lngProdWHBatchBinID = clsProductWarehouseBatchBin.GetProdWHBatchBin(typLine.ProductID, typLine.WarehouseID, lngDespatchLocationID, typConnection).ID
            If lngProdWHBatchBinID = 0 Then
                'IF none exists need to generate one - this is just a record in ProductWarehouseBatchBin
                lngProdWHBatchBinID = clsProductWarehouseBatchBin.CreateDefaultEntry(typLine.ProductID, typLine.WarehouseID, typLine._BinLocationID, -1, typConnection)

            End If

            ' If no bin row exists or could be created, the user is warned and an empty list
            ' is returned. The line total check then fails.
            If lngProdWHBatchBinID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_57", MsgBoxStyle.Exclamation)
                Return arrBatches
            End If

            typBatchDetail._BinLocationID = typLine._BinLocationID
            typBatchDetail.ProdWHBatchBinID = lngProdWHBatchBinID
            typBatchDetail.SalesOrderID = typSalesOrder.ID
            typBatchDetail.SalesOrderLineID = typLine.ID
            typBatchDetail.QtyShipped = decQtyAvail
            arrBatches.Add(typBatchDetail)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arrBatches

    End Function

    ' Get a list of sales order packages from the passed batch details.
    Private Shared Function GetSalesOrderPackageFromBatchDetail(ByVal lSalesOrderID As Long, ByVal lstSalesOrderBatchDetail As List(Of cls_SalesOrderBatchDetail), ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderPackage)
        Dim arrSalesOrderPackage As New List(Of cls_SalesOrderPackage)
        Try
            Dim lstNewSalesOrderPackages As New List(Of cls_SalesOrderPackage)

            For Each typSalesOrderBatchDetail As cls_SalesOrderBatchDetail In lstSalesOrderBatchDetail
                ' Only positive package IDs become package lines, one per detail, with
                ' duplicates not merged.
                If typSalesOrderBatchDetail.PackageID > 0 Then
                    lstNewSalesOrderPackages.Add(GetSalesOrderPackage(lSalesOrderID, typSalesOrderBatchDetail.PackageID, typConnection))
                End If
            Next
            arrSalesOrderPackage = lstNewSalesOrderPackages
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return arrSalesOrderPackage
    End Function

    ''' <summary>
    '''  Function to check whether Total Qty on Batches equals Total Qty on Line
    ''' </summary>
    ''' <param name="lstNewSalesOrderLineBatchDetails">
    ''' List Of cls_SalesOrderBatchDetail
    ''' </param>
    ''' <param name="decSalesOrderLine_QtyShipped">
    ''' Qty Shipped on the Line before update
    ''' </param>
    ''' <returns> Boolean </returns>
    ''' <remarks></remarks>
    Private Shared Function TotalLineShippedEqualToTotalBatchShipped(
                        ByVal lstNewSalesOrderLineBatchDetails As List(Of cls_SalesOrderBatchDetail),
                        ByVal decSalesOrderLine_QtyShipped As Decimal,
                        ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            Dim decTotalBatchQtyShipped As Decimal = 0

            For Each typSalesOrderLineBatchDetail As cls_SalesOrderBatchDetail In lstNewSalesOrderLineBatchDetails
                decTotalBatchQtyShipped += typSalesOrderLineBatchDetail.QtyShipped
            Next

            ' Both totals go through the same rounding before the exact comparison, because
            ' per-batch QtyShipped values are each rounded. For example, three batches of
            ' 0.333333 sum to 0.999999 against a line quantity of 1. An empty list totals 0,
            ' so a line with QtyShipped 0 counts as complete.
            decSalesOrderLine_QtyShipped = gcmlFunction.RoundNumber(decSalesOrderLine_QtyShipped, -1)
            decTotalBatchQtyShipped = gcmlFunction.RoundNumber(decTotalBatchQtyShipped, -1)
            'return true if batch total on pick bins matches qty to pick on line
            bOK = decSalesOrderLine_QtyShipped = decTotalBatchQtyShipped

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function


    ''' <summary>
    ''' Function to process the Pick Bin details and get the Batch Detail list of data
    ''' </summary>
    ''' <param name="dtvPickBins">
    ''' Data view of available Pick Bins for the current Product Warehouse, should be a sorted view to get the stock in required pick order
    ''' </param>
    ''' <param name="decSOHQtyShipped">
    ''' Selected Qty need on the Pick Bins
    ''' </param>
    ''' <param name="bRequirePackage">
    ''' Boolean True If package is required
    ''' </param>
    ''' <param name="decConversionQty">
    ''' Conversion Qty from Order to Stock UOM
    ''' </param>
    ''' <param name="lSalesOrderLineID">
    ''' Sales Order Line ID
    ''' </param>
    ''' <param name="typConnection">
    ''' typConnection As IConnectionVars
    ''' </param>
    ''' <returns>
    ''' List Of cls_SalesOrderBatchDetail
    ''' </returns>
    ''' <remarks>
    ''' PRODUCT WAREHOUSE BUSINESS UNIT
    '''  Added two columns SOHQtyAvailable and QtyAvailable
    ''' </remarks>
    Private Shared Function GetLineBatchDetails(
                    ByVal dtvPickBins As DataView,
                    ByVal decSOHQtyShipped As Decimal,
                    ByVal bRequirePackage As Boolean,
                    ByVal decConversionQty As Decimal,
                    ByVal lSalesOrderLineID As Long,
                    ByVal typConnection As IConnectionVars,
                    Optional ByVal typExistingSalesOrderBatchDetail As cls_SalesOrderBatchDetail = Nothing,
                    Optional bCanPickNegative As Boolean = False) As List(Of cls_SalesOrderBatchDetail)
        '# PRODUCT WAREHOUSE BUSINESS UNIT
        Dim lstSalesOrderBatchdetail As New List(Of cls_SalesOrderBatchDetail)

        Try
            Dim dtvCurrent As DataView = dtvPickBins
            Dim decTotalQtyAvailable As Decimal

            Dim lstAutofillDetail As New List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail)
            Dim typPickBinDetail As clsSalesOrderAutoFillShippedQty.cls_PickBinDetail
            Dim typAutofillShippedQty As New clsSalesOrderAutoFillShippedQty
            Dim lstSelectedPickBins As List(Of List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail))

            Dim decQtyRemaining As Decimal = decSOHQtyShipped

            'ASSIGN THE BATCH LEVEL DATA 
            For iCount As Integer = 0 To dtvCurrent.Count - 1


                ' Free stock in a bin is its stock on hand less what is already reserved
                ' against it. For example, SOHQty 10 and ReservedQty 4 give 6 available.
                decTotalQtyAvailable = Val(dtvCurrent(iCount)("SOHQty").ToString)

                decTotalQtyAvailable -= Val(dtvCurrent(iCount)("ReservedQty").ToString)

                typPickBinDetail = New clsSalesOrderAutoFillShippedQty.cls_PickBinDetail
                typPickBinDetail.Index = iCount
                typPickBinDetail.AvailableQty = decTotalQtyAvailable

                lstAutofillDetail.Add(typPickBinDetail)


                ' With packages required, the loop above only records each row's available
                ' quantity. The rows to use are then chosen as a combination by the autofill
                ' below, and only its first result is used.
                If bRequirePackage = False Then

                    Dim typSalesOrderBatchDetail As New cls_SalesOrderBatchDetail

                    'POPULATE BATCH ROW DATA FROM DTV 

                    PopulateBatchRowData(typSalesOrderBatchDetail, dtvPickBins(iCount), lSalesOrderLineID, typConnection)

                    ' Bins are filled greedily in the view's order, so the sort of the
                    ' pick-bin view decides which stock goes first. For example, a need of 15
                    ' over bins with 6 and 10 free takes 6 from the first bin, leaves 9
                    ' remaining, then takes 9 from the second. A bin with nothing free still
                    ' produces a detail row, with SOHQtyShipped left as initialised.
                    If decTotalQtyAvailable >= decQtyRemaining Then
                        typSalesOrderBatchDetail.SOHQtyShipped = decQtyRemaining
                        decQtyRemaining = 0
                    ElseIf decTotalQtyAvailable > 0 Then
                        typSalesOrderBatchDetail.SOHQtyShipped = decTotalQtyAvailable
                        decQtyRemaining -= decTotalQtyAvailable
                    End If



                    'Added to pick negative on top pick bin
                    If bCanPickNegative And iCount = dtvCurrent.Count - 1 And decQtyRemaining > 0 Then
                        clsCommonFunctions.DebugWriteline("clsSalesOrderAutoDespatch(397) available is " & decTotalQtyAvailable & " but can pick negative, so OK to pick " & decQtyRemaining)
                        typSalesOrderBatchDetail.SOHQtyShipped += decQtyRemaining
                        decQtyRemaining = 0
                    End If


                    '#[NOTE: 06 APR 2016] Revise the Quantity value as this will be autofilled in the screen.
                    '#[CAUTION: Changing of values may lead to potential issues.]
                    typSalesOrderBatchDetail.QtyShipped = gcmlFunction.RoundNumber(typSalesOrderBatchDetail.SOHQtyShipped / decConversionQty, 6)

                    lstSalesOrderBatchdetail.Add(typSalesOrderBatchDetail)
                    ' Once the need is met, later bins get no detail row at all.
                    If decQtyRemaining = 0 Then
                        Exit For
                    End If

                End If
            Next

            ' IF Package is not required 
            ' AND There is quantity remaining to select
            ' AND Negatives cannot be picked
            ' Inform user of current stock level and get him to reduce the pick privension for negatives on the order.
            If bRequirePackage = False And decQtyRemaining > 0 And bCanPickNegative = False Then
                Dim sCode As String = ""
                '[917] "#2 available against product #1, not enough for your pick."
                clsCommonFunctions.GetDetail(dtvPickBins(0)("ProductID"), sCode, "", AdvancedTextBox.eSearchField.eCode, "Product", "Code", "LongDescription", False, "", typConnection.chlHandler, "")
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_2", MsgBoxStyle.Exclamation, {sCode})
            End If

            If bRequirePackage Then
                ' Repopulate a pick bin detail for order to see if requirement is fulfilled.
                typAutofillShippedQty.GetFirstResultOnly = True
                lstSelectedPickBins = typAutofillShippedQty.GetAutoFillDetail(decSOHQtyShipped, lstAutofillDetail, typConnection)

                If lstSelectedPickBins.Count > 0 Then
                    If lstSelectedPickBins(0).Count > 0 Then
                        lstSalesOrderBatchdetail = GetBatchDetail(lstSelectedPickBins(0), typExistingSalesOrderBatchDetail, dtvPickBins, bRequirePackage, decConversionQty, lSalesOrderLineID, typConnection)
                    End If
                End If
            End If
            dtvCurrent = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSalesOrderBatchdetail
    End Function


    Private Shared Function GetBatchDetail(ByVal lstSelectedPickBins As List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail),
                    ByVal typSalesOrderBatchDetail As cls_SalesOrderBatchDetail, ByVal dtvPickBins As DataView,
                    ByVal bRequirePackage As Boolean, ByVal decConversionQty As Decimal, ByVal lSalesOrderLineID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderBatchDetail)

        Dim lstSalesOrderBatchdetail As New List(Of cls_SalesOrderBatchDetail)
        Try

            Dim lstSOBD As List(Of cls_SalesOrderBatchDetail)
            Dim typSOBD As cls_SalesOrderBatchDetail
            Dim lngPackageID As Long

            lstSOBD = New List(Of cls_SalesOrderBatchDetail)
            typSOBD = New cls_SalesOrderBatchDetail
            ' Object has been created so put in the qty put away so far
            If typSalesOrderBatchDetail IsNot Nothing Then typSOBD = typSalesOrderBatchDetail

            For Each typPickBinDetail As clsSalesOrderAutoFillShippedQty.cls_PickBinDetail In lstSelectedPickBins

                With dtvPickBins
                    lngPackageID = CLng(Val(.Item(typPickBinDetail.Index)("PackageID").ToString))
                    ' In package mode, rows without a package (PackageID < 1) are skipped.
                    If bRequirePackage = False OrElse lngPackageID >= 1 Then
                        If typSOBD Is Nothing Then typSOBD = New cls_SalesOrderBatchDetail
                        PopulateBatchRowData(typSOBD, .Item(typPickBinDetail.Index), lSalesOrderLineID, typConnection)
                        ' Each selected bin ships the AvailableQty of its autofill entry,
                        ' converted to order units and rounded to 2 places.
                        typSOBD.QtyShipped = gcmlFunction.RoundNumber(typPickBinDetail.AvailableQty / decConversionQty, 2)
                        lstSOBD.Add(typSOBD)
                        typSOBD = Nothing
                    End If
                End With

            Next

            lstSalesOrderBatchdetail = lstSOBD

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstSalesOrderBatchdetail
    End Function

    Private Shared Function GetSalesOrderPackage(ByVal lSalesOrderID As Long, ByVal lPackageID As Long, ByVal typConnection As IConnectionVars) As cls_SalesOrderPackage
        Dim typSalesOrderPackage As New cls_SalesOrderPackage
        Try

            ' These packages belong to the pick made before despatch.
            typSalesOrderPackage.CreatedAfterDespatch = YesNoType.eNO
            typSalesOrderPackage.SalesOrderID = lSalesOrderID
            typSalesOrderPackage.PackageID = lPackageID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderPackage
    End Function


    ''' <summary>
    ''' Function to populate the selected Pick bin to Batch Detail Row
    ''' </summary>
    ''' <param name="typBatchDetail">
    '''  Sales Order BatchDetail
    ''' </param>
    ''' <param name="dtrPickBin">
    ''' Data Row View having all Pick Bin details 
    ''' </param>
    ''' <param name="lSalesOrderLineID">
    ''' Sales Order LIne ID
    ''' </param>
    ''' <param name="typConnection">
    ''' typConnection As IConnectionVars
    ''' </param>
    ''' <returns> Boolean value </returns>
    ''' <remarks>PRODUCT WAREHOUSE BUSINESS UNIT</remarks>
    Private Shared Function PopulateBatchRowData(ByRef typBatchDetail As cls_SalesOrderBatchDetail, ByVal dtrPickBin As DataRowView,
                                ByVal lSalesOrderLineID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            With dtrPickBin
                typBatchDetail.SalesOrderLineID = lSalesOrderLineID
                typBatchDetail.ProductID = .Item("ProductID")
                typBatchDetail.SerialBatch = .Item("Serial_Batch").ToString
                typBatchDetail.SerialBatchID = CLng(.Item("ProdWHBatchID"))
                typBatchDetail.GradeID = .Item("GradeID")
                If .Item("GradeID") > 0 Then
                    typBatchDetail._GradeCode = typConnection.prmParameters.GetParamID("PRODUCT_GRADE", SearchParam_Types.eExact, .Item("GradeID"), SearchParam_SortByTypes.eCODE)

                End If

                ' DBNull dates leave the existing value in place, which matters when an
                ' existing detail is reused.
                If Not IsDBNull(.Item("UseByDate")) Then
                    typBatchDetail.UseByDate = CDate(.Item("UseByDate"))
                End If
                If Not IsDBNull(.Item("MfgDate")) Then
                    typBatchDetail.MfgDate = CDate(.Item("MfgDate"))
                End If

                typBatchDetail._BinLocationID = .Item("BinLocationID")
                ' The pick-bin row's ID column is the ProdWHBatchBinID.
                typBatchDetail.ProdWHBatchBinID = CLng(.Item("ID"))
                typBatchDetail.PackageID = CLng(.Item("PackageID"))

            End With

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Sums, over all order lines, the stock-unit quantity shipped from one bin and package,
    ''' counting only positive quantities. For example, 2 shipped with a conversion of 12 adds
    ''' 24.
    ''' </summary>
    Private Shared Function GetTotalUsedQtyOnCurrentOrder(
                                        ByVal typSalesOrder As cls_SalesOrder,
                                        ByVal lProdWHBatchBinID As Long,
                                        ByVal lPackageID As Long,
                                        ByVal typConnection As IConnectionVars) As Decimal
        Dim decTotalQty As Decimal
        Try

            Dim decConvQty As Decimal
            Dim decQty As Decimal

            decTotalQty = 0

            With typSalesOrder
                For iLineCounter As Integer = 0 To .SalesOrderLines.Count - 1
                    With .SalesOrderLines(iLineCounter)
                        For iCounter As Integer = 0 To .BatchDetailLines.Count - 1
                            If .BatchDetailLines(iCounter).ProdWHBatchBinID = lProdWHBatchBinID AndAlso
                                .BatchDetailLines(iCounter).PackageID = lPackageID Then
                                decQty = .BatchDetailLines(iCounter).QtyShipped
                                If decQty > 0 Then
                                    decConvQty = ._UOMConvQty
                                    decTotalQty += (decQty * decConvQty)
                                End If
                            End If
                        Next
                    End With
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decTotalQty
    End Function

End Class
