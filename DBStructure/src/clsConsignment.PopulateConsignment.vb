' Maps one row of a DataSet into a new consignment entity, and sets a consignment's transport mode
' along with the pricing fields derived from that mode's parameter record.
' Populate_TMS_Consignment reads row iRow of the first table and copies it column by column. Text
' columns pass through ToString. Nullable date and time columns are skipped when null. Several
' flag columns are coerced through Val. Once the row has been copied, a group of
' underscore-prefixed _Orig members receive copies of a few status and flag values.
' PopulateTransportMode writes the mode ID first, then either looks up the TRANSPORT_MODE
' parameter through clsParamVar.GetClass or resets the derived fields. Both methods pass
' exceptions to the connection's error handler instead of rethrowing them.
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Builds a new consignment from the row at iRow, which defaults to 0, the first row.
    ''' Assignments run top to bottom, so a failure at any column leaves that column and every later
    ''' one at the object's initial values. The handler is then called, and the partly filled object
    ''' is still returned. The caller gets no return value that marks a failed load.
    ''' </summary>
    Public Shared Function Populate_TMS_Consignment(dstDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_Consignment
        Dim rowTemp As DataRow
        Dim newItem As New cls_TMS_Consignment

        Try
            ' When the DataSet has no tables or iRow is past the last row, this throws before any
            ' field is set, so the result is a fresh, unfilled object.
            rowTemp = dstDataset.Tables(0).Rows(iRow)

            ' Columns assigned without ToString rely on implicit conversion to the property's
            ' type. If that type cannot hold DBNull, a null in such a column throws here and stops
            ' the mapping at that point.
            newItem.ID = rowTemp("ID")
            ' ToString turns DBNull into an empty string, so null text columns load as "" and
            ' never throw.
            newItem.Consignment_Number = rowTemp("Consignment_Number").ToString()
            newItem.Consignment_Reference = rowTemp("Consignment_Reference").ToString()
            ' Date and time columns are read only when not null; a null leaves the property at
            ' whatever value the new object started with.
            If IsDBNull(rowTemp("Consignment_Date")) = False Then newItem.Consignment_Date = rowTemp("Consignment_Date")
            newItem.DebtorID = rowTemp("DebtorID")
            newItem.CustomerReference = rowTemp("CustomerReference").ToString()
            newItem.SenderID = rowTemp("SenderID")
            newItem.SenderAddressID = rowTemp("SenderAddressID")
            newItem.SenderManAddress = rowTemp("SenderManAddress")
            newItem.SenderName = rowTemp("SenderName").ToString()
            newItem.SenderContactName = rowTemp("SenderContactName").ToString()
            newItem.SenderTelephoneNo = rowTemp("SenderTelephoneNo").ToString()
            newItem.SenderAreaID = rowTemp("SenderAreaID")
            newItem.PickupFlag = rowTemp("PickupFlag")
            If IsDBNull(rowTemp("PickupDate")) = False Then newItem.PickupDate = rowTemp("PickupDate")
            If IsDBNull(rowTemp("PickupTimeFrom")) = False Then newItem.PickupTimeFrom = rowTemp("PickupTimeFrom")
            If IsDBNull(rowTemp("PickupTimeTo")) = False Then newItem.PickupTimeTo = rowTemp("PickupTimeTo")
            newItem.ReceiverID = rowTemp("ReceiverID")
            newItem.ReceiverAddressID = rowTemp("ReceiverAddressID")
            newItem.ReceiverManAddress = rowTemp("ReceiverManAddress")
            newItem.ReceiverName = rowTemp("ReceiverName").ToString()
            newItem.ReceiverContactName = rowTemp("ReceiverContactName").ToString()
            newItem.ReceiverTelephoneNo = rowTemp("ReceiverTelephoneNo").ToString()
            newItem.ReceiverAreaID = rowTemp("ReceiverAreaID")
            newItem.DeliveryFlag = rowTemp("DeliveryFlag")
            If IsDBNull(rowTemp("DeliveryDate")) = False Then newItem.DeliveryDate = rowTemp("DeliveryDate")
            If IsDBNull(rowTemp("DeliveryTimeFrom")) = False Then newItem.DeliveryTimeFrom = rowTemp("DeliveryTimeFrom")
            If IsDBNull(rowTemp("DeliveryTimeTo")) = False Then newItem.DeliveryTimeTo = rowTemp("DeliveryTimeTo")
            If IsDBNull(rowTemp("ActualDeliveryDate")) = False Then newItem.ActualDeliveryDate = rowTemp("ActualDeliveryDate")
            If IsDBNull(rowTemp("ActualDeliveryTime")) = False Then newItem.ActualDeliveryTime = rowTemp("ActualDeliveryTime")
            newItem.FinancialStatusID = rowTemp("FinancialStatusID")
            newItem.PhysicalStatusID = rowTemp("PhysicalStatusID")
            newItem.Instructions = rowTemp("Instructions").ToString()
            newItem.FreightTypeID = rowTemp("FreightTypeID")
            newItem.SalesmanID = rowTemp("SalesmanID")
            newItem.PrintedFlag = rowTemp("PrintedFlag")
            newItem.PODRequiredFlag = rowTemp("PODRequiredFlag")
            newItem.TransportModeID = rowTemp("TransportModeID")
            newItem.ChargeZoneID = rowTemp("ChargeZoneID")
            newItem.EnteredByID = rowTemp("EnteredByID")
            newItem.SubTotal = rowTemp("SubTotal")
            newItem.OrgSubTotal = rowTemp("OrgSubTotal")
            newItem.OverrideSubTotal = rowTemp("OverrideSubTotal")
            newItem.ExtraCharges = rowTemp("ExtraCharges")
            newItem.Tax = rowTemp("Tax")
            newItem.Total = rowTemp("Total")
            newItem.Note = rowTemp("Note").ToString()
            newItem.Forwarding_PreforwarderID = rowTemp("Forwarding_PreforwarderID")
            newItem.Forwarding_OnforwarderID = rowTemp("Forwarding_OnforwarderID")
            newItem.Forwarding_PreforwardingReference = rowTemp("Forwarding_PreforwardingReference").ToString()
            newItem.Forwarding_OnforwardingReference = rowTemp("Forwarding_OnforwardingReference").ToString()
            newItem.PricingDetail = rowTemp("PricingDetail").ToString()
            newItem.InsurerOfGoods = rowTemp("InsurerOfGoods").ToString()
            newItem.InsuredValue = rowTemp("InsuredValue")
            If IsDBNull(rowTemp("LastUpdated")) = False Then newItem.LastUpdated = rowTemp("LastUpdated")
            newItem.LastUserID = rowTemp("LastUserID")
            newItem.DGClassID = rowTemp("DGClassID")
            newItem.DGSubClassID = rowTemp("DGSubClassID")
            newItem.DGUNIDNumber = rowTemp("DGUNIDNumber").ToString()
            newItem.DGShippingDesc = rowTemp("DGShippingDesc").ToString()
            ' DataRow lookup by column name ignores case when there is no exact match, so
            ' "DGPAckGroupID" still finds a column named DGPackGroupID.
            newItem.DGPackGroupID = rowTemp("DGPAckGroupID")
            If IsDBNull(rowTemp("DateEntered")) = False Then newItem.DateEntered = rowTemp("DateEntered")
            newItem.AutoPickup = rowTemp("AutoPickup")
            newItem.AutoDelivery = rowTemp("AutoDelivery")
            newItem.CubicWeight = rowTemp("CubicWeight")
            newItem.ChargeWeight = rowTemp("ChargeWeight")
            newItem.CubicOnForwardWeight = rowTemp("CubicOnForwardWeight")
            newItem.ChargeOnForwardWeight = rowTemp("ChargeOnForwardWeight")
            ' These customer columns, including the name and contact name, are assigned directly
            ' rather than through ToString. They therefore follow the null rule of the directly
            ' assigned columns, not the empty-string rule of the text columns.
            newItem.CustomerManAddress = rowTemp("CustomerManAddress")
            newItem.CustomerAddress = rowTemp("CustomerAddress")
            newItem.CustomerContactName = rowTemp("CustomerContactName")
            newItem.CustomerName = rowTemp("CustomerName")
            newItem.InvoiceID = rowTemp("InvoiceID")
            newItem.CNQuoteID = rowTemp("CNQuoteID")
            newItem.CustomerOrderID = rowTemp("CustomerOrderID")
            newItem.ConsignImported = rowTemp("ConsignImported")
            newItem.WebUserID = rowTemp("WebUserID")
            If IsDBNull(rowTemp("PrintDate")) = False Then newItem.PrintDate = rowTemp("PrintDate")
            newItem.PrintCount = rowTemp("PrintCount")
            ' The description is appended onto the builder the new object already holds, not
            ' assigned, so any text the object starts with stays in front of the row's text.
            newItem.ExtraChargeCalcDescription.Append(rowTemp("ExtraChargeCalcDescription").ToString())
            ' ToString then Val then CInt makes these flags tolerant of null and text. DBNull
            ' gives "" and then 0; "1" gives 1; "True" gives 0, because Val reads only the leading
            ' number.
            newItem.ExtraChargesPricedOK = CInt(Val(rowTemp("ExtraChargesPricedOK").ToString()))
            newItem.ConsignmentCalcDescription.Append(rowTemp("ConsignmentCalcDescription").ToString())
            newItem.PricedOK = CInt(Val(rowTemp("PricedOK").ToString()))
            newItem.BookInFlag = CInt(Val(rowTemp("BookInFlag").ToString()))
            newItem.ZeroCostConsignment = CInt(Val(rowTemp("ZeroCostConsignment").ToString()))
            newItem.IsConsolidatedChild = CInt(Val(rowTemp("IsConsolidatedChild").ToString()))
            newItem.IsConsolidatedParent = CInt(Val(rowTemp("IsConsolidatedParent").ToString()))
            ' Val without CInt yields a Double that is converted on assignment; a null or empty
            ' parent ID loads as 0.
            newItem.ConsolidatedParentID = Val(rowTemp("ConsolidatedParentID").ToString())
            newItem.CategoryID = rowTemp("CategoryID")
            newItem.IsDamaged = rowTemp("IsDamaged")
            newItem.IsShort = rowTemp("IsShort")
            newItem.IsLate = rowTemp("IsLate")
            newItem.ReturnRequestID = rowTemp("ReturnRequestID")
            newItem.SubcontractorID = rowTemp("SubcontractorID")
            ' Container and seal numbers are written straight into the underscore-prefixed members
            ' rather than through a property.
            newItem._ContainerID = rowTemp("ContainerID")
            newItem._SealNo = rowTemp("SealNo")
            newItem.IsSpecialRequirements = rowTemp("IsSpecialRequirements")
            newItem.PickupDepotID = rowTemp("PickupDepotID")
            newItem.DeliveryDepotID = rowTemp("DeliveryDepotID")
            newItem.Job_Reference = rowTemp("Job_Reference").ToString()
            newItem.StockOrderID = rowTemp("StockOrderID")
            newItem.ChargeTypeID = rowTemp("ChargeTypeID")
            newItem.EDIResponseRequired = rowTemp("EDIResponseRequired")
            newItem.TransitDays = rowTemp("TransitDays")
            newItem.LabelPrintCount = rowTemp("LabelPrintCount")
            newItem.IsOversizeLoad = rowTemp("IsOversizeLoad")
            newItem.AssignedToID = rowTemp("AssignedToID")
            If IsDBNull(rowTemp("DestinationDeliveredDate")) = False Then newItem.DestinationDeliveredDate = rowTemp("DestinationDeliveredDate")
            newItem.IsHandUnload = rowTemp("IsHandUnload")
            ' Property and column names differ from here down: TailLiftOnPickupFlag feeds
            ' IsTailLiftPickup, TailLiftOnDeliveryFlag feeds IsTailLiftDelivery, and the two
            ' SideLoaderOn columns feed IsSideLoadDelivery and IsSideLoadPickup. A renamed column
            ' must be changed in the string, not matched to the property name.
            newItem.IsTailLiftPickup = rowTemp("TailLiftOnPickupFlag")
            newItem.IsTailLiftDelivery = rowTemp("TailLiftOnDeliveryFlag")
            newItem.IsSideLoadDelivery = rowTemp("SideLoaderOnDeliveryFlag")
            newItem.IsSideLoadPickup = rowTemp("SideLoaderOnPickupFlag")
            newItem.IsTailLift = rowTemp("IsTailLift")
            newItem.IsPhoneCall = rowTemp("IsPhoneCall")
            newItem.IsChepTransfer = rowTemp("IsChepTransfer")
            newItem.IsTimeslot = rowTemp("IsTimeslot")
            newItem.IsPickupBooking = rowTemp("IsPickupBooking")
            newItem.LoadInterfaced = rowTemp("LoadInterfaced")
            If IsDBNull(rowTemp("LoadInterfacedDate")) = False Then newItem.LoadInterfacedDate = rowTemp("LoadInterfacedDate")
            newItem.PickupAttempts = rowTemp("PickupAttempts")
            newItem.PalletPickUpForConsignmentID = rowTemp("PalletPickUpForConsignmentID")
            newItem.PODID = rowTemp("PODID")
            newItem.RequiresPreDelivery = rowTemp("RequiresPreDelivery")
            newItem.PreDeliveryCompleted = rowTemp("PreDeliveryCompleted")
            If IsDBNull(rowTemp("PreDeliveryBookinDate")) = False Then newItem.PreDeliveryBookinDate = rowTemp("PreDeliveryBookinDate")
            newItem.PreDeliveryRejected = rowTemp("PreDeliveryRejected")
            newItem.DirectDeliveryFlag = rowTemp("DirectDeliveryFlag")
            newItem.TotalCost = rowTemp("TotalCost")
            If IsDBNull(rowTemp("PickupArrivedDate")) = False Then newItem.PickupArrivedDate = rowTemp("PickupArrivedDate")
            newItem.PickupArrivedUserID = rowTemp("PickupArrivedUserID")
            newItem.ConsignmentPickupOptionID = rowTemp("ConsignmentPickupOptionID")
            If IsDBNull(rowTemp("ActualPickupDate")) = False Then newItem.ActualPickupDate = rowTemp("ActualPickupDate")
            ' Totals are null-guarded like the dates, so a null total keeps the object's initial
            ' value instead of throwing.
            If IsDBNull(rowTemp("TotalWeight")) = False Then newItem.TotalWeight = rowTemp("TotalWeight")
            If IsDBNull(rowTemp("TotalItems")) = False Then newItem.TotalItems = rowTemp("TotalItems")
            If IsDBNull(rowTemp("TotalCostWeight")) = False Then newItem.TotalCostWeight = rowTemp("TotalCostWeight")
            newItem.ContainerPickupSenderID = rowTemp("ContainerPickupSenderID")
            newItem.ContainerPickupDirectFlag = rowTemp("ContainerPickupDirectFlag")
            newItem.ContainerDropOffReceiverID = rowTemp("ContainerDropOffReceiverID")
            newItem.ContainerDropOffDirectFlag = rowTemp("ContainerDropOffDirectFlag")
            newItem.SenderResidentialFlag = rowTemp("SenderResidentialFlag")
            newItem.ReceiverResidentialFlag = rowTemp("ReceiverResidentialFlag")
            newItem.RevenueIncompleteFlag = rowTemp("RevenueIncompleteFlag")
            newItem.RevenueManuallyAdjusted = rowTemp("RevenueManuallyAdjusted")
            newItem.ExternalNo = rowTemp("ExternalNo").ToString()
            newItem.ExternalID = rowTemp("ExternalID").ToString()
            newItem.CarrierLabelFileName = rowTemp("CarrierLabelFileName").ToString()
            newItem.SendInstructions = rowTemp("SendInstructions").ToString()
            newItem.RecvInstructions = rowTemp("RecvInstructions").ToString()
            newItem.ConsolidatedPricingFlag = rowTemp("ConsolidatedPricingFlag")
            newItem.DimensionsExceededFlag = rowTemp("DimensionsExceededFlag")
            newItem.NotSplitFlag = rowTemp("NotSplitFlag")
            If IsDBNull(rowTemp("PickupScheduledTime")) = False Then newItem.PickupScheduledTime = rowTemp("PickupScheduledTime")
            If IsDBNull(rowTemp("DeliveryScheduledTime")) = False Then newItem.DeliveryScheduledTime = rowTemp("DeliveryScheduledTime")
            If IsDBNull(rowTemp("TimedJobPickupTime")) = False Then newItem.TimedJobPickupTime = rowTemp("TimedJobPickupTime")
            If IsDBNull(rowTemp("TimedJobDeliveryTime")) = False Then newItem.TimedJobDeliveryTime = rowTemp("TimedJobDeliveryTime")
            If IsDBNull(rowTemp("LastViewed")) = False Then newItem.LastViewed = rowTemp("LastViewed")
            newItem.LastViewedByID = rowTemp("LastViewedByID")
            newItem.UsingActualDimensionsFlag = rowTemp("UsingActualDimensionsFlag")
            newItem.AlwaysUseActualDimensionsFlag = rowTemp("AlwaysUseActualDimensionsFlag")
            newItem.AlwaysUseDeclaredDimensionsFlag = rowTemp("AlwaysUseDeclaredDimensionsFlag")
            newItem.MultiLoadFlag = rowTemp("MultiLoadFlag")
            newItem.MultiLoadParentConsignmentID = rowTemp("MultiLoadParentConsignmentID")
            ' The lowercase "customerPickupFlag" resolves through the same case-insensitive column
            ' lookup.
            newItem.CustomerPickupFlag = rowTemp("customerPickupFlag")
            newItem.CustomerDropOffFlag = rowTemp("CustomerDropOffFlag")
            newItem.LabelImageFilename = rowTemp("LabelImageFilename").ToString()
            newItem.ExternalCommodityID = rowTemp("ExternalCommodityID").ToString()
            newItem.BookingReference = rowTemp("BookingReference").ToString()
            newItem.HasExceptionsFlag = rowTemp("HasExceptionsFlag")

            ' The _Orig members are filled only after every column has been read, so they hold the
            ' values as loaded from this row. AutoPickup and AutoDelivery are read again from the
            ' row; the others are copied from the properties just set. If the mapping throws
            ' earlier, none of these are set.
            newItem._OrigAutoPickup = rowTemp("AutoPickup")
            newItem._OrigAutoDelivery = rowTemp("AutoDelivery")
            newItem._OrigPhysicalStatusID = newItem.PhysicalStatusID
            newItem._OrigFinancialStatusID = newItem.FinancialStatusID
            newItem._OrigFreightTypeID = newItem.FreightTypeID
            newItem._OrigDeliveryDepotID = newItem.DeliveryDepotID
            newItem._OrigDirectDelivery = newItem.DirectDeliveryFlag
            newItem._OrigUsingActualDimensionsFlag = newItem.UsingActualDimensionsFlag

            ' Clearing the local reference only drops this method's handle; the DataSet and its
            ' row are untouched.
            rowTemp = Nothing

        Catch Ex As Exception
            ' Reports the failure under this method's name with Critical style. Because nothing is
            ' rethrown, control falls through to the Return below.
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        ' Returned in every case, whether the row loaded fully, partly or not at all.
        Return newItem
    End Function

    ''' <summary>
    ''' Sets the mode ID on the given consignment, then derives three pricing-related members from
    ''' it. The object's members are changed in place. For example, ID 3 loads TRANSPORT_MODE
    ''' parameter 3. A FlagField1 of 1 makes _TransportMode_IgnoreLinesForPricing True, and any
    ''' other value makes it False. Code and NumField1 become the mode code and extra charge ID.
    ''' </summary>
    Public Shared Sub PopulateTransportMode(ByRef typConsignment As cls_TMS_Consignment, lTransportModeID As Long, typConnection As IConnectionVars)
        Try
            With typConsignment
                ' The ID is written before the lookup, so if the lookup throws, the consignment
                ' keeps the new ID while the three derived members keep their earlier values.
                .TransportModeID = lTransportModeID
                ' Only positive IDs trigger a lookup; 0 or a negative ID goes to the reset branch
                ' without a parameter read.
                If .TransportModeID > 0 Then
                    ' If this lookup returns Nothing, reading its members below throws and the
                    ' handler runs, leaving the derived fields unchanged.
                    Dim objTransportMode As cls_Param = clsParamVar.GetClass(typConnection, "TRANSPORT_MODE", .TransportModeID, False)
                    ' The comparison is evaluated first and its Boolean result is assigned, so
                    ' only a FlagField1 of exactly 1 gives True.
                    ._TransportMode_IgnoreLinesForPricing = objTransportMode.FlagField1 = 1
                    ._TransportModeCode = objTransportMode.Code
                    ._TransportMode_ExtraChargeID = objTransportMode.NumField1
                Else
                    ' The reset branch clears all three derived members, so switching a
                    ' consignment to "no mode" removes any earlier mode's pricing effects.
                    ._TransportMode_IgnoreLinesForPricing = False
                    ._TransportModeCode = ""
                    ._TransportMode_ExtraChargeID = 0
                End If
            End With
        Catch ex As Exception
            ' Errors are reported rather than rethrown, so callers continue with the consignment
            ' in whatever state the Try block reached.
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
