' Fills a consignment's sender, subcontractor, area and depot fields from stored records and
' chooses its charge zone. PopulateSender and PopulateDXControlSender load a sender, then call
' PopulateSenderAreaID to settle the area ID before PopulateSenderArea reads that area's details.
' PopulateAreaDepots derives pickup and delivery depots from the two areas. SetChargeZone then
' matches on those depots and areas, so it gives different results if called before they are set.
' Each method catches its own exceptions and passes them to the connection's Err_Handler, so a
' failure leaves the consignment partly updated rather than stopping the caller.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities.RevTabColIDs

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails
#Region "Consignment Get/Set Methods"
    ''' <summary>
    ''' Stores the subcontractor on the consignment and derives its zone from the subcontractor and
    ''' address pair; an ID of 0 or below clears the zone ID to 0 without any lookup.
    ''' </summary>
    Public Shared Sub PopulateSubcontractorZone(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal lSubcontractorID As Long, ByVal lAddressID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            With typConsignment

                .SubcontractorID = lSubcontractorID
                If .SubcontractorID > 0 Then
                    'LANTAVIA-023064 Populate SubcontractorZone using Subcontractor & Address ID
                    Dim typSubcontractorZone As LANTAVIA.Entities.cls_TMS_SubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(lSubcontractorID, lAddressID, typConnection)
                    ' Only the zone's ID is kept on the consignment; the rest of the returned zone
                    ' entity is discarded.
                    ._SubcontractorZoneID = typSubcontractorZone.ID
                Else
                    ._SubcontractorZoneID = 0
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateSubcontractorCalcMethod(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal lSubcontractorID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            'SELROZA TMS Service - SELROZA cost calculation method is fixed and use subcontractor preference
            With typConsignment

                ' Assigned before the test so the consignment holds the new subcontractor even
                ' when it is 0 and the method is cleared.
                .SubcontractorID = lSubcontractorID
                If .SubcontractorID > 0 Then
                    Dim typSub As LANTAVIA.Entities.cls_TMS_Subcontractor = clsSubcontractor.GetSubcontractor(lSubcontractorID, typConnection)
                    ' The method comes only from the subcontractor record; nothing on the
                    ' consignment itself affects it.
                    ._CostCalculationMethodPID = typSub.CostCalculationMethodPID
                Else
                    ._CostCalculationMethodPID = 0

                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Do Pickup Delivery Depot on Charge Zone Stuff
    Public Shared Function SetChargeZone(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ChargeZone
        ' Starts as a fresh entity, and the later ID = 0 checks treat it as nothing found; if no
        ' step matches, this empty zone is what gets returned and copied.
        Dim typChargeZone As New LANTAVIA.Entities.cls_ChargeZone
        Try
            Dim typAreaToArea As New LANTAVIA.Entities.cls_AreaToArea

            ' The client preference chooses between one ranked SQL query over all criteria and the
            ' three-step fallback below; the two paths can pick different zones for the same
            ' consignment.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_ADDITIONAL_CRITERIA", typConnection) = clsYesNoVar.Yes(typConnection) Then
                typChargeZone = SetChargeZoneUsingExtraCriteria(typConsignment, typConnection)
            Else
                With typConsignment
                    'First, Set the Charge Zone using the Depot
                    If .PickupDepotID > 0 And .DeliveryDepotID > 0 Then
                        typChargeZone = clsChargeZone.GetChargeZoneByDepot(.PickupDepotID, .DeliveryDepotID, typConnection)
                    End If

                    'Second, try to Set the Charge Zone using an Area to Area Charge Zone, Debtor-Specific
                    If typChargeZone.ID = 0 AndAlso (.SenderAreaID > 0 And .ReceiverAreaID > 0) Then
                        typAreaToArea = clsAreaToArea.GetAreaToArea(.SenderAreaID, .ReceiverAreaID, .DebtorID, typConnection)
                        If typAreaToArea.ID > 0 Then
                            ' The area-to-area row only points at a zone, so the full zone is
                            ' loaded by its ChargeZoneID.
                            typChargeZone = clsChargeZone.GetChargeZone(typAreaToArea.ChargeZoneID, typConnection)
                        End If
                    End If

                    'Third, try to Set the Charge Zone using the Area Charge Zone, Non Debtor-Specific
                    If typChargeZone.ID = 0 AndAlso (.SenderAreaID > 0 And .ReceiverAreaID > 0) Then
                        ' Last resort, with no debtor in the lookup, so it applies to any debtor
                        ' whose more specific rules failed.
                        typChargeZone = clsChargeZone.GetChargeZoneByArea(.SenderAreaID, .ReceiverAreaID, typConnection)
                    End If

                End With
            End If

            ' Copied even when nothing matched, so an earlier zone on the consignment is replaced
            ' by the empty one; an exception above skips this copy and leaves the old values.
            With typChargeZone
                typConsignment.ChargeZoneID = .ID
                typConsignment._ChargeZoneCode = .Code
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function

    ''' <summary>
    ''' Finds the best charge zone row across every criterion in one query, returning a fresh entity
    ''' when no row qualifies.
    ''' </summary>
    Private Shared Function SetChargeZoneUsingExtraCriteria(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ChargeZone
        Dim typChargeZone As New LANTAVIA.Entities.cls_ChargeZone
        Try
            ' Each criterion column matches when it is 0, acting as a wildcard, or equals the
            ' consignment's value. The delivery zone columns match when 0 or when the sender or
            ' receiver area belongs to that delivery zone, which the LEFT JOINs test. Since only
            ' one non-zero value can match per column, sorting DESC puts specific rows before
            ' wildcards. Priority runs debtor, from area, to area, from and to delivery zone,
            ' freight type, then transport mode. For example, a row with only DebtorID 12 beats a
            ' row with only FromAreaID 5. Depots filter rows but do not rank them.
            Dim strSql As String = "SELECT TOP 1 Chargezone.ID " & vbNewLine &
                                    " FROM ChargeZone " & vbNewLine &
                                    " LEFT JOIN PickupDeliveryArea AS FromArea ON Chargezone.FromDeliveryZoneID <> 0 AND FromArea.DeliveryZoneID = Chargezone.FromDeliveryZoneID" &
                                    " AND FromArea.ID = " & typConsignment.SenderAreaID & vbNewLine &
                                    " LEFT JOIN PickupDeliveryArea AS ToArea ON Chargezone.ToDeliveryZoneID <> 0 AND ToArea.DeliveryZoneID = Chargezone.ToDeliveryZoneID" &
                                    " AND ToArea.ID = " & typConsignment.ReceiverAreaID & vbNewLine &
                                    " WHERE (ChargeZone.FromDeliveryZoneID = 0 OR FromArea.ID IS NOT NULL) " & vbNewLine &
                                    " AND (ChargeZone.ToDeliveryZoneID = 0 OR ToArea.ID IS NOT NULL) " & vbNewLine &
                                    " AND ChargeZone.DebtorID IN(0, " & typConsignment.DebtorID & ") " & vbNewLine &
                                    " AND ChargeZone.FreightTypeID IN(0, " & typConsignment.FreightTypeID & ") " & vbNewLine &
                                    " AND ChargeZone.TransportModeID IN(0, " & typConsignment.TransportModeID & ") " & vbNewLine &
                                    " AND ChargeZone.FromDepotID IN(0, " & typConsignment.PickupDepotID & ") " & vbNewLine &
                                    " AND ChargeZone.ToDepotID IN(0, " & typConsignment.DeliveryDepotID & ") " & vbNewLine &
                                    " AND ChargeZone.FromAreaID IN(0, " & typConsignment.SenderAreaID & ") " & vbNewLine &
                                    " AND ChargeZone.ToAreaID IN(0, " & typConsignment.ReceiverAreaID & ") " & vbNewLine &
                                    " AND ChargeZone.Active = " & 1 & vbNewLine &
                                    " ORDER BY ChargeZone.DebtorID DESC, ChargeZone.FromAreaID DESC, ChargeZone.ToAreaID DESC, ChargeZone.FromDeliveryZoneID DESC " &
                                    ", ChargeZone.ToDeliveryZoneID DESC,  ChargeZone.FreightTypeID DESC, ChargeZone.TransportModeID DESC " & vbNewLine
            ' DatasetIsEmpty gives three outcomes. True means no zone qualified and the fresh
            ' entity is returned. Error reports the connector's stored exception and also returns
            ' the fresh entity.
            Dim typDs As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDs)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Only the ID comes from the query, so the full zone record is loaded here; it
                    ' is also written to the consignment here and again by SetChargeZone.
                    typChargeZone = clsChargeZone.GetChargeZone(typDs.Tables(0).Rows(0).Item("ID"), typConnection)
                    With typConsignment
                        .ChargeZoneID = typChargeZone.ID
                        ._ChargeZoneCode = typChargeZone.Code
                    End With
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function

#End Region


#Region "DataEntry specific Procedures"
    ''' <summary>
    ''' Same steps as PopulateSender but for the DX combobox; the consignment is changed in place
    ''' even though it is passed ByVal, because only the reference is copied.
    ''' </summary>
    Public Shared Sub PopulateDXControlSender(ByVal lSenderID As Long, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByRef cmbSendTelephone As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderID, typConnection)
            With typConsignment
                .SenderID = typSenderReceiver.ID
                .SenderName = typSenderReceiver.Name
                .SenderContactName = typSenderReceiver.ContactPerson
                .SenderAddress = typSenderReceiver.Address
                ' Taken from the address just assigned, so the ID always agrees with the stored
                ' sender address.
                .SenderAddressID = .SenderAddress.ID
                ' Reset to 0 whenever a stored sender is chosen.
                .SenderManAddress = 0
                ' The sender's own area is set first because PopulateSenderAreaID falls back to
                ' this value when no postcode rule overrides it.
                .SenderAreaID = typSenderReceiver.PickupDeliveryAreaID
                ._SenderDirectDeliveryFlag = typSenderReceiver.DirectDeliveryFlag

                clsConsignment.PopulateSenderAreaID(typConsignment, typConnection)
                ' Must run after PopulateSenderAreaID, since it reads whichever area ID that call
                ' settled on.
                clsConsignment.PopulateSenderArea(typConsignment, typConnection)
                ' With the sender-receiver depot option on and a receiver already chosen, the
                ' receiver's depot row for the new sender area can move the receiver area; e.g.
                ' receiver 40 with a row for sender area 5 and AreaID 9 sets ReceiverAreaID to 9.
                If (._UseSenderReceiverDepot And .ReceiverID > 0) Then
                    Dim typSenderReceiverDepot As LANTAVIA.Entities.cls_SenderReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(.ReceiverID, .SenderAreaID, typConnection)
                    If typSenderReceiverDepot.ID > 0 Then
                        .ReceiverAreaID = typSenderReceiverDepot.AreaID
                    End If
                End If
                Dim lTern As Integer
                ' Telephones are only processed when a combobox is given, so without one
                ' SenderTelephoneNo is left unchanged.
                If Not cmbSendTelephone Is Nothing Then
                    ' The DX control's Items collection is cleared through CollectionBase rather
                    ' than its own member.
                    DirectCast(cmbSendTelephone.Items, CollectionBase).Clear()
                    If Not IsNothing(typSenderReceiver.Telephone) Then
                        For lTern = 0 To UBound(typSenderReceiver.Telephone)
                            With typSenderReceiver.Telephone(lTern)
                                ' Only phones whose telephone type has FlagField1 = 0 are listed.
                                ' A default phone among them becomes SenderTelephoneNo, and with
                                ' several defaults the last one in the array wins.
                                If clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False).FlagField1 = 0 Then
                                    cmbSendTelephone.Items.Add(.TelephoneNo)
                                    If .IsDefault = 1 Then
                                        typConsignment.SenderTelephoneNo = .TelephoneNo
                                    End If
                                End If
                            End With
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored sender into the consignment for the standard combobox. It follows the same
    ''' steps and order as PopulateDXControlSender, so a change to one usually belongs in both.
    ''' </summary>
    Public Shared Sub PopulateSender(ByVal lSenderID As Long, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByRef cmbSendTelephone As AdvancedTextBox.StdComboBox, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderID, typConnection)
            With typConsignment
                .SenderID = typSenderReceiver.ID
                .SenderName = typSenderReceiver.Name
                .SenderContactName = typSenderReceiver.ContactPerson
                .SenderAddress = typSenderReceiver.Address
                .SenderAddressID = .SenderAddress.ID
                .SenderManAddress = 0
                .SenderAreaID = typSenderReceiver.PickupDeliveryAreaID
                ._SenderDirectDeliveryFlag = typSenderReceiver.DirectDeliveryFlag

                ' Area ID must be resolved before the area details are read on the next line.
                clsConsignment.PopulateSenderAreaID(typConsignment, typConnection)
                clsConsignment.PopulateSenderArea(typConsignment, typConnection)
                ' Receiver area is only recalculated when a receiver is already on the
                ' consignment; otherwise it stays as it was.
                If (._UseSenderReceiverDepot And .ReceiverID > 0) Then
                    Dim typSenderReceiverDepot As LANTAVIA.Entities.cls_SenderReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(.ReceiverID, .SenderAreaID, typConnection)
                    If typSenderReceiverDepot.ID > 0 Then
                        .ReceiverAreaID = typSenderReceiverDepot.AreaID
                    End If
                End If
                Dim lTern As Integer
                If Not cmbSendTelephone Is Nothing Then
                    cmbSendTelephone.Items.Clear()
                    If Not IsNothing(typSenderReceiver.Telephone) Then
                        For lTern = 0 To UBound(typSenderReceiver.Telephone)
                            With typSenderReceiver.Telephone(lTern)
                                ' Phones of types with a non-zero FlagField1 are neither listed
                                ' nor eligible as the default number.
                                If clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", .TelephoneTypeID, False).FlagField1 = 0 Then
                                    cmbSendTelephone.Items.Add(.TelephoneNo)
                                    If .IsDefault = 1 Then
                                        typConsignment.SenderTelephoneNo = .TelephoneNo
                                    End If
                                End If
                            End With
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets pickup and delivery depots from the sender and receiver areas. Each side first uses the
    ''' area's own depot, then keeps an existing depot only if still valid. A depot shared with the
    ''' other side comes next, and the area's default link is the last fallback.
    ''' </summary>
    Public Shared Sub PopulateAreaDepots(typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                         typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bFromLoad As Boolean = False)
        Try
            ' Read once and used on both sides: when on, the default link replaces a missing area
            ' depot early and the shared-depot search is skipped.
            Dim bUseDefault As Boolean = (_typConsignmentDefaults(typConnection).GetValue_DefaultValue("ALWAYS_USE_DEFAULT_MULTIPLE_DEPOT") = clsYesNoVar.Yes(typConnection))
            ' With neither area known, every depot field is cleared. If only one area is 0,
            ' processing continues and that side looks up area 0.
            If typConsignment.SenderAreaID = 0 And typConsignment.ReceiverAreaID = 0 Then
                typConsignment.PickupDepotID = 0
                typConsignment.DeliveryDepotID = 0
                typConsignment._FromDepotCode = ""
                typConsignment._FromDepotDesc = ""
                typConsignment._ToDepotCode = ""
                typConsignment._ToDepotDesc = ""
                Exit Sub
            End If
            ' When loading a consignment that already has both depots, they are kept as saved and
            ' GetDetails is called by ID for each one with its code and description fields.
            If bFromLoad And typConsignment.PickupDepotID > 0 And typConsignment.DeliveryDepotID > 0 Then
                Dim typDepot As New clsTMS_Depot
                With typDepot
                    .GetDetails(typConsignment.PickupDepotID, typConsignment._FromDepotCode, typConsignment._FromDepotDesc, "", "", AdvancedTextBox.eSearchField.ID,
                                typConnection.chlHandler)
                    .GetDetails(typConsignment.DeliveryDepotID, typConsignment._ToDepotCode, typConsignment._ToDepotDesc, "", "", AdvancedTextBox.eSearchField.ID,
                                typConnection.chlHandler)
                End With
                Exit Sub
            End If
            Dim typSenderArea As LANTAVIA.Entities.cls_PickupDeliveryArea
            typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, typConnection)
            Dim typDepotArea As LANTAVIA.Entities.cls_PickupDeliveryAreaDepot
            ' An area with no depot of its own takes its IsDefault depot link, but only under the
            ' default preference.
            If typSenderArea.DepotID = 0 And bUseDefault Then
                typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID & " AND IsDefault = " & 1, typConnection)
                typSenderArea.DepotID = typDepotArea.DepotID
            End If
            ' A depot on the area overrides any pickup depot already on the consignment.
            If typSenderArea.DepotID > 0 Then
                typConsignment.PickupDepotID = typSenderArea.DepotID
                typConsignment._FromDepotCode = typSenderArea._DepotCode
                typConsignment._FromDepotDesc = typSenderArea._DepotName
            Else
                'Need to at least Validate the Depot
                If Not (clsPickupDeliveryArea.IsDepotValidForArea(typConsignment.PickupDepotID, typSenderArea.ID, typConnection)) Then
                    typConsignment.PickupDepotID = 0
                    typConsignment._FromDepotCode = ""
                    typConsignment._FromDepotDesc = ""
                End If
            End If

            Dim typReceiverArea As LANTAVIA.Entities.cls_PickupDeliveryArea
            typReceiverArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.ReceiverAreaID, typConnection)
            ' Mirrors the sender side for the receiver area and delivery depot.
            If typReceiverArea.DepotID = 0 And bUseDefault Then
                typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID & " AND IsDefault = " & 1, typConnection)
                typReceiverArea.DepotID = typDepotArea.DepotID
            End If
            If typReceiverArea.DepotID > 0 Then
                typConsignment.DeliveryDepotID = typReceiverArea.DepotID
                typConsignment._ToDepotCode = typReceiverArea._DepotCode
                typConsignment._ToDepotDesc = typReceiverArea._DepotName
            Else
                'Need to at least Validate the Depot
                If Not (clsPickupDeliveryArea.IsDepotValidForArea(typConsignment.DeliveryDepotID, typReceiverArea.ID, typConnection)) Then
                    typConsignment.DeliveryDepotID = 0
                    typConsignment._ToDepotCode = ""
                    typConsignment._ToDepotDesc = ""
                End If
            End If
            ' Second pass, run only once both sides have had their area-depot step, so each side
            ' can see the other's result.
            If typConsignment.SenderAreaID > 0 Then
                ' Prefers a sender-area depot equal to the delivery depot; e.g. sender area 5
                ' linked to depots 3 and 7, with delivery depot 7, gives pickup depot 7.
                If typConsignment.PickupDepotID = 0 And typConsignment.DeliveryDepotID > 0 And Not bUseDefault Then
                    'If there is no Default Depot for this area, try to find one that matches the Delivery Depot
                    typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID &
                                                         " AND DepotID = " & typConsignment.DeliveryDepotID, typConnection)
                    If typDepotArea.ID > 0 Then
                        typConsignment.PickupDepotID = typDepotArea.DepotID
                        typConsignment._FromDepotCode = typDepotArea._DepotCode
                        typConsignment._FromDepotDesc = typDepotArea._DepotName
                    End If
                End If
                ' Still unset, so the sender area's IsDefault link is used and its depot, code and
                ' name are copied whatever the lookup returns.
                If typConsignment.PickupDepotID = 0 Then
                    typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID &
                                                         " AND IsDefault = " & 1, typConnection)
                    typConsignment.PickupDepotID = typDepotArea.DepotID
                    typConsignment._FromDepotCode = typDepotArea._DepotCode
                    typConsignment._FromDepotDesc = typDepotArea._DepotName
                End If
            End If
            ' Runs after the sender pass, so a pickup depot chosen just above can be matched here.
            If typConsignment.ReceiverAreaID > 0 Then
                If typConsignment.DeliveryDepotID = 0 And typConsignment.PickupDepotID > 0 And Not bUseDefault Then
                    'If there is no Default Depot for this area, try to find one that matches the Pickup Depot
                    typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID &
                                                         " AND DepotID = " & typConsignment.PickupDepotID, typConnection)
                    If typDepotArea.ID > 0 Then
                        typConsignment.DeliveryDepotID = typDepotArea.DepotID
                        typConsignment._ToDepotCode = typDepotArea._DepotCode
                        typConsignment._ToDepotDesc = typDepotArea._DepotName
                    End If
                End If

                ' Final fallback for the delivery side, again copying the receiver area's
                ' IsDefault link as returned.
                If typConsignment.DeliveryDepotID = 0 Then
                    typDepotArea = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID &
                                                         " AND IsDefault = " & 1, typConnection)
                    typConsignment.DeliveryDepotID = typDepotArea.DepotID
                    typConsignment._ToDepotCode = typDepotArea._DepotCode
                    typConsignment._ToDepotDesc = typDepotArea._DepotName
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the area ID for a code, or 0 when no area has the code, when the dataset check
    ''' reports an error, or when an exception occurs; with duplicate codes the first row returned
    ''' is used.
    ''' </summary>
    Public Shared Function GetSenderReceiverAreaID(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        GetSenderReceiverAreaID = 0
        Try
            Dim sSql As String = ""
            sSql = "Select ID FROM PickupDeliveryArea "
            ' The code is passed through Str2SQL before being joined into the query text.
            sSql &= " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            Dim typDs As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(typDs) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                GetSenderReceiverAreaID = typDs.Tables(0).Rows(0).Item("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the sender area in priority order. A customer-specific postcode rule comes first
    ''' when the preference is on, then the area already on the consignment, then the general
    ''' postcode rule.
    ''' </summary>
    Public Shared Sub PopulateSenderAreaID(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim lAreaID As Long = typConsignment.SenderAreaID
            Dim typPostCodeToDeliveryArea As LANTAVIA.Entities.cls_PostCodeToDeliveryArea
            ' Cleared so the checks below can tell whether the customer rule supplied an area; the
            ' prior value is held in lAreaID.
            typConsignment.SenderAreaID = 0

            If clsClientPreferences.GetClientPrefDefaultID("CUSTOMER_AREA_OVERRIDES_RECEIVER", typConnection) = clsYesNoVar.Yes(typConnection) Then
                'LANTAVIA-017340 - Fetch the sender area based on customer
                typPostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typConsignment.SenderAddress.Suburb, typConsignment.SenderAddress.Postcode, typConsignment.Customer.ID, typConsignment.Customer.CustomGroupID, typConnection, True)
                If ((typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0)) Then
                    typConsignment.SenderAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
                End If
            End If

            ' No customer rule applied, so the area set before this call is restored.
            If typConsignment.SenderAreaID = 0 Then
                typConsignment.SenderAreaID = lAreaID
            End If

            ' Any preference value other than No enables this fallback, so it runs unless the
            ' client turned it off; it only runs when no area was found so far.
            If typConsignment.SenderAreaID = 0 And Not (clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) = clsYesNoVar.No(typConnection)) Then
                'LANTAVIA-023528 - Populate Sender Area based on Sender's suburb/postcode from PostCodeToDeliveryArea
                typPostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typConsignment.SenderAddress.Suburb, typConsignment.SenderAddress.Postcode, typConsignment.Customer.ID, typConsignment.Customer.CustomGroupID, typConnection, False)
                If ((typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0)) Then
                    typConsignment.SenderAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the chosen sender area's code, description, onforwarding, depot and delivery zone
    ''' details onto the consignment, so it must follow any change to SenderAreaID.
    ''' </summary>
    Public Shared Sub PopulateSenderArea(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim strSql As String = ""
            strSql = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typConsignment.SenderAreaID, typConnection)
            ' The query is built by the area class with this WHERE clause and the entity is filled
            ' from its result; the fields below take whatever the returned entity holds.
            Dim typEntity As LANTAVIA.Entities.cls_PickupDeliveryArea = clsPickupDeliveryArea.Populate_PickupDeliveryArea(typConnection.dbcConnector.GetDataSet(strSql), typConnection, 0)
            typConsignment._SenderAreaCode = typEntity.Code
            typConsignment._SenderAreaDescription = typEntity.Description
            ' The YesNoType values are turned into Booleans here, so only Yes counts as true.
            typConsignment._SenderAreaIsPreforwarding = typEntity.OnforwardFlag = LANTAVIA.Enums.YesNoType.Yes
            typConsignment._SenderAreaPreForwarderID = typEntity.OnforwarderID
            typConsignment._SenderAreaIsDepot = typEntity.DepotFlag = LANTAVIA.Enums.YesNoType.Yes
            ' From delivery zone values come from the sender area, so changing the area without
            ' calling this leaves them stale.
            typConsignment._FromDeliveryZoneID = typEntity.DeliveryZoneID
            typConsignment._FromDeliveryZoneCode = typEntity._DeliveryZoneCode
            typConsignment._FromDeliveryZoneDesc = typEntity._DeliveryZoneDesc
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
