Option Explicit On
Option Strict On
Imports LANTAVIA.Entities
Imports DBConnector
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports DBStructure.clsQuotation
Imports System.Data.SqlClient
Imports LANTAVIA.InterfacesWin
Imports System.Web.HttpUtility

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

#Region "Public Methods"

    ''' <summary>
    ''' Loads receiver lReceiverID and copies its details onto typConsignment, applying the receiver
    ''' preferences. It then resolves the receiver area ID before reading that area's details, which
    ''' depend on it. The telephone combo is optional; pass Nothing to skip it.
    ''' </summary>
    Public Shared Sub PopulateDXControlsReceiver(ByVal lReceiverID As Long, ByVal typConsignment As cls_TMS_Consignment, ByRef cmbRecvTelephone As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, ByVal typConnection As IConnectionVars)

        Dim typReceiver As cls_SenderReceiver
        Dim lTelCount As Integer

        Try
            typReceiver = clsSenderReceiver.GetSenderReceiver(lReceiverID, typConnection)

            'Populate the receiver id, name, contact name, address id and address from the Receiver
            With typConsignment
                .ReceiverID = typReceiver.ID
                .ReceiverName = typReceiver.Name
                .ReceiverContactName = typReceiver.ContactPerson
                .ReceiverAddress = typReceiver.Address
                ' Reads the address assigned on the line above, so these two assignments must stay
                ' in this order.
                .ReceiverAddressID = typConsignment.ReceiverAddress.ID
                ' Cleared whenever a stored receiver is loaded, so a value left by an earlier
                ' receiver does not carry over.
                .ReceiverManAddress = 0
                ._ReceiverFreightTypeID = typReceiver.FreightTypeID

                ._Receiver = typReceiver
            End With

            'Populate tail lift flag.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_TAIL_LIFT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                typConsignment.IsTailLift = typReceiver.TailLiftFlag
            End If

            'Populate hand unload flag.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_HAND_UNLOAD", typConnection) = clsYesNoVar.Yes(typConnection) Then
                typConsignment.IsHandUnload = typReceiver.HandUnloadFlag
            End If

            'Populate notes if CONSIGN_RECEIVER_NOTES is yes.
            If clsClientPreferences.GetClientPrefDefaultID("CONSIGN_RECEIVER_NOTES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' This overwrites any Instructions already on the consignment. The
                ' SHOW_RECEIVER_DELIVERY_INSTRUCTIONS step below runs afterwards and sees what was
                ' written here.
                typConsignment.Instructions = typReceiver.Notes
            End If

            '15/Feb/02 - New Pref that defaults Instructions with Receiver Notes where instructions was blank.
            'Should there be a case where one wants to have blank instructions to override that of the sender, they can
            'change the delivery instructions on the way in.
            'If blank, fill with receiver's delivery instructions.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_DELIVERY_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' VB string = treats Nothing the same as "", so a Nothing Instructions value is
                ' replaced rather than appended to.
                If typConsignment.Instructions = "" Then
                    typConsignment.Instructions = typReceiver.Notes
                Else
                    ' Appended on a new line. An empty Notes value still adds the line break.
                    typConsignment.Instructions += vbNewLine & typReceiver.Notes
                End If
            End If

            'Populate the receiver areaid and area code.
            clsConsignment.PopulateReceiverAreaID(typConsignment, typReceiver, typConnection)

            'Get the receiver area (i.e. depot) code and Description.
            clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

            'Populate the telephone combo.
            '30/08/2000 - Don't know why we are populating this here. This should be
            'populated in form_initialisation where ever this method is being called OR
            'manually to avoid having to refresh the control every time this information
            'is being retrieved! System getting bloated/slower?
            If cmbRecvTelephone IsNot Nothing Then
                ' Cleared on every call so the list holds only this receiver's numbers.
                cmbRecvTelephone.Items.Clear()

                ' A receiver with no telephone array leaves the list empty and ReceiverTelephoneNo
                ' unchanged.
                If IsNothing(typReceiver.Telephone) = False Then
                    For lTelCount = 0 To UBound(typReceiver.Telephone)
                        'Only add the telephone numbers if they not of type 'Fax' (flagfield1 = 0)
                        'Added this as some Fax port has Telephone Type Fax.
                        With typReceiver.Telephone(lTelCount)
                            If clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False).FlagField1 = 0 Then
                                ' Only numbers that pass the type filter can become the default.
                                ' If none has IsDefault = 1, ReceiverTelephoneNo keeps its earlier
                                ' value; if several do, the last in array order wins.
                                cmbRecvTelephone.Items.Add(.TelephoneNo)
                                'Default to the telephone number which is marked as the default.
                                If .IsDefault = 1 Then typConsignment.ReceiverTelephoneNo = .TelephoneNo
                            End If
                        End With
                    Next
                End If
            End If

        Catch Ex As Exception
            ' Errors are reported and swallowed, so the consignment can be left partly filled and
            ' the caller gets no exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as PopulateDXControlsReceiver, but for an AdvancedTextBox.StdComboBox. A change
    ''' to either should be carried to the other so both kinds of form fill consignments alike.
    ''' </summary>
    Public Shared Sub PopulateReceiver(ByVal lReceiverID As Long, ByVal typConsignment As cls_TMS_Consignment, ByRef cmbRecvTelephone As AdvancedTextBox.StdComboBox, ByVal typConnection As IConnectionVars)

        Dim typReceiver As cls_SenderReceiver
        Dim lTelCount As Integer

        Try
            typReceiver = clsSenderReceiver.GetSenderReceiver(lReceiverID, typConnection)

            'Populate the receiver id, name, contact name, address id and address from the Receiver
            With typConsignment
                .ReceiverID = typReceiver.ID
                .ReceiverName = typReceiver.Name
                .ReceiverContactName = typReceiver.ContactPerson
                .ReceiverAddress = typReceiver.Address
                ' Must follow the ReceiverAddress assignment above, which it reads.
                .ReceiverAddressID = typConsignment.ReceiverAddress.ID
                .ReceiverManAddress = 0
                ._ReceiverFreightTypeID = typReceiver.FreightTypeID

                ._Receiver = typReceiver
            End With

            'Populate tail lift flag.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_TAIL_LIFT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                typConsignment.IsTailLift = typReceiver.TailLiftFlag
            End If

            'Populate hand unload flag.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_HAND_UNLOAD", typConnection) = clsYesNoVar.Yes(typConnection) Then
                typConsignment.IsHandUnload = typReceiver.HandUnloadFlag
            End If

            'Populate notes if CONSIGN_RECEIVER_NOTES is yes.
            If clsClientPreferences.GetClientPrefDefaultID("CONSIGN_RECEIVER_NOTES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' Overwrites existing Instructions; the delivery instructions step below then sees
                ' this value.
                typConsignment.Instructions = typReceiver.Notes
            End If

            '15/Feb/02 - New Pref that defaults Instructions with Receiver Notes where instructions was blank.
            'Should there be a case where one wants to have blank instructions to override that of the sender, they can
            'change the delivery instructions on the way in.
            'If blank, fill with receiver's delivery instructions.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_DELIVERY_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                If typConsignment.Instructions = "" Then
                    typConsignment.Instructions = typReceiver.Notes
                Else
                    typConsignment.Instructions += vbNewLine & typReceiver.Notes
                End If
            End If

            'Populate the receiver areaid and area code.
            clsConsignment.PopulateReceiverAreaID(typConsignment, typReceiver, typConnection)

            'Get the receiver area (i.e. depot) code and Description.
            clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

            'Populate the telephone combo.
            '30/08/2000 - Don't know why we are populating this here. This should be
            'populated in form_initialisation where ever this method is being called OR
            'manually to avoid having to refresh the control every time this information
            'is being retrieved! System getting bloated/slower?
            If cmbRecvTelephone IsNot Nothing Then
                ' Cleared on every call so only this receiver's numbers remain.
                cmbRecvTelephone.Items.Clear()

                If IsNothing(typReceiver.Telephone) = False Then
                    For lTelCount = 0 To UBound(typReceiver.Telephone)
                        'Only add the telephone numbers if they not of type 'Fax' (flagfield1 = 0)
                        'Added this as some Fax port has Telephone Type Fax.
                        With typReceiver.Telephone(lTelCount)
                            If clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False).FlagField1 = 0 Then
                                ' If no passing number has IsDefault = 1, ReceiverTelephoneNo
                                ' keeps its earlier value; among several defaults the last wins.
                                cmbRecvTelephone.Items.Add(.TelephoneNo)
                                'Default to the telephone number which is marked as the default.
                                If .IsDefault = 1 Then typConsignment.ReceiverTelephoneNo = .TelephoneNo
                            End If
                        End With
                    Next
                End If
            End If

        Catch Ex As Exception
            ' Reported and swallowed; the consignment may be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    '02/Mar/02
    'This was originally embedded into the populatereceiver method. However, should there be a default address id that needs to checked accross more than
    'one class, then better to have it in a separate function so that development time is not wasted repeating the code. Additionally, it also allows
    'changes to the functionality at a single location. Consider the 'populatereceiver' method. Should there be a need to retrieve a person as a
    'receiver, then one would normally call populate_receiver. The populate_receiver subsequently retrieves the default address and populates it.
    'The default address id is then retrieved. Now consider if there never was a need for another default address then, rather directly call the
    'default address id funciton. Otherwise, simply call the populatereceiver method and indirectly call the default address id function.
    Public Shared Sub PopulateReceiverAreaID(ByVal typConsignment As cls_TMS_Consignment, ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As IConnectionVars)

        ' Chooses ReceiverAreaID in up to three stages. First a sender-receiver depot match, a
        ' postcode lookup or the receiver's own area. Then an optional customer area override,
        ' which ends the method. Then an optional debtor override. Each later stage replaces the
        ' area only when it finds a positive ID. Errors are reported through Err_Handler and not
        ' rethrown.
        Dim typPostcodeToDeliveryArea As cls_PostCodeToDeliveryArea
        Dim typReceiverDepot As cls_SenderReceiverDepot
        Dim typCustomerPostcodeToDeliveryArea As cls_PostCodeToDeliveryArea

        Try

            '25/jul/02 - If 'use sender receiver depot' flag is checked and sender depot has been checked, then try to obtain
            'a depot from the sender-receiver depot table for that receiver & sender depot.
            'If a receiver depot id is found, then grab it, populate based on it and exit. Otherwise, use default method as below to
            'find  receiver (delivery) depot id.
            '08/jan/03 - Putting where we need to use senderdepot
            If (typConsignment._UseSenderReceiverDepot) And (typConsignment.SenderAreaID > 0) Then
                '03/Dec/02 - Load sender receiver depot based upon receiver and sender depot rather than entire objects - index change
                typReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(typSenderReceiver.ID, typConsignment.SenderAreaID, typConnection)
                ' A depot row with an ID of 0 or less counts as not found. The receiver's own
                ' PickupDeliveryAreaID is used instead, and that may itself be 0.
                If (typReceiverDepot.ID > 0) Then
                    typConsignment.ReceiverAreaID = typReceiverDepot.AreaID
                Else
                    typConsignment.ReceiverAreaID = typSenderReceiver.PickupDeliveryAreaID
                End If
                'If no value in New pickupdelivery id field then use the old pickupdeliveryarea id.
                '16/Jul/03 - Changed the pref check to operate differently when not set to AU, i.e. SA. (Changed to odd 'NOT = yes' conditoon).
            ElseIf (clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection)) And (typSenderReceiver.PickupDeliveryAreaID = 0) Then
                ' This branch runs only when the receiver record has no area of its own
                ' (PickupDeliveryAreaID = 0) and DEFAULT_SENDER_RECEIVER_AREA is anything other
                ' than No, so an unset or unrecognised value also enables it. It reads Customer.ID
                ' and Customer.CustomGroupID, so the consignment's Customer must be loaded first,
                ' for example by PopulateDebtor.
                typPostcodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typConsignment.ReceiverAddress.Suburb, typConsignment.ReceiverAddress.Postcode, typConsignment.Customer.ID, typConsignment.Customer.CustomGroupID, typConnection, False)

                ' When the postcode lookup finds no area, ReceiverAreaID keeps whatever value it
                ' had before this call. It is not set to 0.
                If typPostcodeToDeliveryArea.PickupDeliveryAreaID > 0 Then
                    typConsignment.ReceiverAreaID = typPostcodeToDeliveryArea.PickupDeliveryAreaID
                End If
            Else
                typConsignment.ReceiverAreaID = typSenderReceiver.PickupDeliveryAreaID
            End If

            '13/jul/02 - New Customer area override receiver area pref.
            If clsClientPreferences.GetClientPrefDefaultID("CUSTOMER_AREA_OVERRIDES_RECEIVER", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' Same lookup as the default area branch, but with the final argument True. A
                ' positive result replaces whatever area the first stage chose.
                typCustomerPostcodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typConsignment.ReceiverAddress.Suburb, typConsignment.ReceiverAddress.Postcode, typConsignment.Customer.ID, typConsignment.Customer.CustomGroupID, typConnection, True)
                If typCustomerPostcodeToDeliveryArea.PickupDeliveryAreaID > 0 Then
                    typConsignment.ReceiverAreaID = typCustomerPostcodeToDeliveryArea.PickupDeliveryAreaID
                End If
                ' With CUSTOMER_AREA_OVERRIDES_RECEIVER set to yes, the method returns here
                ' whether or not a customer area was found. Under this preference the debtor
                ' override lookup below never runs.
                Exit Sub
            End If

            '26/jul/02 - Overhaul of getting default sender area from PostCode Table.
            'This pickupdeliveryarea id would correspond to the Pickup Depot if object was a sender and
            'Receiver Depot if object was a receiver.
            '18/Dec/02 - passing customer_id, instead of sender/receiver ID for '1970 bug
            '21/jan/03 - only updating with debtor override if a value is found
            typPostcodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typSenderReceiver.Address.Suburb, typSenderReceiver.Address.Postcode, typConsignment.DebtorID, typConsignment.Customer.CustomGroupID, typConnection, False)
            '16/Jul/03 - Changed the pref check to operate differently when not set to AU, i.e. SA. (Changed to odd 'NOT = yes' conditoon).
            If (clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection)) And (Not typPostcodeToDeliveryArea Is Nothing) Then
                ' This result replaces the area chosen above only when it is positive and flagged
                ' as a debtor override. The lookup is keyed on the receiver record's own address
                ' and the consignment's DebtorID, not on the consignment's receiver address and
                ' Customer.ID as the earlier lookups are.
                If (typPostcodeToDeliveryArea.PickupDeliveryAreaID > 0) AndAlso (typPostcodeToDeliveryArea._IsDebtorOverride = True) Then typConsignment.ReceiverAreaID = typPostcodeToDeliveryArea.PickupDeliveryAreaID
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Reads ReceiverAreaID, so it has to run after PopulateReceiverAreaID. Code, description,
    ''' onforwarding, depot and delivery zone fields are copied from the first row returned.
    ''' </summary>
    Public Shared Sub PopulateReceiverArea(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
        Dim sSQL As String = ""
        Try
            sSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typConsignment.ReceiverAreaID, typConnection)
            Dim typPickupDeliveryArea As cls_PickupDeliveryArea = clsPickupDeliveryArea.Populate_PickupDeliveryArea(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            typConsignment._ReceiverAreaCode = typPickupDeliveryArea.Code
            typConsignment._ReceiverAreaDescription = typPickupDeliveryArea.Description
            ' True only for eYes; any other stored value gives False.
            typConsignment._ReceiverAreaIsOnforwarding = typPickupDeliveryArea.OnforwardFlag = YesNoType.eYes
            typConsignment._ReceiverAreaOnForwarderID = typPickupDeliveryArea.OnforwarderID
            ' True only for eYes; any other stored value gives False.
            typConsignment._ReceiverAreaIsDepot = typPickupDeliveryArea.DepotFlag = YesNoType.eYes
            typConsignment._ToDeliveryZoneID = typPickupDeliveryArea.DeliveryZoneID
            typConsignment._ToDeliveryZoneCode = typPickupDeliveryArea._DeliveryZoneCode
            typConsignment._ToDeliveryZoneDesc = typPickupDeliveryArea._DeliveryZoneDesc

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Customer with the debtor loaded by DebtorID and fills its postal and operational
    ''' addresses. PopulateReceiverAreaID reads Customer, so this belongs before it.
    ''' </summary>
    Public Shared Sub PopulateDebtor(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
        Dim typDebtor As cls_Debtor
        Dim sSQL As String = ""
        Try
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typConsignment.DebtorID, typConnection, False)
            typDebtor = clsDebtor.Populate_Debtor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0, False)
            typConsignment.Customer = typDebtor

            'Populate customer addresses.
            With typConsignment.Customer
                clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
                clsAddress.GetAddress(typConnection, .OperationalAddressID, .OperationalAddress)
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try
    End Sub

    Public Shared Sub PopulateChargeType(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
        Dim sFeatures As String
        Try
            ' Reset first so that a charge type of 0 or less, or a failed lookup, leaves 0 rather
            ' than the previous charge type's value.
            typConsignment._ChargeTypePricingCodeID = 0

            ' A ChargeTypeID of 0 or less means no charge type, and the pricing code stays 0.
            If typConsignment.ChargeTypeID <= 0 Then Exit Sub

            sFeatures = clsParamVar.GetValue(typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.ID, typConsignment.ChargeTypeID, ReturnTypes.NumField1, False, False).ToString()
            ' Val reads the leading number and CLng rounds it: "12" gives 12, "12.7" gives 13, and
            ' "abc" or "" gives 0.
            typConsignment._ChargeTypePricingCodeID = CLng(Val(sFeatures))

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    Public Shared Sub PopulateSubcontractor(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)

        Try
            typConsignment._SubContractor = clsSubcontractor.GetSubcontractor(typConsignment.SubcontractorID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    '27/Oct/08 - Populate manifest details if the consignment is manifested on Direct Manifest.
    Public Shared Sub PopulateDirectManifestDetails(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
        Dim sSQL As String
        Dim dsDirectManifestDetails As DataSet
        Dim eErrReturn As TrueFalseErrorType

        Try
            sSQL = ""
            ' TOP 1 with ORDER BY ID DESC picks the manifest line with the highest ID for this
            ' consignment.
            sSQL += "SELECT TOP 1 ManifestID, ManifestType "
            sSQL += "FROM TMS_ManifestLine "
            sSQL += "WHERE ConsignmentID = " & typConsignment.ID
            sSQL += " ORDER BY ID DESC"

            dsDirectManifestDetails = typConnection.dbcConnector.GetDataSet(sSQL)

            'Verify for errors.
            eErrReturn = typConnection.dbcConnector.DatasetIsEmpty(dsDirectManifestDetails)

            'Raise any errors, populate when data was found.
            Select Case eErrReturn
                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Leaves the manifest fields unchanged after reporting the error.
                    Exit Sub

                ' eFalse means the data set is not empty. When it is empty, no case matches and
                ' the manifest fields keep their earlier values.
                Case TrueFalseErrorType.eFalse
                    'Populate manifest details.
                    typConsignment._DirectManifestID = CLng(dsDirectManifestDetails.Tables(0).Rows(0).Item("ManifestID"))
                    ' CType to the enum accepts any integer without checking that it is a defined
                    ' member. A null in either column throws and is reported by the Catch below.
                    typConsignment._ManifestLineManifestType = CType(dsDirectManifestDetails.Tables(0).Rows(0).Item("ManifestType"), e_ManifestJobType)
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    '08/Mar/05 - Get the single SQL string for selecting all records from tms consignment.
    Public Shared Function GetSQL_TMS_Consignment(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' Builds the SELECT of TMS_Consignment columns. sCondition is appended unchanged after
        ' FROM, so it must supply its own WHERE or ORDER BY keyword; an empty string selects every
        ' row.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] " & vbNewLine
            sSQL &= ", [Consignment_Number] " & vbNewLine
            sSQL &= ", [Consignment_Reference] " & vbNewLine
            sSQL &= ", [Consignment_Date] " & vbNewLine
            sSQL &= ", [TMS_Consignment].[DebtorID] " & vbNewLine
            sSQL &= ", [CustomerReference] " & vbNewLine
            sSQL &= ", [SenderID] " & vbNewLine
            sSQL &= ", [SenderManAddress] " & vbNewLine
            sSQL &= ", [SenderAddressID] " & vbNewLine
            sSQL &= ", [SenderName] " & vbNewLine
            sSQL &= ", [SenderContactName] " & vbNewLine
            sSQL &= ", [SenderTelephoneNo] " & vbNewLine
            sSQL &= ", [SenderAreaID] " & vbNewLine
            sSQL &= ", [PickupFlag] " & vbNewLine
            sSQL &= ", [PickupDate] " & vbNewLine
            sSQL &= ", [PickupTimeFrom] " & vbNewLine
            sSQL &= ", [PickupTimeTo] " & vbNewLine
            sSQL &= ", [ReceiverID] " & vbNewLine
            sSQL &= ", [ReceiverManAddress] " & vbNewLine
            sSQL &= ", [ReceiverAddressID] " & vbNewLine
            sSQL &= ", [ReceiverName] " & vbNewLine
            sSQL &= ", [ReceiverContactName] " & vbNewLine
            sSQL &= ", [ReceiverTelephoneNo] " & vbNewLine
            sSQL &= ", [ReceiverAreaID] " & vbNewLine
            sSQL &= ", [DeliveryFlag] " & vbNewLine
            sSQL &= ", [DeliveryDate] " & vbNewLine
            sSQL &= ", [DeliveryTimeFrom] " & vbNewLine
            sSQL &= ", [DeliveryTimeTo] " & vbNewLine
            sSQL &= ", [ActualDeliveryDate] " & vbNewLine
            sSQL &= ", [ActualDeliveryTime] " & vbNewLine
            sSQL &= ", [FinancialStatusID] " & vbNewLine
            sSQL &= ", [PhysicalStatusID] " & vbNewLine
            sSQL &= ", [Instructions] " & vbNewLine
            sSQL &= ", [FreightTypeID] " & vbNewLine
            sSQL &= ", [SalesmanID] " & vbNewLine
            sSQL &= ", [PrintedFlag] " & vbNewLine
            sSQL &= ", [PODRequiredFlag] " & vbNewLine
            sSQL &= ", [TransportModeID] " & vbNewLine
            sSQL &= ", [ChargeZoneID] " & vbNewLine
            sSQL &= ", [DGClassID] " & vbNewLine
            sSQL &= ", [DGSubClassID] " & vbNewLine
            sSQL &= ", [DGUNIDNumber] " & vbNewLine
            sSQL &= ", [DGShippingDesc] " & vbNewLine
            sSQL &= ", [DGPAckGroupID] " & vbNewLine
            sSQL &= ", [EnteredByID] " & vbNewLine
            sSQL &= ", [SubTotal] " & vbNewLine
            sSQL &= ", [OrgSubTotal] " & vbNewLine
            sSQL &= ", [OverrideSubTotal] " & vbNewLine
            sSQL &= ", [ExtraCharges] " & vbNewLine
            sSQL &= ", [Tax] " & vbNewLine
            sSQL &= ", [Total] " & vbNewLine
            sSQL &= ", [Note] " & vbNewLine
            sSQL &= ", [Forwarding_PreforwarderID] " & vbNewLine
            sSQL &= ", [Forwarding_OnforwarderID] " & vbNewLine
            sSQL &= ", [Forwarding_PreforwardingReference] " & vbNewLine
            sSQL &= ", [Forwarding_OnforwardingReference] " & vbNewLine
            sSQL &= ", [PricingDetail] " & vbNewLine
            sSQL &= ", [InsurerOfGoods] " & vbNewLine
            sSQL &= ", [InsuredValue] " & vbNewLine
            sSQL &= ", [LastUpdated] " & vbNewLine
            sSQL &= ", [LastUserID] " & vbNewLine
            sSQL &= ", [DateEntered] " & vbNewLine
            sSQL &= ", [AutoPickup] " & vbNewLine
            sSQL &= ", [AutoDelivery] " & vbNewLine
            sSQL &= ", [CubicWeight] " & vbNewLine
            sSQL &= ", [ChargeWeight] " & vbNewLine
            sSQL &= ", [CubicOnForwardWeight] " & vbNewLine
            sSQL &= ", [ChargeOnForwardWeight] " & vbNewLine
            sSQL &= ", [CustomerManAddress] " & vbNewLine
            sSQL &= ", [CustomerAddress] " & vbNewLine
            sSQL &= ", [CustomerContactName] " & vbNewLine
            sSQL &= ", [CustomerName] " & vbNewLine
            sSQL &= ", [InvoiceID] " & vbNewLine
            sSQL &= ", [CNQuoteID] " & vbNewLine
            sSQL &= ", [CustomerOrderID] " & vbNewLine
            sSQL &= ", [ConsignImported] " & vbNewLine
            sSQL &= ", [WebUserID] " & vbNewLine
            sSQL &= ", [ContainerID]" & vbNewLine
            sSQL &= ", [SealNo]" & vbNewLine
            sSQL &= ", [PrintDate]" & vbNewLine
            sSQL &= ", [PrintCount]" & vbNewLine
            sSQL &= ", [ExtraChargeCalcDescription] " & vbNewLine
            sSQL &= ", [ExtraChargesPricedOK] " & vbNewLine
            sSQL &= ", [ConsignmentCalcDescription] " & vbNewLine
            sSQL &= ", [PricedOK] " & vbNewLine
            sSQL &= ", [BookInFlag] " & vbNewLine
            sSQL &= ", [ZeroCostConsignment] " & vbNewLine
            sSQL &= ", [IsConsolidatedChild] " & vbNewLine
            sSQL &= ", [IsConsolidatedParent] " & vbNewLine
            sSQL &= ", [ConsolidatedParentID] " & vbNewLine
            sSQL &= ", [CategoryID] " & vbNewLine
            sSQL &= ", [IsDamaged] " & vbNewLine
            sSQL &= ", [IsShort] " & vbNewLine
            sSQL &= ", [IsLate] " & vbNewLine
            sSQL &= ", [ReturnRequestID] " & vbNewLine
            sSQL &= ", [SubcontractorID] " & vbNewLine
            sSQL &= ", [IsSpecialRequirements] " & vbNewLine
            sSQL &= ", [PickupDepotID] " & vbNewLine
            sSQL &= ", [DeliveryDepotID] " & vbNewLine
            sSQL &= ", [Job_Reference] " & vbNewLine
            sSQL &= ", [StockOrderID] " & vbNewLine
            sSQL &= ", [ChargeTypeID] " & vbNewLine 'Changed from 'PricingCode' to Charge Type ID
            sSQL &= ", [EDIResponseRequired]" & vbNewLine
            sSQL &= ", [TransitDays]" & vbNewLine
            sSQL &= ", [LabelPrintCount] " & vbNewLine
            sSQL &= ", [IsOversizeLoad]" & vbNewLine
            sSQL &= ", [AssignedToID]" & vbNewLine
            sSQL &= ", [DestinationDeliveredDate]" & vbNewLine
            sSQL &= ", [IsHandUnload]" & vbNewLine
            sSQL &= ", [IsTailLift]" & vbNewLine
            sSQL &= ", [TailLiftOnDeliveryFlag]" & vbNewLine
            sSQL &= ", [TailLiftOnPickupFlag]" & vbNewLine
            sSQL &= ", [SideLoaderOnPickupFlag]" & vbNewLine
            sSQL &= ", [SideLoaderOnDeliveryFlag]" & vbNewLine
            sSQL &= ", [IsPhonecall]" & vbNewLine
            sSQL &= ", [IsChepTransfer]" & vbNewLine
            sSQL &= ", [IsTimeslot]" & vbNewLine
            sSQL &= ", [IsPickupBooking]" & vbNewLine
            sSQL &= ", [LoadInterfaced]" & vbNewLine
            sSQL &= ", [LoadInterfacedDate]" & vbNewLine
            sSQL &= ", [PickupAttempts]" & vbNewLine
            sSQL &= ", [PalletPickUpForConsignmentID]" & vbNewLine
            sSQL &= ", [PODID] " & vbNewLine
            sSQL &= ", [RequiresPreDelivery] " & vbNewLine
            sSQL &= ", [PreDeliveryCompleted] " & vbNewLine
            sSQL &= ", [PreDeliveryBookinDate] " & vbNewLine
            sSQL &= ", [PreDeliveryRejected] " & vbNewLine
            sSQL &= ", [DirectDeliveryFlag] " & vbNewLine
            sSQL &= ", [TotalCost] " & vbNewLine
            sSQL &= ", [PickupArrivedDate] " & vbNewLine
            sSQL &= ", [PickupArrivedUserID] " & vbNewLine
            sSQL &= ", [ConsignmentPickupOptionID] " & vbNewLine
            sSQL &= ", [ActualPickupDate] " & vbNewLine
            sSQL &= ", [TotalWeight] " & vbNewLine
            sSQL &= ", [TotalItems] " & vbNewLine
            sSQL &= ", [TotalCostWeight] " & vbNewLine
            sSQL &= ", [ContainerPickupSenderID] " & vbNewLine
            sSQL &= ", [ContainerPickupDirectFlag] " & vbNewLine
            sSQL &= ", [ContainerDropOffReceiverID] " & vbNewLine
            sSQL &= ", [ContainerDropOffDirectFlag] " & vbNewLine
            sSQL &= ", [SenderResidentialFlag] " & vbNewLine
            sSQL &= ", [ReceiverResidentialFlag] " & vbNewLine
            sSQL &= ", [RevenueIncompleteFlag] " & vbNewLine
            sSQL &= ", [RevenueManuallyAdjusted] " & vbNewLine
            sSQL &= ", [ExternalNo] " & vbNewLine
            sSQL &= ", [ExternalID] " & vbNewLine
            sSQL &= ", [CarrierLabelFileName] " & vbNewLine
            sSQL &= ", [SendInstructions] " & vbNewLine
            sSQL &= ", [RecvInstructions] " & vbNewLine
            sSQL &= ", [ConsolidatedPricingFlag] " & vbNewLine
            sSQL &= ", [DimensionsExceededFlag] " & vbNewLine
            sSQL &= ", [NotSplitFlag] " & vbNewLine
            sSQL &= ", [PickupScheduledTime] " & vbNewLine
            sSQL &= ", [DeliveryScheduledTime] " & vbNewLine
            sSQL &= ", [TimedJobPickupTime] " & vbNewLine
            sSQL &= ", [TimedJobDeliveryTime] " & vbNewLine
            sSQL &= ", [LastViewed] " & vbNewLine
            sSQL &= ", [LastViewedByID] " & vbNewLine
            sSQL &= ", [UsingActualDimensionsFlag] " & vbNewLine
            sSQL &= ", [AlwaysUseActualDimensionsFlag] " & vbNewLine
            sSQL &= ", [AlwaysUseDeclaredDimensionsFlag] " & vbNewLine
            sSQL &= ", [MultiLoadFlag] " & vbNewLine
            sSQL &= ", [MultiLoadParentConsignmentID] " & vbNewLine
            sSQL &= ", [CustomerDropOffFlag] " & vbNewLine
            sSQL &= ", [CustomerPickupFlag] " & vbNewLine
            sSQL &= ", [LabelImageFilename] " & vbNewLine
            sSQL &= ", [ExternalCommodityID] " & vbNewLine
            sSQL &= ", [BookingReference] " & vbNewLine
            sSQL &= ", [HasExceptionsFlag] " & vbNewLine

            ' The line break here puts sCondition on its own line, so it needs no leading space.
            sSQL &= " FROM [TMS_Consignment] " & vbNewLine
            sSQL &= sCondition

        Catch Ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError instead of the SELECT,
            ' so a caller running it gets no consignment rows.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

End Class
