' Loads stock orders from the StockOrder table into cls_StockOrder entities, writes their header
' back, and runs the save and cancel workflows around them. Reads go from GetStockOrder or
' GetStockOrderList to GetSQL_StockOrder, then to the connector's GetDataSet, then to
' Populate_StockOrderList. That method maps each row and, unless a header-only load is asked for,
' fills customer, warehouse, addresses and lines through the helpers here and the line class.
' UpdateStockOrder saves addresses, header, lines, charges and answers, then runs the back order,
' pickup consignment, import exception, reservation, audit and cross-dock steps in that order
' within one transaction, and sends the receipt email last. Shared fields cache status IDs and
' stock order defaults for the life of the process, across every connection. Failures are reported
' through the connection's Err_Handler and surface as False, Error, an empty list or a blank order
' rather than as exceptions.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsStockOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Cached ID of the Cancelled stock order status, where 0 means not yet looked up.
    ''' CancelStockOrder fills it on first use, and every later call, on any connection, reuses the
    ''' same value.
    ''' </summary>
    Private Shared _lCancelledOpStatusID As Long
    Private Shared _lReceiptedOpStatusID As Long
    ''' <summary>
    ''' Cached ID of the Cancelled financial status, filled in CancelStockOrder alongside
    ''' _lCancelledOpStatusID and kept the same way for the rest of the process.
    ''' </summary>
    Private Shared _lCancelledFinStatusID As Long
    Private Shared _lLockTypeID As Long

    ''' <summary>
    ''' Holds the STOCK_ORDER defaults object. It stays Nothing until UpdateStockOrder first needs
    ''' the receipt email setting.
    ''' </summary>
    Private Shared _typStockOrderDefaults As clsDefaultValueVar
#Region "Get Data Methods"
    ''' <summary>
    ''' Builds one cls_StockOrder per row of the first table. A result of -1 from DatasetIsEmpty is
    ''' reported as an error. Any result other than -1 or 0 leaves the list empty. If an exception
    ''' occurs partway, the orders built so far are still returned.
    ''' </summary>
    Public Shared Function Populate_StockOrderList(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False) As List(Of cls_StockOrder)
        Dim typStockOrderList As New List(Of cls_StockOrder)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    ' On a failed query the connector holds the error, which is passed on through
                    ' GetErrorException. Nothing is thrown here, so the caller simply receives the
                    ' empty list.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case 0
                    ' Only the first table is read, and columns are looked up by name, so a column
                    ' missing from the result throws and ends the loop at that row through the
                    ' Catch below.
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typStockOrder As New cls_StockOrder
                        ' Numeric columns go straight through CLng, CDbl or CInt, so a DBNull in
                        ' any of them throws InvalidCastException and stops the load at that row.
                        ' Only the columns guarded by IsDBNull or read through Val tolerate a
                        ' null.
                        typStockOrder.ID = CLng(row.Item("ID"))
                        ' Text columns use ToString, which turns DBNull into an empty string, so a
                        ' null text column loads as "" rather than failing.
                        typStockOrder.OrderNo = row.Item("OrderNo").ToString
                        typStockOrder.BackOrderNo = row.Item("BackOrderNo").ToString
                        typStockOrder.PrincipalID = CLng(row.Item("PrincipalID"))
                        ' Flag columns are read as integers and cast to YesNoType. The cast does
                        ' not check that the number is a defined member, so whatever integer the
                        ' column holds is kept.
                        typStockOrder.PrincipalManFlag = CType(CInt(row.Item("PrincipalManFlag")), YesNoType)
                        typStockOrder.PrincipalSenderID = CLng(row.Item("PrincipalSenderID"))
                        typStockOrder.PrincipalName = row.Item("PrincipalName").ToString
                        typStockOrder.PrincipalAddressID = CLng(row.Item("PrincipalAddressID"))
                        typStockOrder.PrincipalContact = row.Item("PrincipalContact").ToString
                        typStockOrder.PrincipalTelephone = row.Item("PrincipalTelephone").ToString
                        typStockOrder.PrincipalFax = row.Item("PrincipalFax").ToString
                        typStockOrder.SupplierID = CLng(row.Item("SupplierID"))
                        typStockOrder.SupplierManFlag = CType(CInt(row.Item("SupplierManFlag")), YesNoType)
                        typStockOrder.SupplierName = row.Item("SupplierName").ToString
                        typStockOrder.SupplierAddressID = CLng(row.Item("SupplierAddressID"))
                        typStockOrder.SupplierContact = row.Item("SupplierContact").ToString
                        typStockOrder.SupplierTelephone = row.Item("SupplierTelephone").ToString
                        typStockOrder.SupplierFax = row.Item("SupplierFax").ToString
                        typStockOrder.WarehouseID = CLng(row.Item("WarehouseID"))
                        typStockOrder.ReceiverManFlag = CType(CInt(row.Item("ReceiverManFlag")), YesNoType)
                        typStockOrder.ReceiverName = row.Item("ReceiverName").ToString
                        typStockOrder.ReceiverAddressID = CLng(row.Item("ReceiverAddressID"))
                        typStockOrder.ReceiverContact = row.Item("ReceiverContact").ToString
                        typStockOrder.ReceiverTelephone = row.Item("ReceiverTelephone").ToString
                        ' A DBNull date leaves the property at whatever the new object already
                        ' holds.
                        If Not IsDBNull(row("OrderDate")) Then typStockOrder.OrderDate = CDate(row.Item("OrderDate"))
                        If Not IsDBNull(row("DateWanted")) Then typStockOrder.DateWanted = CDate(row.Item("DateWanted"))
                        typStockOrder.AllowEarlyFlag = CType(CInt(row.Item("AllowEarlyFlag")), YesNoType)
                        typStockOrder.AllowPartialFlag = CType(CInt(row.Item("AllowPartialFlag")), YesNoType)
                        typStockOrder.ShipVia = row.Item("ShipVia").ToString
                        typStockOrder.CustomerOrderID = CLng(row.Item("CustomerOrderID"))
                        typStockOrder.Reference = row.Item("Reference").ToString
                        typStockOrder.OrderTypeID = CLng(row.Item("OrderTypeID"))
                        typStockOrder.EnteredByID = CLng(row.Item("EnteredByID"))
                        typStockOrder.PrintedFlag = CType(CInt(row.Item("PrintedFlag")), YesNoType)
                        typStockOrder.CurrencyID = CLng(row.Item("CurrencyID"))
                        typStockOrder.BuyExchangeRate = CDbl(row.Item("BuyExchangeRate"))
                        typStockOrder.SellExchangeRate = CDbl(row.Item("SellExchangeRate"))
                        typStockOrder.StatusID = CLng(row.Item("StatusID"))
                        typStockOrder.FinancialStatusID = CLng(row.Item("FinancialStatusID"))
                        If Not IsDBNull(row("ETADate")) Then typStockOrder.ETADate = CDate(row.Item("ETADate"))
                        typStockOrder.Instructions = row.Item("Instructions").ToString
                        typStockOrder.OrderNotes = row.Item("OrderNotes").ToString
                        typStockOrder.DeliveryDocketNo = row.Item("DeliveryDocketNo").ToString
                        If Not IsDBNull(row("ReceiptDate")) Then typStockOrder.ReceiptDate = CDate(row.Item("ReceiptDate"))
                        typStockOrder.ReceiptedByID = CLng(row.Item("ReceiptedByID"))
                        typStockOrder.ReceiptNotes = row.Item("ReceiptNotes").ToString
                        typStockOrder.SubTotal = CDbl(row.Item("SubTotal"))
                        typStockOrder.TotalExtraCharges = CDbl(row.Item("TotalExtraCharges"))
                        typStockOrder.Tax = CDbl(row.Item("Tax"))
                        typStockOrder.TotalAmount = CDbl(row.Item("TotalAmount"))
                        If Not IsDBNull(row("LastUpdated")) Then typStockOrder.LastUpdated = CDate(row.Item("LastUpdated"))
                        ' Val turns an empty or DBNull value into 0, where CLng would throw on
                        ' DBNull.
                        typStockOrder.LastUserID = CType(Val(row.Item("LastUserID").ToString), Long)
                        typStockOrder.WebUserID = CType(Val(row.Item("WebUserID").ToString), Long)
                        If Not IsDBNull(row("DateEntered")) Then typStockOrder.DateEntered = CDate(row.Item("DateEntered"))
                        typStockOrder.ChargeZoneID = CLng(row.Item("ChargeZoneID"))
                        typStockOrder.OverseasOrder = CType(CInt(row.Item("OverseasOrder")), YesNoType)
                        typStockOrder.AssignedToID = CLng(row.Item("AssignedToID"))
                        typStockOrder.ImportedFlag = CType(CInt(row.Item("ImportedFlag")), YesNoType)
                        typStockOrder.SupplierInvoiceNo = row.Item("SupplierInvoiceNo").ToString
                        typStockOrder.JobReference = row.Item("JobReference").ToString
                        typStockOrder.RequiresPickup = CType(CInt(row.Item("RequiresPickup")), YesNoType)
                        typStockOrder.ConsignmentID = CLng(row.Item("ConsignmentID"))
                        typStockOrder.CustomerReference = row.Item("CustomerReference").ToString
                        typStockOrder.ChargeTypeID = CLng(row.Item("ChargeTypeID"))
                        typStockOrder.AllItemsScanned = CType(CInt(row.Item("AllItemsScanned")), YesNoType)
                        typStockOrder.CustomerDocRef = row.Item("CustomerDocRef").ToString
                        typStockOrder.IsStockReturn = CType(CInt(row.Item("IsStockReturn")), YesNoType)
                        typStockOrder.ReleaseForReceipt = CType(CInt(row.Item("ReleaseForReceipt")), YesNoType)
                        typStockOrder.PickupNotificationSent = CType(CInt(row.Item("PickupNotificationSent")), YesNoType)
                        typStockOrder.ExternalOrderType = row.Item("ExternalOrderType").ToString
                        ' The EDIResponsePrincipalWH column loads into PrincipalWHCode, and
                        ' GetSQL_Update_StockOrder writes PrincipalWHCode back to that same
                        ' column.
                        If Not IsDBNull(row("EDIResponsePrincipalWH")) Then typStockOrder.PrincipalWHCode = row.Item("EDIResponsePrincipalWH").ToString
                        If Not IsDBNull(row("PickupDate")) Then typStockOrder.PickupDate = CDate(row.Item("PickupDate"))
                        typStockOrder.ExternalInvoiceStatus = row.Item("ExternalInvoiceStatus").ToString
                        typStockOrder.HaveEmailedFlag = CType(CInt(row.Item("HaveEmailedFlag")), YesNoType)
                        typStockOrder.UserDefined1 = row.Item("UserDefined1").ToString
                        typStockOrder.UserDefined2 = row.Item("UserDefined2").ToString
                        typStockOrder.UserDefined3 = row.Item("UserDefined3").ToString
                        typStockOrder.IsTransfer = CType(CInt(row.Item("IsTransfer")), YesNoType)
                        typStockOrder.GradeID = CLng(row.Item("GradeID"))
                        ' Keeps the status as loaded, apart from StatusID, which callers can
                        ' change before saving.
                        typStockOrder._OrigStatusID = typStockOrder.StatusID
                        ' Header-only loads skip the customer, warehouse, address and line queries
                        ' that each order otherwise costs.
                        If Not bHeaderOnly Then
                            ' PopulateCustomer runs first and PopulateWarehouse second. Both read
                            ' PrincipalID and WarehouseID from the fields mapped above, so these
                            ' calls must stay after the mapping.
                            PopulateCustomer(typStockOrder, typConnection)
                            PopulateWarehouse(typStockOrder, typConnection)
                            ' Each address is looked up by the ID mapped from the row and handed
                            ' to GetAddress with the order's address property. UpdateStockOrder
                            ' later saves these same properties through SaveAddress.
                            clsAddress.GetAddress(typConnection, typStockOrder.PrincipalAddressID, typStockOrder.PrincipalAddress)
                            clsAddress.GetAddress(typConnection, typStockOrder.ReceiverAddressID, typStockOrder.ReceiverAddress)
                            ' Lines are filled last. Header-only orders keep StockOrderLines as
                            ' the new object left it, which matters to StatusQuantity,
                            ' GetTotalItems, CreateBackOrder and CreateConsignment, since all of
                            ' them read that array.
                            clsStockOrderLine.PopulateLines(typStockOrder, typConnection, True)
                        End If
                        ' The order is added only after its mapping and loads are done, so an
                        ' exception that reaches the Catch from this row keeps it out of the list.
                        typStockOrderList.Add(typStockOrder)
                    Next
            End Select
        Catch ex As Exception
            ' A caught exception ends the loop, so rows after the failing one are not read.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockOrderList
    End Function

    ''' <summary>
    ''' Narrows the search to one ID by building the clause " WHERE [ID] = 42" for ID 42, then hands
    ''' it to the string overload, which runs the query and the mapping.
    ''' </summary>
    Public Shared Function GetStockOrder(lStockOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_StockOrder
        ' Overwritten by the overload's result, so it survives only if that call throws. The
        ' overload already catches its own errors.
        Dim typStockOrder As New cls_StockOrder
        Try
            typStockOrder = GetStockOrder(" WHERE [ID] = " & lStockOrderID, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockOrder
    End Function

    ''' <summary>
    ''' sSearchClause is appended to the SQL as raw text, so it must carry its own WHERE, as the
    ''' overload above does.
    ''' </summary>
    Public Shared Function GetStockOrder(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_StockOrder
        ' Returned unchanged, with its default field values, when the query fails, finds nothing
        ' or throws. A found order is therefore told apart by its loaded fields, such as ID,
        ' rather than by Nothing.
        Dim typStockOrder As New cls_StockOrder
        Try
            Dim sSQL As String = ""
            ' For ID 42 the statement becomes " SELECT [StockOrder].* FROM [StockOrder]  WHERE
            ' [ID] = 42", because the clause is appended after the table name as given.
            sSQL = GetSQL_StockOrder(typConnection, sSearchClause)
            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populate_StockOrderList repeats this DatasetIsEmpty check. This check decides
            ' whether the (0) index is reached at all, so an empty result never indexes an empty
            ' list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case 0
                    ' Only the first row is used, and further matches are ignored. When nothing
                    ' matches, the blank order created above is returned rather than Nothing.
                    typStockOrder = clsStockOrder.Populate_StockOrderList(dtsDataset, typConnection, bHeaderOnly)(0)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockOrder
    End Function
    ''' <summary>
    ''' Returns every matching order, with the same header-only switch as the single-order lookup.
    ''' An empty list stands for no match, a failed query or an exception alike.
    ''' </summary>
    Public Shared Function GetStockOrderList(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False) As List(Of cls_StockOrder)
        Dim typStockOrderList As New List(Of cls_StockOrder)
        Try
            Dim sSQL As String
            sSQL = GetSQL_StockOrder(typConnection, sSearchClause)
            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' No DatasetIsEmpty check is needed here, because Populate_StockOrderList performs it
            ' and reports a failed query itself.
            typStockOrderList = Populate_StockOrderList(dtsDataset, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockOrderList
    End Function

    ''' <summary>
    ''' Fills the order's _WarehouseInStocktake, _ParentWarehouseID and
    ''' _WarehouseCreateCrossDockOrders fields from WMS_Warehouse. UpdateStockOrder later relies on
    ''' _WarehouseCreateCrossDockOrders to decide whether to create a cross-dock customer order.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByRef typStockOrder As LANTAVIA.Entities.cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sSQL As String = ""
            ' Reset first, so an empty or failed lookup leaves the flag False before the
            ' principal-level check below.
            typStockOrder._WarehouseInStocktake = False
            ' WarehouseID is joined into the statement as a number. When no warehouse row matches,
            ' only the stocktake flag is reset, and the other two fields keep whatever values they
            ' held before.
            sSQL = "SELECT InStocktake, ParentWarehouseID, AutoCreateCrossDockOrders FROM WMS_Warehouse WHERE ID = " &
                typStockOrder.WarehouseID
            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case 0
                    ' The raw column value is compared with YesNoType.Yes. Any other value,
                    ' including No, leaves the reset False in place.
                    If dtsDataset.Tables(0).Rows(0).Item("InStocktake") = YesNoType.Yes Then typStockOrder._WarehouseInStocktake = True
                    ' CLng throws on a DBNull ParentWarehouseID, and the Catch then skips the
                    ' principal-level stocktake check below.
                    typStockOrder._ParentWarehouseID = CLng(dtsDataset.Tables(0).Rows(0).Item("ParentWarehouseID"))
                    ' Stores the result of the comparison, so a warehouse whose
                    ' AutoCreateCrossDockOrders is anything but Yes turns cross-dock creation off
                    ' for this order.
                    typStockOrder._WarehouseCreateCrossDockOrders = (dtsDataset.Tables(0).Rows(0).Item("AutoCreateCrossDockOrders") = YesNoType.Yes)
            End Select
            ' A warehouse not itself in stocktake still counts as in stocktake when this warehouse
            ' and principal pair is.
            If Not typStockOrder._WarehouseInStocktake Then
                ' Also runs after a missing warehouse row or a failed query, since both leave the
                ' flag False.
                typStockOrder._WarehouseInStocktake = clsStocktake.WarehousePrincipal_InStockTake(typStockOrder.WarehouseID, typStockOrder.PrincipalID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the order's principal by PrincipalID and copies its customer ID and customer onto the
    ''' order. CreateConsignment and CreateCrossDockCustomerOrder call it when those fields are not
    ''' yet loaded.
    ''' </summary>
    Public Shared Sub PopulateCustomer(ByRef typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typWMSPrincipal As cls_WMS_Principal
            typWMSPrincipal = clsPrincipal.GetPrincipal(typConnection, typStockOrder.PrincipalID, False)
            ' CreateConsignment treats a 0 here as not yet loaded and calls this method before it
            ' copies the debtor onto the consignment.
            typStockOrder._DebtorID = typWMSPrincipal.CustomerID
            ' Customer is taken through Clone, while Principal is stored as the same object
            ' returned by GetPrincipal.
            typStockOrder.Customer = typWMSPrincipal.Customer.Clone
            ' Because Principal is the object GetPrincipal returned, CreateCrossDockCustomerOrder
            ' reads Principal.Customer rather than the order's cloned Customer.
            typStockOrder.Principal = typWMSPrincipal
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "SQL"
    ''' <summary>
    ''' The SELECT of [StockOrder] rows with every column Populate_StockOrderList reads;
    ''' sSearchClause is appended as it stands (its own WHERE / ORDER BY).
    ''' </summary>
    Public Shared Function GetSQL_StockOrder(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sSearchClause As String = "") As String
        Dim sSQL As String = ""
        Try
            ' With no clause the statement returns every StockOrder row. "[StockOrder].*" returns
            ' whatever columns the table has, so a column that Populate_StockOrderList expects but
            ' cannot find is only noticed when a row is read.
            sSQL = " SELECT [StockOrder].* FROM [StockOrder] " & sSearchClause
        Catch ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError instead of a
            ' SELECT, so the caller's GetDataSet runs that procedure rather than the query. The
            ' UPDATE builder below follows the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ' A date column's value: NULL for a date never set.

    ''' <summary>
    ''' The UPDATE of the order's header row; LastUpdated and LastUserID take the time and the
    ''' connection's user.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockOrder(typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockOrder
                ' Only the listed columns are set. ID and DateEntered are not touched, and
                ' LastUserID comes from the connection's user rather than from the order's own
                ' LastUserID.
                sSQL = " UPDATE [StockOrder] SET "
                sSQL &= "  [LastUpdated] = GETDATE() "
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                ' Text columns go through the connector's Str2SQL, numbers and flags through Str,
                ' and dates through Date2SQL. Each helper's output is joined straight into the
                ' statement text.
                sSQL &= ", [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                sSQL &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQL &= ", [PrincipalName] = " & typConnection.dbcConnector.Str2SQL(.PrincipalName)
                sSQL &= ", [PrincipalContact] = " & typConnection.dbcConnector.Str2SQL(.PrincipalContact)
                sSQL &= ", [PrincipalTelephone] = " & typConnection.dbcConnector.Str2SQL(.PrincipalTelephone)
                sSQL &= ", [PrincipalFax] = " & typConnection.dbcConnector.Str2SQL(.PrincipalFax)
                sSQL &= ", [SupplierName] = " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                sSQL &= ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQL &= ", [SupplierTelephone] = " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                sSQL &= ", [SupplierFax] = " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                sSQL &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL &= ", [ReceiverContact] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQL &= ", [ReceiverTelephone] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQL &= ", [ShipVia] = " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQL &= ", [OrderNotes] = " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                sSQL &= ", [DeliveryDocketNo] = " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                sSQL &= ", [ReceiptNotes] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                sSQL &= ", [SupplierInvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.SupplierInvoiceNo)
                sSQL &= ", [JobReference] = " & typConnection.dbcConnector.Str2SQL(.JobReference)
                sSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL &= ", [CustomerDocRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                sSQL &= ", [ExternalOrderType] = " & typConnection.dbcConnector.Str2SQL(.ExternalOrderType)
                sSQL &= ", [ExternalInvoiceStatus] = " & typConnection.dbcConnector.Str2SQL(.ExternalInvoiceStatus)
                sSQL &= ", [UserDefined1] = " & typConnection.dbcConnector.Str2SQL(.UserDefined1)
                sSQL &= ", [UserDefined2] = " & typConnection.dbcConnector.Str2SQL(.UserDefined2)
                sSQL &= ", [UserDefined3] = " & typConnection.dbcConnector.Str2SQL(.UserDefined3)
                ' Str renders the number in invariant form, with a period as decimal separator and
                ' a leading space for non-negative values. A PrincipalID of 15 becomes " 15" and a
                ' rate of 1.25 becomes " 1.25", whatever the machine's culture.
                sSQL &= ", [PrincipalID] = " & Str(CDbl(.PrincipalID))
                ' Flags are enum values and pass through CDbl as their underlying integer, so a
                ' flag holding 1 is written as " 1".
                sSQL &= ", [PrincipalManFlag] = " & Str(CDbl(.PrincipalManFlag))
                sSQL &= ", [PrincipalSenderID] = " & Str(CDbl(.PrincipalSenderID))
                sSQL &= ", [PrincipalAddressID] = " & Str(CDbl(.PrincipalAddressID))
                sSQL &= ", [SupplierID] = " & Str(CDbl(.SupplierID))
                sSQL &= ", [SupplierManFlag] = " & Str(CDbl(.SupplierManFlag))
                sSQL &= ", [SupplierAddressID] = " & Str(CDbl(.SupplierAddressID))
                sSQL &= ", [WarehouseID] = " & Str(CDbl(.WarehouseID))
                sSQL &= ", [ReceiverManFlag] = " & Str(CDbl(.ReceiverManFlag))
                sSQL &= ", [ReceiverAddressID] = " & Str(CDbl(.ReceiverAddressID))
                sSQL &= ", [AllowEarlyFlag] = " & Str(CDbl(.AllowEarlyFlag))
                sSQL &= ", [AllowPartialFlag] = " & Str(CDbl(.AllowPartialFlag))
                sSQL &= ", [CustomerOrderID] = " & Str(CDbl(.CustomerOrderID))
                sSQL &= ", [OrderTypeID] = " & Str(CDbl(.OrderTypeID))
                sSQL &= ", [EnteredByID] = " & Str(CDbl(.EnteredByID))
                sSQL &= ", [PrintedFlag] = " & Str(CDbl(.PrintedFlag))
                sSQL &= ", [CurrencyID] = " & Str(CDbl(.CurrencyID))
                sSQL &= ", [BuyExchangeRate] = " & Str(CDbl(.BuyExchangeRate))
                sSQL &= ", [SellExchangeRate] = " & Str(CDbl(.SellExchangeRate))
                ' StatusID is written as the caller left it, and _OrigStatusID is not written to
                ' the row.
                sSQL &= ", [StatusID] = " & Str(CDbl(.StatusID))
                sSQL &= ", [FinancialStatusID] = " & Str(CDbl(.FinancialStatusID))
                sSQL &= ", [ReceiptedByID] = " & Str(CDbl(.ReceiptedByID))
                sSQL &= ", [SubTotal] = " & Str(CDbl(.SubTotal))
                sSQL &= ", [TotalExtraCharges] = " & Str(CDbl(.TotalExtraCharges))
                sSQL &= ", [Tax] = " & Str(CDbl(.Tax))
                sSQL &= ", [TotalAmount] = " & Str(CDbl(.TotalAmount))
                sSQL &= ", [WebUserID] = " & Str(CDbl(.WebUserID))
                sSQL &= ", [ChargeZoneID] = " & Str(CDbl(.ChargeZoneID))
                sSQL &= ", [OverseasOrder] = " & Str(CDbl(.OverseasOrder))
                sSQL &= ", [AssignedToID] = " & Str(CDbl(.AssignedToID))
                sSQL &= ", [ImportedFlag] = " & Str(CDbl(.ImportedFlag))
                sSQL &= ", [RequiresPickup] = " & Str(CDbl(.RequiresPickup))
                sSQL &= ", [ConsignmentID] = " & Str(CDbl(.ConsignmentID))
                sSQL &= ", [ChargeTypeID] = " & Str(CDbl(.ChargeTypeID))
                sSQL &= ", [AllItemsScanned] = " & Str(CDbl(.AllItemsScanned))
                sSQL &= ", [IsStockReturn] = " & Str(CDbl(.IsStockReturn))
                sSQL &= ", [ReleaseForReceipt] = " & Str(CDbl(.ReleaseForReceipt))
                sSQL &= ", [PickupNotificationSent] = " & Str(CDbl(.PickupNotificationSent))
                sSQL &= ", [HaveEmailedFlag] = " & Str(CDbl(.HaveEmailedFlag))
                sSQL &= ", [IsTransfer] = " & Str(CDbl(.IsTransfer))
                sSQL &= ", [GradeID] = " & Str(CDbl(.GradeID))
                ' Dates come after all the numbers. They include ReceiptDate and PickupDate but
                ' not DateEntered, while LastUpdated is taken from GETDATE() above instead of the
                ' order's property.
                sSQL &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQL &= ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sSQL &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                sSQL &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQL &= ", [PickupDate] = " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                ' Pairs with the load mapping, so EDIResponsePrincipalWH round-trips through
                ' PrincipalWHCode.
                sSQL &= ", [EDIResponsePrincipalWH] = " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                ' ID is concatenated without Str, giving plain digits such as " WHERE [ID] = 42".
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

    ''' <summary>
    ''' The name of the quantity that counts for the order as it stands: "QtyReceived" once it is
    ''' receipted (STOCK_ORDER_STATUS 2), or, for a line (lLineIndex 0 or more), once that line has
    ''' a received quantity; else "QtyOrdered".
    ''' </summary>
    Public Function StatusQuantity(typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lLineIndex As Integer = -1) As String
        ' An instance method, so GetTotalItems creates a new clsStockOrder just to call it.
        Try
            ' The receipted status ID is looked up through clsParamVar on every call rather than
            ' cached like the cancel statuses.
            If typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False) Then Return "QtyReceived"
            ' The line test runs only when the order is not receipted. With lLineIndex 3 on an
            ' order of two lines, the length check fails and the result falls through to
            ' "QtyOrdered". With lLineIndex 0 and a line received 5, the result is "QtyReceived".
            If lLineIndex >= 0 AndAlso typStockOrder.StockOrderLines IsNot Nothing AndAlso lLineIndex < typStockOrder.StockOrderLines.Length AndAlso
               typStockOrder.StockOrderLines(lLineIndex).QtyReceived > 0 Then Return "QtyReceived"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Also the result after an exception, once Err_Handler has reported it.
        Return "QtyOrdered"
    End Function

    ''' <summary>
    ''' The order's total number of items: the sum of its lines' received quantities once it is
    ''' receipted, else of their ordered quantities (StatusQuantity).
    ''' </summary>
    Public Shared Function GetTotalItems(typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        Try
            ' An order loaded header-only may have no lines array, and then the total is 0 rather
            ' than an exception.
            If typStockOrder.StockOrderLines Is Nothing Then Return 0
            ' No line index is passed, so only the order status chooses the quantity. Received
            ' quantities on individual lines of an order not yet receipted are ignored.
            Dim bReceived As Boolean = (New clsStockOrder().StatusQuantity(typStockOrder, typConnection) = "QtyReceived")
            ' CInt rounds the sum to the nearest integer, with halves going to the even value.
            ' Lines of 2.5 and 3 total 5.5 and return 6, while a single line of 2.5 returns 2.
            Return CInt(typStockOrder.StockOrderLines.Sum(Function(typLine) If(bReceived, typLine.QtyReceived, typLine.QtyOrdered)))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ' The header columns a back order copies from its order.
    Private Shared ReadOnly _sBackOrderColumns As String() = {"OrderNo", "PrincipalID", "PrincipalManFlag", "PrincipalSenderID", "PrincipalName", "PrincipalAddressID", "PrincipalContact",
        "PrincipalTelephone", "PrincipalFax", "SupplierID", "SupplierManFlag", "SupplierName", "SupplierAddressID", "SupplierContact", "SupplierTelephone", "SupplierFax", "WarehouseID",
        "ReceiverManFlag", "ReceiverName", "ReceiverAddressID", "ReceiverContact", "ReceiverTelephone", "OrderDate", "DateWanted", "AllowEarlyFlag", "AllowPartialFlag", "ShipVia",
        "CustomerOrderID", "Reference", "OrderTypeID", "EnteredByID", "PrintedFlag", "CurrencyID", "BuyExchangeRate", "SellExchangeRate", "ETADate", "Instructions", "OrderNotes",
        "LastUserID", "WebUserID", "ChargeZoneID", "OverseasOrder", "AssignedToID", "ImportedFlag", "SupplierInvoiceNo", "JobReference", "RequiresPickup", "CustomerReference",
        "ChargeTypeID", "AllItemsScanned", "CustomerDocRef", "IsStockReturn", "ReleaseForReceipt", "PickupNotificationSent", "ExternalOrderType", "EDIResponsePrincipalWH",
        "PickupDate", "ExternalInvoiceStatus", "HaveEmailedFlag", "UserDefined1", "UserDefined2", "UserDefined3", "IsTransfer", "GradeID"}

    ''' <summary>
    ''' Creates, in the caller's open transaction, the back order of what the order has not
    ''' received: a copy of its header with the next BackOrderNo of the OrderNo, entered again
    ''' (STOCK_ORDER_STATUS 1, STOCK_ORDER_FIN_STATUS 1) with no totals, and one line per line
    ''' still short, ordering the quantity outstanding. True when nothing is outstanding.
    ''' </summary>
    Private Shared Function CreateBackOrder(typStockOrder As cls_StockOrder, typRePriceConsignment As IRepriceConsignment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' Carries only the new ID and the outstanding lines, which is all SaveStockOrderLines
            ' is given. The header itself comes from the INSERT ... SELECT below.
            Dim typBackOrder As New cls_StockOrder
            Dim lstLines As New List(Of cls_StockOrderLine)
            ' StockOrderLines must be set. A Nothing array makes For Each throw, which is caught
            ' and returns False, so UpdateStockOrder stops and rolls back.
            For Each typLine As cls_StockOrderLine In typStockOrder.StockOrderLines
                ' Skips deleted lines and lines received in full or beyond, such as ordered 10 and
                ' received 12.
                If typLine._IsDeleted OrElse typLine.QtyOrdered <= typLine.QtyReceived Then Continue For
                ' Ordered 10 and received 4 gives 6 outstanding.
                Dim dOutstanding As Double = typLine.QtyOrdered - typLine.QtyReceived
                ' Stock-on-hand quantities scale with the outstanding share: SOHQtyOrdered 120 on
                ' 10 ordered with 6 outstanding gives 120 × 6 / 10 = 72 for both SOH fields. A
                ' line ordered 0 gets 0 instead of a division by zero. The confirmed quantity
                ' equals the outstanding one, and OrigStockOrderLineID points back at the source
                ' line.
                lstLines.Add(New cls_StockOrderLine With {
                    .LineNumber = typLine.LineNumber, .ProductID = typLine.ProductID, .ProductUOMID = typLine.ProductUOMID, .QtyOrdered = dOutstanding,
                    .SOHQtyOrdered = If(typLine.QtyOrdered = 0, 0, typLine.SOHQtyOrdered * dOutstanding / typLine.QtyOrdered), .QtyConfirmed = dOutstanding,
                    .SOHQtyConfirmed = If(typLine.QtyOrdered = 0, 0, typLine.SOHQtyOrdered * dOutstanding / typLine.QtyOrdered), .OriginalDate = typLine.OriginalDate,
                    .ETADate = typLine.ETADate, .CustomerOrderID = typLine.CustomerOrderID, .JobNoID = typLine.JobNoID, .OrigStockOrderLineID = typLine.ID,
                    .ServiceID = typLine.ServiceID, .ServiceUOMID = typLine.ServiceUOMID, .TaxID = typLine.TaxID, .UnitCost = typLine.UnitCost, .Notes = typLine.Notes,
                    .ProductDesc = typLine.ProductDesc, .CustomerLineRef = typLine.CustomerLineRef, .CustomerOrderedProductCode = typLine.CustomerOrderedProductCode,
                    .CustomerPONumber = typLine.CustomerPONumber, .CustomerProductCode = typLine.CustomerProductCode, .CustomerLineNo = typLine.CustomerLineNo,
                    .ExternalCustomerCode = typLine.ExternalCustomerCode})
            Next
            ' Returns before any INSERT, so no header row is created when every line is complete.
            If lstLines.Count = 0 Then Return True

            ' The next back order number of the order number, as wide as the current one.
            Dim htParameters As New Hashtable
            Dim iNext As Integer = 0
            ' Reads every row that shares the order number, the current one included, so the new
            ' number is one above the highest already in use.
            Dim dtsNumbers As DataSet = typConnection.dbcConnector.GetDataSet("SELECT BackOrderNo FROM StockOrder WHERE OrderNo = @OrderNo", "Table", New Hashtable From {{"@OrderNo", If(typStockOrder.OrderNo, "")}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsNumbers) = TrueFalseErrorType._False Then
                For Each row As DataRow In dtsNumbers.Tables(0).Rows
                    ' Val reads the leading digits of each number and gives 0 for an empty one.
                    ' Rows "" and "01" give 0 + 1 and 1 + 1, so iNext ends at 2. When the lookup
                    ' fails or finds nothing, iNext stays 0.
                    iNext = Math.Max(iNext, CInt(Val(row.Item("BackOrderNo").ToString)) + 1)
                Next
            End If
            ' @ID names the source row. The SELECT copies its stored columns, so the back order
            ' takes the header as last written to the database, which inside UpdateStockOrder is
            ' the UPDATE run before this step.
            htParameters("@ID") = typStockOrder.ID
            ' The number is padded to the current number's width, with a minimum of 2. From "" the
            ' result is "02", and from "001" a next value of 3 gives "003".
            htParameters("@BackOrderNo") = CStr(iNext).PadLeft(Math.Max(2, typStockOrder.BackOrderNo.Length), "0"c)
            ' Both statuses are the entries numbered 1 in their parameter tables, looked up afresh
            ' on each call.
            htParameters("@StatusID") = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 1, ReturnTypes.NumField1, False)
            htParameters("@FinancialStatusID") = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 1, ReturnTypes.NumField1, False)
            ' Produces "[OrderNo], [PrincipalID], ..." once and uses it for both the INSERT column
            ' list and the SELECT list, keeping the two in the same order.
            Dim sColumns As String = "[" & String.Join("], [", _sBackOrderColumns) & "]"
            ' Receipt data, document numbers, totals and the consignment link are reset rather
            ' than copied, and DateEntered and LastUpdated take the server time. Columns in
            ' neither list are not set by this statement.
            Dim sSQL As String = " INSERT INTO [StockOrder] (" & sColumns & ", [BackOrderNo], [StatusID], [FinancialStatusID], [ReceiptedByID], [ReceiptNotes], [DeliveryDocketNo], " &
                                 " [SubTotal], [TotalExtraCharges], [Tax], [TotalAmount], [ConsignmentID], [DateEntered], [LastUpdated]) " &
                                 " SELECT " & sColumns & ", @BackOrderNo, @StatusID, @FinancialStatusID, 0, '', '', 0, 0, 0, 0, 0, GETDATE(), GETDATE() FROM [StockOrder] WHERE [ID] = @ID "
            If Not typConnection.dbcConnector.ExecTransaction(sSQL, htParameters) Then Return False

            ' Identity is read right after the INSERT, before any other statement runs on the
            ' connection, so it names the new back order.
            typBackOrder.ID = typConnection.dbcConnector.Identity
            typBackOrder.StockOrderLines = lstLines.ToArray
            ' The lines are saved as a full save (False) under the back order's ID, and that
            ' save's result becomes this method's result.
            Return clsStockOrderLine.SaveStockOrderLines(typBackOrder, False, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' On the receipt of an order raised for a customer order, flags that customer order for
    ''' re-allocation (NeedsReAllocationFlag), so the server's re-allocation queue reserves the
    ''' stock just received for it. In the caller's open transaction.
    ''' </summary>
    Private Shared Function UpdateCustomerOrderReservations(typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars, typRePriceConsignment As IRepriceConsignment) As Boolean
        Try
            ' YesNoType.Yes is passed as its integer value.
            Dim htParameters As New Hashtable From {{"@Flag", CInt(YesNoType.Yes)}, {"@CustomerOrderID", typStockOrder.CustomerOrderID}}
            Return typConnection.dbcConnector.ExecTransaction("UPDATE [CustomerOrder] SET [NeedsReAllocationFlag] = @Flag WHERE [ID] = @CustomerOrderID", htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates, in the caller's open transaction, the pickup consignment of an order that requires
    ''' pickup: from the principal's address to the receiving warehouse, one line per order line,
    ''' raised. The order keeps it in ConsignmentID and _NewConsignment (repriced by the caller).
    ''' An order already linked to a consignment is left as it is.
    ''' </summary>
    Private Shared Function CreateConsignment(typStockOrder As cls_StockOrder, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If typStockOrder.ConsignmentID > 0 Then Return True
            ' An order loaded header-only still has _DebtorID 0, so the customer is fetched before
            ' DebtorID is copied onto the consignment.
            If typStockOrder._DebtorID = 0 Then PopulateCustomer(typStockOrder, typConnection)

            Dim typConsignment As New cls_TMS_Consignment
            Dim lstLines As New List(Of cls_TMS_ConsignmentLine)
            With typConsignment
                ' An unset PickupDate holds Date.MinValue, the default of a Date, so the
                ' consignment is then dated today. A set date is used both as the consignment date
                ' and as the pickup date.
                .Consignment_Date = If(typStockOrder.PickupDate > Date.MinValue, typStockOrder.PickupDate, Today)
                .PickupDate = .Consignment_Date
                .DebtorID = typStockOrder._DebtorID
                ' OrderNo "PO1" with BackOrderNo "02" gives "PO1-02", and an empty BackOrderNo
                ' gives just "PO1".
                .CustomerReference = typStockOrder.OrderNo & If(typStockOrder.BackOrderNo = "", "", "-" & typStockOrder.BackOrderNo)
                .Consignment_Reference = typStockOrder.Reference
                .SenderAddressID = typStockOrder.PrincipalAddressID
                ' Address objects are copied only when they are loaded. Otherwise the consignment
                ' carries only the address IDs.
                If typStockOrder.PrincipalAddress IsNot Nothing Then .SenderAddress = typStockOrder.PrincipalAddress
                .SenderName = typStockOrder.PrincipalName
                .SenderContactName = typStockOrder.PrincipalContact
                .SenderTelephoneNo = typStockOrder.PrincipalTelephone
                .ReceiverAddressID = typStockOrder.ReceiverAddressID
                If typStockOrder.ReceiverAddress IsNot Nothing Then .ReceiverAddress = typStockOrder.ReceiverAddress
                .ReceiverName = typStockOrder.ReceiverName
                .ReceiverContactName = typStockOrder.ReceiverContact
                .ReceiverTelephoneNo = typStockOrder.ReceiverTelephone
                ' Marked for both pickup and delivery, carrying the goods from the principal's
                ' address to the receiver.
                .PickupFlag = YesNoType.Yes
                .DeliveryFlag = YesNoType.Yes
                .Instructions = typStockOrder.Instructions
                .ChargeZoneID = typStockOrder.ChargeZoneID
                ' The status lookups return text, which Val converts. Text that does not start
                ' with a number gives 0.
                .FinancialStatusID = Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Raised, ReturnTypes.ID, typConnection))
                .PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Raised, ReturnTypes.ID, typConnection))
                .EnteredByID = typConnection.chlHandler.UserID
                .DateEntered = Now()
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now()
            End With
            ' Deleted lines and lines with nothing ordered are left out, so an order with no
            ' remaining lines still gets a consignment, just with no lines.
            For Each typLine As cls_StockOrderLine In typStockOrder.StockOrderLines
                If typLine._IsDeleted OrElse typLine.QtyOrdered <= 0 Then Continue For
                ' Weight and cubic are the per-unit product values times the ordered quantity, so
                ' a weight of 2.5 on 4 ordered gives 10. Items and UnitQty both take the ordered
                ' quantity.
                lstLines.Add(New cls_TMS_ConsignmentLine With {
                    .ProductID = typLine.ProductID, .StockOrderLineID = typLine.ID, .Items = CDec(typLine.QtyOrdered), .UnitQty = CDec(typLine.QtyOrdered),
                    .Weight = CDbl(typLine._ProductWeight) * typLine.QtyOrdered, .Cubic = CDbl(typLine._ProductVolume) * typLine.QtyOrdered,
                    .Description = typLine.ProductDesc, .Reference = typLine.LineNumber})
            Next
            typConsignment.ConsignmentLines = lstLines.ToArray
            ' Depots are filled after the lines are attached, and the delivery date is computed
            ' from the filled consignment, with Date.MinValue passed as given.
            clsConsignment.PopulateAreaDepots(typConsignment, typConnection, False)
            typConsignment.DeliveryDate = clsConsignment.GetDeliveryDate(typConsignment, typConnection, Date.MinValue)

            ' A False result stops here, before the order is linked to the consignment, and
            ' UpdateStockOrder then rolls back.
            If Not clsConsignment.InsertConsignment(typConsignment, typConnection, True) Then Return False

            ' The ID is set on the order object and then written by a separate UPDATE, because the
            ' header UPDATE in UpdateStockOrder ran before this consignment existed.
            typStockOrder.ConsignmentID = typConsignment.ID
            typStockOrder._NewConsignment = typConsignment
            Dim htParameters As New Hashtable From {{"@ConsignmentID", typConsignment.ID}, {"@ID", typStockOrder.ID}}
            Return typConnection.dbcConnector.ExecTransaction("UPDATE [StockOrder] SET [ConsignmentID] = @ConsignmentID WHERE [ID] = @ID", htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when the order has stock received into its warehouse's cross-dock bin
    ''' (WMS_Warehouse.CrossDockBinLocationID), False when not, Error when the query fails.
    ''' </summary>
    Public Shared Function DoesStockOrderHaveCrossDockBin(lStockOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As TrueFalseErrorType
        Try
            Dim sSQL As String = "SELECT TOP 1 [StockOrderBatchDetail].[ID] FROM [StockOrderBatchDetail] " &
                                 " INNER JOIN [StockOrder] ON [StockOrder].[ID] = [StockOrderBatchDetail].[StockOrderID] " &
                                 " INNER JOIN [WMS_Warehouse] ON [WMS_Warehouse].[ID] = [StockOrder].[WarehouseID] " &
                                 " WHERE [StockOrderBatchDetail].[StockOrderID] = @StockOrderID AND [StockOrderBatchDetail].[QtyReceived] <> 0 " &
                                 " AND [WMS_Warehouse].[CrossDockBinLocationID] > 0 AND [StockOrderBatchDetail].[BinLocationID] = [WMS_Warehouse].[CrossDockBinLocationID] "
            ' Only batch detail rows with a nonzero received quantity in the warehouse's
            ' cross-dock bin count. A warehouse whose CrossDockBinLocationID is 0 or below never
            ' matches.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@StockOrderID", lStockOrderID}})
            ' DatasetIsEmpty answers whether the result is empty, so its True and False are
            ' swapped into this method's answer: rows found (False) become True.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eResult
                Case TrueFalseErrorType.False
                    Return TrueFalseErrorType.True
                Case TrueFalseErrorType.True
                    Return TrueFalseErrorType.False
            End Select
            ' Reached only by the Error result, and reports the connector's exception before
            ' falling through to the Error return.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return TrueFalseErrorType.Error
    End Function

    ''' <summary>
    ''' Creates, in the caller's open transaction, the customer order that sends on what the order
    ''' received into its warehouse's cross-dock bin: one line per product received there, for the
    ''' customer order the stock order was raised for (its customer and destination) or else the
    ''' principal's customer at its operational address. The new order is linked by StockOrderID
    ''' and flagged NeedsReAllocationFlag, so the server's re-allocation queue reserves the stock.
    ''' True when nothing was received into the cross-dock bin or an order already exists.
    ''' </summary>
    Public Shared Function CreateCrossDockCustomerOrder(typStockOrder As cls_StockOrder, typRePriceConsignment As IRepriceConsignment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 [ID] FROM [CustomerOrder] WHERE [StockOrderID] = @StockOrderID", "Table", New Hashtable From {{"@StockOrderID", typStockOrder.ID}})
            ' An existing row makes DatasetIsEmpty return False, giving True, and a failed lookup
            ' returns Error, giving False. Only an empty result goes on to build an order.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> TrueFalseErrorType.True Then Return (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False)

            ' Groups by product and unit of measure, so two cross-dock receipts of one product, 4
            ' and 6, become one line of 10, numbered by the lowest line number among them.
            Dim sSQL As String = "SELECT [StockOrderLine].[ProductID], [StockOrderLine].[ProductUOMID], MIN([StockOrderLine].[LineNumber]) AS [LineNumber], " &
                                 " SUM([StockOrderBatchDetail].[QtyReceived]) AS [QtyReceived], SUM([StockOrderBatchDetail].[SOHQtyReceived]) AS [SOHQtyReceived] " &
                                 " FROM [StockOrderBatchDetail] INNER JOIN [StockOrderLine] ON [StockOrderLine].[ID] = [StockOrderBatchDetail].[StockOrderLineID] " &
                                 " INNER JOIN [WMS_Warehouse] ON [WMS_Warehouse].[ID] = @WarehouseID " &
                                 " WHERE [StockOrderBatchDetail].[StockOrderID] = @StockOrderID AND [StockOrderBatchDetail].[QtyReceived] <> 0 " &
                                 " AND [StockOrderBatchDetail].[BinLocationID] = [WMS_Warehouse].[CrossDockBinLocationID] " &
                                 " GROUP BY [StockOrderLine].[ProductID], [StockOrderLine].[ProductUOMID] "
            ' The warehouse is joined through @WarehouseID, the order's in-memory warehouse,
            ' rather than through the stored StockOrder row.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@WarehouseID", typStockOrder.WarehouseID}, {"@StockOrderID", typStockOrder.ID}})
            ' A False result, meaning rows were found, falls through to building the order.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select

            Dim typCustomerOrder As New cls_CustomerOrder
            Dim typSourceOrder As cls_CustomerOrder = Nothing
            ' A source customer order is looked up only when the stock order names one.
            If typStockOrder.CustomerOrderID > 0 Then typSourceOrder = clsCustomerOrder.GetCustomerOrder(typStockOrder.CustomerOrderID, typConnection, False)
            With typCustomerOrder
                ' A lookup that returns Nothing or an order with ID 0 counts as no source order,
                ' so the principal's customer is used instead.
                If typSourceOrder IsNot Nothing AndAlso typSourceOrder.ID > 0 Then
                    .CustomerID = typSourceOrder.CustomerID
                    .DestinationID = typSourceOrder.DestinationID
                    .DestinationAddressID = typSourceOrder.DestinationAddressID
                    .DestinationAddress = typSourceOrder.DestinationAddress
                    .DestinationName = typSourceOrder.DestinationName
                    .DestinationContactName = typSourceOrder.DestinationContactName
                    .DestinationTelephoneNo = typSourceOrder.DestinationTelephoneNo
                    .DestinationManAddress = typSourceOrder.DestinationManAddress
                    .CustomerReference = typSourceOrder.CustomerReference
                    .DeliveryDate = typSourceOrder.DeliveryDate
                Else
                    ' Reloads the principal when it is missing or belongs to another principal ID,
                    ' so Principal.Customer below matches PrincipalID.
                    If typStockOrder.Principal Is Nothing OrElse typStockOrder.Principal.ID <> typStockOrder.PrincipalID Then PopulateCustomer(typStockOrder, typConnection)
                    Dim typCustomer As cls_Debtor = typStockOrder.Principal.Customer
                    .CustomerID = typStockOrder.Principal.CustomerID
                    .DestinationID = typStockOrder.Principal.CustomerID
                    ' The destination comes from the customer's operational address and contact.
                    ' No telephone is copied on this path, and delivery is due today.
                    .DestinationAddressID = typCustomer.OperationalAddressID
                    .DestinationAddress = typCustomer.OperationalAddress
                    .DestinationName = typCustomer.DebtorName
                    .DestinationContactName = typCustomer.OperationalContactPerson
                    .CustomerReference = typStockOrder.CustomerReference
                    .DeliveryDate = Today
                End If
                .PrincipalID = typStockOrder.PrincipalID
                .WarehouseID = typStockOrder.WarehouseID
                .StockOrderID = typStockOrder.ID
                ' Built the same way as the consignment reference in CreateConsignment, such as
                ' "PO1-02".
                .Reference = typStockOrder.OrderNo & If(typStockOrder.BackOrderNo = "", "", "-" & typStockOrder.BackOrderNo)
                .OrderDate = Today
                .DateEntered = Now
                .LastUpdated = Now
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUserID = typConnection.chlHandler.UserID
                .DeliveryRequired = YesNoType.Yes
                .NeedsReAllocationFlag = YesNoType.Yes
                .OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Entered, typConnection)
                ' The financial status is the Entered member of eCustOrdFinancialStatus, looked up
                ' in the parameter table.
                .FinancialStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eCustOrdFinancialStatus.Entered, ReturnTypes.NumField1, False)
                For Each row As DataRow In dtsDataset.Tables(0).Rows
                    ' The ordered quantity is the quantity received into the cross-dock bin, and
                    ' LineNumber is the grouped minimum converted to text.
                    .CustomerOrderLines.Add(New cls_CustomerOrderLine With {
                        .ProductID = CLng(row.Item("ProductID")), .ProductUOMID = CLng(row.Item("ProductUOMID")), .LineNumber = row.Item("LineNumber").ToString,
                        .QtyOrdered = CDbl(row.Item("QtyReceived")), .SOHQuantity = CDbl(row.Item("SOHQtyReceived"))})
                Next
            End With

            ' The destination address is saved first, and its returned ID replaces the one copied
            ' above. A negative ID counts as a failed save, as it does for the addresses in
            ' UpdateStockOrder.
            typCustomerOrder.DestinationAddressID = clsAddress.SaveAddress(typCustomerOrder.DestinationAddress, typConnection)
            If typCustomerOrder.DestinationAddressID < 0 Then Return False
            If Not typConnection.dbcConnector.ExecTransaction(clsCustomerOrder.GetSQL_Insert_CustomerOrder(typCustomerOrder, typConnection)) Then Return False
            ' Identity, read straight after the INSERT, names the new customer order, which the
            ' number update and the line save both need.
            typCustomerOrder.ID = typConnection.dbcConnector.Identity
            ' The order number is generated only after the insert and written with a separate
            ' UPDATE, so inside the transaction the row exists for a moment without one.
            typCustomerOrder.OrderNo = clsCommonFunctions.GenerateNumber_InAdvance(clsAutoNumber.CustomerOrder, typConnection)
            If Not typConnection.dbcConnector.ExecTransaction("UPDATE [CustomerOrder] SET [OrderNo] = @OrderNo WHERE [ID] = @ID",
                                                              New Hashtable From {{"@OrderNo", typCustomerOrder.OrderNo}, {"@ID", typCustomerOrder.ID}}) Then Return False
            ' Lines are saved last, once the order has its ID, and their save result becomes this
            ' method's result.
            Return clsCustomerOrderLine.SaveCustomerOrderLines(typCustomerOrder, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Cancels the order: both statuses become Cancelled (STOCK_ORDER_STATUS / STOCK_ORDER_FIN_STATUS).
    ''' With bCheckNotReceipted an order with any quantity received is refused; with bAuditLog the
    ''' change is written to the audit log. Runs in the caller's transaction when bWithinTxn.
    ''' </summary>
    Public Shared Function CancelStockOrder(lStockOrderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False,
                                            Optional bCheckNotReceipted As Boolean = False, Optional bAuditLog As Boolean = False) As Boolean
        ' Stays False on every early exit, so a refused or failed cancel returns False.
        Dim bOK As Boolean = False
        Try
            Dim htParameters As New Hashtable From {{"@ID", lStockOrderID}}
            If bCheckNotReceipted Then
                ' Any line with a nonzero received quantity refuses the cancel. A failed query
                ' also refuses, since only an empty result (True) lets the cancel go on. This
                ' check runs before any transaction begins, so there is nothing to roll back.
                Dim dtsReceived As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 [ID] FROM [StockOrderLine] WHERE [StockOrderID] = @ID AND [QtyReceived] <> 0", "Table", htParameters)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsReceived) <> TrueFalseErrorType.True Then Return False
            End If
            If _lCancelledOpStatusID = 0 Then _lCancelledOpStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", eStockOrderStatus.Cancelled, ReturnTypes.NumField1, False)
            If _lCancelledFinStatusID = 0 Then _lCancelledFinStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Cancelled, ReturnTypes.NumField1, False)
            htParameters("@StatusID") = _lCancelledOpStatusID
            htParameters("@FinancialStatusID") = _lCancelledFinStatusID
            ' Begins a transaction only for a stand-alone call. With bWithinTxn the update joins
            ' the caller's transaction and is committed or rolled back there.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            bOK = typConnection.dbcConnector.ExecTransaction("UPDATE [StockOrder] SET [StatusID] = @StatusID, [FinancialStatusID] = @FinancialStatusID, [LastUpdated] = GETDATE() WHERE [ID] = @ID", htParameters)
            If Not bWithinTxn Then
                ' A failed commit turns bOK False and is followed by a rollback, the same as a
                ' failed update.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
            If bOK AndAlso bAuditLog Then
                ' For a stand-alone call the audit entry is written after the commit, so a failure
                ' there does not undo the cancel.
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsStockOrder, EnumAuditLog_Action.Update_StockOrder, lStockOrderID, "Cancelled", typConnection, True)
            End If
        Catch ex As Exception
            ' Rolls back only a transaction that this method began.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

#Region " Update "

    ''' <summary>
    ''' Saves the order and its dependent records as one unit of work. It begins and commits its own
    ''' transaction unless bWithinTxn is set, in which case the caller owns begin, commit and
    ''' rollback. Every step after the first runs only while bSave is still True, so the first
    ''' failing step stops the rest. Returns False on any failure.
    ''' </summary>
    Public Shared Function UpdateStockOrder(typStockOrder As LANTAVIA.Entities.cls_StockOrder, bFinancialOnly As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                            typRePriceConsignment As IRepriceConsignment, Optional bWithinTxn As Boolean = False, Optional bFromServer As Boolean = False) As Boolean
        ' Starts False, so the result is False unless a save path sets it. On a full save this
        ' also means that a failed principal address save skips every later step.
        Dim bSave As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim bSendEmail As Boolean = False
            Dim bHideValue As Boolean = False

            ' With bWithinTxn the caller's open transaction is reused, and nothing here commits or
            ' rolls back on the success or failure path.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            If Not bFinancialOnly Then
                ' SaveAddress returns the saved address ID, which is stored on the order before
                ' the header UPDATE so that the UPDATE writes it.
                typStockOrder.PrincipalAddressID = clsAddress.SaveAddress(typStockOrder.PrincipalAddress, typConnection)
                ' bSave starts False, so a full save continues only when the principal address
                ' save returns an ID above -1.
                If typStockOrder.PrincipalAddressID > -1 Then bSave = True
                If bSave Then
                    typStockOrder.ReceiverAddressID = clsAddress.SaveAddress(typStockOrder.ReceiverAddress, typConnection)
                    ' A failed receiver address save leaves bSave False and skips the rest of the
                    ' steps.
                    bSave = (typStockOrder.ReceiverAddressID > -1)
                End If
            End If

            ' A financial-only save skips both address saves and goes straight to the field length
            ' check and header update.
            If bSave Or bFinancialOnly Then
                ' CheckFieldLength runs before the SQL is built, so a False result stops the save
                ' before any change to the header row.
                bSave = clsCommonFunctions.CheckFieldLength(typStockOrder, "StockOrder", typConnection)
                If bSave Then
                    ' The header UPDATE is the first write to the order row in this method, and
                    ' CreateBackOrder later copies the row it leaves.
                    sSQL = GetSQL_Update_StockOrder(typStockOrder, typConnection)
                    bSave = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' bFinancialOnly is passed on to the line save as given.
            If bSave Then bSave = clsStockOrderLine.SaveStockOrderLines(typStockOrder, bFinancialOnly, typConnection)

            If bSave Then bSave = clsStockOrderExtraCharges.SaveStockOrderExtraCharges(typStockOrder, typConnection)

            If bSave Then bSave = clsStockOrderAnswer.SaveStockOrderAnswers(typStockOrder, typConnection)

            ' Snapshot taken after lines, charges and answers are saved but before the back order,
            ' consignment, reservation and cross-dock steps. The audit choice and the receipt
            ' email below read this copy, so they reflect the order as it stood before those steps
            ' ran.
            Dim typPreviousState = typStockOrder.Clone

            ' Runs only when the caller has set _CreateBackOrder. Because it copies the saved
            ' header row, it must follow the header UPDATE above.
            If bSave And typStockOrder._CreateBackOrder Then bSave = CreateBackOrder(typStockOrder, typRePriceConsignment, typConnection)

            ' A pickup consignment is created only when pickup is required and the status is
            ' neither of the two STOCK_ORDER_STATUS entries looked up here.
            If bSave And typStockOrder.RequiresPickup = YesNoType.Yes AndAlso
            (typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, ReturnTypes.NumField1, False) And typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 6, ReturnTypes.NumField1, False)) Then
                ' CreateConsignment returns True at once for an order already linked to a
                ' consignment, so repeated saves do not create a second one.
                bSave = CreateConsignment(typStockOrder, typConnection)
            End If

            ' Import exceptions are cleared for every status except the entry looked up here, so
            ' an order left at that status keeps its exceptions.
            If bSave And typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, ReturnTypes.NumField1, False) Then
                ' The clearing SQL comes from clsStockOrderImportException and runs in the same
                ' transaction as the other steps.
                sSQL = clsStockOrderImportException.GetSQL_ClearAllExceptions(typStockOrder.ID, typConnection)
                bSave = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Order Reservations
            If bSave And typStockOrder._IsReceipt And typStockOrder.CustomerOrderID > 0 Then
                ' Runs only on a receipt of a stock order raised against a customer order, that is
                ' with CustomerOrderID above 0.
                bSave = UpdateCustomerOrderReservations(typStockOrder, typConnection, typRePriceConsignment)
            End If

            ' Receipt detection uses the snapshot, while the reservation and cross-dock steps read
            ' _IsReceipt from the live object.
            If bSave And typPreviousState._IsReceipt Then
                ' The description is OrderNo, a dash and BackOrderNo, so "PO1" with no back order
                ' number logs "Order No: PO1-".
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsStockOrder, EnumAuditLog_Action.Update_StockOrder_Receipting, typStockOrder.ID,
                             "Order No: " & typStockOrder.OrderNo & "-" & typStockOrder.BackOrderNo, typConnection, True)
                ' The receipt event gets a fresh Guid on each save, and the remaining arguments
                ' are passed as given.
                clsEvent.CreateStockOrderEvent(eEventType.StockOrder_Receipted, typStockOrder.ID, Guid.NewGuid, typConnection, True, 0, 0)
            ElseIf bSave And bFinancialOnly Then
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsStockOrder, EnumAuditLog_Action.Update_StockOrder_Finance, typStockOrder.ID,
                                     "Order No: " & typStockOrder.OrderNo & "-" & typStockOrder.BackOrderNo, typConnection, True)
            ElseIf bSave Then
                clsAuditLog.AuditLog(ENumAuditLog_SourceName.clsStockOrder, EnumAuditLog_Action.Update_StockOrder, typStockOrder.ID,
                             "Order No: " & typStockOrder.OrderNo & "-" & typStockOrder.BackOrderNo, typConnection, True)
            End If

            ' Cross Dock Orders
            If bSave And typStockOrder._IsReceipt AndAlso typStockOrder._WarehouseCreateCrossDockOrders Then
                ' _WarehouseCreateCrossDockOrders is set in this class only by PopulateWarehouse,
                ' so an order loaded header-only creates no cross-dock order unless the field is
                ' set by other code.
                bSave = CreateCrossDockCustomerOrder(typStockOrder, typRePriceConsignment, typConnection)
            End If

            If Not bWithinTxn Then
                ' A commit that fails turns bSave False and takes the rollback path below.
                If bSave Then bSave = typConnection.dbcConnector.CommitTransaction()
                ' Rolls back when any step or the commit returned False. The error is reported
                ' only if the connector holds an exception, so a step that returns False without
                ' one rolls back with no message.
                If bSave = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If
            End If

            ' if stock order email is flagged, send email
            If bSave And typPreviousState._IsReceipt Then
                ' Defaults are cached in a Shared field on first use and then reused for every
                ' later call and connection.
                If _typStockOrderDefaults Is Nothing Then _typStockOrderDefaults = New clsDefaultValueVar(typConnection, "STOCK_ORDER")
                ' The email is switched on when the setting's default value equals the ID of the
                ' Yes entry returned by clsYesNoVar.
                bSendEmail = (_typStockOrderDefaults.GetValue_DefaultValue("STOCKORD_SEND_EMAIL") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))
                bHideValue = _typStockOrderDefaults.GetValue_HideValue("STOCKORD_SEND_EMAIL")
                ' A stock return suppresses the email unless the setting's hide flag is set.
                If typPreviousState.IsStockReturn = YesNoType.Yes And Not bHideValue Then bSendEmail = False
                ' When the setting is mandatory, the per-order _EmailOrder choice replaces
                ' everything decided above.
                If _typStockOrderDefaults.GetValue_MandatoryValue("STOCKORD_SEND_EMAIL") Then bSendEmail = typStockOrder._EmailOrder

                If bSendEmail Then
                    ' For a stand-alone call the email is sent after the commit, so a failure
                    ' while emailing cannot undo the saved order. The pre-step snapshot is what
                    ' gets mailed, and bWithinTxn is passed on.
                    clsStockOrderEmail.StockOrderEmail(typPreviousState, typConnection, bWithinTxn, False)
                End If
            End If
        Catch ex As Exception
            ' Inside a caller's transaction nothing is rolled back here, and the caller must do
            ' so.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            ' bSave keeps whatever value it held when the exception was thrown and is returned as
            ' it is.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSave
    End Function
#End Region


    ''' <summary>
    ''' Looks up a stock order by its order number (code) or reference (description) for the advanced text boxes (iGetDetails). A Code or Description search
    ''' that matches more than one row fills nothing and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Delegates to clsCommonFunctions.GetDetail against the StockOrder table, with OrderNo as
        ' the code column and Reference as the description column. The remaining False and
        ' empty-string arguments are passed as given.
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "StockOrder", "OrderNo", "Reference", False, "", chlHandler)
    End Function
End Class
