' Builds, but does not run, the text of SQL Server UPDATE statements for the TMS_Consignment table
' from a cls_TMS_Consignment object. The connection object's dbcConnector turns text and date
' values into SQL literals. GetSQL_Update_TMS_Consignment writes back a long list of the row's
' columns, while GetSQL_Update_ReferenceFields writes only the three reference columns and the
' audit stamp. Both match the row by the object's ID and stamp LastUpdated with the server's
' GetDate(). If an exception occurs while building, each reports it through the connection's
' chlHandler and returns a statement that executes the LogCriticalError procedure instead, so the
' caller runs whatever string comes back.
Option Strict Off
Option Explicit On

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Partial Public Class clsConsignment
	Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns one UPDATE that overwrites the TMS_Consignment row whose ID equals
    ''' typTMS_Consignment.ID with the object's current values; the caller executes the string
    ''' itself. Every listed column is written, so any property left at its default is stored as
    ''' that default. Load the full object before calling this rather than building a partial one.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Consignment(ByVal typTMS_Consignment As cls_TMS_Consignment,
                                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Starts empty and is replaced, not appended to, by the error statement in the Catch, so
        ' the caller never receives a half-built UPDATE.
        Dim lstrSQL As String = ""
        ' The outer With lets .chlHandler in the Catch refer to typConnection; the value lines
        ' themselves use full member paths.
        With typConnection
            Try
                With typTMS_Consignment

                    ' The SET list is plain concatenation. Only the first assignment has no
                    ' leading comma and every later one starts with ", ", so a new column needs
                    ' its own leading comma and must never be placed before Consignment_Reference.
                    lstrSQL = " UPDATE [TMS_Consignment] "
                    lstrSQL &= " SET "
                    ' Text values go through dbcConnector.Str2SQL and dates through Date2SQL, and
                    ' the string each returns is inserted unchanged as the value literal. Any
                    ' quoting or NULL handling is therefore decided by those calls, not here.
                    lstrSQL &= " [Consignment_Reference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Consignment_Reference)
                    lstrSQL &= ", [Consignment_Date] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.Consignment_Date)
                    ' Numeric IDs, flags and amounts are joined with & and appear exactly as their
                    ' default string conversion renders them, with no quoting. For example, a
                    ' DebtorID of 42 yields ", [DebtorID] = 42".
                    lstrSQL &= ", [DebtorID] = " & typTMS_Consignment.DebtorID
                    lstrSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CustomerReference)
                    lstrSQL &= ", [SenderID] = " & typTMS_Consignment.SenderID
                    lstrSQL &= ", [SenderAddressID] = " & typTMS_Consignment.SenderAddressID
                    lstrSQL &= ", [SenderManAddress] = " & typTMS_Consignment.SenderManAddress
                    lstrSQL &= ", [SenderName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.SenderName)
                    lstrSQL &= ", [SenderContactName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.SenderContactName)
                    lstrSQL &= ", [SenderTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.SenderTelephoneNo)
                    lstrSQL &= ", [SenderAreaID] = " & typTMS_Consignment.SenderAreaID
                    lstrSQL &= ", [PickupFlag] = " & typTMS_Consignment.PickupFlag

                    lstrSQL &= ", [PickupDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.PickupDate)
                    ' Time-of-day columns such as PickupTimeFrom and PickupTimeTo use the same
                    ' Date2SQL conversion as full dates; there is no separate time formatter in
                    ' this method.
                    lstrSQL &= ", [PickupTimeFrom] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.PickupTimeFrom)
                    lstrSQL &= ", [PickupTimeTo] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.PickupTimeTo)
                    lstrSQL &= ", [ReceiverID] = " & typTMS_Consignment.ReceiverID
                    lstrSQL &= ", [ReceiverAddressID] = " & typTMS_Consignment.ReceiverAddressID
                    lstrSQL &= ", [ReceiverManAddress] = " & typTMS_Consignment.ReceiverManAddress
                    lstrSQL &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ReceiverName)
                    lstrSQL &= ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ReceiverContactName)
                    lstrSQL &= ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ReceiverTelephoneNo)
                    lstrSQL &= ", [ReceiverAreaID] = " & typTMS_Consignment.ReceiverAreaID
                    lstrSQL &= ", [DeliveryFlag] = " & typTMS_Consignment.DeliveryFlag

                    lstrSQL &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.DeliveryDate)
                    lstrSQL &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.DeliveryTimeFrom)
                    lstrSQL &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.DeliveryTimeTo)

                    lstrSQL &= ", [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.ActualDeliveryDate)
                    lstrSQL &= ", [ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.ActualDeliveryTime)

                    lstrSQL &= ", [FinancialStatusID] = " & typTMS_Consignment.FinancialStatusID
                    lstrSQL &= ", [PhysicalStatusID] = " & typTMS_Consignment.PhysicalStatusID
                    lstrSQL &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Instructions)
                    lstrSQL &= ", [FreightTypeID] = " & typTMS_Consignment.FreightTypeID
                    lstrSQL &= ", [SalesmanID] = " & typTMS_Consignment.SalesmanID
                    lstrSQL &= ", [PrintedFlag] = " & typTMS_Consignment.PrintedFlag
                    lstrSQL &= ", [PODRequiredFlag] = " & typTMS_Consignment.PODRequiredFlag
                    lstrSQL &= ", [TransportModeID] = " & typTMS_Consignment.TransportModeID
                    lstrSQL &= ", [ChargeZoneID] = " & typTMS_Consignment.ChargeZoneID
                    lstrSQL &= ", [DGClassID] = " & typTMS_Consignment.DGClassID
                    lstrSQL &= ", [DGSubClassID] = " & typTMS_Consignment.DGSubClassID
                    lstrSQL &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.DGUNIDNumber)
                    lstrSQL &= ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.DGShippingDesc)
                    lstrSQL &= ", [DGPAckGroupID] = " & typTMS_Consignment.DGPackGroupID
                    lstrSQL &= ", [EnteredByID] = " & typTMS_Consignment.EnteredByID
                    lstrSQL &= ", [SubTotal] = " & typTMS_Consignment.SubTotal
                    lstrSQL &= ", [OrgSubTotal] = " & typTMS_Consignment.OrgSubTotal
                    lstrSQL &= ", [OverrideSubTotal] = " & typTMS_Consignment.OverrideSubTotal
                    lstrSQL &= ", [ExtraCharges] = " & typTMS_Consignment.ExtraCharges
                    lstrSQL &= ", [Tax] = " & typTMS_Consignment.Tax
                    lstrSQL &= ", [Total] = " & typTMS_Consignment.Total
                    lstrSQL &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Note)

                    lstrSQL &= ", [Forwarding_PreforwarderID] = " & typTMS_Consignment.Forwarding_PreforwarderID
                    lstrSQL &= ", [Forwarding_OnforwarderID] = " & typTMS_Consignment.Forwarding_OnforwarderID
                    lstrSQL &= ", [Forwarding_PreforwardingReference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Forwarding_PreforwardingReference)
                    lstrSQL &= ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Forwarding_OnforwardingReference)
                    lstrSQL &= ", [PricingDetail] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.PricingDetail)
                    lstrSQL &= ", [InsurerOfGoods] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.InsurerOfGoods)
                    lstrSQL &= ", [InsuredValue] = " & typTMS_Consignment.InsuredValue
                    ' LastUpdated takes the database server's clock through GetDate(), so no
                    ' property supplies it. LastUserID on the next line is the audit value the
                    ' caller must set.
                    lstrSQL &= ", [LastUpdated] = GetDate() "
                    lstrSQL &= ", [LastUserID] = " & typTMS_Consignment.LastUserID

                    lstrSQL &= ", [AutoPickup] = " & typTMS_Consignment.AutoPickup
                    lstrSQL &= ", [AutoDelivery] = " & typTMS_Consignment.AutoDelivery

                    lstrSQL &= ", [CubicWeight] = " & typTMS_Consignment.CubicWeight
                    lstrSQL &= ", [ChargeWeight] = " & typTMS_Consignment.ChargeWeight

                    lstrSQL &= ", [CubicOnForwardWeight] = " & typTMS_Consignment.CubicOnForwardWeight
                    lstrSQL &= ", [ChargeOnForwardWeight] = " & typTMS_Consignment.ChargeOnForwardWeight
                    lstrSQL &= ", [CustomerManAddress] = " & typTMS_Consignment.CustomerManAddress

                    lstrSQL &= ", [CustomerAddress] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CustomerAddress)
                    lstrSQL &= ", [CustomerContactName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CustomerContactName)
                    lstrSQL &= ", [CustomerName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CustomerName)

                    lstrSQL &= ", [CNQuoteID] = " & typTMS_Consignment.CNQuoteID
                    lstrSQL &= ", [CustomerOrderID] = " & typTMS_Consignment.CustomerOrderID
                    lstrSQL &= ", [ConsignImported] = " & typTMS_Consignment.ConsignImported
                    lstrSQL &= ", [WebUserID] = " & typTMS_Consignment.WebUserID
                    ' ContainerID and SealNo are read from the members _ContainerID and _SealNo,
                    ' so renaming either member means changing these two lines.
                    lstrSQL &= ", [ContainerID] = " & typTMS_Consignment._ContainerID
                    lstrSQL &= ", [SealNo] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment._SealNo)
                    lstrSQL &= ", [PrintCount] = " & typTMS_Consignment.PrintCount
                    lstrSQL &= ", [PrintDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.PrintDate)
                    ' ToString is called on ExtraChargeCalcDescription here, and on
                    ' ConsignmentCalcDescription two lines down, before Str2SQL. If either member
                    ' is Nothing the call throws, and the method returns the LogCriticalError
                    ' statement instead of the UPDATE.
                    lstrSQL &= ", [ExtraChargeCalcDescription] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ExtraChargeCalcDescription.ToString)
                    lstrSQL &= ", [ExtraChargesPricedOK] = " & typTMS_Consignment.ExtraChargesPricedOK
                    lstrSQL &= ", [ConsignmentCalcDescription] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ConsignmentCalcDescription.ToString)
                    lstrSQL &= ", [PricedOK] = " & typTMS_Consignment.PricedOK
                    lstrSQL &= ", [BookInFlag] = " & typTMS_Consignment.BookInFlag
                    lstrSQL &= ", [ZeroCostConsignment] = " & typTMS_Consignment.ZeroCostConsignment
                    lstrSQL &= ", [IsConsolidatedChild] = " & typTMS_Consignment.IsConsolidatedChild
                    lstrSQL &= ", [IsConsolidatedParent] = " & typTMS_Consignment.IsConsolidatedParent
                    lstrSQL &= ", [ConsolidatedParentID] = " & typTMS_Consignment.ConsolidatedParentID
                    lstrSQL &= ", [CategoryID] = " & typTMS_Consignment.CategoryID
                    lstrSQL &= ", [IsDamaged] = " & typTMS_Consignment.IsDamaged
                    lstrSQL &= ", [IsShort] = " & typTMS_Consignment.IsShort
                    lstrSQL &= ", [IsLate] = " & typTMS_Consignment.IsLate
                    lstrSQL &= ", [ReturnRequestID] = " & typTMS_Consignment.ReturnRequestID
                    lstrSQL &= ", [SubcontractorID] = " & typTMS_Consignment.SubcontractorID
                    lstrSQL &= ", [IsSpecialRequirements] = " & typTMS_Consignment.IsSpecialRequirements
                    lstrSQL &= ", [PickupDepotID] = " & typTMS_Consignment.PickupDepotID
                    lstrSQL &= ", [DeliveryDepotID] = " & typTMS_Consignment.DeliveryDepotID
                    lstrSQL &= ", [Job_Reference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Job_Reference)
                    lstrSQL &= ", [StockOrderID] = " & typTMS_Consignment.StockOrderID
                    lstrSQL &= ", [ChargeTypeID] = " & typTMS_Consignment.ChargeTypeID
                    lstrSQL &= ", [EDIResponseRequired] = " & typTMS_Consignment.EDIResponseRequired
                    lstrSQL &= ", [TransitDays] = " & typTMS_Consignment.TransitDays
                    lstrSQL &= ", [IsOversizeLoad] = " & typTMS_Consignment.IsOversizeLoad
                    lstrSQL &= ", [AssignedToID] = " & typTMS_Consignment.AssignedToID
                    lstrSQL &= ", [IsHandUnload] = " & typTMS_Consignment.IsHandUnload
                    ' Column and property names differ in this group. TailLiftOnDeliveryFlag takes
                    ' IsTailLiftDelivery, TailLiftOnPickupFlag takes IsTailLiftPickup, and the two
                    ' SideLoader columns take IsSideLoadPickup and IsSideLoadDelivery. A rename on
                    ' either side must keep these pairs matched.
                    lstrSQL &= ", [TailLiftOnDeliveryFlag] = " & typTMS_Consignment.IsTailLiftDelivery
                    lstrSQL &= ", [TailLiftOnPickupFlag] = " & typTMS_Consignment.IsTailLiftPickup
                    lstrSQL &= ", [SideLoaderOnPickupFlag] = " & typTMS_Consignment.IsSideLoadPickup
                    lstrSQL &= ", [SideLoaderOnDeliveryFlag] = " & typTMS_Consignment.IsSideLoadDelivery

                    ' IsTailLift is a separate column from the tail-lift pickup and delivery flags
                    ' above and is written from its own property.
                    lstrSQL &= ", [IsTailLift] = " & typTMS_Consignment.IsTailLift
                    lstrSQL &= ", [IsPhoneCall] = " & typTMS_Consignment.IsPhoneCall
                    lstrSQL &= ", [IsChepTransfer] = " & typTMS_Consignment.IsChepTransfer
                    lstrSQL &= ", [IsTimeslot] = " & typTMS_Consignment.IsTimeslot
                    lstrSQL &= ", [IsPickupBooking] = " & typTMS_Consignment.IsPickupBooking
                    lstrSQL &= ", [LoadInterfaced] = " & typTMS_Consignment.LoadInterfaced
                    lstrSQL &= ", [LoadInterfacedDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.LoadInterfacedDate)
                    lstrSQL &= ", [PalletPickUpForConsignmentID] = " & typTMS_Consignment.PalletPickUpForConsignmentID
                    lstrSQL &= ", [RequiresPreDelivery] = " & typTMS_Consignment.RequiresPreDelivery
                    lstrSQL &= ", [DirectDeliveryFlag] = " & typTMS_Consignment.DirectDeliveryFlag

                    lstrSQL &= ", [TotalCost] = " & typTMS_Consignment.TotalCost
                    lstrSQL &= ", [ConsignmentPickupOptionID] = " & typTMS_Consignment.ConsignmentPickupOptionID
                    lstrSQL &= ", [ActualPickupDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.ActualPickupDate)

                    lstrSQL &= ", [TotalWeight] = " & typTMS_Consignment.TotalWeight
                    lstrSQL &= ", [TotalItems] = " & typTMS_Consignment.TotalItems
                    lstrSQL &= ", [TotalCostWeight] = " & typTMS_Consignment.TotalCostWeight

                    lstrSQL &= ", [ContainerPickupSenderID] = " & typTMS_Consignment.ContainerPickupSenderID
                    ' The vbNewLine appended after some assignments only breaks the statement text
                    ' into lines, which SQL Server treats as whitespace, so it does not change
                    ' what is updated.
                    lstrSQL &= ", [ContainerPickupDirectFlag] = " & typTMS_Consignment.ContainerPickupDirectFlag & vbNewLine
                    lstrSQL &= ", [ContainerDropOffReceiverID] = " & typTMS_Consignment.ContainerDropOffReceiverID
                    lstrSQL &= ", [ContainerDropOffDirectFlag] = " & typTMS_Consignment.ContainerDropOffDirectFlag & vbNewLine
                    lstrSQL &= ", [SenderResidentialFlag] = " & typTMS_Consignment.SenderResidentialFlag
                    lstrSQL &= ", [ReceiverResidentialFlag] = " & typTMS_Consignment.ReceiverResidentialFlag
                    lstrSQL &= ", [RevenueIncompleteFlag] = " & typTMS_Consignment.RevenueIncompleteFlag
                    lstrSQL &= ", [RevenueManuallyAdjusted] = " & typTMS_Consignment.RevenueManuallyAdjusted
                    lstrSQL &= ", [ExternalNo] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ExternalNo)
                    lstrSQL &= ", [ExternalID] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.ExternalID)
                    lstrSQL &= ", [CarrierLabelFileName] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CarrierLabelFileName)
                    lstrSQL &= ", [SendInstructions] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.SendInstructions)
                    lstrSQL &= ", [RecvInstructions] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.RecvInstructions)

                    lstrSQL &= ", [ConsolidatedPricingFlag] = " & typTMS_Consignment.ConsolidatedPricingFlag
                    lstrSQL &= ", [DimensionsExceededFlag] = " & typTMS_Consignment.DimensionsExceededFlag
                    lstrSQL &= ", [NotSplitFlag] = " & typTMS_Consignment.NotSplitFlag
                    lstrSQL &= ", [DeliveryScheduledTime] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.DeliveryScheduledTime)
                    lstrSQL &= ", [PickupScheduledTime] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.PickupScheduledTime)
                    lstrSQL &= ", [TimedJobPickupTime] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.TimedJobPickupTime) & vbNewLine
                    lstrSQL &= ", [TimedJobDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.TimedJobDeliveryTime) & vbNewLine
                    lstrSQL &= ", [LastViewed] = " & typConnection.dbcConnector.Date2SQL(typTMS_Consignment.LastViewed)
                    lstrSQL &= ", [LastViewedByID] = " & typTMS_Consignment.LastViewedByID

                    lstrSQL &= ", [UsingActualDimensionsFlag] = " & typTMS_Consignment.UsingActualDimensionsFlag
                    lstrSQL &= ", [AlwaysUseActualDimensionsFlag] = " & typTMS_Consignment.AlwaysUseActualDimensionsFlag
                    lstrSQL &= ", [MultiLoadFlag] = " & typTMS_Consignment.MultiLoadFlag

                    lstrSQL &= ", [MultiLoadParentConsignmentID] = " & typTMS_Consignment.MultiLoadParentConsignmentID

                    lstrSQL &= ", [CustomerPickupFlag] = " & typTMS_Consignment.CustomerPickupFlag & vbNewLine
                    lstrSQL &= ", [CustomerDropOffFlag] = " & typTMS_Consignment.CustomerDropOffFlag & vbNewLine

                    lstrSQL &= ", [LabelImageFilename] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.LabelImageFilename) & vbNewLine

                    lstrSQL &= ", [ExternalCommodityID] = " & typTMS_Consignment.ExternalCommodityID & vbNewLine
                    lstrSQL &= ", [BookingReference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.BookingReference) & vbNewLine

                    lstrSQL &= ", [HasExceptionsFlag] = " & typTMS_Consignment.HasExceptionsFlag & vbNewLine

                    ' The WHERE clause limits the update to one consignment. ID is joined like the
                    ' other numbers, so an ID of 1057 gives " WHERE [ID] = 1057". If no row has
                    ' that ID, the statement updates nothing.
                    lstrSQL &= " WHERE [ID] = " & typTMS_Consignment.ID

                End With

            Catch mobjException As Exception

                ' The half-built text is discarded and replaced by a call to LogCriticalError,
                ' passing this method's name as its argument, so executing the returned string
                ' logs the failure instead of updating the row. The name comes from reflection at
                ' run time, which here yields GetSQL_Update_TMS_Consignment.
                lstrSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
                ' The exception also goes to the connection's chlHandler with the method name and
                ' MsgBoxStyle.Critical. It is not rethrown, so the caller learns of the failure
                ' only through the handler and the returned EXEC text.
                .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, mobjException, MsgBoxStyle.Critical)

            End Try
        End With
        ' Both paths assign lstrSQL before this point, so the value returned is either the full
        ' UPDATE or the LogCriticalError call, never the initial empty string.
        Return lstrSQL
    End Function

    ''' <summary>
    ''' Builds a narrow UPDATE that changes only Consignment_Reference, CustomerReference and
    ''' Job_Reference plus the LastUpdated and LastUserID audit columns. Every other column keeps
    ''' its stored value even if the object's other properties are stale or unset. The object
    ''' therefore needs only ID, LastUserID and the three references filled in.
    ''' </summary>
    Public Shared Function GetSQL_Update_ReferenceFields(ByVal typTMS_Consignment As cls_TMS_Consignment,
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim lstrSQL As String = ""
        With typConnection
            Try
                ' The UPDATE and SET keywords are written before the With block, but the Catch
                ' still replaces everything built so far if a later line throws.
                lstrSQL = " UPDATE [TMS_Consignment] "
                lstrSQL &= " SET "
                With typTMS_Consignment

                    ' The first assignment again has no leading comma, and each one after it
                    ' starts with ", ". For example, with LastUserID 5 and ID 1057 the result sets
                    ' the three reference columns to their Str2SQL literals, LastUpdated to
                    ' GetDate() and LastUserID to 5, then filters by [ID] = 1057.
                    lstrSQL &= " [Consignment_Reference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Consignment_Reference)
                    lstrSQL &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.CustomerReference)
                    lstrSQL &= ", [Job_Reference] = " & typConnection.dbcConnector.Str2SQL(typTMS_Consignment.Job_Reference)

                    ' As in the full update, the timestamp comes from the server, so the caller
                    ' does not set it.
                    lstrSQL &= ", [LastUpdated] = GetDate() "
                    lstrSQL &= ", [LastUserID] = " & typTMS_Consignment.LastUserID

                    ' Only the row with this ID is touched; the ID is joined as a plain number, as
                    ' in the full update.
                    lstrSQL &= " WHERE [ID] = " & typTMS_Consignment.ID

                End With

            Catch mobjException As Exception

                ' Failure handling mirrors the full update. The returned text becomes a
                ' LogCriticalError call naming GetSQL_Update_ReferenceFields, and the error goes
                ' to chlHandler without being rethrown.
                lstrSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
                .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, mobjException, MsgBoxStyle.Critical)

            End Try
        End With
        ' Callers execute this string whichever path produced it, so a failure here still results
        ' in the logging call being run.
        Return lstrSQL
    End Function

End Class
