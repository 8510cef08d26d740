' Builds SQL Server statement text for the TMS_Manifest table from a cls_TMS_Manifest entity: an
' UPDATE keyed on ID, an INSERT, a DELETE by ID, a SELECT with a caller-supplied tail, and a
' private line-haul filter fragment. Each function only returns a string, and running it is left
' to the caller. The caller passes an IConnectionVars whose dbcConnector converts strings and
' dates through Str2SQL and Date2SQL, and whose chlHandler supplies the current user ID and
' handles errors. All five functions share one failure path: the exception goes to Err_Handler,
' and the returned text becomes an EXEC LogCriticalError call naming the failing function.
Imports LANTAVIA.Entities

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "Module Level Variables"
    ''' <summary>
    ''' Shared by every instance and call. GetSQL_FilterForLineHaul reads the
    ''' TRACK_TRANSPORT_PACKAGES setting from it, so it must be assigned before that function runs.
    ''' </summary>
    Private Shared _typManifestDefaults As clsDefaultValueVar
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
    Private Shared _typDebtorDefaults As clsDefaultValueVar
#End Region

#Region "Events"
#End Region


#Region "SQL"
    ''' <summary>
    ''' Return an sql statement to update an existing manifest record in the 
    ''' database with the details held in the manifest entity
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Manifest(
     ByVal typTMS_Manifest As cls_TMS_Manifest,
     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
 Optional bDoNotUpdateStatus As Boolean = False) As String


        Dim sSql As String = ""
        Try
            ' The SET list starts with ManifestNumber, which has no comma, and every later
            ' assignment begins with its own comma, so any column added here must keep that
            ' leading comma.
            With typTMS_Manifest
                sSql = " UPDATE [TMS_Manifest] "
                sSql &= " SET "
                ' String fields go through Str2SQL and dates through Date2SQL. IDs, costs,
                ' odometers and counts are appended using VB's default number-to-string
                ' conversion.
                sSql &= "  [ManifestNumber] = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
                sSql &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSql &= ", [FromDepotID] = " & .FromDepotID
                sSql &= ", [ToDepotID] = " & .ToDepotID
                ' When bDoNotUpdateStatus is True, the StatusID assignment is left out, so the row
                ' keeps its stored status while every other listed column is overwritten. With the
                ' default of False, the entity's StatusID is written.
                If bDoNotUpdateStatus = False Then
                    sSql &= ", [StatusID] = " & .StatusID
                End If
                sSql &= ", [EstStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
                sSql &= ", [EstFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
                sSql &= ", [ActStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
                sSql &= ", [ActFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
                sSql &= ", [StartOdometer] = " & .StartOdometer
                sSql &= ", [FinishOdometer] = " & .FinishOdometer
                sSql &= ", [RouteCodeID] = " & .RouteCodeID
                sSql &= ", [VehicleTypeID] = " & .VehicleTypeID
                sSql &= ", [LoadTypeID] = " & .LoadTypeID
                sSql &= ", [LoadedBy] = " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
                sSql &= ", [SealNumber] = " & typConnection.dbcConnector.Str2SQL(.SealNumber)
                sSql &= ", [DriverID] = " & .DriverID
                sSql &= ", [DebtorID] = " & .DebtorID
                sSql &= ", [FleetID] = " & .FleetID
                sSql &= ", [TruckID] = " & .TruckID
                sSql &= ", [SubcontractorID] = " & .SubcontractorID
                sSql &= ", [SubcontractorRegNo] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
                sSql &= ", [SubcontractorInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
                sSql &= ", [SubcontractorCost] = " & .SubcontractorCost
                sSql &= ", [CarrierID] = " & .CarrierID
                sSql &= ", [Vessel] = " & typConnection.dbcConnector.Str2SQL(.Vessel)
                sSql &= ", [CarrierInvoiceRef] = " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
                sSql &= ", [CarrierCost] = " & .CarrierCost
                sSql &= ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                sSql &= ", [ManifestKilometres] = " & .ManifestKilometres
                sSql &= ", [ManifestHours] = " & .ManifestHours
                ' LastUpdated takes the database server's clock through GetDate(), not a value
                ' held in the entity.
                sSql &= ", [LastUpdated] = GetDate() "
                sSql &= ", [FromLocationType] = " & .FromLocationType
                sSql &= ", [ToLocationType] = " & .ToLocationType
                ' CInt on a Boolean gives -1 for True and 0 for False, so every flag here is
                ' written as -1 or 0. A SQL Server bit column stores any nonzero value as 1.
                sSql &= ", [OverrideCarrierCost] = " & CInt(.OverrideCarrierCost)
                sSql &= ", [OverrideSubCost] = " & CInt(.OverrideSubCost)
                sSql &= ", [TotalCosts] = " & .TotalCosts
                sSql &= ", [IsParent] = " & CInt(.IsParent)
                sSql &= ", [ParentID] = " & .ParentID
                sSql &= ", [DeliveryRunID] = " & .DeliveryRunID
                sSql &= ", [BulkSlipPrintNeededFlag] = " & CInt(.BulkSlipPrintNeededFlag)
                sSql &= ", [ChargedHours] = " & .ChargedHours
                ' EnteredByID is copied from the entity, so the original creator is kept.
                ' UpdatedByID on the next line always takes the current user from chlHandler.
                sSql &= ", [EnteredByID] = " & .EnteredByID
                sSql &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSql &= ", [IsDriverToldStartTime] = " & CInt(.IsDriverToldStartTime)
                sSql &= ", [PrintedFlag] = " & CInt(.PrintedFlag)
                sSql &= ", [PrintCount] =  " & .PrintCount
                sSql &= ", [SentToCarrierFlag] = " & CInt(.SentToCarrierFlag)
                sSql &= ", [ExternalReference] = " & typConnection.dbcConnector.Str2SQL(.ExternalReference)
                sSql &= ", [TotalRevenue] = " & .TotalRevenue
                sSql &= ", [TotalRevenueUpdated] = " & typConnection.dbcConnector.Date2SQL(.TotalRevenueUpdated)
                sSql &= ", [ExportedToFleetManager] = " & CInt(.ExportedToFleetManager)
                sSql &= ", [CreditorInvoiceID] = " & .CreditorInvoiceID
                sSql &= ", [ScanIntoDepotCompleteFlag] = " & CInt(.ScanIntoDepotCompleteFlag)
                sSql &= ", [InvoicedTotal] = " & .InvoicedTotal
                sSql &= ", [FullyInvoicedFlag] = " & CInt(.FullyInvoicedFlag)
                sSql &= ", [SPAEmailedFlag] = " & CInt(.SPAEmailedFlag)
                ' The update never writes FinancialStatusID, LabelsVerifiedFlag, DateCreated,
                ' CarrierInvoiceID, UserDef1, UserDef2, LastActivity or PDAUserCount. Those
                ' columns keep their stored values, even if the entity holds different ones.
                sSql &= ", [AltToDepotID] = " & .AltToDepotID




                ' Only the row whose ID equals the entity's ID is changed. An ID that matches no
                ' row makes the statement affect zero rows rather than raise an error.
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID
            End With

        Catch ex As Exception
            ' On any exception the partly built text is thrown away and replaced by a call to
            ' LogCriticalError with this function's name, e.g. EXEC LogCriticalError
            ' 'GetSQL_Update_TMS_Manifest'. A caller that runs the result therefore logs the
            ' failure instead of sending a half-built update.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            ' Err_Handler receives the same function name and the exception with the critical
            ' style. The function still returns normally afterwards, so the caller sees a string
            ' either way.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSql

    End Function

    ''' <summary>
    ''' Return an sql statement to insert a record into the 
    ''' database with the details held in the entity
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Manifest(
     ByVal typTMS_Manifest As cls_TMS_Manifest,
     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
    Optional bUseAutoNo As Boolean = True) As String

        Dim sSql As String = ""
        Try
            With typTMS_Manifest
                ' The manifest number travels through a T-SQL variable, so the VALUES list can
                ' name @ManifestNo as its first item whichever branch set it.
                sSql = " DECLARE @ManifestNo AS VARCHAR(50) "
                If bUseAutoNo = True Then 'Auto-number
                    ' With auto-numbering, the entity's ManifestNumber is ignored and an empty
                    ' string is inserted.
                    sSql &= " SET @ManifestNo = ''"
                Else 'ManifestNo has already been generated, pass it as a field
                    sSql &= " SET @ManifestNo = " & typConnection.dbcConnector.Str2SQL(.ManifestNumber)
                End If
                ' The column list and the VALUES list are matched purely by position. A column
                ' added or removed here needs its value added or removed at the same position
                ' below.
                sSql &= " INSERT INTO [TMS_Manifest] "
                sSql &= " ( "
                ' ID is not in the column list, so the entity's ID plays no part in an insert. The
                ' statement selects nothing back, so the new row's key is not returned with it.
                sSql &= "  [ManifestNumber] "
                sSql &= ", [DateEntered] "
                sSql &= ", [FromDepotID] "
                sSql &= ", [ToDepotID] "
                sSql &= ", [StatusID] "
                sSql &= ", [EstStartDateTime] "
                sSql &= ", [EstFinishDateTime] "
                sSql &= ", [ActStartDateTime] "
                sSql &= ", [ActFinishDateTime] "
                sSql &= ", [StartOdometer] "
                sSql &= ", [FinishOdometer] "
                sSql &= ", [RouteCodeID] "
                sSql &= ", [VehicleTypeID] "
                sSql &= ", [LoadTypeID] "
                sSql &= ", [LoadedBy] "
                sSql &= ", [SealNumber] "
                sSql &= ", [DriverID] "
                sSql &= ", [DebtorID] "
                sSql &= ", [FleetID] "
                sSql &= ", [TruckID] "
                sSql &= ", [SubcontractorID] "
                sSql &= ", [SubcontractorRegNo] "
                sSql &= ", [SubcontractorInvoiceRef] "
                sSql &= ", [SubcontractorCost] "
                sSql &= ", [CarrierID] "
                sSql &= ", [Vessel] "
                sSql &= ", [CarrierInvoiceRef] "
                sSql &= ", [CarrierCost] "
                sSql &= ", [Note] "
                sSql &= ", [ManifestKilometres] "
                sSql &= ", [ManifestHours] "
                sSql &= ", [LastUpdated] "
                sSql &= ", [FromLocationType] "
                sSql &= ", [ToLocationType] "
                ' FinancialStatusID, LabelsVerifiedFlag and DateCreated appear only in the insert.
                ' After this point, only the row's creation sets them through these statements.
                sSql &= ", [FinancialStatusID] "
                sSql &= ", [OverrideCarrierCost] "
                sSql &= ", [OverrideSubCost] "
                sSql &= ", [TotalCosts] "
                sSql &= ", [IsParent] "
                sSql &= ", [ParentID] "
                sSql &= ", [DeliveryRunID] "
                sSql &= ", [BulkSlipPrintNeededFlag] "
                sSql &= ", [ChargedHours] "
                sSql &= ", [EnteredByID] "
                sSql &= ", [UpdatedByID] "
                sSql &= ", [IsDriverToldStartTime] "
                sSql &= ", [PrintedFlag] "
                sSql &= ", [PrintCount] "
                sSql &= ", [LabelsVerifiedFlag] "
                sSql &= ", [SentToCarrierFlag] "
                sSql &= ", [ExternalReference] "
                sSql &= ", [TotalRevenue] "
                sSql &= ", [DateCreated] "
                sSql &= ", [ExportedToFleetManager] "
                sSql &= ", [CreditorInvoiceID] "
                sSql &= ", [ScanIntoDepotCompleteFlag] "
                sSql &= ", [InvoicedTotal] "
                sSql &= ", [FullyInvoicedFlag] "
                sSql &= ", [SPAEmailedFlag] "
                sSql &= ", [AltToDepotID] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  @ManifestNo "
                ' The values follow the same rules as the update: Date2SQL and Str2SQL for dates
                ' and strings, raw numbers for the rest, and -1 or 0 for Boolean flags through
                ' CInt.
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSql &= ", " & .FromDepotID
                sSql &= ", " & .ToDepotID
                sSql &= ", " & .StatusID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.EstStartDateTime)
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.EstFinishDateTime)
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.ActStartDateTime)
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.ActFinishDateTime)
                sSql &= ", " & .StartOdometer
                sSql &= ", " & .FinishOdometer
                sSql &= ", " & .RouteCodeID
                sSql &= ", " & .VehicleTypeID
                sSql &= ", " & .LoadTypeID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.LoadedBy)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.SealNumber)
                sSql &= ", " & .DriverID
                sSql &= ", " & .DebtorID
                sSql &= ", " & .FleetID
                sSql &= ", " & .TruckID
                sSql &= ", " & .SubcontractorID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorRegNo)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.SubcontractorInvoiceRef)
                sSql &= ", " & .SubcontractorCost
                sSql &= ", " & .CarrierID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Vessel)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CarrierInvoiceRef)
                sSql &= ", " & .CarrierCost
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Note)
                sSql &= ", " & .ManifestKilometres
                sSql &= ", " & .ManifestHours
                ' LastUpdated here and DateCreated further down both take GetDate(), so a new row
                ' starts with both set to the server's current time.
                sSql &= ", GetDate() "
                sSql &= ", " & .FromLocationType
                sSql &= ", " & .ToLocationType
                sSql &= ", " & .FinancialStatusID
                sSql &= ", " & CInt(.OverrideCarrierCost)
                sSql &= ", " & CInt(.OverrideSubCost)
                sSql &= ", " & .TotalCosts
                sSql &= ", " & CInt(.IsParent)
                sSql &= ", " & .ParentID
                sSql &= ", " & .DeliveryRunID
                sSql &= ", " & CInt(.BulkSlipPrintNeededFlag)
                sSql &= ", " & .ChargedHours
                ' EnteredByID and UpdatedByID both come from the current user, not from the
                ' entity. A new manifest is therefore recorded as entered and last updated by
                ' whoever runs the insert.
                sSql &= ", " & typConnection.chlHandler.UserID
                sSql &= ", " & typConnection.chlHandler.UserID
                sSql &= ", " & CInt(.IsDriverToldStartTime)
                sSql &= ", " & CInt(.PrintedFlag)
                sSql &= ", " & .PrintCount
                sSql &= ", " & CInt(.LabelsVerifiedFlag)
                sSql &= ", " & CInt(.SentToCarrierFlag)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalReference)
                sSql &= ", " & .TotalRevenue
                sSql &= ", GetDate() "
                sSql &= ", " & CInt(.ExportedToFleetManager)
                sSql &= ", " & .CreditorInvoiceID
                sSql &= ", " & CInt(.ScanIntoDepotCompleteFlag)
                sSql &= ", " & .InvoicedTotal
                sSql &= ", " & CInt(.FullyInvoicedFlag)
                sSql &= ", " & CInt(.SPAEmailedFlag)
                sSql &= ", " & .AltToDepotID
                sSql &= " ) "
            End With

        Catch ex As Exception
            ' Same failure path as the update: the text becomes an EXEC LogCriticalError call
            ' carrying this function's name.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSql

    End Function

    ''' <summary>
    ''' Builds a DELETE that removes the row whose ID equals the entity's ID. No other field of the
    ''' entity is read. It uses the T-SQL form that leaves out FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Manifest(
   ByVal typTMS_Manifest As cls_TMS_Manifest,
   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSql As String

        Try

            sSql = " DELETE [TMS_Manifest] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typTMS_Manifest.ID

        Catch ex As Exception
            ' On an exception the DELETE text is replaced by the logging call, so no delete is
            ' issued if the result is run.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Returns every column the table exposes here, including UserDef1, UserDef2, CarrierInvoiceID,
    ''' LastActivity and PDAUserCount, which neither the update nor the insert writes. The caller
    ''' supplies any filter or ordering through sCondition.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Manifest(
    ByVal sCondition As String,
    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
    ) As String

        Dim sSql As String

        Try

            sSql = " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [ManifestNumber] "
            sSql &= ", [DateEntered] "
            sSql &= ", [FromDepotID] "
            sSql &= ", [ToDepotID] "
            sSql &= ", [StatusID] "
            sSql &= ", [EstStartDateTime] "
            sSql &= ", [EstFinishDateTime] "
            sSql &= ", [ActStartDateTime] "
            sSql &= ", [ActFinishDateTime] "
            sSql &= ", [StartOdometer] "
            sSql &= ", [FinishOdometer] "
            sSql &= ", [RouteCodeID] "
            sSql &= ", [VehicleTypeID] "
            sSql &= ", [LoadTypeID] "
            sSql &= ", [LoadedBy] "
            sSql &= ", [SealNumber] "
            sSql &= ", [DriverID] "
            sSql &= ", [FleetID] "
            sSql &= ", [TruckID] "
            sSql &= ", [SubcontractorID] "
            sSql &= ", [SubcontractorRegNo] "
            sSql &= ", [SubcontractorInvoiceRef] "
            sSql &= ", [SubcontractorCost] "
            sSql &= ", [CarrierID] "
            sSql &= ", [Vessel] "
            sSql &= ", [CarrierInvoiceRef] "
            sSql &= ", [CarrierCost] "
            sSql &= ", [Note] "
            sSql &= ", [UserDef1] "
            sSql &= ", [UserDef2] "
            sSql &= ", [ManifestKilometres] "
            sSql &= ", [ManifestHours] "
            sSql &= ", [LastUpdated] "
            sSql &= ", [FromLocationType] "
            sSql &= ", [ToLocationType] "
            sSql &= ", [FinancialStatusID] "
            sSql &= ", [OverrideCarrierCost] "
            sSql &= ", [OverrideSubCost] "
            sSql &= ", [TotalCosts] "
            sSql &= ", [CarrierInvoiceID] "
            sSql &= ", [DebtorID] "
            sSql &= ", [IsParent] "
            sSql &= ", [ParentID] "
            sSql &= ", [DeliveryRunID] "
            sSql &= ", [BulkSlipPrintNeededFlag] "
            sSql &= ", [ChargedHours] "
            sSql &= ", [EnteredByID] "
            sSql &= ", [UpdatedByID] "
            sSql &= ", [IsDriverToldStartTime] "
            sSql &= ", [PrintedFlag] "
            sSql &= ", [PrintCount] "
            sSql &= ", [LabelsVerifiedFlag] "
            sSql &= ", [SentToCarrierFlag] "
            sSql &= ", [ExternalReference] "
            sSql &= ", [TotalRevenue] "
            sSql &= ", [DateCreated] "
            sSql &= ", [ExportedToFleetManager] "
            sSql &= ", [CreditorInvoiceID] "
            sSql &= ", [ScanIntoDepotCompleteFlag] "
            sSql &= ", [InvoicedTotal] "
            sSql &= ", [FullyInvoicedFlag] "
            sSql &= ", [SPAEmailedFlag] "
            sSql &= ", [AltToDepotID] "
            sSql &= ", [LastActivity] "
            sSql &= ", [PDAUserCount] "
            sSql &= " FROM [TMS_Manifest] "
            ' sCondition is appended with no separator, so it must begin with a space and its own
            ' keyword, e.g. " WHERE [ID] = 42". An empty string selects every row.
            sSql &= sCondition

        Catch ex As Exception
            ' On an exception the SELECT text is replaced by the same logging call used by the
            ' other builders.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns a parenthesised Boolean fragment, not a full statement. It refers to the aliases TRK
    ''' and C and to TMS_TransportPackage, so the caller's query must provide all three. The
    ''' fragment matches tracking rows at the manifest's from-depot for consignments whose delivery
    ''' depot is elsewhere. Unless bShowAll is set, it also requires the delivery depot to equal the
    ''' manifest's to-depot.
    ''' </summary>
    Private Shared Function GetSQL_FilterForLineHaul(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal typTrackingParams As clsTrackingParams, ByVal lManifestFromDepotID As Long, ByVal lManifestsToDepotID As Long, ByVal bShowAll As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql &= " ( " & vbCrLf
            sSql &= "   ( " & vbCrLf
            ' Trace with the transport-package setting off, bShowAll False, from-depot 3 and
            ' to-depot 7. The fragment becomes ( ( TRK.[LocationReferenceID] = 3 AND
            ' TRK.[LocationReferenceTypeID] = <depot location type> AND
            ' ISNULL(C.[DeliveryDepotID],0) <> 3 AND ISNULL(C.[DeliveryDepotID],0) = 7 ) ).
            sSql &= "     TRK.[LocationReferenceID] = " & lManifestFromDepotID & vbCrLf
            sSql &= "     AND " & vbCrLf
            sSql &= "     TRK.[LocationReferenceTypeID] = " & typTrackingParams.DepotLocationID & vbCrLf
            sSql &= "     AND " & vbCrLf
            ' When transport packages are tracked, the delivery-depot test is widened with an OR
            ' on the package's to-depot. The opening bracket here and the closing one two steps
            ' down are added under the same setting check, so both checks must agree for the
            ' brackets to balance.
            If _typManifestDefaults.GetValue_DefaultValue("TRACK_TRANSPORT_PACKAGES") = clsYesNoVar.Yes(typConnection) Then
                sSql &= "     (ISNULL(TMS_TransportPackage.[ToDepotID],0) = TRK.[LocationReferenceID] OR " & vbCrLf
            End If
            ' ISNULL turns a missing delivery depot into 0. With from-depot 3, a consignment with
            ' no delivery depot passes the <> 3 test.
            sSql &= "     ISNULL(C.[DeliveryDepotID],0) <> " & lManifestFromDepotID & vbCrLf
            If _typManifestDefaults.GetValue_DefaultValue("TRACK_TRANSPORT_PACKAGES") = clsYesNoVar.Yes(typConnection) Then
                sSql &= ") "
            End If
            ' With bShowAll True, the destination test is skipped. Every consignment leaving the
            ' from-depot for some other depot then qualifies, not only those bound for the
            ' manifest's to-depot.
            If bShowAll = False Then
                sSql &= "     AND " & vbCrLf
                If _typManifestDefaults.GetValue_DefaultValue("TRACK_TRANSPORT_PACKAGES") = clsYesNoVar.Yes(typConnection) Then
                    ' String.Format puts the to-depot into the package test. With to-depot 7 the
                    ' text reads (ISNULL(TMS_TransportPackage.[ToDepotID],0) = 7 OR , followed by
                    ' the delivery-depot test and the closing bracket.
                    sSql &= String.Format("     (ISNULL(TMS_TransportPackage.[ToDepotID],0) = {0} OR ", lManifestsToDepotID) & vbCrLf
                End If
                sSql &= "     ISNULL(C.[DeliveryDepotID],0) = " & lManifestsToDepotID & vbCrLf
                If _typManifestDefaults.GetValue_DefaultValue("TRACK_TRANSPORT_PACKAGES") = clsYesNoVar.Yes(typConnection) Then
                    sSql &= ") "
                End If
            End If
            sSql &= "   ) " & vbCrLf
            ' When sub-manifests exist, their fragment is appended directly after the main bracket
            ' with no operator in between. For the result to be valid SQL, the appended text must
            ' begin with its own joining keyword.
            If lstSubManifest.Count > 0 Then
                sSql &= GetSQL_FilterForLineHaulSubManifest(lstSubManifest, typTrackingParams, bShowAll, typConnection)
            End If
            ' The outer bracket wraps the main test and any sub-manifest part, so the caller can
            ' combine the whole fragment with AND without changing how the OR parts group.
            sSql &= " ) " & vbCrLf

        Catch ex As Exception
            ' On an exception, including a null list or an unset defaults field, the returned text
            ' is the logging call rather than a filter fragment.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#End Region
End Class
