' Maps CustomerOrder rows to and from cls_CustomerOrder objects, and loads or saves whole orders
' with the records that hang off them. Populate_CustomerOrderList turns a query result into order
' objects. GetCustomerOrder keeps the first of these and, unless only the header is wanted, adds
' principal, customer, address, charge type and warehouse state; GetCustomerOrderAllDetails then
' adds lines, batch lines and extra charges. UpdateCustomerOrder writes address, header, lines,
' charges and optionally the despatch in one transaction, each step gated on the one before. Most
' methods catch exceptions and report them through typConnection.chlHandler.Err_Handler, so
' callers see a blank order, 0, "" or False instead.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports DBConnector


' Partial class: Methods Part (Continued)
Partial Public Class clsCustomerOrder

    ''' <summary>
    ''' Builds one cls_CustomerOrder per row of the dataset's first table, in row order. If a row
    ''' fails to map, the Catch reports it and the list still comes back holding the orders added
    ''' before that row. For example, with five rows where the third fails, the caller gets two
    ''' orders.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderList(ByVal dtsDataset As DataSet _
                                                       , ByVal typConnection As IConnectionVars _
                                                       , Optional ByVal iRow As Integer = 0) As List(Of cls_CustomerOrder)

        Dim _typCustomerOrder As cls_CustomerOrder
        Dim returnList As New List(Of cls_CustomerOrder)

        Try

            ' DatasetIsEmpty gives a three-way answer. The empty case adds nothing, so the caller
            ' gets an empty list and no error is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True_

                Case TrueFalseErrorType.False_
                    For Each _dataRow As DataRow In dtsDataset.Tables(0).Rows
                        _typCustomerOrder = New cls_CustomerOrder

                        ' Columns assigned without a DBNull check or ToString must be non-NULL in
                        ' the query result. A NULL in, say, PrincipalID or a flag column fails the
                        ' conversion to the property's type and ends the loop through the Catch.
                        _typCustomerOrder.ID = _dataRow.Item("ID")
                        ' ToString turns a NULL text column into an empty string, so text
                        ' properties never receive DBNull.
                        _typCustomerOrder.OrderNo = _dataRow.Item("OrderNo").ToString
                        _typCustomerOrder.BackOrderNo = _dataRow.Item("BackOrderNo").ToString
                        ' Date columns are assigned only when not NULL. A NULL date leaves the
                        ' property at the value a new cls_CustomerOrder gives it, and that value
                        ' is what GetSQL_Insert_CustomerOrder passes to Date2SQL.
                        If Not IsDBNull(_dataRow.Item("OrderDate")) Then
                            _typCustomerOrder.OrderDate = CType(_dataRow.Item("OrderDate"), Date)
                        End If
                        _typCustomerOrder.PrincipalID = _dataRow.Item("PrincipalID")
                        _typCustomerOrder.CustomerID = _dataRow.Item("CustomerID")
                        _typCustomerOrder.CustomerReference = _dataRow.Item("CustomerReference").ToString
                        _typCustomerOrder.Reference = _dataRow.Item("Reference").ToString
                        _typCustomerOrder.CustomerPickupFlag = _dataRow.Item("CustomerPickupFlag")
                        _typCustomerOrder.DestinationID = _dataRow.Item("DestinationID")
                        _typCustomerOrder.DestinationManAddress = _dataRow.Item("DestinationManAddress")
                        _typCustomerOrder.DestinationName = _dataRow.Item("DestinationName").ToString
                        _typCustomerOrder.DestinationAddressID = _dataRow.Item("DestinationAddressID")
                        _typCustomerOrder.DestinationContactName = _dataRow.Item("DestinationContactName").ToString
                        _typCustomerOrder.DestinationTelephoneNo = _dataRow.Item("DestinationTelephoneNo").ToString
                        _typCustomerOrder.DestinationAreaID = _dataRow.Item("DestinationAreaID")
                        _typCustomerOrder.DeliveryFlag = _dataRow.Item("DeliveryFlag")
                        If Not IsDBNull(_dataRow.Item("DeliveryDate")) Then
                            _typCustomerOrder.DeliveryDate = CType(_dataRow.Item("DeliveryDate"), Date)
                        End If
                        _typCustomerOrder.WarehouseID = _dataRow.Item("WarehouseID")
                        _typCustomerOrder.DispatchBinID = _dataRow.Item("DispatchBinID")
                        _typCustomerOrder.OperationalStatusID = _dataRow.Item("OperationalStatusID")
                        _typCustomerOrder.FinancialStatusID = _dataRow.Item("FinancialStatusID")
                        _typCustomerOrder.Instructions = _dataRow.Item("Instructions").ToString
                        _typCustomerOrder.OrderPrinted = _dataRow.Item("OrderPrinted")
                        _typCustomerOrder.DespatchDockedPrinted = _dataRow.Item("DespatchDockedPrinted")
                        _typCustomerOrder.AllowPartialBackorders = _dataRow.Item("AllowPartialBackorders")
                        _typCustomerOrder.Operator = _dataRow.Item("Operator").ToString
                        _typCustomerOrder.SubTotal = _dataRow.Item("SubTotal")
                        _typCustomerOrder.TotalExtraCharges = _dataRow.Item("TotalExtraCharges")
                        _typCustomerOrder.Tax = _dataRow.Item("Tax")
                        _typCustomerOrder.TotalAmount = _dataRow.Item("TotalAmount")
                        _typCustomerOrder.Notes = _dataRow.Item("Notes").ToString
                        _typCustomerOrder.UserDefined1 = _dataRow.Item("UserDefined1").ToString
                        _typCustomerOrder.UserDefined2 = _dataRow.Item("UserDefined2").ToString
                        _typCustomerOrder.UserDefined3 = _dataRow.Item("UserDefined3").ToString
                        _typCustomerOrder.UserDefined4 = _dataRow.Item("UserDefined4").ToString
                        _typCustomerOrder.UserDefined5 = _dataRow.Item("UserDefined5").ToString
                        If Not IsDBNull(_dataRow.Item("LastUpdated")) Then
                            _typCustomerOrder.LastUpdated = CType(_dataRow.Item("LastUpdated"), Date)
                        End If
                        _typCustomerOrder.ChargeZoneID = _dataRow.Item("ChargeZoneID")
                        _typCustomerOrder.DeliveryRunID = _dataRow.Item("DeliveryRunID")
                        _typCustomerOrder.ConsignmentReference = _dataRow.Item("ConsignmentReference").ToString
                        _typCustomerOrder.EnteredByID = _dataRow.Item("EnteredByID")
                        _typCustomerOrder.SalesmanID = _dataRow.Item("SalesmanID")
                        _typCustomerOrder.SalesAreaID = _dataRow.Item("SalesAreaID")
                        _typCustomerOrder.AssignedToID = _dataRow.Item("AssignedToID")
                        If Not IsDBNull(_dataRow.Item("DespatchDate")) Then
                            _typCustomerOrder.DespatchDate = CType(_dataRow.Item("DespatchDate"), Date)
                        End If
                        If Not IsDBNull(_dataRow.Item("DateEntered")) Then
                            _typCustomerOrder.DateEntered = CType(_dataRow.Item("DateEntered"), Date)
                        End If
                        _typCustomerOrder.OrderImported = _dataRow.Item("OrderImported")
                        _typCustomerOrder.DeliveryRequired = _dataRow.Item("DeliveryRequired")
                        _typCustomerOrder.IsImported = _dataRow.Item("IsImported")
                        _typCustomerOrder.BulkPickSlipID = _dataRow.Item("BulkPickSlipID")
                        _typCustomerOrder.LastUserID = _dataRow.Item("LastUserID")
                        _typCustomerOrder.ExternalOrderType = _dataRow.Item("ExternalOrderType").ToString
                        _typCustomerOrder.ExternalInvoiceStatus = _dataRow.Item("ExternalInvoiceStatus").ToString
                        _typCustomerOrder.JobReference = _dataRow.Item("JobReference").ToString
                        _typCustomerOrder.ChargeTypeID = _dataRow.Item("ChargeTypeID")
                        _typCustomerOrder.PickedByUserID = _dataRow.Item("PickedByUserID")
                        _typCustomerOrder.CustomerDocRef = _dataRow.Item("CustomerDocRef").ToString
                        _typCustomerOrder.ConsignmentID = _dataRow.Item("ConsignmentID")
                        _typCustomerOrder.AllItemsScanned = _dataRow.Item("AllItemsScanned")
                        _typCustomerOrder.ImportFileName = _dataRow.Item("ImportFileName").ToString
                        _typCustomerOrder.ConfirmationFileTypeID = _dataRow.Item("ConfirmationFileTypeID")
                        _typCustomerOrder.GradedStockOnly = _dataRow.Item("GradedStockOnly")
                        _typCustomerOrder.GradeID = _dataRow.Item("GradeID")
                        _typCustomerOrder.PickSlipPrintCount = _dataRow.Item("PickSlipPrintCount")
                        _typCustomerOrder.DespatchPrintCount = _dataRow.Item("DespatchPrintCount")
                        _typCustomerOrder.EDIPODResponseRequired = _dataRow.Item("EDIPODResponseRequired")
                        _typCustomerOrder.EDIPODResponseSent = _dataRow.Item("EDIPODResponseSent")
                        _typCustomerOrder.SpecialRequirements = _dataRow.Item("SpecialRequirements")
                        _typCustomerOrder.ReleaseForPicking = _dataRow.Item("ReleaseForPicking")
                        _typCustomerOrder.WasPicked = _dataRow.Item("WasPicked")
                        If Not IsDBNull(_dataRow.Item("OriginalDeliveryDate")) Then
                            _typCustomerOrder.OriginalDeliveryDate = CType(_dataRow.Item("OriginalDeliveryDate"), Date)
                        End If
                        _typCustomerOrder.SubcontractorID = _dataRow.Item("SubcontractorID")
                        _typCustomerOrder.SubcontractorChargeAccountID = _dataRow.Item("SubcontractorChargeAccountID")
                        _typCustomerOrder.SubcontractorCalcAccountID = _dataRow.Item("SubcontractorCalcAccountID")
                        _typCustomerOrder.ConsignmentDebtorID = _dataRow.Item("ConsignmentDebtorID")
                        _typCustomerOrder.OrderExportedFlag = _dataRow.Item("OrderExportedFlag")
                        _typCustomerOrder.NeedsReAllocationFlag = _dataRow.Item("NeedsReAllocationFlag")
                        ' The PrincipalWHCode property is stored in the EDIResponsePrincipalWH
                        ' column. The insert writes it back to that same column, so the two names
                        ' must stay paired.
                        _typCustomerOrder.PrincipalWHCode = _dataRow.Item("EDIResponsePrincipalWH").ToString
                        If Not IsDBNull(_dataRow.Item("PickDateWanted")) Then
                            _typCustomerOrder.PickDateWanted = CType(_dataRow.Item("PickDateWanted"), Date)
                        End If
                        _typCustomerOrder.DriverID = _dataRow.Item("DriverID")
                        _typCustomerOrder.CarrierID = _dataRow.Item("CarrierID")
                        _typCustomerOrder.TrackingNumber = _dataRow.Item("TrackingNumber").ToString
                        _typCustomerOrder.ReceiverEmailAddress = _dataRow.Item("ReceiverEmailAddress").ToString
                        _typCustomerOrder.IsTransfer = _dataRow.Item("IsTransfer")
                        _typCustomerOrder.TransferStockOrderID = _dataRow.Item("TransferStockOrderID")
                        _typCustomerOrder.CarrierServiceID = _dataRow.Item("CarrierServiceID")
                        If Not IsDBNull(_dataRow.Item("TimedJobPickupTime")) Then
                            _typCustomerOrder.TimedJobPickupTime = CType(_dataRow.Item("TimedJobPickupTime"), Date)
                        End If
                        If Not IsDBNull(_dataRow.Item("TimedJobDeliveryTime")) Then
                            _typCustomerOrder.TimedJobDeliveryTime = CType(_dataRow.Item("TimedJobDeliveryTime"), Date)
                        End If
                        ' Keeps copies of the status and destination area as they were loaded,
                        ' alongside the editable values. UpdateCustomerOrder refreshes only the
                        ' status copy after a successful save; the area copy keeps its loaded
                        ' value.
                        _typCustomerOrder._OrigOperationalStatusID = _typCustomerOrder.OperationalStatusID
                        _typCustomerOrder._OrigDestinationAreaID = _typCustomerOrder.DestinationAreaID
                        _typCustomerOrder.WebUserID = _dataRow.Item("WebUserID")
                        _typCustomerOrder.StockOrderID = _dataRow.Item("StockOrderID")

                        returnList.Add(_typCustomerOrder)

                        _dataRow = Nothing
                    Next

                Case TrueFalseErrorType.Error_
                    ' In the error case the connector's stored exception is reported, not a thrown
                    ' one, and the list returned is empty.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (returnList)

    End Function

    ''' <summary>
    ''' Sets _ChargeTypePricingCodeID from the CHARGE_TYPE_FEATURES parameter value kept for the
    ''' order's ChargeTypeID. GetCustomerOrder calls it when loading full details.
    ''' </summary>
    Public Shared Sub PopulateChargeType(ByVal typCustomerOrder As cls_CustomerOrder _
                                         , ByVal typConnection As IConnectionVars)

        Try

            ' The reset comes first, so an order with ChargeTypeID 0 or less, or one whose lookup
            ' throws, ends with 0 rather than a code left from an earlier charge type.
            typCustomerOrder._ChargeTypePricingCodeID = 0
            If typCustomerOrder.ChargeTypeID > 0 Then

                Dim strUniqueValue As String = clsParamVar.GetValue(typConnection _
                                                                     , "CHARGE_TYPE_FEATURES" _
                                                                     , ReturnTypes.ID _
                                                                     , typCustomerOrder.ChargeTypeID _
                                                                     , ReturnTypes.Id _
                                                                     , False _
                                                                     , False).ToString()
                ' Val reads the leading number of the returned text. For example, "12" gives 12,
                ' and text that does not start with a number gives 0, which then stands as the
                ' pricing code.
                typCustomerOrder._ChargeTypePricingCodeID = CLng(Val(strUniqueValue))

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the INSERT for a new CustomerOrder row as literal SQL text. The column list and the
    ''' VALUES list are matched by position, so a field added to one must go at the same position in
    ''' the other. Their order differs from Populate_CustomerOrderList; for example, LastUserID
    ''' comes before DateEntered, and ConsignmentID before CustomerDocRef. Text goes through
    ''' Str2SQL, dates through Date2SQL, and numbers and flags are appended as their string form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder _
                                                                , ByVal typConnection As IConnectionVars) As String

        ' The result is whatever text strQuery holds when the Try ends. On an exception it is
        ' replaced whole, so a half-built INSERT is never returned.
        Dim strQuery As String = ""
        Try

            With typCustomerOrder

                ' ID is not among the inserted columns. PickSlipPrintCount, DespatchPrintCount and
                ' EDIPODResponseSent are also left out, though Populate_CustomerOrderList reads
                ' all three.
                strQuery = " INSERT INTO [CustomerOrder] "
                strQuery &= " ( "


                ' The first column has no leading comma; each later one starts with ", ". The
                ' VALUES part follows the same pattern.
                strQuery &= "  [OrderNo] "
                strQuery &= ", [BackOrderNo] "
                strQuery &= ", [OrderDate] "
                strQuery &= ", [PrincipalID] "
                strQuery &= ", [CustomerID] "
                strQuery &= ", [CustomerReference] "
                strQuery &= ", [Reference] "
                strQuery &= ", [CustomerPickupFlag] "
                strQuery &= ", [DestinationID] "
                strQuery &= ", [DestinationManAddress] "
                strQuery &= ", [DestinationName] "
                strQuery &= ", [DestinationAddressID] "
                strQuery &= ", [DestinationContactName] "
                strQuery &= ", [DestinationTelephoneNo] "
                strQuery &= ", [DestinationAreaID] "
                strQuery &= ", [DeliveryFlag] "
                strQuery &= ", [DeliveryDate] "
                strQuery &= ", [WarehouseID] "
                strQuery &= ", [DispatchBinID] "
                strQuery &= ", [OperationalStatusID] "
                strQuery &= ", [FinancialStatusID] "
                strQuery &= ", [Instructions] "
                strQuery &= ", [OrderPrinted] "
                strQuery &= ", [DespatchDockedPrinted] "
                strQuery &= ", [AllowPartialBackorders] "
                strQuery &= ", [Operator] "
                strQuery &= ", [SubTotal] "
                strQuery &= ", [TotalExtraCharges] "
                strQuery &= ", [Tax] "
                strQuery &= ", [TotalAmount] "
                strQuery &= ", [Notes] "
                strQuery &= ", [UserDefined1] "
                strQuery &= ", [UserDefined2] "
                strQuery &= ", [UserDefined3] "
                strQuery &= ", [UserDefined4] "
                strQuery &= ", [UserDefined5] "
                strQuery &= ", [LastUpdated] "
                strQuery &= ", [ChargeZoneID] "
                strQuery &= ", [DeliveryRunID] "
                strQuery &= ", [ConsignmentReference] "
                strQuery &= ", [EnteredByID] "
                strQuery &= ", [SalesmanID] "
                strQuery &= ", [SalesAreaID] "
                strQuery &= ", [AssignedToID] "
                strQuery &= ", [DespatchDate] "
                strQuery &= ", [LastUserID] "
                strQuery &= ", [DateEntered] "
                strQuery &= ", [OrderImported] "
                strQuery &= ", [DeliveryRequired] "
                strQuery &= ", [IsImported] "
                strQuery &= ", [BulkPickSlipID] "
                strQuery &= ", [ExternalOrderType] "
                strQuery &= ", [ExternalInvoiceStatus] "
                strQuery &= ", [JobReference] "
                strQuery &= ", [ChargeTypeID] "
                strQuery &= ", [PickedByUserID] "
                strQuery &= ", [ConsignmentID] "
                strQuery &= ", [CustomerDocRef] "
                strQuery &= ", [ConfirmationFileTypeID] "
                strQuery &= ", [AllItemsScanned] "
                strQuery &= ", [ImportFileName] "
                strQuery &= ", [GradedStockOnly] "
                strQuery &= ", [GradeID] "
                strQuery &= ", [EDIPODResponseRequired] "
                strQuery &= ", [SpecialRequirements] "
                strQuery &= ", [ReleaseForPicking] "
                strQuery &= ", [WasPicked] "
                strQuery &= ", [OriginalDeliveryDate] "
                strQuery &= ", [SubcontractorID] "
                strQuery &= ", [SubcontractorChargeAccountID] "
                strQuery &= ", [SubcontractorCalcAccountID] "
                strQuery &= ", [ConsignmentDebtorID] "
                strQuery &= ", [OrderExportedFlag] "
                strQuery &= ", [NeedsReAllocationFlag] "
                strQuery &= ", [EDIResponsePrincipalWH] "
                strQuery &= ", [PickDateWanted] "
                strQuery &= ", [DriverID] "
                strQuery &= ", [CarrierID] "
                strQuery &= ", [TrackingNumber] "
                strQuery &= ", [ReceiverEmailAddress] "
                strQuery &= ", [IsTransfer] "
                strQuery &= ", [TransferStockOrderID] "
                strQuery &= ", [CarrierServiceID] "
                strQuery &= ", [TimedJobPickupTime] "
                strQuery &= ", [TimedJobDeliveryTime] "
                strQuery &= ", [WebUserID] "
                strQuery &= ", [StockOrderID] "

                strQuery &= " ) "
                strQuery &= " VALUES "
                strQuery &= " ( "


                ' OrderNo is inserted as an empty string whatever the object's OrderNo holds.
                strQuery &= "  '' " '.OrderNo
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                ' Numeric properties are concatenated bare, so each must turn into text the
                ' database reads as a number. A flag holding 1 is written as 1, for instance.
                strQuery &= ", " & .PrincipalID
                strQuery &= ", " & .CustomerID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strQuery &= ", " & .CustomerPickupFlag
                strQuery &= ", " & .DestinationID
                strQuery &= ", " & .DestinationManAddress
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                strQuery &= ", " & .DestinationAddressID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                strQuery &= ", " & .DestinationAreaID
                strQuery &= ", " & .DeliveryFlag
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                strQuery &= ", " & .WarehouseID
                strQuery &= ", " & .DispatchBinID
                strQuery &= ", " & .OperationalStatusID
                strQuery &= ", " & .FinancialStatusID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strQuery &= ", " & .OrderPrinted
                strQuery &= ", " & .DespatchDockedPrinted
                strQuery &= ", " & .AllowPartialBackorders
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Operator)
                strQuery &= ", " & .SubTotal
                strQuery &= ", " & .TotalExtraCharges
                strQuery &= ", " & .Tax
                strQuery &= ", " & .TotalAmount
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.UserDefined1)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.UserDefined2)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.UserDefined3)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.UserDefined4)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.UserDefined5)
                ' LastUpdated takes the database server's getdate(), not the object's LastUpdated.
                strQuery &= ", " & "getdate() " '.LastUpdated
                strQuery &= ", " & .ChargeZoneID
                strQuery &= ", " & .DeliveryRunID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                strQuery &= ", " & .EnteredByID
                strQuery &= ", " & .SalesmanID
                strQuery &= ", " & .SalesAreaID
                strQuery &= ", " & .AssignedToID
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                ' LastUserID comes from the handler's current UserID, not from the order object.
                strQuery &= ", " & typConnection.chlHandler.UserID  '.LastUserID
                ' DateEntered is also set to the server time, so a newly inserted row gets the
                ' same DateEntered and LastUpdated.
                strQuery &= ", " & "GetDate() " '.DateEntered
                strQuery &= ", " & .OrderImported
                strQuery &= ", " & .DeliveryRequired
                strQuery &= ", " & .IsImported
                strQuery &= ", " & .BulkPickSlipID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalOrderType)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalInvoiceStatus)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.JobReference)
                strQuery &= ", " & .ChargeTypeID
                strQuery &= ", " & .PickedByUserID
                strQuery &= ", " & .ConsignmentID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                strQuery &= ", " & .ConfirmationFileTypeID
                strQuery &= ", " & .AllItemsScanned
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ImportFileName)
                strQuery &= ", " & .GradedStockOnly
                strQuery &= ", " & .GradeID
                strQuery &= ", " & .EDIPODResponseRequired
                strQuery &= ", " & .SpecialRequirements
                strQuery &= ", " & .ReleaseForPicking
                strQuery &= ", " & .WasPicked
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.OriginalDeliveryDate)
                strQuery &= ", " & .SubcontractorID
                strQuery &= ", " & .SubcontractorChargeAccountID
                strQuery &= ", " & .SubcontractorCalcAccountID
                strQuery &= ", " & .ConsignmentDebtorID
                strQuery &= ", " & .OrderExportedFlag
                strQuery &= ", " & .NeedsReAllocationFlag
                ' PrincipalWHCode goes into EDIResponsePrincipalWH, the column
                ' Populate_CustomerOrderList reads it from.
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.PickDateWanted)
                strQuery &= ", " & .DriverID
                strQuery &= ", " & .CarrierID
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.TrackingNumber)
                strQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverEmailAddress)
                strQuery &= ", " & .IsTransfer
                strQuery &= ", " & .TransferStockOrderID
                strQuery &= ", " & .CarrierServiceID
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.TimedJobPickupTime)
                strQuery &= ", " & typConnection.dbcConnector.Date2SQL(.TimedJobDeliveryTime)
                strQuery &= ", " & .WebUserID
                strQuery &= ", " & .StockOrderID
                strQuery &= " ) "

            End With

        Catch ex As Exception
            ' The failure text calls LogCriticalError with this method's name. A caller that runs
            ' the returned SQL therefore logs the failure instead of inserting a row.
            strQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strQuery)

    End Function

#Region "Get / Update"

    ''' <summary>
    ''' The order with this ID (a blank order, ID 0, when there is none). Unless bHeaderOnly, its
    ''' principal and customer, destination address, charge type and warehouse state are loaded
    ''' too; lines and charges are loaded by their own classes.
    ''' </summary>
    Public Shared Function GetCustomerOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_CustomerOrder
        ' The ID is sent as the @CustomerOrderID parameter of the shared search overload, not
        ' pasted into the SQL. bHeaderOnly is passed through unchanged.
        Return GetCustomerOrder(" WHERE [ID] = @CustomerOrderID", typConnection, bHeaderOnly, New Hashtable From {{"@CustomerOrderID", lCustomerOrderID}})
    End Function

    ''' <summary>
    ''' The first order sSearchClause (with its own WHERE) selects; a blank order when none does.
    ''' htParameters holds the values of the clause's parameters.
    ''' </summary>
    Public Shared Function GetCustomerOrder(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_CustomerOrder
        ' The blank order is returned when nothing matches. If an exception happens after the
        ' first order is taken, that partly enriched order is returned instead, since
        ' typCustomerOrder has already been replaced.
        Dim typCustomerOrder As New cls_CustomerOrder
        Try
            ' GetSQL_CustomerOrder combines the SELECT with sSearchClause, and htParameters goes
            ' to GetDataSet unchanged. The names used in the clause, such as @CustomerOrderID,
            ' must match its keys.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_CustomerOrder(typConnection, sSearchClause), "Table", htParameters)
            Dim lstOrders As List(Of cls_CustomerOrder) = Populate_CustomerOrderList(dtsDataset, typConnection)
            ' If the clause matches several rows, all of them are mapped, but only the first is
            ' kept. For example, a clause matching three orders returns lstOrders(0) and drops the
            ' other two.
            If lstOrders.Count = 0 Then Return typCustomerOrder
            typCustomerOrder = lstOrders(0)
            ' The extra lookups run only for a found order and only when full details are wanted.
            ' Each reads IDs that Populate_CustomerOrderList has just set.
            If Not bHeaderOnly Then
                typCustomerOrder.Principal = clsPrincipal.GetPrincipal(typConnection, typCustomerOrder.PrincipalID, True)
                typCustomerOrder.Customer = clsDebtor.GetDebtor(typCustomerOrder.CustomerID, typConnection, True)
                clsAddress.GetAddress(typConnection, typCustomerOrder.DestinationAddressID, typCustomerOrder.DestinationAddress)
                PopulateChargeType(typCustomerOrder, typConnection)
                ' PopulateWarehouse reads WarehouseID and PrincipalID, so it must run after the
                ' header has been mapped.
                PopulateWarehouse(typCustomerOrder, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' The order with its details, lines (with their batch lines) and extra charges, as pricing
    ''' and saving need it. ID 0 when the order or its lines could not be loaded.
    ''' </summary>
    Public Shared Function GetCustomerOrderAllDetails(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars) As cls_CustomerOrder
        ' GetCustomerOrder catches its own errors, so calling it outside the Try still leaves a
        ' usable object: a blank order with ID 0 when nothing was found.
        Dim typCustomerOrder As cls_CustomerOrder = GetCustomerOrder(lCustomerOrderID, typConnection, False)
        Try
            ' ID 0 covers both "no such order" and "header failed to load". The line and charge
            ' queries are skipped in both cases.
            If typCustomerOrder.ID = 0 Then Return typCustomerOrder
            ' Lines and batch lines are fetched as two datasets and joined by PopulateOrderLines.
            ' A False result marks the whole order as not loaded by clearing its ID, even though
            ' its header fields stay filled in.
            Dim dtsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            Dim dtsBatchLines As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
            If Not clsCustomerOrderLine.PopulateOrderLines(typCustomerOrder, dtsLines, dtsBatchLines, typConnection) Then
                typCustomerOrder.ID = 0
                Return typCustomerOrder
            End If
            ' Extra charges load last, and only after the lines have been populated.
            clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception also clears ID, so callers testing ID = 0 treat the order as not
            ' loaded whatever was filled in before the failure.
            typCustomerOrder.ID = 0
        End Try
        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' Sets the order's parent warehouse and whether its warehouse (or this principal's stock in
    ''' it) is in stocktake.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars)
        Try
            ' In-stocktake starts False on every call. An empty or failed warehouse query leaves
            ' it False, so only the principal check below can set it.
            typCustomerOrder._WarehouseInStocktake = False
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT InStocktake, ParentWarehouseID FROM WMS_Warehouse WHERE ID = @WarehouseID", "Table", New Hashtable From {{"@WarehouseID", typCustomerOrder.WarehouseID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' InStocktake is read through Val and compared numerically with YesNoType.Yes.
                    ' Any other value counts as not in stocktake.
                    typCustomerOrder._WarehouseInStocktake = (Val(dtsDataset.Tables(0).Rows(0).Item("InStocktake").ToString) = YesNoType.Yes)
                    ' _ParentWarehouseID is set only when the warehouse row is found. Unlike
                    ' _WarehouseInStocktake, it is not reset first, so it keeps its previous value
                    ' otherwise.
                    typCustomerOrder._ParentWarehouseID = CLng(Val(dtsDataset.Tables(0).Rows(0).Item("ParentWarehouseID").ToString))
            End Select
            ' The principal-level stocktake check runs only when the warehouse as a whole is not
            ' in stocktake. This includes the case where the warehouse row was missing.
            If Not typCustomerOrder._WarehouseInStocktake Then
                typCustomerOrder._WarehouseInStocktake = clsStocktake.WarehousePrincipal_InStockTake(typCustomerOrder.WarehouseID, typCustomerOrder.PrincipalID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>The order's OperationalStatusID (0 when there is no such order).</summary>
    Public Shared Function GetCustomerOrderStatus(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars) As Long
        Try
            ' Reads just the status column instead of loading the whole order.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT OperationalStatusID FROM CustomerOrder WHERE ID = @CustomerOrderID", "Table", New Hashtable From {{"@CustomerOrderID", lCustomerOrderID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Only the found case returns a value. The empty case returns 0 without a
                    ' report, and the error case returns 0 after the report.
                    Return CLng(Val(dtsDataset.Tables(0).Rows(0).Item("OperationalStatusID").ToString))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Saves the order as one unit of work: its destination address (unless bFinancialOnly), the
    ''' header, its lines (unless bFinancialOnly) and extra charges, then, with bDespatchOrder, the
    ''' despatch (stock transactions and levels, DespatchOrder). It begins and commits its own
    ''' transaction unless bWithinTxn, where the caller owns it. Each step runs only while the ones
    ''' before succeeded; False on any failure (reported unless bSilent).
    ''' </summary>
    Public Shared Function UpdateCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal bDespatchOrder As Boolean, ByVal bFinancialOnly As Boolean,
                                               ByVal typConnection As IConnectionVars, ByVal typRePriceConsignment As IRepriceConsignment,
                                               Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bSilent As Boolean = False,
                                               Optional ByVal bFromServer As Boolean = False, Optional ByVal sAuditText As String = "") As Boolean
        ' bSave starts True, so when bFinancialOnly skips the address save, the header update
        ' still runs.
        Dim bSave As Boolean = True
        Try
            ' The transaction begun here is the one committed or rolled back below. With
            ' bWithinTxn, nothing is committed or rolled back here, and a failure only shows up as
            ' the False return to the caller that owns the transaction.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            If Not bFinancialOnly Then
                ' SaveAddress returns the saved address's ID, which is stored on the order before
                ' the header SQL is built. The header then points at it; for example, a new
                ' address saved as 57 makes the update write DestinationAddressID 57. A value
                ' below 0 stops every later step.
                typCustomerOrder.DestinationAddressID = clsAddress.SaveAddress(typCustomerOrder.DestinationAddress, typConnection)
                bSave = (typCustomerOrder.DestinationAddressID > -1)
            End If
            ' GetSQL_Update_CustomerOrder is built from the object as it stands now, so it must
            ' come after the address save has set DestinationAddressID.
            If bSave Then bSave = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_CustomerOrder(typCustomerOrder, typConnection))
            ' Lines are skipped for a financial-only save. Extra charges are saved either way.
            If bSave AndAlso Not bFinancialOnly Then bSave = clsCustomerOrderLine.SaveCustomerOrderLines(typCustomerOrder, typConnection)
            If bSave Then bSave = clsCustomerOrderExtraCharges.SaveCustomerOrderExtraCharges(typCustomerOrder, typConnection)
            ' Despatch runs last, inside the same transaction. When this method owns the
            ' transaction, a despatch failure also undoes the header, line and charge writes.
            If bSave AndAlso bDespatchOrder Then bSave = DespatchOrder(typCustomerOrder, typConnection, bFromServer)

            If Not bWithinTxn Then
                ' CommitTransaction can itself fail, and that failure goes through the same
                ' rollback path as a failed step.
                If bSave Then bSave = typConnection.dbcConnector.CommitTransaction()
                If Not bSave Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' A report appears only when the connector recorded an exception. A step that
                    ' just returned False is rolled back without any message.
                    If Not bSilent AndAlso typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If
            End If
            ' After a successful save, _OrigOperationalStatusID is made to match the status just
            ' written. Inside a caller's transaction this happens before that caller commits.
            If bSave Then typCustomerOrder._OrigOperationalStatusID = typCustomerOrder.OperationalStatusID
        Catch ex As Exception
            ' Exceptions roll back only a transaction this method began. The error is reported
            ' even when bSilent is set.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSave = False
        End Try
        Return bSave
    End Function

    ''' <summary>
    ''' Adds to the order's PackageLines each package its lines' batch lines name, once each.
    ''' </summary>
    Public Shared Function PopulateCustomerOrderBatches(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Boolean
        ' Adds each package only once, checked by PackageID against the entries already in
        ' PackageLines, so existing entries are kept and a repeat call adds nothing new. For
        ' example, batch lines on packages 5, 5, 8 and 0 add 5 and 8, because IDs of 0 or less are
        ' skipped. CustomerOrderLines and PackageLines must be non-Nothing, or the Catch returns
        ' False.
        Try
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                For Each typBatch As cls_CustomerOrderBatchDetail In typLine.BatchDetailLines
                    If typBatch.PackageID > 0 AndAlso Not typCustomerOrder.PackageLines.Exists(Function(typPackage) typPackage.PackageID = typBatch.PackageID) Then
                        typCustomerOrder.PackageLines.Add(New cls_CustomerOrderPackage With {.PackageID = typBatch.PackageID})
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>Loads the order's shipment details into CustomerOrderShipmentDetails.</summary>
    Public Shared Sub GetOrderShipmentDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars)
        ' Fetches the shipment details and then hands them to PopulateOrderShipmentDetails. There
        ' is no Try here, so exceptions from either call reach the caller.
        clsCustomerOrderShipmentDetail.PopulateOrderShipmentDetails(typCustomerOrder, clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetails(typCustomerOrder, typConnection), typConnection)
    End Sub

    ''' <summary>The order's total number of items: the sum of its lines' ordered quantities.</summary>
    Public Shared Function GetTotalItems(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Integer
        Try
            ' An order with no line list counts 0 items rather than raising an error.
            If typCustomerOrder.CustomerOrderLines Is Nothing Then Return 0
            ' CInt rounds a fractional total to the nearest whole number, with halves going to the
            ' even number: a total of 3.5 gives 4 and 2.5 gives 2. A total beyond the Integer
            ' range throws, is reported, and the method returns 0.
            Return CInt(typCustomerOrder.CustomerOrderLines.Sum(Function(typLine) typLine.QtyOrdered))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sets each line's SOHQtyAllocated from its batch lines and its ShortStockFlag (allocated less
    ''' than its SOH quantity); an order still at an allocation status (Allocated, PartiallyAllocated,
    ''' AWAITING_STOCK) moves to the one its lines now give.
    ''' </summary>
    Public Shared Sub PopulateAllocationsAndStatus(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars)
        Try
            Dim dTotalRequired As Double = 0
            Dim dTotalAllocated As Double = 0
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                ' A line without batch lines keeps the SOHQtyAllocated it already had, and that
                ' value still feeds the flag and the totals.
                If typLine.BatchDetailLines IsNot Nothing AndAlso typLine.BatchDetailLines.Count > 0 Then
                    typLine.SOHQtyAllocated = typLine.BatchDetailLines.Sum(Function(typBatch) typBatch.SOHQtyAllocated)
                End If
                typLine.ShortStockFlag = If(typLine.SOHQtyAllocated < typLine.SOHQuantity, YesNoType.Yes, YesNoType.No)
                dTotalRequired += typLine.SOHQuantity
                ' Each line's allocation is capped at its own requirement, so one line's surplus
                ' cannot hide another's shortfall. For example, line A needs 10 and has 12, and
                ' line B needs 5 and has 0. That gives 15 required and 10 allocated, which makes
                ' the order PartiallyAllocated, not Allocated.
                dTotalAllocated += Math.Min(typLine.SOHQtyAllocated, typLine.SOHQuantity)
            Next

            ' The list's order sets the index used below: 0 is Allocated, 1 is PartiallyAllocated
            ' and 2 is AWAITING_STOCK.
            Dim lstAllocationStatuses As New List(Of Long) From {
                clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Allocated, typConnection),
                clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PartiallyAllocated, typConnection),
                clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.AWAITING_STOCK, typConnection)}
            ' This test comes after the loop, so line flags are updated for every order. Only
            ' orders already at one of the three allocation statuses change status; status 0 and
            ' all other statuses stay as they are.
            If typCustomerOrder.OperationalStatusID = 0 OrElse Not lstAllocationStatuses.Contains(typCustomerOrder.OperationalStatusID) Then Exit Sub
            ' An order with no lines gives 0 >= 0 and so becomes Allocated. Allocation above zero
            ' but short of the requirement is partial, and zero allocation means awaiting stock.
            If dTotalAllocated >= dTotalRequired Then
                typCustomerOrder.OperationalStatusID = lstAllocationStatuses(0)
            ElseIf dTotalAllocated > 0 Then
                typCustomerOrder.OperationalStatusID = lstAllocationStatuses(1)
            Else
                typCustomerOrder.OperationalStatusID = lstAllocationStatuses(2)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>The order's number as OrderNo-BackOrderNo ("" when there is no such order).</summary>
    Public Shared Function GetCustomerOrderNumber(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars) As String
        Try
            ' Reads only the two number columns.
            Dim dtsOrder As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [OrderNo], [BackOrderNo] FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID", "Table", New Hashtable From {{"@CustomerOrderID", lCustomerOrderID}})
            ' A missing order and an error from DatasetIsEmpty both skip this block and return "".
            ' Neither case is reported here.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsOrder) = TrueFalseErrorType.False Then
                With dtsOrder.Tables(0).Rows(0)
                    ' For example, OrderNo 1234 with BackOrderNo 2 gives "1234-2". A blank or NULL
                    ' BackOrderNo gives just "1234", with no trailing dash.
                    Return .Item("OrderNo").ToString & If(.Item("BackOrderNo").ToString = "", "", "-" & .Item("BackOrderNo").ToString)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

#End Region


End Class
