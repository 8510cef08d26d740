' Inserts and updates consignment records and their dependent rows (addresses, lines, extra
' charges, costs, revenue, containers, fleets, delivery runs, exceptions, meter readings) as one
' unit of work on the shared connector inside typConnection. InsertConsignment is the main path.
' It saves the addresses first so their IDs can go on the consignment row, inserts that row and
' reads back its identity, then writes the consignment number with a SQL batch before saving child
' rows, manifest links, events and the audit log. A single success flag gates each step, so a
' failure skips everything after it; when the method owns the transaction it commits or rolls back
' at the end and calls itself again after a deadlock, up to a retry limit. Splitting or
' consolidating and the matching of previously unmatched barcode scans run after that commit
' point, and helper methods attach outstanding planning records to a manifest.
#Region " Imports "

Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DocuShareInterface
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_Controls
Imports ManageParameters



Imports BRANEREX

#End Region


Partial Public Class clsConsignment
    Implements iGetDetails


#Region " GENERAL SUBROUTINES AND FUNCTIONS SHARED BY CONSIGNMENT CONTROLS "


#Region "Save Records"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Inserts a Consignment record.
    ''' </summary>
    ''' <param name="bUseTransaction"></param>
    ''' <param name="bBookingSystem"></param>
    ''' <param name="sOverridePrefix">Override prefix to be used instead of Booking Code.
    '''   Allows the caller to generate a Consignment Number with a different prefix to the
    '''   one defined for the Booking Code, e.g. for consolidated runs it would be CR_ or
    '''   CP_, etc.</param>
    ''' <param name="typConsignment"> cls_TMS_Consignment containing
    '''   the record to be added to the database.</param>
    ''' <returns>
    ''' 	True if the record is added OK, or False if not.
    ''' </returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function InsertConsignment(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                         Optional ByVal bUseTransaction As Boolean = False,
                                         Optional ByVal bBookingSystem As Boolean = False,
                                         Optional bConsolidatedParent As Boolean = False,
                                         Optional ByVal sOverridePrefix As String = "",
                                         Optional ByVal iRetryNumber As Integer = 0) As Boolean
        ' Records whether this method's own transaction was committed. The Catch block then rolls
        ' back only an uncommitted transaction, and it returns True when the exception came after
        ' the data was already committed, for example during splitting or barcode processing.
        Dim bCommitted As Boolean = False
        Try
            Dim bIsOK As Boolean
            Dim sSQLQuery As String = ""

            ' Each client preference is compared with the Yes ID, so any other value, including an
            ' unset preference, counts as off. All three preferences are read before any
            ' transaction is begun.
            Dim bAssignCommonNumber As Boolean = (clsClientPreferences.GetClientPrefDefaultID(sClientPrefName:="CONS_USE_COMMON_NUMBER",
                                                                                           typConnection:=typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))


            ' Subcontractor numbering takes precedence over common numbering: when both
            ' preferences are Yes, the common-number branch below is skipped and the subcontractor
            ' range is used.
            Dim bUseSubcontractorNumbers As Boolean = (clsClientPreferences.GetClientPrefDefaultID(sClientPrefName:="CONS_USE_SUBCONTRACTOR_NUMBER",
                                                                                                   typConnection:=typConnection) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))


            Dim bAllowPreDeliveries As Boolean = (clsClientPreferences.GetClientPrefDefaultID(sClientPrefName:="USE_CONSIGN_PRE_DELIV", typConnection:=typConnection) = clsYesNoVar.Yes(typConnectionVars:=typConnection))

            With typConsignment

                ' Caches the enum form of the physical status on the entity, looked up from the
                ' CONSIGN_OPER_STATUS parameter set, before anything is written.
                typConsignment._PhysicalStatusValue = clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID)

                ' Only set the pre-delivery flag if Predeliveries is enabled.

                If bAllowPreDeliveries Then
                    ' Called before the transaction is begun, so any database work inside it is
                    ' not part of this insert's unit of work.
                    SetConsignmentPreDeliveryFlag(typConsignment, typConnection)
                End If


                ' The sense is inverted: bUseTransaction True means the caller already holds an
                ' open transaction, so this method begins its own only when it is False. The same
                ' test controls the commit, rollback and retry below.
                If Not bUseTransaction Then
                    typConnection.dbcConnector.BeginTransaction()
                End If

                ' Save Address.
                .SenderAddressID = clsAddress.SaveAddress(.SenderAddress, typConnection)
                ' bIsOK starts as False, so a failed sender save (ID of -1 or less) skips the
                ' whole chain. An ID of 0 is treated as success.
                If .SenderAddressID > -1 Then
                    bIsOK = True
                End If

                ' Save Address.
                If bIsOK Then
                    ' The receiver address is saved only after the sender address succeeds, and
                    ' the same rule applies: any ID above -1 passes.
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, typConnection)
                    bIsOK = (.ReceiverAddressID > -1)
                End If

                ' The field-length check compares the entity's values with the column lengths, so
                ' an oversize value stops the insert before any consignment SQL is sent.
                If bIsOK Then
                    'Check field length of consignment fields against field length defined in database
                    bIsOK = clsCommonFunctions.CheckFieldLength(typConsignment, "TMS_Consignment", typConnection)

                    ' LANTAVIA00035677 - Runs with no connote.
                    If bIsOK Then
                        ' Insert consignment
                        sSQLQuery += clsConsignment.GetSQL_Insert_TMS_Consignment(typConsignment, typConnection)
                        ' sSQLQuery is still empty at this point, so the batch holds only the
                        ' insert statement.
                        bIsOK = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
                    End If

                End If


                If bIsOK Then
                    ' ScopeIdentity must be read directly after the insert, before any other
                    ' statement adds rows. The ID it returns feeds every later child save and the
                    ' number update.
                    .ID = typConnection.dbcConnector.ScopeIdentity()
                    ' A number taken from the consignment number register (_CNRegisterID > 0) is
                    ' marked USED against the new ID. A failure here stops the chain like any
                    ' other step.
                    If ._CNRegisterID > 0 Then bIsOK = clsConsignmentNumber.UpdateConsignmentNumberStatus(lConsignmentNumberID:=._CNRegisterID, eStatusTo:=eConsignmentNumberStatus.USED, ID:=.ID, typConnection:=typConnection)
                End If

                If bIsOK Then
                    ' Lines are saved after the ID is set, so they can reference the new
                    ' consignment.
                    bIsOK = clsConsignmentLine.SaveConsignmentLines(typConsignment, typConnection)
                End If

                'save extra charge lines when booking on the page - saves the entity to the table - 22/12/2024
                If bIsOK Then
                    ' Extra charge lines are saved from the same entity after the consignment
                    ' lines and depend on the new ID in the same way.
                    bIsOK = clsConsignmentExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)
                End If


                ' The cost batch declares @ConsignmentID so the SQL built by
                ' GetSQL_Save_TMS_ConsignmentCost can use it. For example, ID 1234 produces "SET
                ' @ConsignmentID = 1234".
                If bIsOK Then
                    ' Save the Costings 
                    sSQLQuery = "DECLARE @ConsignmentID AS  Bigint " & vbCrLf
                    sSQLQuery += " SET @ConsignmentID = " & typConsignment.ID & vbCrLf

                    sSQLQuery += clsConsignmentCost.GetSQL_Save_TMS_ConsignmentCost(typConsignment, False, typConnection)
                    bIsOK = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
                End If

                ' The number is written only after the row exists. Order of choice: a supplied
                ' number, then the booking-system range, then a consolidated parent, then a common
                ' number (only when subcontractor numbering is off), then the subcontractor range,
                ' and last the standard CONSIGNMENT range with an optional prefix override.
                If bIsOK Then

                    'Generate a number for the Consignment Number Field
                    sSQLQuery = "DECLARE @ConsignmentNo AS Varchar(50) " & vbCrLf

                    ' A non-empty number alone is not enough. For example, "ABC123" with
                    ' _CNRegisterID 0 and _UseSuppliedConsignmentNo False is discarded and a new
                    ' number is generated.
                    If typConsignment.Consignment_Number <> "" And (typConsignment._CNRegisterID > 0 Or typConsignment._UseSuppliedConsignmentNo) Then
                        ' preassigned Consignment Number
                        sSQLQuery += " SET @ConsignmentNo = " & typConnection.dbcConnector.Str2SQL(typConsignment.Consignment_Number) & vbCrLf
                    Else
                        ' To generate different number for booking system
                        If bBookingSystem Then
                            ' GenerateNumber returns SQL text that is wrapped in parentheses and
                            ' assigned to the variable, so the database evaluates it inside this
                            ' same batch.
                            sSQLQuery += " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT_BOOKING") & ")" & vbCrLf
                        Else
                            ' Generate a new consolidated parent consignment number
                            If bConsolidatedParent Then
                                sSQLQuery += " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSOLIDATED_CONSIGNMENT") & ")" & vbCrLf
                            Else
                                ' The common number is produced in .NET and embedded as a literal
                                ' through Str2SQL, unlike the other branches, which embed an SQL
                                ' expression.
                                If bAssignCommonNumber And
                                    Not bUseSubcontractorNumbers Then

                                    ' Generate a Common Number and use as the Consignment No
                                    sSQLQuery += " SET @ConsignmentNo = " & "(" & typConnection.dbcConnector.Str2SQL(clsCommonNumber.GenerateCommonNumber(typConnection)) & ")" & vbCrLf
                                Else
                                    ' The subcontractor is loaded by the consignment's
                                    ' SubcontractorID. Its starting number, length, prefix and
                                    ' suffix define the range, and the expression is built against
                                    ' TMS_Consignment.Consignment_Number.
                                    If bUseSubcontractorNumbers Then
                                        ' Use subcontractor number range if defined.

                                        ' Retrieve subcontractor record
                                        Dim typSubcontractor As cls_TMS_Subcontractor = clsSubcontractor.GetSubcontractor(typConsignment.SubcontractorID,
                                                                                                                      typConnection)

                                        ' Generate number from given subcontractor number range
                                        sSQLQuery += " SET @ConsignmentNo = " &
                                                     "(" & clsCommonFunctions.GetSQL_GenerateNumber(lStartingNo:=typSubcontractor.ConnoteNumberStartAt,
                                                                                                    sTableName:="TMS_Consignment",
                                                                                                    sFieldName:="Consignment_Number",
                                                                                                    typConnection:=typConnection,
                                                                                                    iNumberLength:=typSubcontractor.ConnoteNumberLength,
                                                                                                    sPrefix:=typSubcontractor.ConnotePrefix,
                                                                                                    sSuffix:=typSubcontractor.ConnoteSuffix) & ")" & vbCrLf
                                    Else
                                        ' No flags checked, standard consignment number.
                                        ' Allowed Override of Prefix
                                        sSQLQuery += " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT", sOverridePrefix) & ")" & vbCrLf
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Consignment reference
                    sSQLQuery += " UPDATE TMS_Consignment "
                    ' The UPDATE shares the batch with the DECLARE, so the number expression is
                    ' evaluated once and the same value goes to both columns when the reference is
                    ' also defaulted.
                    sSQLQuery += "   SET Consignment_Number = @ConsignmentNo "

                    ' Defect Id 11391
                    'If customer reference was manually entered then don't update it
                    If typConsignment._DefaultReference And typConsignment.Consignment_Reference.Trim = "" Then
                        ' The reference is overwritten only when the entity requests a default
                        ' reference and its own reference is blank after trimming. A manually
                        ' entered reference is kept.
                        sSQLQuery += "   , Consignment_Reference = @ConsignmentNo "
                    End If

                    sSQLQuery += " WHERE ID = " & typConsignment.ID & vbCrLf

                    bIsOK = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
                    If bIsOK Then
                        ' The number is read back from the database because, in the SQL-expression
                        ' branches, the server produced the value and the entity does not hold it
                        ' yet.
                        .Consignment_Number = clsConsignment.GetConsignmentNo(.ID, typConnection)
                        ' Uses the same condition as the SQL above, so the entity ends up matching
                        ' the row.
                        If typConsignment._DefaultReference And .Consignment_Reference.Trim = "" Then
                            .Consignment_Reference = typConsignment.Consignment_Number
                        End If
                    End If
                End If

                ' Updating container status
                If bIsOK AndAlso
                    typConsignment._ContainerID <> 0 AndAlso
                    typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.PENDING_CONSOLIDATE) Then
                    ' Only a consignment that has a container and is pending consolidation is
                    ' attached to that container.
                    bIsOK = clsTMS_Container.UpdateConsignmentToContainer(typConsignment._ContainerID, typConsignment.ID, typConnection)
                End If

                If bIsOK AndAlso typConsignment._SaveConsignmentPallet Then
                    ' Record pallet dimensions
                    bIsOK = clsTMS_ConsignmentPallet.SaveConsignmentPallet(typConsignment, typConnection)
                End If

                ' LANTAVIA00030643
                'Create print request for Consignment note if EDI file picked from Environment's manifest inbox folder
                If bIsOK Then
                    ' The result is not checked, so this call cannot fail the insert.
                    CreatePrintRequestForEDIConsignment(typConsignment.ID, typConnection, True)
                End If

                If bIsOK Then
                    ' Does nothing unless a new manifest was requested or a target manifest ID was
                    ' set; see SaveConsignManifestDetails.
                    bIsOK = clsConsignment.SaveConsignManifestDetails(typConsignment, typConnection)
                End If

                ' Save Consignment container lines to the database
                If bIsOK Then
                    bIsOK = clsConsignmentContainer.SaveContainers(typConsignment, typConnection)
                End If

                ' Save Consignment fleet lines to the database
                If bIsOK Then
                    bIsOK = clsConsignmentFleet.SaveFleets(typConsignment, typConnection)
                End If

                If bIsOK Then

                    ' Revenue lines may have been built before the row existed, so they are
                    ' stamped with the new ID before they are saved.
                    For Each typRevenue As cls_TMS_ConsignmentRevenue In typConsignment.RevenueLines
                        typRevenue.ConsignmentID = typConsignment.ID
                    Next

                    bIsOK = clsConsignmentRevenue.SaveTMS_ConsignmentRevenueList(lstTMS_ConsignmentRevenue:=typConsignment.RevenueLines,
                                                                                 typConnection:=typConnection)

                End If


                If bIsOK Then
                    ' Create "Consignment created" event, if Auto Pickup has not already created a Pickup event for this Consignment
                    Dim lRES As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.RECEIVED_AT_DEPOT)
                    ' The two status IDs are read once and reused by the three checks below. None
                    ' of those calls change bIsOK.
                    Dim lPC As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.PENDING_CONSOLIDATE)
                    ' Example: with AutoPickup Yes, AutoDelivery No and status RECEIVED_AT_DEPOT,
                    ' the created event is raised, but neither SMS is logged, because pickup SMS
                    ' needs AutoPickup No and delivery SMS needs PENDING_CONSOLIDATE.
                    If (.AutoPickup = YesNoType.No Or .AutoDelivery = YesNoType.No) _
                    AndAlso (.PhysicalStatusID = lRES Or .PhysicalStatusID = lPC) Then
                        clsEvent.CreateConsignmentEvent(eEventType.CONSIGNMENT_CREATED, .ID, 0, 0, System.Guid.NewGuid, typConnection)
                    End If


                    ' Pickup SMS (third argument 0) covers both statuses when automatic pickup is
                    ' off.
                    If .AutoPickup = YesNoType.No _
                    AndAlso (.PhysicalStatusID = lRES Or .PhysicalStatusID = lPC) Then
                        ' Added sms sending
                        clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, .ID, 0, True)
                    End If

                    ' Delivery SMS (third argument 1) is logged only for consignments pending
                    ' consolidation.
                    If .AutoDelivery = YesNoType.No _
                    AndAlso .PhysicalStatusID = lPC Then
                        ' Added sms sending
                        clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, .ID, 1, True)
                    End If
                End If


                If bIsOK Then
                    bIsOK = clsConsignmentDeliveryRun.SaveConsignmentDeliveryRuns(typConsignment, typConnection)
                End If

                ' Import exceptions and meter readings are saved last inside the transaction;
                ' either failure rolls back everything before it.
                If bIsOK Then bIsOK = clsCNImportExceptions.SaveConsignmentExceptions(typConsignment, typConnection)

                If bIsOK Then bIsOK = clsMeterReading.SaveMeterReading(typConsignment, typConnection)

                If bIsOK Then
                    ' Create audit log entry if booking/consignment successfully saved
                    clsAuditLog.AuditLog(ENumAuditLog_SourceName.TMS_Consignment, EnumAuditLog_Action.INSERT, .ID, "Consignment No: " & .Consignment_Number, typConnection)
                End If

                If Not bUseTransaction Then
                    ' A commit is attempted only when every step passed, and bCommitted then
                    ' mirrors the commit result.
                    If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
                    bCommitted = bIsOK

                    If Not bIsOK Then
                        ' The rollback happens before the retry so the recursive call starts a
                        ' fresh transaction and repeats every step, including number generation,
                        ' on the same entity.
                        typConnection.dbcConnector.RollbackTransaction()

                        ' Validate whether deadlock occurs.
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                            ' Returns the value on whether the operation should proceed. Max number of retry based on Retry Deadlock prefernce.
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                ' The retry count rises by one on each call, and
                                ' ShouldRetryDeadlock compares it with the retry preference.
                                ' Values the failed attempt wrote onto typConsignment, such as ID
                                ' and Consignment_Number, are still there when the retry starts.
                                Return InsertConsignment(typConsignment, typConnection, bUseTransaction, bBookingSystem, bConsolidatedParent, sOverridePrefix, iRetryNumber + 1)
                            Else
                                Return False
                            End If
                        Else
                            ' A non-deadlock database error is reported once and then cleared, so
                            ' the next user of the connector does not see a stale exception.
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : typConnection.dbcConnector.ClearErrorException()
                            Return False
                        End If
                    End If
                End If

                ' Reads the first flag field of the consignment's freight type; together with the
                ' FULL_ITEM_TRACKING preference it decides whether a split is allowed.
                Dim bValidFreightType As Boolean = clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, .FreightTypeID, ReturnTypes.FlagField1)

                ' Splitting needs all of these: the consignment may be split, the freight type
                ' flag or full item tracking is on, and the status is neither BOOKED nor
                ' PENDING_CONS_APPROVAL. The results are not checked, and in own-transaction mode
                ' this runs after the commit.
                If bIsOK AndAlso
                    .NotSplitFlag = YesNoType.No AndAlso
                    (bValidFreightType Or clsClientPreferences.GetClientPrefDefaultID("FULL_ITEM_TRACKING", typConnection) = clsYesNoVar.Yes(typConnection)) AndAlso
                    (Not typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.BOOKED) And
                        Not typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.PENDING_CONS_APPROVAL)) Then

                    ' CHG04216
                    clsConsignmentPlanning.SplitConsignment(typConsignment.ID, bUseTransaction, typConnection, typConsignment)
                    clsMeterReading.SaveMeterReadingsAfterSplit(typConsignment, typConnection)

                End If

                If bIsOK Then
                    If .NotSplitFlag = YesNoType.Yes Then
                        ' NotSplitFlag Yes takes this consolidate path instead, so a consignment
                        ' is either split or consolidated, never both.
                        clsConsignmentPlanning.ConsolidateConsignment(typConsignment.ID, bUseTransaction, typConnection)
                    End If

                End If

                ' Checking if a barcode greater than manifest quantity exists
                Dim sBarcodeList As String = ""
                ' Collects every item line barcode, each passed through Str2SQL and separated by
                ' ", ", into an IN list. With no item lines the list stays empty and the lookup is
                ' skipped.
                For Each typCNLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    For Each typItemLine As cls_TMS_CNItemLine In typCNLine.CNItemLines
                        If sBarcodeList <> "" Then sBarcodeList += ", "
                        sBarcodeList += typConnection.dbcConnector.Str2SQL(typItemLine.Barcode)
                    Next
                Next

                ' Scans recorded earlier as unmatched for any of these barcodes are moved onto
                ' this consignment; bUseTransaction is passed through as the within-transaction
                ' flag.
                If sBarcodeList <> "" Then ProcessUnmatchedBarcodesList(clsUnmatchedBarcodes.GetUnmatchedBarcodesList("WHERE Barcode IN (" & sBarcodeList & ")", typConnection), typConnection, typConsignment, bUseTransaction)
            End With


            Return bIsOK
        Catch excError As Exception
            ' This rolls back only a transaction this method began and has not committed. A
            ' caller-owned transaction is left for the caller.
            If Not bUseTransaction AndAlso Not bCommitted Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' An exception under a caller-owned transaction returns False because bCommitted stays
            ' False. After a successful own commit it returns True.
            Return bCommitted
        End Try
    End Function

    ''' <summary>
    ''' Saves an existing consignment: its addresses, the TMS_Consignment row, lines, extra charges,
    ''' costs and revenue lines. bReprice prices it first. With bUseTransaction the caller owns the
    ''' open transaction; otherwise this method begins, commits or rolls back its own, and retries
    ''' on a deadlock as InsertConsignment does.
    ''' </summary>
    Public Shared Function UpdateConsignment(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                             Optional ByVal bUseTransaction As Boolean = False,
                                             Optional ByVal iRetryNumber As Integer = 0,
                                             Optional ByVal bReprice As Boolean = False) As Boolean
        Dim bIsOK As Boolean = False
        Try
            ' A missing entity or an ID of 0 or less returns False before any transaction is
            ' begun.
            If typConsignment Is Nothing OrElse typConsignment.ID <= 0 Then Return False

            ' Repricing changes only the entity, before the transaction starts. The deadlock retry
            ' passes False, so pricing runs once.
            If bReprice Then DirectCast(New clsConsignmentPricing(typConnection), IConsignmentPricingInterface).Calculate(typConsignment)

            ' As in InsertConsignment, True means the caller owns the transaction.
            If Not bUseTransaction Then typConnection.dbcConnector.BeginTransaction()

            With typConsignment
                ' The addresses are saved first so that the updated row carries their current IDs;
                ' any ID above -1 counts as success.
                .SenderAddressID = clsAddress.SaveAddress(.SenderAddress, typConnection)
                bIsOK = .SenderAddressID > -1
                If bIsOK Then
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, typConnection)
                    bIsOK = .ReceiverAddressID > -1
                End If
                If bIsOK Then bIsOK = clsCommonFunctions.CheckFieldLength(typConsignment, "TMS_Consignment", typConnection)
                ' One UPDATE statement is built from the entity, and its result gates the child
                ' saves.
                If bIsOK Then bIsOK = typConnection.dbcConnector.ExecTransaction(clsConsignment.GetSQL_Update_TMS_Consignment(typConsignment, typConnection))
                If bIsOK Then bIsOK = clsConsignmentLine.SaveConsignmentLines(typConsignment, typConnection)
                If bIsOK Then bIsOK = clsConsignmentExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)
                If bIsOK Then
                    ' Same cost batch as the insert, which declares @ConsignmentID for the
                    ' generated cost SQL.
                    Dim sSQLQuery As String = "DECLARE @ConsignmentID AS  Bigint " & vbCrLf
                    sSQLQuery &= " SET @ConsignmentID = " & .ID & vbCrLf
                    sSQLQuery &= clsConsignmentCost.GetSQL_Save_TMS_ConsignmentCost(typConsignment, False, typConnection)
                    bIsOK = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
                End If
                If bIsOK Then
                    ' Lines added since the insert may carry no consignment ID, so all lines are
                    ' stamped again before saving.
                    For Each typRevenue As cls_TMS_ConsignmentRevenue In .RevenueLines
                        typRevenue.ConsignmentID = .ID
                    Next
                    bIsOK = clsConsignmentRevenue.SaveTMS_ConsignmentRevenueList(.RevenueLines, typConnection)
                End If
                ' The audit entry is written only after every save has succeeded, and its result
                ' is ignored.
                If bIsOK Then clsAuditLog.AuditLog(ENumAuditLog_SourceName.TMS_Consignment, EnumAuditLog_Action.UPDATE, .ID, "Consignment No: " & .Consignment_Number, typConnection)
            End With

            If Not bUseTransaction Then
                If bIsOK Then bIsOK = typConnection.dbcConnector.CommitTransaction()
                If Not bIsOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                        ' If no retry is allowed, execution falls through and returns the False
                        ' flag.
                        If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                            Return UpdateConsignment(typConsignment, typConnection, bUseTransaction, iRetryNumber + 1, False)
                        End If
                    ElseIf typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If
            End If
        Catch excError As Exception
            ' Any exception returns False; under a caller-owned transaction, rolling back is left
            ' to the caller.
            If Not bUseTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bIsOK
    End Function

    ''' <summary>
    ''' For each unmatched scan record, the method loads the scan log and its depot and updates
    ''' locations and depots for non-virtual depots. It then links the scan to a matching item line
    ''' and deletes the unmatched record. Statement results are not checked, and the first exception
    ''' is reported and ends the loop.
    ''' </summary>
    Public Shared Sub ProcessUnmatchedBarcodesList(ByVal lstUnmatchedBarcodes As List(Of cls_UnmatchedBarcodes),
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                     ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                     ByVal bWithinTxn As Boolean)
        Dim sSQLQuery As String
        Try
            For Each typUnmatchedBarcode As cls_UnmatchedBarcodes In lstUnmatchedBarcodes
                ' The depot comes from the scan log, so every update below uses the depot where
                ' the barcode was scanned.
                Dim typBarcodeScanLog As cls_BarcodeScanLog = clsBarcodeScanLog.GetBarcodeScanLog(typUnmatchedBarcode.BarcodeScanLogID, typConnection)
                Dim typDepot As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typBarcodeScanLog.DepotID, typConnection)

                ' Virtual depots skip the location and depot updates, but their scans are still
                ' linked and deleted.
                If typDepot.VirtualDepot <> YesNoType.Yes Then
                    ' Update current location with depot
                    Dim rowCurrentLocation As DataRow = clsTMS_Manifest.GetCurrentPlanningRecordDataRow(sBarcode:=typBarcodeScanLog.Barcode,
                                                                                                        iDepotID:=typBarcodeScanLog.DepotID,
                                                                                                        typConnectionVars:=typConnection)
                    If rowCurrentLocation IsNot Nothing Then
                        Dim lCurrentPlanningID As Long = rowCurrentLocation.Item("CurrentPlanningID")
                        ' Moves the barcode's current planning record to the scan depot, with the
                        ' location type taken from the TRACKING_LOCATION parameter set.
                        sSQLQuery = "UPDATE TMS_ConsignmentPlanning" &
                                    " SET LocationReferenceID = " & typBarcodeScanLog.DepotID &
                                        ", LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3) &
                                    " WHERE ID = " & lCurrentPlanningID
                        typConnection.dbcConnector.ExecSQL(sSQLQuery)
                    End If

                    ' Update pickup depot if it is different from current depot
                    If typBarcodeScanLog.DepotID <> typConsignment.PickupDepotID AndAlso
                       clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot(sWHERE:="WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & typConsignment.SenderAreaID, typConnectionVars:=typConnection).ID <> 0 Then
                        ' Update pickup depot
                        sSQLQuery = "UPDATE TMS_Consignment" &
                                    " SET PickupDepotID = " & typBarcodeScanLog.DepotID &
                                    " WHERE ID = " & typConsignment.ID
                        typConnection.dbcConnector.ExecSQL(sSQLQuery)
                    End If
                    ' Update delivery depot if it is different from current depot
                    If typBarcodeScanLog.DepotID <> typConsignment.DeliveryDepotID AndAlso
                       clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot(sWHERE:="WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID, typConnectionVars:=typConnection).ID <> 0 Then
                        ' Update delivery depot
                        sSQLQuery = "UPDATE TMS_Consignment" &
                                    " SET DeliveryDepotID = " & typBarcodeScanLog.DepotID &
                                    " WHERE ID = " & typConsignment.ID
                        typConnection.dbcConnector.ExecSQL(sSQLQuery)
                    End If
                End If

                ' Linking the barcode with respective item line
                For Each typCNLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    For Each typItemLine As cls_TMS_CNItemLine In typCNLine.CNItemLines
                        ' Exit For leaves only the inner item loop. If the same barcode appears on
                        ' several consignment lines, the scan log is updated once per line and the
                        ' last match wins.
                        If typItemLine.Barcode = typBarcodeScanLog.Barcode Then
                            typBarcodeScanLog.CNItemLineID = typItemLine.ID
                            clsBarcodeScanLog.UpdateBarcodeScanLog(typBarcodeScanLog, typConnection, bWithinTxn)
                            Exit For
                        End If
                    Next
                Next

                ' The unmatched record is deleted even when no item line carried the barcode.
                sSQLQuery = clsUnmatchedBarcodes.GetSQL_Delete_UnmatchedBarcodes(typUnmatchedBarcode, typConnection)
                typConnection.dbcConnector.ExecSQL(sSQLQuery)
            Next
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Function CreateSMSLog(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                    ByVal lDocumentTypeID As Long, ByVal lConsignmentID As Long,
                                    ByVal lDocumentID_2 As Long)
        Dim bOK As Boolean = False
        Try

            ' The connection is opened here and closed in Finally, so it must not already be open,
            ' because opening an open SqlConnection throws.
            Dim sqlConnection As Microsoft.Data.SqlClient.SqlConnection = typConnection.dbcConnector.GetSqlConnection

            Dim sqlCmd As New Microsoft.Data.SqlClient.SqlCommand("CreateSMSLog", sqlConnection)
            sqlCmd.CommandType = CommandType.StoredProcedure

            sqlCmd.Parameters.Add("@DocumentTypeID", SqlDbType.BigInt).Value = lDocumentTypeID
            sqlCmd.Parameters.Add("@ConsignmentID", SqlDbType.BigInt).Value = lConsignmentID
            sqlCmd.Parameters.Add("@DocumentID_2", SqlDbType.BigInt).Value = lDocumentID_2
            sqlCmd.Parameters.Add("@UserID", SqlDbType.BigInt).Value = typConnection.chlHandler.UserID
            ' The output parameter is read only after ExecuteNonQuery has returned.
            sqlCmd.Parameters.Add("@SMSLogID", SqlDbType.BigInt).Direction = ParameterDirection.Output
            sqlConnection.Open()
            Try
                sqlCmd.ExecuteNonQuery()

                Dim SMSLogID As Object = sqlCmd.Parameters("@SMSLogID").Value
                bOK = SMSLogID > 0
            Finally
                sqlConnection.Close()
                sqlCmd.Dispose()
            End Try

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    Private Shared Function SaveConsignManifestDetails(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Returns True without doing anything when no manifest is requested, or when every
            ' in-hub planning record is already on a manifest.
            Dim bOK As Boolean

            ' Check if it is necessary to create a New Manifest or add to Existing Manifest.
            If Not (typConsignment._CreateNewManifest Or typConsignment._ManifestIDToAddConsignTo > 0) Then Return True

            ' Get outstanding consignment Hub/Depot In planning records for the consignment 
            Dim lstLinkedConsignmentPlanningIDs As List(Of Long) = clsConsignment.GetOutstandingConsignPlanningRecords(typConsignment.ID, typConnection)

            ' Return true if all the Hub/Depot In Consignment planning records are already added to a manifest.
            If lstLinkedConsignmentPlanningIDs.Count = 0 Then Return True


            ' A new manifest starts and ends at the pickup depot. Its start time is the pickup
            ' date plus the pickup time of day, added only when the hour is above zero, so 08:15
            ' adds 495 minutes while 00:30 adds nothing. The finish time is built from the
            ' delivery date and time the same way.
            Dim lManifestID As Long
            If typConsignment._CreateNewManifest Then
                ' Create a Manifest
                Dim typManifest As New cls_TMS_Manifest
                typManifest.FromDepotID = typConsignment.PickupDepotID
                typManifest.ToDepotID = typConsignment.PickupDepotID
                typManifest.DriverID = typConsignment._ManifestDriverID
                typManifest.VehicleTypeID = typConsignment._ManifestVehicleTypeID
                typManifest.SubcontractorID = typConsignment._ManifestSubcontractorID
                ' Only a positive fleet ID adds a single fleet entry.
                If typConsignment._ManifestFleetID > 0 Then
                    typManifest.ManifestFleet.Add(New cls_TMS_ManifestFleet)
                    typManifest.ManifestFleet(0).FleetID = typConsignment._ManifestFleetID
                End If
                typManifest.EstStartDateTime = typConsignment.PickupDate
                If typConsignment.PickupTimeFrom.Hour > 0 Then typManifest.EstStartDateTime = typManifest.EstStartDateTime.AddMinutes(typConsignment.PickupTimeFrom.Subtract(typConsignment.PickupTimeFrom.Date).TotalMinutes)
                typManifest.EstFinishDateTime = typConsignment.DeliveryDate
                If typConsignment.DeliveryTimeFrom.Hour > 0 Then typManifest.EstFinishDateTime = typManifest.EstFinishDateTime.AddMinutes(typConsignment.DeliveryTimeFrom.Subtract(typConsignment.DeliveryTimeFrom.Date).TotalMinutes)
                typManifest.DateEntered = Today
                typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.NEW_MANIFEST)
                ' A missing depot code is looked up by key and written back into the entity's code
                ' and description fields, and the manifest is given that code.
                If typConsignment.PickupDepotID > 0 And typConsignment._FromDepotCode = "" Then
                    ' CHG00010587 - allow revenue-free creation
                    Dim typTMS_Depot As New clsTMS_Depot
                    typTMS_Depot.GetDetails(typConsignment.PickupDepotID, typConsignment._FromDepotCode, typConsignment._FromDepotDesc, "", "", eSearchField.GET_BY_KEY, typConnection.chlHandler)

                End If
                typManifest._FromDepotCode = typConsignment._FromDepotCode


                ' Inserted with the within-transaction flag; a failure returns False and the
                ' caller rolls back.
                If Not clsTMS_Manifest.InsertTMS_Manifest(typManifest, typConnection, True) Then Return False

                lManifestID = typManifest.ID
                ' The new ID is stored on the entity so both branches continue with lManifestID.
                ' The manifest number is also fetched into _NewManifestNumber for the caller.
                typConsignment._ManifestIDToAddConsignTo = lManifestID
                clsCommonFunctions.GetDetail(lManifestID, typConsignment._NewManifestNumber, "", eSearchField.GET_BY_KEY, "TMS_Manifest", "ManifestNumber", "ManifestNumber", False, "", typConnection.chlHandler, "")

            Else
                lManifestID = typConsignment._ManifestIDToAddConsignTo
            End If
            ' Check whether the existing manifest status is Live.
            Dim sManifestStatus = ""
            ' The status is checked before the records are added; a LIVE manifest also gets
            ' in-transit events below.
            Dim bUpdateCurrentLocation As Boolean = (clsTMS_Manifest.GetManifestStatus(lManifestID, sManifestStatus, typConnection) = clsTMS_Manifest.GetManifestStatusID(e_ManifestStatus.LIVE, typConnection))

            ' bOK holds only the result of attaching the records. The event calls below run
            ' whatever that result is.
            bOK = clsTMS_Manifest.SetConsignmentToManifest(0, lstLinkedConsignmentPlanningIDs, lManifestID, 0, e_ManifestType.PICKUP, New clsTrackingParams(typConnectionVars:=typConnection), typConnection, True)

            ' Added event creation
            clsEvent.CreateAddToManifestEvents(lManifestID, typConsignment.ID, 0, lstLinkedConsignmentPlanningIDs, e_ManifestType.PICKUP, typConnection, True)

            If bUpdateCurrentLocation Then
                ' Transit Pickup and Delivery Events for Consignment or its items
                clsEvent.CreateInTransitEventsForManifestPickups(lManifestID:=lManifestID, lConsignmentID:=typConsignment.ID, lTransportPackageID:=0, typConnection:=typConnection, bWithinTransaction:=True)
                clsEvent.CreateInTransitEventsForManifestDeliveries(lManifestID:=lManifestID, lConsignmentID:=typConsignment.ID, lTransportPackageID:=0, typConnection:=typConnection, bWithinTransaction:=True)
            End If


            ' The preference holder is a shared field built on first use with that caller's
            ' connection and then reused by later calls.
            If _typClientPref_Consignment Is Nothing Then _typClientPref_Consignment = New clsDefaultValueVar(typConnection, "CONSIGNMENT")


            ' A direct delivery also gets its outstanding delivery records put on the same
            ' manifest when the SHOW_DIRECT_AS_TWO_RECORDS default is Yes.
            If bOK AndAlso CBool(typConsignment.DirectDeliveryFlag) _
             AndAlso _typClientPref_Consignment.GetValue_DefaultValue("SHOW_DIRECT_AS_TWO_RECORDS") = clsYesNoVar.Yes(typConnection) Then

                lstLinkedConsignmentPlanningIDs = clsConsignment.GetOutstandingConsignDeliveryRecords(typConsignment.ID, typConnection)
                bOK = clsTMS_Manifest.SetConsignmentToManifest(0, lstLinkedConsignmentPlanningIDs, lManifestID, 0, e_ManifestType.DELIVERY, New clsTrackingParams(typConnectionVars:=typConnection), typConnection, True)

                ' Added event creation
                clsEvent.CreateAddToManifestEvents(lManifestID, typConsignment.ID, 0, lstLinkedConsignmentPlanningIDs, e_ManifestType.DELIVERY, typConnection, True)

            End If

            Return bOK

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try


    End Function


    ''' <summary>
    ''' Returns IDs of the consignment's planning records that are in (InActualFlag 1) but neither
    ''' out nor proposed out. An empty result and a reported error both give an empty list, so the
    ''' caller treats both as nothing to add.
    ''' </summary>
    Private Shared Function GetOutstandingConsignPlanningRecords(ByVal lConsignmentID As Long, typConnection As IConnectionVars) As List(Of Long)
        Dim typLinkedPlanningIDs As New List(Of Long)
        Try

            Dim dsView As DataSet
            Dim sSQLQuery As String

            sSQLQuery = "SELECT ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID _
                       & " AND InActualFlag = " & 1 _
                       & " AND OutActualFlag = " & 0

            ' Out Proposed flag not set, to check for the records which can be planned 
            sSQLQuery += " AND OutProposedFlag = " & 0

            dsView = typConnection.dbcConnector.GetDataSet(sSQLQuery)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsView)
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE_VAL
                    ' Do nothing
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE_VAL
                    For Each rowPlanningRecord As DataRow In dsView.Tables(0).Rows
                        ' Each ID value is converted implicitly to Long as it is added.
                        typLinkedPlanningIDs.Add(rowPlanningRecord("ID"))
                    Next

                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR_VAL
                    typConnection.chlHandler.Err_Handler(
                        System.Reflection.MethodInfo.GetCurrentMethod.Name _
                      , typConnection.dbcConnector.GetErrorException _
                      , MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typLinkedPlanningIDs

    End Function


#End Region


#End Region


End Class
