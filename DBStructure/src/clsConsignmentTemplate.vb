' Turns stored consignment templates into dated consignments, and loads, checks, inserts and
' updates rows of the TMS_ConsignmentTemplate table. To create a consignment, the code loads a
' template through GetConsignment, clears its identity fields, and stamps the requested date, the
' current user and the raised statuses. It then derives container and fleet lines from the pallet
' counts, prices the result through the supplied IRepriceConsignment and saves it with the base
' class insert. Loading builds the select, copies the first row, then adds addresses, areas,
' debtor, lines and extra charges. Insert and update send the header, line and extra charge SQL
' inside one transaction, and errors go to the connection's handler instead of being thrown.
Imports LANTAVIA_DX_Controls
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Every member is Shared, so the class holds no instance state. Inheriting clsConsignment lets the
''' creation path reach base class helpers, but this class declares its own InsertConsignment, so
''' base versions must be named with the clsConsignment qualifier.
''' </summary>
Public Class clsConsignmentTemplate
    Inherits clsConsignment

    ' Create Consignments from Templates selected for given Date
    Public Shared Function CreateConsignment(typConsignmentTemplateIDs As List(Of Long), dteConsignmentDate As Date, insRepriceCons As IRepriceConsignment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long

        ' Each template is handled on its own, so one template that fails to save does not stop
        ' the ones after it. The private overload reports its own errors and only returns False.
        Try
            ' Counts only the consignments that were saved. Skipped or failed templates add
            ' nothing, so a list of 5 IDs with 2 failures returns 3.
            Dim lCreatedCount As Long = 0

            ' The loop variable is inferred as Long from the list, so the call below binds to the
            ' private Long overload rather than calling this method again. An empty list skips the
            ' loop and returns 0.
            For Each lConsignmentTemplateID In typConsignmentTemplateIDs

                ' Create this ConsignmentTemplate
                If CreateConsignment(lConsignmentTemplateID, dteConsignmentDate, insRepriceCons, typConnection) = True Then lCreatedCount += 1

            Next lConsignmentTemplateID

            ' The count is returned only when the loop finishes. If an exception escapes, the
            ' Catch reports it and the function ends with no Return, so the caller receives the
            ' Long default of 0, not the count so far.
            Return lCreatedCount

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' Create a Consignment from a Template
    Private Shared Function CreateConsignment(lConsignmentTemplateID As Long, dteConsignmentDate As Date, insRepriceCons As IRepriceConsignment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Stays False unless the final insert succeeds. This means any exception along the way, or
        ' a failed save, reports as not created to the public overload.
        Dim bSaved As Boolean = False

        ' The template object that is loaded is edited in place and then saved as the new
        ' consignment. No separate consignment object is built.
        Try
            ' Get the Template details
            Dim typConsignmentTemplate As cls_TMS_ConsignmentTemplate = GetConsignment(lConsignmentTemplateID, typConnection)
            ' Declared Decimal despite the dbl prefix. It starts at 0 and adds up Items plus
            ' Pallets for every template line.
            Dim dblTotalPallets As Decimal

            ' Start with a blank ID
            With typConsignmentTemplate
                ' Clearing the ID means the object no longer points at the template row, so the
                ' save below writes a new record instead of carrying over the template's key.
                .ID = 0
                ' The template's own number is cleared so it is not copied onto the consignment
                ' being created.
                .Consignment_Number = ""
                ' The default reference flag is turned on only when the CN_DEFAULTREFERENCE
                ' default equals the connection's Yes value. In any other case the flag keeps
                ' whatever value it held when the template was loaded.
                If clsConsignment._typConsignmentDefaults(typConnection).GetValue_DefaultValue("CN_DEFAULTREFERENCE") = clsYesNoVar.Yes(typConnection) Then
                    ._DefaultReference = True
                End If
                ' Every consignment made from the same template in one call gets the date passed
                ' in by the caller, not a date stored on the template.
                .Consignment_Date = dteConsignmentDate

                ' Update EnteredOn to be now
                .PickupDate = .Consignment_Date
                ' Both the entered and last-changed audit fields are set to the user and time of
                ' this run, so the new record shows who generated it, not who made the template.
                .EnteredByID = typConnection.chlHandler.UserID
                .DateEntered = Now()
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now()

                ' Adjust the Delivery date
                .DeliveryDate = GetDeliveryDate(typConsignmentTemplate, typConnection, Date.MinValue)

                ' Set Status from the Parameters
                .FinancialStatusID = Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Raised, ReturnTypes.ID, typConnection))
                .PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Raised, ReturnTypes.ID, typConnection))

                ' Set the areas and depots
                If .PickupDepotID = 0 Or .DeliveryDepotID = 0 Then
                    PopulateAreaDepots(typConsignmentTemplate, typConnection, False)
                End If

                ' Reset the line IDs
                If IsArray(.ConsignmentLines) = True Then
                    ' Indexes run from 0 to Count - 1, so an array with no elements skips the
                    ' loop.
                    For y = 0 To .ConsignmentLines.Count - 1
                        .ConsignmentLines(y).ID = 0
                    Next y
                End If

                ' Reset the Extracharge IDs
                If IsArray(.ExtraChargeLines) = True Then
                    ' Same reset as for the lines, applied to the extra charges so their template
                    ' IDs are not carried over.
                    For y = 0 To .ExtraChargeLines.Count - 1
                        .ExtraChargeLines(y).ID = 0
                    Next y
                End If

                ' Get the Pallet Count from the templatelines
                For Each typLine In typConsignmentTemplate.ConsignmentLines
                    ' Items and Pallets are added together for each line. For example, one line
                    ' with 2.5 pallets and another with 1 item give 3.5.
                    dblTotalPallets += typLine.Items + typLine.Pallets
                Next typLine
                ' Rounds the total up to a whole number so the loops below get a count. The
                ' example 3.5 becomes 4, and an exact 3 stays 3.
                dblTotalPallets = Math.Ceiling(dblTotalPallets)

                ' Populate containers for FCL (Full Container Load) type ConsignmentTemplates, so a container line is inserted for each consignment created
                If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, typConsignmentTemplate.FreightTypeID, ReturnTypes.FlagField1, False) = True Then
                    ' Adds one default container line for each counted unit. A total of 4 runs i
                    ' from 0 to 3, giving four lines, and a total of 0 gives the range 0 To -1,
                    ' which adds none. The test reads FlagField1 of the template's FREIGHT_TYPE
                    ' parameter and defaults to False.
                    For i As Integer = 0 To CInt(dblTotalPallets - 1)
                        Dim typContainerLine As New cls_TMS_ConsignmentContainer
                        ' Set the container line just add them in a default as vehicles could have difference configs
                        typConsignmentTemplate.ContainerLines.Add(typContainerLine)
                    Next i
                End If

                ' Populate fleet lines for FFL (Full Fleet Load) type ConsignmentTemplates, so a fleet line is inserted for each consignment created
                If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, typConsignmentTemplate.FreightTypeID, ReturnTypes.FlagField1, False) = True Then
                    ' Adds one default fleet line per counted unit in the same way, gated by the
                    ' same FREIGHT_TYPE FlagField1 lookup on the template's FreightTypeID.
                    For i As Integer = 0 To CInt(dblTotalPallets - 1)
                        Dim typFleetLine As New cls_TMS_ConsignmentFleet
                        ' Set the fleet line just add them in a default as vehicles could have difference configs
                        typConsignmentTemplate.FleetLines.Add(typFleetLine)
                    Next i
                End If

                ' Runs after the lines, containers and fleet lines are in place and before
                ' pricing, so it works on the finished line set.
                PopulateDeclaredFromActuals(typConsignmentTemplate, typConnection)

            End With

            ' Pricing goes through the injected interface before the save, so whatever it writes
            ' onto the object is part of the inserted record.
            insRepriceCons.PriceConsignment(typConsignmentTemplate, typConnection)

            ' Save the Consignment to the database
            bSaved = clsConsignment.InsertConsignment(typConsignmentTemplate, typConnection, False, False, False, "", 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Placed after the Try block so a value is returned even when the Catch ran. In that case
        ' it is still False.
        Return bSaved

    End Function

    'SNIPPET: isexist
    Public Shared Function IsExist_ConsignmentTemplate(sCode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        ' The return value starts as False, so an exception caught below also reads as not
        ' existing.
        IsExist_ConsignmentTemplate = False
        Try
            Dim sSQLCmd As String = ""
            ' Matches the Code exactly and leaves out the row whose ID equals lExceptID. This lets
            ' an edited template be checked against every template except itself. With the default
            ' of 0, only a row with ID 0 would be left out.
            sSQLCmd = GetSQL_TMS_Consignment(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQLCmd)
            ' DatasetIsEmpty gives a three-way result, so a query failure can be told apart from
            ' an empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                ' A failed query is reported and then treated as not found. Callers therefore
                ' cannot tell a lookup error from a free code by the return value alone.
                Case LANTAVIA.Enums.TrueFalseErrorType.Failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    IsExist_ConsignmentTemplate = False
                Case LANTAVIA.Enums.TrueFalseErrorType.FoundData
                    IsExist_ConsignmentTemplate = True
                Case LANTAVIA.Enums.TrueFalseErrorType.NoData
                    IsExist_ConsignmentTemplate = False
            End Select

            ' Leaves once the Select has set the result, which skips the Catch block.
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    'SNIPPET: populate
    Public Shared Sub Populate_TMS_Consignment(dstDataset As DataSet, typTMS_Consignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Copies the first row of the first table onto the entity passed in. Any other rows are
        ' ignored, so the caller must filter the query down to the record it wants.
        Try
            ' Columns are read by name, so the column order in GetSQL_TMS_Consignment does not
            ' have to match this list. Each name read here must appear in that select.
            With dstDataset.Tables(0).Rows(0)
                ' Columns assigned directly without a DBNull check, like this one, must be
                ' non-null in the table. A NULL would throw on conversion, and the Catch would
                ' report it, leaving the entity only partly filled.
                typTMS_Consignment.ID = .Item("ID")
                ' ToString on a DBNull value gives an empty string, so text columns read this way
                ' arrive as "" when NULL.
                typTMS_Consignment.Consignment_Number = .Item("Consignment_Number").ToString
                typTMS_Consignment.Consignment_Reference = .Item("Consignment_Reference").ToString
                ' Date columns are copied only when not NULL. A NULL leaves the entity's existing
                ' value in place, which for a fresh object is its default.
                If Not IsDBNull(.Item("Consignment_Date")) Then typTMS_Consignment.Consignment_Date = .Item("Consignment_Date")
                typTMS_Consignment.DebtorID = .Item("DebtorID")
                typTMS_Consignment.CustomerReference = .Item("CustomerReference").ToString
                typTMS_Consignment.SenderID = .Item("SenderID")
                typTMS_Consignment.SenderAddressID = .Item("SenderAddressID")
                typTMS_Consignment.SenderManAddress = .Item("SenderManAddress")
                typTMS_Consignment.SenderName = .Item("SenderName").ToString
                typTMS_Consignment.SenderContactName = .Item("SenderContactName").ToString
                typTMS_Consignment.SenderTelephoneNo = .Item("SenderTelephoneNo").ToString
                typTMS_Consignment.SenderAreaID = .Item("SenderAreaID")
                typTMS_Consignment.PickupFlag = .Item("PickupFlag")
                If Not IsDBNull(.Item("PickupDate")) Then typTMS_Consignment.PickupDate = .Item("PickupDate")
                If Not IsDBNull(.Item("PickupTimeFrom")) Then typTMS_Consignment.PickupTimeFrom = .Item("PickupTimeFrom")
                If Not IsDBNull(.Item("PickupTimeTo")) Then typTMS_Consignment.PickupTimeTo = .Item("PickupTimeTo")
                typTMS_Consignment.ReceiverID = .Item("ReceiverID")
                typTMS_Consignment.ReceiverAddressID = .Item("ReceiverAddressID")
                typTMS_Consignment.ReceiverManAddress = .Item("ReceiverManAddress")
                typTMS_Consignment.ReceiverName = .Item("ReceiverName").ToString
                typTMS_Consignment.ReceiverContactName = .Item("ReceiverContactName").ToString
                typTMS_Consignment.ReceiverTelephoneNo = .Item("ReceiverTelephoneNo").ToString
                typTMS_Consignment.ReceiverAreaID = .Item("ReceiverAreaID")
                typTMS_Consignment.DeliveryFlag = .Item("DeliveryFlag")
                If Not IsDBNull(.Item("DeliveryDate")) Then typTMS_Consignment.DeliveryDate = .Item("DeliveryDate")
                If Not IsDBNull(.Item("DeliveryTimeFrom")) Then typTMS_Consignment.DeliveryTimeFrom = .Item("DeliveryTimeFrom")
                If Not IsDBNull(.Item("DeliveryTimeTo")) Then typTMS_Consignment.DeliveryTimeTo = .Item("DeliveryTimeTo")
                If Not IsDBNull(.Item("ActualDeliveryDate")) Then typTMS_Consignment.ActualDeliveryDate = .Item("ActualDeliveryDate")
                If Not IsDBNull(.Item("ActualDeliveryTime")) Then typTMS_Consignment.ActualDeliveryTime = .Item("ActualDeliveryTime")
                typTMS_Consignment.FinancialStatusID = .Item("FinancialStatusID")
                typTMS_Consignment.PhysicalStatusID = .Item("PhysicalStatusID")
                typTMS_Consignment.Instructions = .Item("Instructions").ToString
                typTMS_Consignment.FreightTypeID = .Item("FreightTypeID")
                typTMS_Consignment.SalesmanID = .Item("SalesmanID")
                typTMS_Consignment.PrintedFlag = .Item("PrintedFlag")
                typTMS_Consignment.PODRequiredFlag = .Item("PODRequiredFlag")
                typTMS_Consignment.TransportModeID = .Item("TransportModeID")
                typTMS_Consignment.ChargeZoneID = .Item("ChargeZoneID")
                typTMS_Consignment.EnteredByID = .Item("EnteredByID")
                typTMS_Consignment.SubTotal = .Item("SubTotal")
                typTMS_Consignment.OrgSubTotal = .Item("OrgSubTotal")
                typTMS_Consignment.OverrideSubTotal = .Item("OverrideSubTotal")
                typTMS_Consignment.ExtraCharges = .Item("ExtraCharges")
                typTMS_Consignment.Tax = .Item("Tax")
                typTMS_Consignment.Total = .Item("Total")
                typTMS_Consignment.Note = .Item("Note").ToString
                typTMS_Consignment.Forwarding_PreforwarderID = .Item("Forwarding_PreforwarderID")
                typTMS_Consignment.Forwarding_OnforwarderID = .Item("Forwarding_OnforwarderID")
                typTMS_Consignment.Forwarding_PreforwardingReference = .Item("Forwarding_PreforwardingReference").ToString
                typTMS_Consignment.Forwarding_OnforwardingReference = .Item("Forwarding_OnforwardingReference").ToString
                typTMS_Consignment.InsurerOfGoods = .Item("InsurerOfGoods").ToString
                typTMS_Consignment.InsuredValue = .Item("InsuredValue")
                If Not IsDBNull(.Item("LastUpdated")) Then typTMS_Consignment.LastUpdated = .Item("LastUpdated")
                typTMS_Consignment.LastUserID = .Item("LastUserID")
                typTMS_Consignment.DGClassID = .Item("DGClassID")
                typTMS_Consignment.DGSubClassID = .Item("DGSubClassID")
                typTMS_Consignment.DGUNIDNumber = .Item("DGUNIDNumber").ToString
                typTMS_Consignment.DGShippingDesc = .Item("DGShippingDesc").ToString
                typTMS_Consignment.DGPackGroupID = .Item("DGPAckGroupID")
                If Not IsDBNull(.Item("DateEntered")) Then typTMS_Consignment.DateEntered = .Item("DateEntered")
                typTMS_Consignment.AutoPickup = .Item("AutoPickup")
                typTMS_Consignment.AutoDelivery = .Item("AutoDelivery")
                typTMS_Consignment.CubicWeight = .Item("CubicWeight")
                typTMS_Consignment.ChargeWeight = .Item("ChargeWeight")
                typTMS_Consignment.CubicOnForwardWeight = .Item("CubicOnForwardWeight")
                typTMS_Consignment.ChargeOnForwardWeight = .Item("ChargeOnForwardWeight")
                typTMS_Consignment.CustomerManAddress = .Item("CustomerManAddress")
                typTMS_Consignment.CustomerAddress = .Item("CustomerAddress")
                typTMS_Consignment.CustomerContactName = .Item("CustomerContactName")
                typTMS_Consignment.CustomerName = .Item("CustomerName")
                typTMS_Consignment.InvoiceID = .Item("InvoiceID")
                typTMS_Consignment.CNQuoteID = .Item("CNQuoteID")
                typTMS_Consignment.CustomerOrderID = .Item("CustomerOrderID")
                typTMS_Consignment.ConsignImported = .Item("ConsignImported")
                typTMS_Consignment.WebUserID = .Item("WebUserID")

                ' The seven weekday flags, together with the AutoCreate fields that follow, belong
                ' only to the template table and are not among the consignment columns read
                ' elsewhere.
                typTMS_Consignment.Pickup_Monday = .Item("Pickup_Monday")
                typTMS_Consignment.Pickup_Tuesday = .Item("Pickup_Tuesday")
                typTMS_Consignment.Pickup_Wednesday = .Item("Pickup_Wednesday")
                typTMS_Consignment.Pickup_Thursday = .Item("Pickup_Thursday")
                typTMS_Consignment.Pickup_Friday = .Item("Pickup_Friday")
                typTMS_Consignment.Pickup_Saturday = .Item("Pickup_Saturday")
                typTMS_Consignment.Pickup_Sunday = .Item("Pickup_Sunday")
                typTMS_Consignment.AutoCreate = .Item("AutoCreate")
                typTMS_Consignment.AutoCreate_DaysPriorToPickup = .Item("AutoCreate_DaysPriorToPickup")
                ' AutoCreate_EndDate is guarded against NULL, but AutoCreate_StartDate on the next
                ' line is not, so a NULL start date throws.
                If Not IsDBNull(.Item("AutoCreate_EndDate")) Then typTMS_Consignment.AutoCreate_EndDate = .Item("AutoCreate_EndDate")
                typTMS_Consignment.AutoCreate_StartDate = .Item("AutoCreate_StartDate")
                ' Code and Description are assigned without ToString, so unlike the other text
                ' columns a NULL in either one throws instead of becoming "".
                typTMS_Consignment.Code = .Item("Code")
                typTMS_Consignment.Description = .Item("Description")
                typTMS_Consignment.PickupDepotID = .Item("PickupDepotID")
                typTMS_Consignment.DeliveryDepotID = .Item("DeliveryDepotID")
                ' The loaded AutoPickup and AutoDelivery values are kept in separate fields next
                ' to the editable ones, so later edits to AutoPickup and AutoDelivery do not
                ' overwrite the values as loaded.
                typTMS_Consignment._OrigAutoPickup = .Item("AutoPickup")
                typTMS_Consignment._OrigAutoDelivery = .Item("AutoDelivery")
                ' DirectDeliveryFlag is not read from this row, so this copies whatever value the
                ' entity held before population.
                typTMS_Consignment._OrigDirectDelivery = typTMS_Consignment.DirectDeliveryFlag
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    'SNIPPET: sqlstring
    Public Shared Function GetSQL_TMS_Consignment(sCondition As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Builds a select of the template table's columns and appends the caller's text unchanged
        ' after FROM. A non-empty condition must therefore start with its own WHERE, and an empty
        ' one selects every row.
        Try
            ' The leading and trailing spaces in each piece keep the tokens apart where no line
            ' break is added. Every column added here must also be handled in
            ' Populate_TMS_Consignment for its value to reach the entity.
            GetSQL_TMS_Consignment = " SELECT "
            GetSQL_TMS_Consignment &= "  [ID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Consignment_Number] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Consignment_Reference] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Consignment_Date] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DebtorID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [CustomerReference] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderManAddress] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderAddressID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderName] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderContactName] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderTelephoneNo] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SenderAreaID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PickupFlag] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PickupDate] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PickupTimeFrom] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PickupTimeTo] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverManAddress] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverAddressID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverName] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverContactName] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverTelephoneNo] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ReceiverAreaID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DeliveryFlag] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DeliveryDate] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DeliveryTimeFrom] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DeliveryTimeTo] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ActualDeliveryDate] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ActualDeliveryTime] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [FinancialStatusID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PhysicalStatusID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Instructions] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [FreightTypeID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SalesmanID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PrintedFlag] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [PODRequiredFlag] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [TransportModeID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ChargeZoneID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DGClassID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DGSubClassID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DGUNIDNumber] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DGShippingDesc] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DGPAckGroupID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [EnteredByID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [SubTotal] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [OrgSubTotal] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [OverrideSubTotal] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ExtraCharges] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Tax] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Total] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Note] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [Forwarding_PreforwarderID] "
            GetSQL_TMS_Consignment &= ", [Forwarding_OnforwarderID] "
            GetSQL_TMS_Consignment &= ", [Forwarding_PreforwardingReference] "
            GetSQL_TMS_Consignment &= ", [Forwarding_OnforwardingReference] "
            GetSQL_TMS_Consignment &= ", [InsurerOfGoods] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [InsuredValue] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [LastUpdated] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [LastUserID] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [DateEntered] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [AutoPickup] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [AutoDelivery] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [CubicWeight] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ChargeWeight] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [CubicOnForwardWeight] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [ChargeOnForwardWeight] " & vbCrLf
            GetSQL_TMS_Consignment &= ", [CustomerManAddress] "
            GetSQL_TMS_Consignment &= ", [CustomerAddress] "
            GetSQL_TMS_Consignment &= ", [CustomerContactName] "
            GetSQL_TMS_Consignment &= ", [CustomerName] "
            GetSQL_TMS_Consignment &= ", [InvoiceID] "
            GetSQL_TMS_Consignment &= ", [CNQuoteID] "
            GetSQL_TMS_Consignment &= ", [CustomerOrderID] "
            GetSQL_TMS_Consignment &= ", [ConsignImported] "
            GetSQL_TMS_Consignment &= ", [WebUserID] "
            GetSQL_TMS_Consignment &= ", [Pickup_Monday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Tuesday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Wednesday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Thursday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Friday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Saturday] "
            GetSQL_TMS_Consignment &= ", [Pickup_Sunday] "
            GetSQL_TMS_Consignment &= ", [AutoCreate] "
            GetSQL_TMS_Consignment &= ", [AutoCreate_StartDate] "
            GetSQL_TMS_Consignment &= ", [AutoCreate_EndDate] "
            GetSQL_TMS_Consignment &= ", [AutoCreate_DaysPriorToPickup] "
            GetSQL_TMS_Consignment &= ", [Code] "
            GetSQL_TMS_Consignment &= ", [Description] "
            GetSQL_TMS_Consignment &= ", [PickupDepotID] "
            GetSQL_TMS_Consignment &= ", [DeliveryDepotID] "
            GetSQL_TMS_Consignment &= " FROM [TMS_ConsignmentTemplate] " & vbCrLf
            ' The condition is joined in as raw SQL text. Quoting of any values in it is the
            ' caller's job, as IsExist_ConsignmentTemplate does with Str2SQL.
            GetSQL_TMS_Consignment &= sCondition
        Catch ex As Exception
            ' On failure the method returns a call to LogCriticalError naming this method in place
            ' of the select. A caller that runs the result then runs that statement instead of
            ' getting rows.
            GetSQL_TMS_Consignment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'SNIPPET: sqlput
    Public Shared Function GetSQL_Insert_TMS_Consignment(typTMS_Consignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sConsignmentNoSQL As String = "") As String
        ' Starts empty so the function has a defined string result before the Try begins.
        GetSQL_Insert_TMS_Consignment = ""
        Try
            With typTMS_Consignment
                ' The column list and the VALUES list are built separately but must stay in the
                ' same order and have the same count. Adding, removing or reordering a column in
                ' one list requires the same change in the other.
                GetSQL_Insert_TMS_Consignment = " INSERT INTO [TMS_ConsignmentTemplate] "
                GetSQL_Insert_TMS_Consignment &= " ( "
                GetSQL_Insert_TMS_Consignment &= "  [Consignment_Number] "
                GetSQL_Insert_TMS_Consignment &= ", [Consignment_Reference] "
                GetSQL_Insert_TMS_Consignment &= ", [Consignment_Date] "
                GetSQL_Insert_TMS_Consignment &= ", [DebtorID] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerReference] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderID] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderAddressID] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderManAddress] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderName] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderContactName] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderTelephoneNo] "
                GetSQL_Insert_TMS_Consignment &= ", [SenderAreaID] "
                GetSQL_Insert_TMS_Consignment &= ", [PickupFlag] "
                GetSQL_Insert_TMS_Consignment &= ", [PickupDate] "
                GetSQL_Insert_TMS_Consignment &= ", [PickupTimeFrom] "
                GetSQL_Insert_TMS_Consignment &= ", [PickupTimeTo] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverID] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverAddressID] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverManAddress] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverName] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverContactName] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverTelephoneNo] "
                GetSQL_Insert_TMS_Consignment &= ", [ReceiverAreaID] "
                GetSQL_Insert_TMS_Consignment &= ", [DeliveryFlag] "
                GetSQL_Insert_TMS_Consignment &= ", [DeliveryDate] "
                GetSQL_Insert_TMS_Consignment &= ", [DeliveryTimeFrom] "
                GetSQL_Insert_TMS_Consignment &= ", [DeliveryTimeTo] "
                GetSQL_Insert_TMS_Consignment &= ", [ActualDeliveryDate] "
                GetSQL_Insert_TMS_Consignment &= ", [ActualDeliveryTime] "
                GetSQL_Insert_TMS_Consignment &= ", [FinancialStatusID] "
                GetSQL_Insert_TMS_Consignment &= ", [PhysicalStatusID] "
                GetSQL_Insert_TMS_Consignment &= ", [Instructions] "
                GetSQL_Insert_TMS_Consignment &= ", [FreightTypeID] "
                GetSQL_Insert_TMS_Consignment &= ", [SalesmanID] "
                GetSQL_Insert_TMS_Consignment &= ", [PrintedFlag] "
                GetSQL_Insert_TMS_Consignment &= ", [PODRequiredFlag] "
                GetSQL_Insert_TMS_Consignment &= ", [TransportModeID] "
                GetSQL_Insert_TMS_Consignment &= ", [ChargeZoneID] "
                GetSQL_Insert_TMS_Consignment &= ", [DGClassID] "
                GetSQL_Insert_TMS_Consignment &= ", [DGSubClassID] "
                GetSQL_Insert_TMS_Consignment &= ", [DGUNIDNumber] "
                GetSQL_Insert_TMS_Consignment &= ", [DGShippingDesc] "
                GetSQL_Insert_TMS_Consignment &= ", [DGPAckGroupID] "
                GetSQL_Insert_TMS_Consignment &= ", [EnteredByID] "
                GetSQL_Insert_TMS_Consignment &= ", [SubTotal] "
                GetSQL_Insert_TMS_Consignment &= ", [OrgSubTotal] "
                GetSQL_Insert_TMS_Consignment &= ", [OverrideSubTotal] "
                GetSQL_Insert_TMS_Consignment &= ", [ExtraCharges] "
                GetSQL_Insert_TMS_Consignment &= ", [Tax] "
                GetSQL_Insert_TMS_Consignment &= ", [Total] "
                GetSQL_Insert_TMS_Consignment &= ", [Note] "
                GetSQL_Insert_TMS_Consignment &= ", [Forwarding_PreforwarderID] "
                GetSQL_Insert_TMS_Consignment &= ", [Forwarding_OnforwarderID] "
                GetSQL_Insert_TMS_Consignment &= ", [Forwarding_PreforwardingReference] "
                GetSQL_Insert_TMS_Consignment &= ", [Forwarding_OnforwardingReference] "
                GetSQL_Insert_TMS_Consignment &= ", [InsurerOfGoods] "
                GetSQL_Insert_TMS_Consignment &= ", [InsuredValue] "
                GetSQL_Insert_TMS_Consignment &= ", [LastUpdated] "
                GetSQL_Insert_TMS_Consignment &= ", [LastUserID] "
                GetSQL_Insert_TMS_Consignment &= ", [DateEntered] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoPickup] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoDelivery] "
                GetSQL_Insert_TMS_Consignment &= ", [CubicWeight] "
                GetSQL_Insert_TMS_Consignment &= ", [ChargeWeight] "
                GetSQL_Insert_TMS_Consignment &= ", [CubicOnForwardWeight] "
                GetSQL_Insert_TMS_Consignment &= ", [ChargeOnForwardWeight] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerManAddress] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerAddress] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerContactName] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerName] "
                GetSQL_Insert_TMS_Consignment &= ", [CNQuoteID] "
                GetSQL_Insert_TMS_Consignment &= ", [CustomerOrderID] "
                GetSQL_Insert_TMS_Consignment &= ", [ConsignImported] "
                GetSQL_Insert_TMS_Consignment &= ", [WebUserID] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Monday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Tuesday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Wednesday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Thursday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Friday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Saturday] "
                GetSQL_Insert_TMS_Consignment &= ", [Pickup_Sunday] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoCreate] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoCreate_StartDate] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoCreate_EndDate] "
                GetSQL_Insert_TMS_Consignment &= ", [AutoCreate_DaysPriorToPickup] "
                GetSQL_Insert_TMS_Consignment &= ", [Code] "
                GetSQL_Insert_TMS_Consignment &= ", [Description] "
                GetSQL_Insert_TMS_Consignment &= ", [PickupDepotID] "
                GetSQL_Insert_TMS_Consignment &= ", [DeliveryDepotID] "
                GetSQL_Insert_TMS_Consignment &= " ) " & vbCrLf
                GetSQL_Insert_TMS_Consignment &= " VALUES "
                GetSQL_Insert_TMS_Consignment &= " ( "
                ' When sConsignmentNoSQL is given, it is inserted as raw SQL, for example the
                ' @ConsignmentNo variable declared by InsertConsignment, so the number comes from
                ' the server batch. Otherwise the entity's own number is quoted with Str2SQL.
                If sConsignmentNoSQL.Length > 0 Then
                    GetSQL_Insert_TMS_Consignment &= "  " & sConsignmentNoSQL
                Else
                    GetSQL_Insert_TMS_Consignment &= "  " & typConnection.dbcConnector.Str2SQL(.Consignment_Number)
                End If
                ' Same choice for the reference: a precomputed SQL expression on the entity wins
                ' over the quoted property value when it is not empty.
                If ._Consignment_ReferenceSQL.Length > 0 Then
                    GetSQL_Insert_TMS_Consignment &= ", " & ._Consignment_ReferenceSQL
                Else
                    GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                End If
                ' Dates pass through Date2SQL and strings through Str2SQL. Numeric and flag
                ' properties are joined in as their string form with no quoting.
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                GetSQL_Insert_TMS_Consignment &= ", " & .DebtorID
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                GetSQL_Insert_TMS_Consignment &= ", " & .SenderID
                GetSQL_Insert_TMS_Consignment &= ", " & .SenderAddressID
                GetSQL_Insert_TMS_Consignment &= ", " & .SenderManAddress
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.SenderName)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                GetSQL_Insert_TMS_Consignment &= ", " & .SenderAreaID
                GetSQL_Insert_TMS_Consignment &= ", " & .PickupFlag
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                GetSQL_Insert_TMS_Consignment &= ", " & .ReceiverID
                GetSQL_Insert_TMS_Consignment &= ", " & .ReceiverAddressID
                GetSQL_Insert_TMS_Consignment &= ", " & .ReceiverManAddress
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                GetSQL_Insert_TMS_Consignment &= ", " & .ReceiverAreaID
                GetSQL_Insert_TMS_Consignment &= ", " & .DeliveryFlag
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                GetSQL_Insert_TMS_Consignment &= ", " & .FinancialStatusID
                GetSQL_Insert_TMS_Consignment &= ", " & .PhysicalStatusID
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                GetSQL_Insert_TMS_Consignment &= ", " & .FreightTypeID
                GetSQL_Insert_TMS_Consignment &= ", " & .SalesmanID
                GetSQL_Insert_TMS_Consignment &= ", " & .PrintedFlag
                GetSQL_Insert_TMS_Consignment &= ", " & .PODRequiredFlag
                GetSQL_Insert_TMS_Consignment &= ", " & .TransportModeID
                GetSQL_Insert_TMS_Consignment &= ", " & .ChargeZoneID
                GetSQL_Insert_TMS_Consignment &= ", " & .DGClassID
                GetSQL_Insert_TMS_Consignment &= ", " & .DGSubClassID
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                GetSQL_Insert_TMS_Consignment &= ", " & .DGPackGroupID
                GetSQL_Insert_TMS_Consignment &= ", " & .EnteredByID
                GetSQL_Insert_TMS_Consignment &= ", " & .SubTotal
                GetSQL_Insert_TMS_Consignment &= ", " & .OrgSubTotal
                GetSQL_Insert_TMS_Consignment &= ", " & .OverrideSubTotal
                GetSQL_Insert_TMS_Consignment &= ", " & .ExtraCharges
                GetSQL_Insert_TMS_Consignment &= ", " & .Tax
                GetSQL_Insert_TMS_Consignment &= ", " & .Total
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Insert_TMS_Consignment &= ", " & .Forwarding_PreforwarderID
                GetSQL_Insert_TMS_Consignment &= ", " & .Forwarding_OnforwarderID
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                GetSQL_Insert_TMS_Consignment &= ", " & .InsuredValue
                ' LastUpdated is set from the server clock with GetDate(), not from the entity's
                ' LastUpdated property.
                GetSQL_Insert_TMS_Consignment &= ", GetDate() "
                GetSQL_Insert_TMS_Consignment &= ", " & .LastUserID
                ' DateEntered likewise takes the server time, so the DateEntered value on the
                ' entity is not written by this insert.
                GetSQL_Insert_TMS_Consignment &= ", getdate() "
                GetSQL_Insert_TMS_Consignment &= ", " & .AutoPickup
                GetSQL_Insert_TMS_Consignment &= ", " & .AutoDelivery
                GetSQL_Insert_TMS_Consignment &= ", " & .CubicWeight
                GetSQL_Insert_TMS_Consignment &= ", " & .ChargeWeight
                GetSQL_Insert_TMS_Consignment &= ", " & .CubicOnForwardWeight
                GetSQL_Insert_TMS_Consignment &= ", " & .ChargeOnForwardWeight
                GetSQL_Insert_TMS_Consignment &= ", " & .CustomerManAddress
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                ' The select reads InvoiceID, but the insert lists move straight from CustomerName
                ' to CNQuoteID and neither mentions it.
                GetSQL_Insert_TMS_Consignment &= ", " & .CNQuoteID
                GetSQL_Insert_TMS_Consignment &= ", " & .CustomerOrderID
                GetSQL_Insert_TMS_Consignment &= ", " & .ConsignImported
                GetSQL_Insert_TMS_Consignment &= ", " & .WebUserID
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Monday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Tuesday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Wednesday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Thursday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Friday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Saturday
                GetSQL_Insert_TMS_Consignment &= ", " & .Pickup_Sunday
                GetSQL_Insert_TMS_Consignment &= ", " & .AutoCreate
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
                GetSQL_Insert_TMS_Consignment &= ", " & .AutoCreate_DaysPriorToPickup
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_TMS_Consignment &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_TMS_Consignment &= ", " & .PickupDepotID
                GetSQL_Insert_TMS_Consignment &= ", " & .DeliveryDepotID
                ' Closes the VALUES list. The text is a single INSERT with no trailing semicolon,
                ' meant to be appended into a larger batch such as the one InsertConsignment
                ' builds.
                GetSQL_Insert_TMS_Consignment &= " ) " & vbCrLf
            End With
        Catch ex As Exception
            ' As in the select builder, a failure returns a LogCriticalError call in place of the
            ' insert, and the handler also reports the exception.
            GetSQL_Insert_TMS_Consignment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'SNIPPET: sqlupdate
    Public Shared Function GetSQL_Update_TMS_Consignment(typTMS_Consignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Builds one UPDATE for the row whose ID matches the entity. An entity with ID 0 produces
        ' a statement that changes only a row with ID 0.
        GetSQL_Update_TMS_Consignment = ""
        Try
            With typTMS_Consignment
                GetSQL_Update_TMS_Consignment = " UPDATE [TMS_ConsignmentTemplate] "
                GetSQL_Update_TMS_Consignment &= " SET "
                ' Consignment_Number and DateEntered are not in the SET list, so an update leaves
                ' the stored number and creation time as they were.
                GetSQL_Update_TMS_Consignment &= " [Consignment_Reference] = " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                GetSQL_Update_TMS_Consignment &= ", [Consignment_Date] = " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                ' The debtor is taken from the attached Customer object's ID, not from the
                ' DebtorID property. The entity must therefore carry a Customer when this builder
                ' runs.
                GetSQL_Update_TMS_Consignment &= ", [DebtorID] = " & .Customer.ID
                GetSQL_Update_TMS_Consignment &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                GetSQL_Update_TMS_Consignment &= ", [SenderID] = " & .SenderID
                GetSQL_Update_TMS_Consignment &= ", [SenderAddressID] = " & .SenderAddressID
                GetSQL_Update_TMS_Consignment &= ", [SenderManAddress] = " & .SenderManAddress
                GetSQL_Update_TMS_Consignment &= ", [SenderName] = " & typConnection.dbcConnector.Str2SQL(.SenderName)
                GetSQL_Update_TMS_Consignment &= ", [SenderContactName] = " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                GetSQL_Update_TMS_Consignment &= ", [SenderTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                GetSQL_Update_TMS_Consignment &= ", [SenderAreaID] = " & .SenderAreaID
                GetSQL_Update_TMS_Consignment &= ", [PickupFlag] = " & .PickupFlag
                GetSQL_Update_TMS_Consignment &= ", [PickupDate] = " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                GetSQL_Update_TMS_Consignment &= ", [PickupTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                GetSQL_Update_TMS_Consignment &= ", [PickupTimeTo] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                GetSQL_Update_TMS_Consignment &= ", [ReceiverID] = " & .ReceiverID
                GetSQL_Update_TMS_Consignment &= ", [ReceiverAddressID] = " & .ReceiverAddressID
                GetSQL_Update_TMS_Consignment &= ", [ReceiverManAddress] = " & .ReceiverManAddress
                GetSQL_Update_TMS_Consignment &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                GetSQL_Update_TMS_Consignment &= ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                GetSQL_Update_TMS_Consignment &= ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                GetSQL_Update_TMS_Consignment &= ", [ReceiverAreaID] = " & .ReceiverAreaID
                GetSQL_Update_TMS_Consignment &= ", [DeliveryFlag] = " & .DeliveryFlag
                GetSQL_Update_TMS_Consignment &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                GetSQL_Update_TMS_Consignment &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                GetSQL_Update_TMS_Consignment &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                GetSQL_Update_TMS_Consignment &= ", [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                GetSQL_Update_TMS_Consignment &= ", [ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                GetSQL_Update_TMS_Consignment &= ", [FinancialStatusID] = " & .FinancialStatusID
                GetSQL_Update_TMS_Consignment &= ", [PhysicalStatusID] = " & .PhysicalStatusID
                GetSQL_Update_TMS_Consignment &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                GetSQL_Update_TMS_Consignment &= ", [FreightTypeID] = " & .FreightTypeID
                GetSQL_Update_TMS_Consignment &= ", [SalesmanID] = " & .SalesmanID
                GetSQL_Update_TMS_Consignment &= ", [PrintedFlag] = " & .PrintedFlag
                GetSQL_Update_TMS_Consignment &= ", [PODRequiredFlag] = " & .PODRequiredFlag
                GetSQL_Update_TMS_Consignment &= ", [TransportModeID] = " & .TransportModeID
                GetSQL_Update_TMS_Consignment &= ", [ChargeZoneID] = " & .ChargeZoneID
                GetSQL_Update_TMS_Consignment &= ", [DGClassID] = " & .DGClassID
                GetSQL_Update_TMS_Consignment &= ", [DGSubClassID] = " & .DGSubClassID
                GetSQL_Update_TMS_Consignment &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                GetSQL_Update_TMS_Consignment &= ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                GetSQL_Update_TMS_Consignment &= ", [DGPAckGroupID] = " & .DGPackGroupID
                GetSQL_Update_TMS_Consignment &= ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_TMS_Consignment &= ", [SubTotal] = " & .SubTotal
                GetSQL_Update_TMS_Consignment &= ", [OrgSubTotal] = " & .OrgSubTotal
                GetSQL_Update_TMS_Consignment &= ", [OverrideSubTotal] = " & .OverrideSubTotal
                GetSQL_Update_TMS_Consignment &= ", [ExtraCharges] = " & .ExtraCharges
                GetSQL_Update_TMS_Consignment &= ", [Tax] = " & .Tax
                GetSQL_Update_TMS_Consignment &= ", [Total] = " & .Total
                GetSQL_Update_TMS_Consignment &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                GetSQL_Update_TMS_Consignment &= ", [Forwarding_PreforwarderID] = " & .Forwarding_PreforwarderID
                GetSQL_Update_TMS_Consignment &= ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                GetSQL_Update_TMS_Consignment &= ", [Forwarding_PreforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                GetSQL_Update_TMS_Consignment &= ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                GetSQL_Update_TMS_Consignment &= ", [InsurerOfGoods] = " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                GetSQL_Update_TMS_Consignment &= ", [InsuredValue] = " & .InsuredValue
                ' LastUpdated is refreshed from the server clock on every update, whatever the
                ' entity holds.
                GetSQL_Update_TMS_Consignment &= ", [LastUpdated] = GetDate() "
                GetSQL_Update_TMS_Consignment &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_TMS_Consignment &= ", [AutoPickup] = " & .AutoPickup
                GetSQL_Update_TMS_Consignment &= ", [AutoDelivery] = " & .AutoDelivery
                GetSQL_Update_TMS_Consignment &= ", [CubicWeight] = " & .CubicWeight
                GetSQL_Update_TMS_Consignment &= ", [ChargeWeight] = " & .ChargeWeight
                GetSQL_Update_TMS_Consignment &= ", [CubicOnForwardWeight] = " & .CubicOnForwardWeight
                GetSQL_Update_TMS_Consignment &= ", [ChargeOnForwardWeight] = " & .ChargeOnForwardWeight
                GetSQL_Update_TMS_Consignment &= ", [CustomerManAddress] = " & .CustomerManAddress
                GetSQL_Update_TMS_Consignment &= ", [CustomerAddress] = " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                GetSQL_Update_TMS_Consignment &= ", [CustomerContactName] = " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                GetSQL_Update_TMS_Consignment &= ", [CustomerName] = " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                GetSQL_Update_TMS_Consignment &= ", [CNQuoteID] = " & .CNQuoteID
                GetSQL_Update_TMS_Consignment &= ", [CustomerOrderID] = " & .CustomerOrderID
                GetSQL_Update_TMS_Consignment &= ", [ConsignImported] = " & .ConsignImported
                GetSQL_Update_TMS_Consignment &= ", [WebUserID] = " & .WebUserID

                GetSQL_Update_TMS_Consignment &= ", [Pickup_Monday] = " & .Pickup_Monday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Tuesday] = " & .Pickup_Tuesday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Wednesday] = " & .Pickup_Wednesday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Thursday] = " & .Pickup_Thursday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Friday] = " & .Pickup_Friday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Saturday] = " & .Pickup_Saturday
                GetSQL_Update_TMS_Consignment &= ", [Pickup_Sunday] = " & .Pickup_Sunday
                GetSQL_Update_TMS_Consignment &= ", [AutoCreate] = " & .AutoCreate
                GetSQL_Update_TMS_Consignment &= ", [AutoCreate_StartDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
                GetSQL_Update_TMS_Consignment &= ", [AutoCreate_EndDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
                GetSQL_Update_TMS_Consignment &= ", [AutoCreate_DaysPriorToPickup] = " & .AutoCreate_DaysPriorToPickup
                GetSQL_Update_TMS_Consignment &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_TMS_Consignment &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_TMS_Consignment &= ", [PickupDepotID] = " & .PickupDepotID
                GetSQL_Update_TMS_Consignment &= ", [DeliveryDepotID] = " & .DeliveryDepotID

                GetSQL_Update_TMS_Consignment &= " WHERE "
                GetSQL_Update_TMS_Consignment &= " [ID] "
                GetSQL_Update_TMS_Consignment &= " = "
                ' The ID is concatenated straight after the equals sign. The SET and WHERE pieces
                ' rely on the spaces in each literal to stay separate.
                GetSQL_Update_TMS_Consignment &= .ID

            End With
        Catch ex As Exception
            ' On failure the method returns the LogCriticalError call instead of an UPDATE,
            ' matching the other builders.
            GetSQL_Update_TMS_Consignment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'SNIPPET: insertdata
    Public Shared Function InsertConsignment(typConsignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bUseTransaction As Boolean = False) As Boolean


        ' The Boolean result starts as False and becomes True only through the steps below. Each
        ' later step runs only while it is still True, so the first failure skips everything after
        ' it.
        Try

            ' sSQLCmd is reused. It first holds the header insert batch and is then rebuilt to
            ' hold the line and extra charge batch.
            Dim sSQLCmd As String = ""
            Dim sLineBuffer As String = ""

            ' Get the Details and pass through to be saved
            With typConsignment

                ' Start a transaction
                If bUseTransaction = False Then
                    ' The flag works the other way from its name: False means this method begins
                    ' and later commits or rolls back its own transaction. True means the caller
                    ' already holds a transaction and settles it.
                    typConnection.dbcConnector.BeginTransaction()
                End If

                ' Save the Addresses
                .SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
                ' Address saves return the saved address ID, and -1 signals failure, so any value
                ' from 0 upward counts as success.
                If .SenderAddressID > -1 Then
                    InsertConsignment = True
                End If
                If InsertConsignment = True Then
                    ' The receiver address is saved only after the sender address succeeds.
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, typConnection)
                    InsertConsignment = .ReceiverAddressID > -1
                End If

                ' Create the prefix lines
                If InsertConsignment = True Then
                    ' The batch declares @ConsignmentNo, fills it from the SQL expression
                    ' GenerateNumber returns for CONSIGNMENT_TEMPLATE, and then the insert uses
                    ' that variable as its first value. The number is therefore created on the
                    ' server in the same batch as the row.
                    sSQLCmd = "DECLARE @ConsignmentNo AS Varchar(50) " & vbCrLf
                    sSQLCmd &= " SET @ConsignmentNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT_TEMPLATE", "", "", False, "", 0, False) & ")"
                    ' Create the SQL statement to insert the Consignment
                    sSQLCmd &= GetSQL_Insert_TMS_Consignment(typConsignment, typConnection, "@ConsignmentNo")
                    ' Execute as part of the transaction
                    InsertConsignment = typConnection.dbcConnector.ExecTransaction(sSQLCmd)

                End If

                ' Create the line statements to insert the Consignment and the lines
                If InsertConsignment = True Then


                    ' Get the Consignment ID from the Consignment created
                    .ID = typConnection.dbcConnector.Identity
                    ' The identity is read after the header batch runs, and the generated number
                    ' is read back by that ID, so the entity ends up holding the number the server
                    ' assigned.
                    .Consignment_Number = GetConsignmentNo(.ID, typConnection)
                    ' A non-positive identity is treated as failure, so the line inserts never run
                    ' for a row that was not created.
                    InsertConsignment = .ID > 0

                    If InsertConsignment = True Then

                        ' Create the prefix lines
                        sSQLCmd = "DECLARE @ConsignmentID AS  Bigint " & vbCrLf
                        ' Declares @ConsignmentID with the new row's ID so the line and extra
                        ' charge SQL appended after it can refer to the variable in the same
                        ' batch.
                        sSQLCmd &= " SET @ConsignmentID = " & typConsignment.ID & vbCrLf
                        ' Create the SQL statement for each InsertConsignmentLine
                        sLineBuffer = clsConsignmentTemplateLine.SaveConsignmentLines(typConsignment, typConnection)
                        ' An empty line buffer is treated as failure. The lines must produce SQL
                        ' text for the save to go on.
                        InsertConsignment = sLineBuffer <> ""
                        sSQLCmd &= sLineBuffer
                    End If

                End If

                ' Create the line statements to insert the Consignment and the extracharges
                If InsertConsignment = True Then

                    ' The extra charge SQL is appended with no emptiness check, so a template
                    ' without extra charges still saves. The lines and extra charges then run as
                    ' one second batch in the same transaction.
                    sSQLCmd &= clsConsignmentTemplateExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)
                    ' Execute as part of the transaction
                    InsertConsignment = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
                End If

                ' Commit the transaction if required
                If bUseTransaction = False Then
                    ' Only reached when this method started the transaction. The commit result
                    ' replaces the running result, so a failed commit also returns False.
                    If InsertConsignment = True Then
                        InsertConsignment = typConnection.dbcConnector.CommitTransaction
                    End If

                    ' On any earlier failure or a failed commit, the transaction is rolled back
                    ' and the connector's last error is reported.
                    If InsertConsignment = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        InsertConsignment = False
                    End If
                End If


            End With

        Catch ex As Exception
            ' The rollback runs whatever the value of bUseTransaction, so an exception also rolls
            ' back a transaction the caller started.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    'SNIPPET: updatedata
    Public Shared Function UpdateConsignment(typConsignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Unlike the insert, the update always starts its own transaction and has no option to
        ' join one held by the caller.
        UpdateConsignment = False
        Dim bInTransaction As Boolean = False

        Try
            Dim sSQLCmd As String = ""
            Dim sLineBuffer As String = ""

            ' BeginTransaction's result is kept so the Catch knows whether a rollback is needed.
            ' If the transaction cannot start, the method returns False without touching anything.
            bInTransaction = typConnection.dbcConnector.BeginTransaction
            If bInTransaction = False Then
                Exit Function
            End If

            ' Save the Addresses
            typConsignment.SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
            ' Addresses are saved before the SQL batch is built, because the batch writes the
            ' returned SenderAddressID and ReceiverAddressID into the header row.
            If typConsignment.SenderAddressID > -1 Then
                UpdateConsignment = True
            End If
            If UpdateConsignment = True Then
                typConsignment.ReceiverAddressID = clsAddress.SaveAddress(typConsignment.ReceiverAddress, typConnection)
                UpdateConsignment = typConsignment.ReceiverAddressID > -1
            End If

            ' Create the prefix lines
            If UpdateConsignment = True Then
                ' Declares @ConsignmentID before the header update so the line SQL from
                ' SaveConsignmentLines can use it within the same batch.
                sSQLCmd = "DECLARE @ConsignmentID AS Bigint " & vbCrLf
                sSQLCmd &= "SET @ConsignmentID = " & typConsignment.ID & vbCrLf
                sSQLCmd &= GetSQL_Update_TMS_Consignment(typConsignment, typConnection) & vbCrLf

                sLineBuffer = clsConsignmentTemplateLine.SaveConsignmentLines(typConsignment, typConnection)
                ' As in the insert, empty line SQL stops the save and leads to the rollback below.
                UpdateConsignment = sLineBuffer <> ""
                sSQLCmd &= sLineBuffer
            End If

            If UpdateConsignment = True Then
                sSQLCmd &= clsConsignmentTemplateExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection) & vbCrLf

                ' The header update, lines and extra charges run as a single batch, so they either
                ' all reach the commit or none do.
                UpdateConsignment = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            End If

            ' Commit the transaction if required
            If UpdateConsignment = True Then
                ' A commit that fails turns the result False, which triggers the rollback branch
                ' that follows.
                UpdateConsignment = typConnection.dbcConnector.CommitTransaction
            End If

            ' Rollback the transaction if required
            If UpdateConsignment = False Then
                ' The error is reported only when the connector holds an exception. A failure from
                ' an address save or empty line SQL may leave none, in which case the method just
                ' returns False quietly.
                typConnection.dbcConnector.RollbackTransaction()
                Dim excError As Exception = typConnection.dbcConnector.GetErrorException
                If excError Is Nothing = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
                End If
            End If


        Catch ex As Exception
            UpdateConsignment = False
            ' Rolls back only when a transaction was actually started, so an exception from
            ' BeginTransaction itself does not trigger a rollback.
            If bInTransaction = True Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'SNIPPET: getid
    Private Shared Function GetConsignmentNo(lConsignmentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Starts as an empty string, which stays the result when no row is found or the query
        ' fails.
        GetConsignmentNo = ""

        Try
            Dim sSQLCmd As String = ""
            ' Reads the number stored on the row just inserted. This matters because the insert
            ' let the server generate that number.
            sSQLCmd = "SELECT [Consignment_Number] FROM TMS_ConsignmentTemplate WHERE [ID] = " & lConsignmentID
            Dim dstDataSet As DataSet
            With typConnection.dbcConnector
                dstDataSet = .GetDataSet(sSQLCmd)
                Select Case .DatasetIsEmpty(dstDataSet)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Failure
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case LANTAVIA.Enums.TrueFalseErrorType.FoundData
                        ' Only the first matching row is used. The NoData case is not listed, so
                        ' it keeps the empty result.
                        GetConsignmentNo = dstDataSet.Tables(0).Rows(0).Item("Consignment_Number").ToString
                End Select
            End With
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'SNIPPET: getitem
    Public Shared Function GetConsignment(lConsignmentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate
        ' The new object is replaced by the string overload's result. It is what gets returned
        ' only if that call throws before assigning.
        Dim typConsignment As New cls_TMS_ConsignmentTemplate
        Try
            ' Joining the ID into the text makes the argument a String, so this binds to the
            ' search-clause overload rather than calling itself.
            typConsignment = GetConsignment(" WHERE [ID] = " & lConsignmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typConsignment
    End Function

    'SNIPPET: linkget
    Public Shared Function GetConsignment(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate
        ' A fresh entity is returned as-is when no row matches or the query fails, so callers get
        ' a blank object rather than Nothing.
        Dim typConsignment As New cls_TMS_ConsignmentTemplate
        Try
            Dim sSQLCmd As String
            ' The search clause is passed through unchanged and must include its own WHERE, as the
            ' ID overload supplies.
            sSQLCmd = GetSQL_TMS_Consignment(sSearchClause, typConnection)
            Dim dstDataSet As DataSet

            With typConnection.dbcConnector
                dstDataSet = .GetDataSet(sSQLCmd)
                Select Case .DatasetIsEmpty(dstDataSet)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Failure
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    ' No data is not an error here. The blank entity is simply returned.
                    Case LANTAVIA.Enums.TrueFalseErrorType.NoData
                    Case LANTAVIA.Enums.TrueFalseErrorType.FoundData
                        ' Only the first row is populated, so a clause matching several templates
                        ' yields just one. The steps that follow depend on the IDs it fills in.
                        Populate_TMS_Consignment(dstDataSet, typConsignment, typConnection)
                        ' Addresses are loaded by the IDs just read and filled into the entity's
                        ' address objects in place.
                        clsAddress.GetAddress(typConnection, typConsignment.SenderAddressID, typConsignment.SenderAddress)
                        clsAddress.GetAddress(typConnection, typConsignment.ReceiverAddressID, typConsignment.ReceiverAddress)

                        ' Area and debtor details come from the base consignment helpers, which
                        ' work on the template entity.
                        clsConsignment.PopulateSenderArea(typConsignment, typConnection)
                        clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

                        'Debtor Name needs to be populated for the select ALl, grid populating
                        clsConsignment.PopulateDebtor(typConsignment, typConnection)

                        ' Get the Line Item details
                        typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection, EnumConsignmentLineTable.Template, False)
                        ' Get the ExtraCharge details
                        clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection, EnumConsignmentExtraChargesTable.Template, False, False)

                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returned after the Try block, so an exception partway through still hands back whatever
        ' was filled in before it.
        Return typConsignment
    End Function

End Class
