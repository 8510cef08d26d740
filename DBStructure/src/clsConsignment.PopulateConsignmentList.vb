' Turns the first table of a query result DataSet into a list of consignment entities, one entity
' per row. The connector first classifies the DataSet; a Critical result is reported through the
' connection's handler, and only a Successful result leads to the row loop. Each row's columns are
' copied onto a new entity, and a handful of loaded values are snapshotted into the entity's _Orig
' fields. Unless only headers are wanted, related addresses, areas, debtor, transport mode,
' subcontractor data, charge type, depots, costs and direct manifest details are then filled in
' through further lookups that share the same connection. Any exception is reported through the
' same handler, and whatever list has been built so far is returned.
Imports System.Text
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Partial Public Class clsConsignment : Implements AdvancedTextBox.iGetDetails

#Region "Populate TMS_ConsignmentList"
    ' Purpose  : Populate TMS_Consignment objects with resultsetQuery in Dataset
    ' Returns  : List of Consignment objects
    ' Receives : dtsDataset Data set & bHeaderOnly

    Public Shared Function Populate_TMS_ConsignmentList(ByVal dtsDataset As DataSet,
                                                       ByVal bHeaderOnly As Boolean,
                                                       ByVal typConnection As IConnectionVars) _
    As List(Of LANTAVIA.Entities.cls_TMS_Consignment)
        ' The list is created outside the Try so it can still be returned after an error. If
        ' DatasetIsEmpty reports anything other than Successful, the list stays empty. If an
        ' exception occurs partway through the loop, the list keeps only the rows that were fully
        ' processed before it.
        Dim tmpList As New List(Of LANTAVIA.Entities.cls_TMS_Consignment)
        Try
            ' Only the Critical and Successful outcomes are handled below. Any other value skips
            ' both branches, so the function returns an empty list and reports nothing.
            Dim typError As TrueFalseErrorType

            ' fetch the enum
            typError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' callback on critical error
            If typError = TrueFalseErrorType.Critical Then
                ' generic, catch all
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typError = TrueFalseErrorType.Successful Then
                ' each row represents a complete consignment record
                For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                    ' create new consignment object
                    Dim tmpConsign As New LANTAVIA.Entities.cls_TMS_Consignment

                    ' Columns that are read without an IsDBNull check or ToString must hold a
                    ' value that converts to the property's type, because the assignment relies on
                    ' implicit conversion from Object. A column name that is missing from the
                    ' table makes Item throw ArgumentException, which jumps to the Catch and
                    ' abandons all remaining rows.
                    tmpConsign.ID = dtrRow.Item("ID")
                    ' ToString on a DBNull value gives an empty string, so text properties filled
                    ' this way never receive Nothing, even when the column is NULL.
                    tmpConsign.Consignment_Number = dtrRow.Item("Consignment_Number").ToString()
                    tmpConsign.Consignment_Reference = dtrRow.Item("Consignment_Reference").ToString()
                    ' Nullable date and time columns are guarded. When the column is NULL the
                    ' assignment is skipped, and the property keeps whatever default the new
                    ' entity was created with.
                    If Not IsDBNull(dtrRow.Item("Consignment_Date")) Then
                        tmpConsign.Consignment_Date = dtrRow.Item("Consignment_Date")
                    End If
                    ' DebtorID is stored here, and PopulateDebtor reads it later when bHeaderOnly
                    ' is False.
                    tmpConsign.DebtorID = dtrRow.Item("DebtorID")
                    tmpConsign.CustomerReference = dtrRow.Item("CustomerReference").ToString()
                    ' SenderAddressID and ReceiverAddressID are passed to clsAddress.GetAddress
                    ' further down, so both columns must be present even for a header-only load.
                    tmpConsign.SenderID = dtrRow.Item("SenderID")
                    tmpConsign.SenderAddressID = dtrRow.Item("SenderAddressID")
                    tmpConsign.SenderManAddress = dtrRow.Item("SenderManAddress")
                    tmpConsign.SenderName = dtrRow.Item("SenderName").ToString()
                    tmpConsign.SenderContactName = dtrRow.Item("SenderContactName").ToString()
                    tmpConsign.SenderTelephoneNo = dtrRow.Item("SenderTelephoneNo").ToString()
                    ' SenderAreaID and ReceiverAreaID are read here, before PopulateSenderArea and
                    ' PopulateReceiverArea run. Those methods are handed the entity, so they see
                    ' the IDs already set.
                    tmpConsign.SenderAreaID = dtrRow.Item("SenderAreaID")
                    tmpConsign.PickupFlag = dtrRow.Item("PickupFlag")
                    If Not IsDBNull(dtrRow.Item("PickupDate")) Then
                        tmpConsign.PickupDate = dtrRow.Item("PickupDate")
                    End If
                    ' Pickup and delivery time windows are stored separately from their dates, and
                    ' each part is guarded on its own. A row can therefore have a date without
                    ' times, or times without a date.
                    If Not IsDBNull(dtrRow.Item("PickupTimeFrom")) Then
                        tmpConsign.PickupTimeFrom = dtrRow.Item("PickupTimeFrom")
                    End If
                    If Not IsDBNull(dtrRow.Item("PickupTimeTo")) Then
                        tmpConsign.PickupTimeTo = dtrRow.Item("PickupTimeTo")
                    End If
                    tmpConsign.ReceiverID = dtrRow.Item("ReceiverID")
                    tmpConsign.ReceiverAddressID = dtrRow.Item("ReceiverAddressID")
                    tmpConsign.ReceiverManAddress = dtrRow.Item("ReceiverManAddress")
                    tmpConsign.ReceiverName = dtrRow.Item("ReceiverName").ToString()
                    tmpConsign.ReceiverContactName = dtrRow.Item("ReceiverContactName").ToString()
                    tmpConsign.ReceiverAreaID = dtrRow.Item("ReceiverAreaID")
                    tmpConsign.ReceiverTelephoneNo = dtrRow.Item("ReceiverTelephoneNo").ToString()
                    tmpConsign.DeliveryFlag = dtrRow.Item("DeliveryFlag")
                    If Not IsDBNull(dtrRow.Item("DeliveryDate")) Then
                        tmpConsign.DeliveryDate = dtrRow.Item("DeliveryDate")
                    End If
                    If Not IsDBNull(dtrRow.Item("DeliveryTimeFrom")) Then
                        tmpConsign.DeliveryTimeFrom = dtrRow.Item("DeliveryTimeFrom")
                    End If
                    If Not IsDBNull(dtrRow.Item("DeliveryTimeTo")) Then
                        tmpConsign.DeliveryTimeTo = dtrRow.Item("DeliveryTimeTo")
                    End If
                    If Not IsDBNull(dtrRow.Item("ActualDeliveryDate")) Then
                        tmpConsign.ActualDeliveryDate = dtrRow.Item("ActualDeliveryDate")
                    End If
                    If Not IsDBNull(dtrRow.Item("ActualDeliveryTime")) Then
                        tmpConsign.ActualDeliveryTime = dtrRow.Item("ActualDeliveryTime")
                    End If
                    ' The financial and physical status IDs are read here and then copied into the
                    ' _Orig snapshot below, so the snapshot matches the values stored in the row.
                    tmpConsign.FinancialStatusID = dtrRow.Item("FinancialStatusID")
                    tmpConsign.PhysicalStatusID = dtrRow.Item("PhysicalStatusID")
                    tmpConsign.Instructions = dtrRow.Item("Instructions").ToString()
                    tmpConsign.FreightTypeID = dtrRow.Item("FreightTypeID")
                    tmpConsign.PrintedFlag = dtrRow.Item("PrintedFlag")
                    tmpConsign.PODRequiredFlag = dtrRow.Item("PODRequiredFlag")
                    tmpConsign.TransportModeID = dtrRow.Item("TransportModeID")
                    tmpConsign.ChargeZoneID = dtrRow.Item("ChargeZoneID")
                    tmpConsign.EnteredByID = dtrRow.Item("EnteredByID")
                    ' Monetary values are copied exactly as stored. Nothing here recalculates
                    ' Total from SubTotal, ExtraCharges and Tax.
                    tmpConsign.SubTotal = dtrRow.Item("SubTotal")
                    tmpConsign.ExtraCharges = dtrRow.Item("ExtraCharges")
                    tmpConsign.Tax = dtrRow.Item("Tax")
                    tmpConsign.Total = dtrRow.Item("Total")
                    tmpConsign.Note = dtrRow.Item("Note").ToString()
                    tmpConsign.InsurerOfGoods = dtrRow.Item("InsurerOfGoods").ToString()
                    tmpConsign.InsuredValue = dtrRow.Item("InsuredValue")
                    tmpConsign.DGClassID = dtrRow.Item("DGClassID")
                    tmpConsign.DGSubClassID = dtrRow.Item("DGSubClassID")
                    tmpConsign.DGUNIDNumber = dtrRow.Item("DGUNIDNumber").ToString()
                    tmpConsign.DGShippingDesc = dtrRow.Item("DGShippingDesc").ToString()
                    tmpConsign.DGPackGroupID = dtrRow.Item("DGPackGroupID")
                    If Not IsDBNull(dtrRow.Item("LastUpdated")) Then
                        tmpConsign.LastUpdated = dtrRow.Item("LastUpdated")
                    End If
                    tmpConsign.LastUserID = dtrRow.Item("LastUserID")
                    ' OverrideSubTotal and OrgSubTotal are taken straight from the row, with no
                    ' comparison against SubTotal at this point.
                    tmpConsign.OverrideSubTotal = dtrRow.Item("OverrideSubTotal")
                    tmpConsign.OrgSubTotal = dtrRow.Item("OrgSubTotal")
                    If Not IsDBNull(dtrRow.Item("DateEntered")) Then
                        tmpConsign.DateEntered = dtrRow.Item("DateEntered")
                    End If
                    tmpConsign.AutoPickup = dtrRow.Item("AutoPickup")
                    tmpConsign.AutoDelivery = dtrRow.Item("AutoDelivery")
                    tmpConsign.CubicWeight = dtrRow.Item("CubicWeight")
                    tmpConsign.ChargeWeight = dtrRow.Item("ChargeWeight")
                    tmpConsign.CubicOnForwardWeight = dtrRow.Item("CubicOnForwardWeight")
                    tmpConsign.ChargeOnForwardWeight = dtrRow.Item("ChargeOnForwardWeight")
                    tmpConsign.CustomerManAddress = dtrRow.Item("CustomerManAddress")
                    tmpConsign.CustomerName = dtrRow.Item("CustomerName").ToString()
                    tmpConsign.CustomerAddress = dtrRow.Item("CustomerAddress").ToString()
                    tmpConsign.CustomerContactName = dtrRow.Item("CustomerContactName").ToString()
                    tmpConsign.SalesmanID = dtrRow.Item("SalesmanID")
                    tmpConsign.InvoiceID = dtrRow.Item("InvoiceID")
                    tmpConsign.Forwarding_PreforwarderID = dtrRow.Item("Forwarding_PreforwarderID")
                    tmpConsign.Forwarding_OnforwarderID = dtrRow.Item("Forwarding_OnforwarderID")
                    tmpConsign.Forwarding_PreforwardingReference = dtrRow.Item("Forwarding_PreforwardingReference").ToString()
                    tmpConsign.Forwarding_OnforwardingReference = dtrRow.Item("Forwarding_OnforwardingReference").ToString()
                    tmpConsign.CNQuoteID = dtrRow.Item("CNQuoteID")
                    tmpConsign.CustomerOrderID = dtrRow.Item("CustomerOrderID")
                    tmpConsign.ConsignImported = dtrRow.Item("ConsignImported")
                    tmpConsign.WebUserID = dtrRow.Item("WebUserID")
                    tmpConsign.PricingDetail = dtrRow.Item("PricingDetail").ToString()
                    If Not IsDBNull(dtrRow.Item("PrintDate")) Then
                        tmpConsign.PrintDate = dtrRow.Item("PrintDate")
                    End If
                    tmpConsign.PrintCount = dtrRow.Item("PrintCount")
                    ' Each entity gets its own new StringBuilder built from the column text, so
                    ' later appends to one consignment's description do not affect any other
                    ' consignment. A NULL column gives an empty builder.
                    tmpConsign.ExtraChargeCalcDescription = New StringBuilder(dtrRow.Item("ExtraChargeCalcDescription").ToString())
                    tmpConsign.ExtraChargesPricedOK = dtrRow.Item("ExtraChargesPricedOK")
                    tmpConsign.ConsignmentCalcDescription = New StringBuilder(dtrRow.Item("ConsignmentCalcDescription").ToString())
                    tmpConsign.PricedOK = dtrRow.Item("PricedOK")
                    tmpConsign.ZeroCostConsignment = dtrRow.Item("ZeroCostConsignment")
                    tmpConsign.BookInFlag = dtrRow.Item("BookInFlag")
                    tmpConsign.IsConsolidatedChild = dtrRow.Item("IsConsolidatedChild")
                    tmpConsign.IsConsolidatedParent = dtrRow.Item("IsConsolidatedParent")
                    tmpConsign.ConsolidatedParentID = dtrRow.Item("ConsolidatedParentID")
                    tmpConsign.CategoryID = dtrRow.Item("CategoryID")
                    tmpConsign.IsDamaged = dtrRow.Item("IsDamaged")
                    tmpConsign.IsShort = dtrRow.Item("IsShort")
                    tmpConsign.ReturnRequestID = dtrRow.Item("ReturnRequestID")
                    tmpConsign.SubcontractorID = dtrRow.Item("SubcontractorID")
                    tmpConsign.IsLate = dtrRow.Item("IsLate")
                    tmpConsign.IsSpecialRequirements = dtrRow.Item("IsSpecialRequirements")
                    tmpConsign.PickupDepotID = dtrRow.Item("PickupDepotID")
                    tmpConsign.DeliveryDepotID = dtrRow.Item("DeliveryDepotID")
                    tmpConsign.Job_Reference = dtrRow.Item("Job_Reference").ToString()
                    tmpConsign.StockOrderID = dtrRow.Item("StockOrderID")
                    tmpConsign.ChargeTypeID = dtrRow.Item("ChargeTypeID")
                    tmpConsign.EDIResponseRequired = dtrRow.Item("EDIResponseRequired")
                    tmpConsign.TransitDays = dtrRow.Item("TransitDays")
                    tmpConsign.LabelPrintCount = dtrRow.Item("LabelPrintCount")
                    tmpConsign.IsOversizeLoad = dtrRow.Item("IsOversizeLoad")
                    tmpConsign.AssignedToID = dtrRow.Item("AssignedToID")
                    If Not IsDBNull(dtrRow.Item("DestinationDeliveredDate")) Then
                        tmpConsign.DestinationDeliveredDate = dtrRow.Item("DestinationDeliveredDate")
                    End If
                    tmpConsign.IsHandUnload = dtrRow.Item("IsHandUnload")
                    tmpConsign.IsTailLift = dtrRow.Item("IsTailLift")
                    ' The property names on the next four lines differ from their column names:
                    ' the TailLiftOn and SideLoaderOn flag columns feed the IsTailLift and
                    ' IsSideLoad properties. Renaming either side means editing these lines.
                    tmpConsign.IsTailLiftPickup = dtrRow.Item("TailLiftOnPickupFlag")
                    tmpConsign.IsTailLiftDelivery = dtrRow.Item("TailLiftOnDeliveryFlag")
                    tmpConsign.IsSideLoadDelivery = dtrRow.Item("SideLoaderOnDeliveryFlag")
                    tmpConsign.IsSideLoadPickup = dtrRow.Item("SideLoaderOnPickupFlag")
                    tmpConsign.IsPhoneCall = dtrRow.Item("IsPhoneCall")
                    tmpConsign.IsChepTransfer = dtrRow.Item("IsChepTransfer")
                    tmpConsign.IsTimeslot = dtrRow.Item("IsTimeslot")
                    tmpConsign.IsPickupBooking = dtrRow.Item("IsPickupBooking")
                    tmpConsign.LoadInterfaced = dtrRow.Item("LoadInterfaced")
                    If Not IsDBNull(dtrRow.Item("LoadInterfacedDate")) Then
                        tmpConsign.LoadInterfacedDate = dtrRow.Item("LoadInterfacedDate")
                    End If
                    tmpConsign.PickupAttempts = dtrRow.Item("PickupAttempts")
                    ' The column name differs only in case from the property name.
                    ' DataColumnCollection looks names up without regard to case when the match is
                    ' unique, so this resolves. The same applies to customerPickupFlag below.
                    tmpConsign.PalletPickUpForConsignmentID = dtrRow.Item("PalletPickupForConsignmentID")
                    tmpConsign.PODID = dtrRow.Item("PODID")
                    tmpConsign.RequiresPreDelivery = dtrRow.Item("RequiresPreDelivery")
                    tmpConsign.PreDeliveryCompleted = dtrRow.Item("PreDeliveryCompleted")
                    If Not IsDBNull(dtrRow.Item("PreDeliveryBookinDate")) Then
                        tmpConsign.PreDeliveryBookinDate = dtrRow.Item("PreDeliveryBookinDate")
                    End If
                    tmpConsign.PreDeliveryRejected = dtrRow.Item("PreDeliveryRejected")
                    tmpConsign.DirectDeliveryFlag = dtrRow.Item("DirectDeliveryFlag")
                    tmpConsign.TotalCost = dtrRow.Item("TotalCost")
                    If Not IsDBNull(dtrRow.Item("PickupArrivedDate")) Then
                        tmpConsign.PickupArrivedDate = dtrRow.Item("PickupArrivedDate")
                    End If
                    tmpConsign.PickupArrivedUserID = dtrRow.Item("PickupArrivedUserID")
                    tmpConsign.ConsignmentPickupOptionID = dtrRow.Item("ConsignmentPickupOptionID")
                    If Not IsDBNull(dtrRow.Item("ActualPickupDate")) Then
                        tmpConsign.ActualPickupDate = dtrRow.Item("ActualPickupDate")
                    End If
                    tmpConsign.TotalWeight = dtrRow.Item("TotalWeight")
                    ' TotalItems is guarded like the dates. A NULL count leaves the entity's
                    ' default value in place instead of reaching the conversion.
                    If Not IsDBNull(dtrRow.Item("TotalItems")) Then
                        tmpConsign.TotalItems = dtrRow.Item("TotalItems")
                    End If
                    tmpConsign.ContainerPickupSenderID = dtrRow.Item("ContainerPickupSenderID")
                    tmpConsign.ContainerDropOffReceiverID = dtrRow.Item("ContainerDropOffReceiverID")
                    tmpConsign.SenderResidentialFlag = dtrRow.Item("SenderResidentialFlag")
                    tmpConsign.ReceiverResidentialFlag = dtrRow.Item("ReceiverResidentialFlag")
                    tmpConsign.ContainerDropOffDirectFlag = dtrRow.Item("ContainerDropOffDirectFlag")
                    tmpConsign.ContainerPickupDirectFlag = dtrRow.Item("ContainerPickupDirectFlag")
                    tmpConsign.RevenueIncompleteFlag = dtrRow.Item("RevenueIncompleteFlag")
                    tmpConsign.RevenueManuallyAdjusted = dtrRow.Item("RevenueManuallyAdjusted")
                    tmpConsign.SendInstructions = dtrRow.Item("SendInstructions").ToString()
                    tmpConsign.RecvInstructions = dtrRow.Item("RecvInstructions").ToString()
                    tmpConsign.ConsolidatedPricingFlag = dtrRow.Item("ConsolidatedPricingFlag")
                    tmpConsign.DimensionsExceededFlag = dtrRow.Item("DimensionsExceededFlag")
                    tmpConsign.NotSplitFlag = dtrRow.Item("NotSplitFlag")
                    If Not IsDBNull(dtrRow.Item("PickupScheduledTime")) Then
                        tmpConsign.PickupScheduledTime = dtrRow.Item("PickupScheduledTime")
                    End If
                    If Not IsDBNull(dtrRow.Item("DeliveryScheduledTime")) Then
                        tmpConsign.DeliveryScheduledTime = dtrRow.Item("DeliveryScheduledTime")
                    End If
                    If Not IsDBNull(dtrRow.Item("TimedJobPickupTime")) Then
                        tmpConsign.TimedJobPickupTime = dtrRow.Item("TimedJobPickupTime")
                    End If
                    If Not IsDBNull(dtrRow.Item("TimedJobDeliveryTime")) Then
                        tmpConsign.TimedJobDeliveryTime = dtrRow.Item("TimedJobDeliveryTime")
                    End If
                    If Not IsDBNull(dtrRow.Item("LastViewed")) Then
                        tmpConsign.LastViewed = dtrRow.Item("LastViewed")
                    End If
                    tmpConsign.LastViewedByID = dtrRow.Item("LastViewedByID")
                    tmpConsign.UsingActualDimensionsFlag = dtrRow.Item("UsingActualDimensionsFlag")
                    tmpConsign.AlwaysUseActualDimensionsFlag = dtrRow.Item("AlwaysUseActualDimensionsFlag")
                    tmpConsign.AlwaysUseDeclaredDimensionsFlag = dtrRow.Item("AlwaysUseDeclaredDimensionsFlag")
                    tmpConsign.MultiLoadFlag = dtrRow.Item("MultiLoadFlag")
                    tmpConsign.MultiLoadParentConsignmentID = dtrRow.Item("MultiLoadParentConsignmentID")
                    tmpConsign.CustomerPickupFlag = dtrRow.Item("customerPickupFlag")
                    tmpConsign.CustomerDropOffFlag = dtrRow.Item("CustomerDropOffFlag")
                    tmpConsign.HasExceptionsFlag = dtrRow.Item("HasExceptionsFlag")
                    tmpConsign.LabelImageFilename = dtrRow.Item("LabelImageFilename").ToString()
                    tmpConsign.ExternalCommodityID = dtrRow.Item("ExternalCommodityID")
                    ' Goes through ToString like the other text columns, so a NULL here is
                    ' turned into an empty string.
                    tmpConsign.BookingReference = dtrRow.Item("BookingReference").ToString()

                    ' keep original values
                    tmpConsign._OrigAutoPickup = tmpConsign.AutoPickup
                    ' The snapshot is taken after every column has been read and before any
                    ' related lookups run. The _Orig fields therefore hold the values as loaded
                    ' from the row. Only these seven fields are snapshotted.
                    tmpConsign._OrigAutoDelivery = tmpConsign.AutoDelivery
                    tmpConsign._OrigPhysicalStatusID = tmpConsign.PhysicalStatusID
                    tmpConsign._OrigFinancialStatusID = tmpConsign.FinancialStatusID
                    tmpConsign._OrigFreightTypeID = tmpConsign.FreightTypeID
                    tmpConsign._OrigDeliveryDepotID = tmpConsign.DeliveryDepotID
                    tmpConsign._OrigDirectDelivery = tmpConsign.DirectDeliveryFlag
                    ' Dont populate entity if we only need it's basic details
                    If Not bHeaderOnly Then
                        ' sender
                        clsAddress.GetAddress(typConnection, tmpConsign.SenderAddressID, tmpConsign.SenderAddress)
                        ' receiver
                        clsAddress.GetAddress(typConnection, tmpConsign.ReceiverAddressID, tmpConsign.ReceiverAddress)
                        'populate senderArea and ReceiverArea
                        PopulateSenderArea(tmpConsign, typConnection)
                        ' The area lookups run after both addresses have been fetched. Each one
                        ' receives the whole entity and the shared connection.
                        PopulateReceiverArea(tmpConsign, typConnection)

                        ' populate debtor
                        PopulateDebtor(tmpConsign, typConnection)

                        ' populate transport mode
                        PopulateTransportMode(tmpConsign, tmpConsign.TransportModeID, typConnection)
                        'populate dhcOnfwzone
                        PopulateSubcontractorZone(tmpConsign, tmpConsign.SubcontractorID, tmpConsign.ReceiverAddressID, typConnection)
                        ' The subcontractor zone lookup uses the row's SubcontractorID together
                        ' with ReceiverAddressID. The calculation method lookup uses only
                        ' SubcontractorID.
                        PopulateSubcontractorCalcMethod(tmpConsign, tmpConsign.SubcontractorID, typConnection)

                        'populate chargeType
                        PopulateChargeType(tmpConsign, typConnection)
                        'Populate Depots
                        PopulateAreaDepots(tmpConsign, typConnection, True)

                        ' Costs are loaded with a separate call for each consignment, keyed on the
                        ' ID read from the row. A full load therefore issues several further
                        ' lookups per row, while a header-only load issues none. For example, with
                        ' bHeaderOnly True and two rows, the result holds two entities that carry
                        ' only column values and snapshots.
                        tmpConsign.ConsignmentCosts = clsConsignmentCost.GetTMS_ConsignmentCost(tmpConsign.ID, False, typConnection)


                        ' Direct manifest details are fetched only when the row's
                        ' DirectDeliveryFlag equals YesNoType.Yes. Any other value leaves those
                        ' details unpopulated.
                        If tmpConsign.DirectDeliveryFlag = YesNoType.Yes Then
                            PopulateDirectManifestDetails(tmpConsign, typConnection)
                        End If
                    End If

                    ' add to list
                    tmpList.Add(tmpConsign)

                Next
            End If
        Catch ex As Exception
            ' GetCurrentMethod.Name passes this function's own name to the handler. The entity
            ' being built when the exception occurred is never added, because Add runs only after
            ' all mapping and lookups for that row succeed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The return value is never Nothing. On an error or an empty result it is an empty or
        ' partial list.
        Return tmpList
    End Function

#End Region

End Class
