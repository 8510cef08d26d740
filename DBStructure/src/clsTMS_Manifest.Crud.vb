' Loads, checks, inserts and updates manifest records, and derives sub-manifest legs from a route.
' Reads go through the two GetTMS_Manifest overloads, which build SQL, fetch a dataset, map its
' first row with Populate_TMS_Manifest and then attach related lookups unless only the header is
' wanted. The write methods share one transaction pattern: open a transaction unless the caller
' already holds one, run the manifest statement, run each child save only while every earlier step
' has succeeded, then commit or roll back. GetManifestDepot turns consecutive depot lines of a
' route into from/to pairs, and GetSubmanifestFromParent clones the parent manifest over each
' pair. Dataset errors and caught exceptions go to the connection's error handler, and callers get
' a default object, False or an empty list.
Imports CentralHandlerLibrary
Imports AdvancedTextBox

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LogSystem
Imports Winsock.LogSystem
Imports ClientSpecificInterface


Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "CRUD"
    ''' <summary>
    ''' Maps row lRow (the first row by default) of the dataset's first table onto a new manifest.
    ''' An empty dataset yields a default object with nothing filled, and a failed emptiness check
    ''' is reported before that default is returned. Only the date columns and ExternalReference are
    ''' checked for DBNull. Other columns are assigned directly, and any exception they raise is
    ''' caught, so the returned object may be only partly filled.
    ''' </summary>
    Public Shared Function Populate_TMS_Manifest(ByVal dstDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Manifest
        Dim typTMS_Manifest As New cls_TMS_Manifest
        Try
            Dim tfeResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If tfeResult <> TrueFalseErrorType.TF_ERRORED Then
                If tfeResult = TrueFalseErrorType.TF_TRUE Then
                    'Do nothing
                Else
                    With dstDataset.Tables(0).Rows(lRow)
                        typTMS_Manifest.ID = .Item("ID")
                        typTMS_Manifest.ManifestNumber = .Item("ManifestNumber").ToString
                        If Not IsDBNull(.Item("DateEntered")) Then typTMS_Manifest.DateEntered = CDate(.Item("DateEntered"))
                        typTMS_Manifest.FromDepotID = .Item("FromDepotID")
                        typTMS_Manifest.ToDepotID = .Item("ToDepotID")
                        typTMS_Manifest.StatusID = .Item("StatusID")
                        If Not IsDBNull(.Item("EstStartDateTime")) Then typTMS_Manifest.EstStartDateTime = CDate(.Item("EstStartDateTime"))
                        If Not IsDBNull(.Item("EstFinishDateTime")) Then typTMS_Manifest.EstFinishDateTime = CDate(.Item("EstFinishDateTime"))
                        If Not IsDBNull(.Item("ActStartDateTime")) Then typTMS_Manifest.ActStartDateTime = CDate(.Item("ActStartDateTime"))
                        If Not IsDBNull(.Item("ActFinishDateTime")) Then typTMS_Manifest.ActFinishDateTime = CDate(.Item("ActFinishDateTime"))
                        typTMS_Manifest.StartOdometer = .Item("StartOdometer")
                        typTMS_Manifest.FinishOdometer = .Item("FinishOdometer")
                        typTMS_Manifest.RouteCodeID = .Item("RouteCodeID")
                        typTMS_Manifest.VehicleTypeID = .Item("VehicleTypeID")
                        typTMS_Manifest.LoadTypeID = .Item("LoadTypeID")
                        typTMS_Manifest.LoadedBy = .Item("LoadedBy").ToString
                        typTMS_Manifest.SealNumber = .Item("SealNumber").ToString
                        typTMS_Manifest.DriverID = .Item("DriverID")
                        typTMS_Manifest.DebtorID = .Item("DebtorID")
                        typTMS_Manifest.FleetID = .Item("FleetID")
                        typTMS_Manifest.TruckID = .Item("TruckID")
                        typTMS_Manifest.SubcontractorID = .Item("SubcontractorID")
                        typTMS_Manifest.SubcontractorRegNo = .Item("SubcontractorRegNo").ToString
                        typTMS_Manifest.SubcontractorInvoiceRef = .Item("SubcontractorInvoiceRef").ToString
                        typTMS_Manifest.SubcontractorCost = .Item("SubcontractorCost")
                        typTMS_Manifest.CarrierID = .Item("CarrierID")
                        typTMS_Manifest.Vessel = .Item("Vessel").ToString
                        typTMS_Manifest.CarrierInvoiceRef = .Item("CarrierInvoiceRef").ToString
                        typTMS_Manifest.CarrierCost = .Item("CarrierCost")
                        typTMS_Manifest.Note = .Item("Note").ToString
                        typTMS_Manifest.ManifestKilometres = .Item("ManifestKilometres")
                        typTMS_Manifest.ManifestHours = .Item("ManifestHours")
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_Manifest.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_Manifest.FromLocationType = .Item("FromLocationType")
                        typTMS_Manifest.ToLocationType = .Item("ToLocationType")
                        ' Val of ToString turns a DBNull (empty text) into 0 instead of raising an
                        ' error, so FinancialStatusID tolerates a null column.
                        typTMS_Manifest.FinancialStatusID = Val(.Item("FinancialStatusID").ToString)
                        typTMS_Manifest.OverrideCarrierCost = .Item("OverrideCarrierCost")
                        typTMS_Manifest.OverrideSubCost = .Item("OverrideSubCost")
                        typTMS_Manifest.CarrierInvoiceID = .Item("CarrierInvoiceID")
                        typTMS_Manifest.IsParent = .Item("IsParent")
                        typTMS_Manifest.ParentID = .Item("ParentID")
                        typTMS_Manifest.DeliveryRunID = .Item("DeliveryRunID")
                        typTMS_Manifest.BulkSlipPrintNeededFlag = .Item("BulkSlipPrintNeededFlag")
                        typTMS_Manifest.ChargedHours = .Item("ChargedHours")
                        typTMS_Manifest.EnteredByID = .Item("EnteredByID")
                        typTMS_Manifest.UpdatedByID = .Item("UpdatedByID")
                        typTMS_Manifest.IsDriverToldStartTime = .Item("IsDriverToldStartTime")
                        typTMS_Manifest.PrintedFlag = .Item("PrintedFlag")
                        typTMS_Manifest.PrintCount = .Item("PrintCount")
                        typTMS_Manifest.LabelsVerifiedFlag = .Item("LabelsVerifiedFlag")
                        typTMS_Manifest.SentToCarrierFlag = .Item("SentToCarrierFlag")
                        If Not IsDBNull(.Item("ExternalReference")) Then typTMS_Manifest.ExternalReference = CStr(.Item("ExternalReference"))
                        typTMS_Manifest.TotalRevenue = .Item("TotalRevenue")
                        ' The snapshot is taken after StatusID is set, so it holds the status
                        ' exactly as read from the database.
                        typTMS_Manifest._PrevStatusID = typTMS_Manifest.StatusID
                        If Not IsDBNull(.Item("DateCreated")) Then typTMS_Manifest.DateCreated = CDate(.Item("DateCreated"))
                        typTMS_Manifest.ExportedToFleetManager = .Item("ExportedToFleetManager")
                        typTMS_Manifest.CreditorInvoiceID = .Item("CreditorInvoiceID")
                        typTMS_Manifest.ScanIntoDepotCompleteFlag = .Item("ScanIntoDepotCompleteFlag")
                        typTMS_Manifest.InvoicedTotal = .Item("InvoicedTotal")
                        typTMS_Manifest.FullyInvoicedFlag = .Item("FullyInvoicedFlag")
                        typTMS_Manifest.SPAEmailedFlag = .Item("SPAEmailedFlag")
                        typTMS_Manifest.AltToDepotID = .Item("AltToDepotID")
                        If Not IsDBNull(.Item("LastActivity")) Then typTMS_Manifest.LastActivity = CDate(.Item("LastActivity"))
                        typTMS_Manifest.PDAUserCount = .Item("PDAUserCount")
                    End With
                End If
            Else
                ' The emptiness check itself failed, so the connector's stored exception is
                ' reported and the default object is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Manifest
    End Function

    ''' <summary>
    ''' Builds the clause from the numeric ID and delegates to the string overload. For example,
    ''' lManifestID = 42 gives " WHERE [ID] = 42". Any failure returns a default, unpopulated
    ''' manifest.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Manifest
        Dim typTMS_Manifest As New cls_TMS_Manifest
        Try
            typTMS_Manifest = GetTMS_Manifest(" WHERE [ID] = " & lManifestID, typConnection, bHeaderOnly)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Manifest
    End Function

    ''' <summary>
    ''' sSearchClause is passed to GetSQL_TMS_Manifest as given, so callers supply the leading WHERE
    ''' themselves. Only row 0 is mapped, so if several manifests match, the rest are ignored. When
    ''' nothing matches, the result is a new default manifest rather than Nothing.
    ''' </summary>
    Public Shared Function GetTMS_Manifest(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Manifest
        Dim typTMS_Manifest As New cls_TMS_Manifest
        Try
            Dim dstDataset As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_Manifest(sSearchClause, typConnection)
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim tfeResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If tfeResult <> TrueFalseErrorType.TF_ERRORED Then
                If tfeResult = TrueFalseErrorType.TF_TRUE Then
                    'Do nothing
                Else
                    ' Replaces the default object with the mapped row, so lookups below attach to
                    ' the loaded manifest.
                    typTMS_Manifest = Populate_TMS_Manifest(dstDataset, typConnection, 0)

                    ' Status is populated even for header-only loads. The driver, truck, depot,
                    ' load type and vehicle type lookups are skipped when bHeaderOnly is True.
                    PopulateStatus(typTMS_Manifest, typConnection)

                    If Not bHeaderOnly Then
                        PopulateDriver(typTMS_Manifest, typConnection)
                        PopulateTruck(typTMS_Manifest, typConnection)
                        PopulateFromDepot(typTMS_Manifest, typConnection)
                        PopulateToDepot(typTMS_Manifest, typConnection)
                        PopulateLoadType(typTMS_Manifest, typConnection)
                        PopulateVehicleType(typTMS_Manifest, typConnection)
                    End If
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Manifest
    End Function


    ''' <summary>
    ''' Returns True when at least one TMS_Manifest row has this number. Str2SQL prepares the value
    ''' as a SQL literal before it is concatenated. Errors also return False, so False does not
    ''' distinguish a missing manifest from a failed query.
    ''' </summary>
    Public Shared Function GetTMS_ManifestExists(ByVal sManifestNo As String, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dstDataset As DataSet
            Dim sSQL As String

            sSQL = "SELECT ID FROM TMS_Manifest WHERE ManifestNumber = " & typConnection.dbcConnector.Str2SQL(sManifestNo)

            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim tfeResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If tfeResult <> TrueFalseErrorType.TF_ERRORED Then
                If tfeResult = TrueFalseErrorType.TF_TRUE Then
                    'Do nothing
                Else
                    ' Any row at all counts as a match. The count of matching rows is not checked.
                    Return True
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            Return False
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each depot pair on the parent's route, builds an unsaved clone of the parent with that
    ''' pair, skipping the pair that equals the parent's own from/to. For example, route depots A,
    ''' B, C give pairs A→B and B→C. A parent A→C keeps both pairs, while a parent A→B keeps only
    ''' B→C. On error the list is empty.
    ''' </summary>
    Public Shared Function GetSubmanifestFromParent(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Manifest)
        Dim listTMS_Manifest As New List(Of cls_TMS_Manifest)
        Try
            Dim listSubMenifest As New List(Of cls_TMS_Manifest)
            Dim typTMP_Manifest As cls_TMS_Manifest
            Dim typManifestDepot As cls_ManifestDepot
            Dim lstManifestDepot As List(Of cls_ManifestDepot)

            lstManifestDepot = GetManifestDepot(typManifest.RouteCodeID, typConnection)

            For Each typManifestDepot In lstManifestDepot
                With typManifestDepot
                    ' A pair identical to the parent's own leg would duplicate the parent, so it
                    ' is skipped.
                    If .FromDepotID = typManifest.FromDepotID AndAlso .ToDepotID = typManifest.ToDepotID Then
                        Continue For
                    End If

                    typTMP_Manifest = typManifest.Clone()
                    typTMP_Manifest.FromDepotID = typManifestDepot.FromDepotID
                    typTMP_Manifest.ToDepotID = typManifestDepot.ToDepotID
                    ' Sub-manifests start with no subcontractor cost and no extra costs of their
                    ' own.
                    typTMP_Manifest.SubcontractorCost = 0
                    typTMP_Manifest.ManifestExtraCosts.Clear()
                    listSubMenifest.Add(typTMP_Manifest)
                End With
            Next
            listTMS_Manifest = listSubMenifest
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSubmanifestFromParent = listTMS_Manifest
    End Function

    ''' <summary>
    ''' Reads the route's lines, keeps those with RefType = 1, and pairs each row with the next one
    ''' in view order. N depot rows give N-1 pairs, and one row gives none. For example,
    ''' ReferenceIDs 5, 8, 12 produce (5→8) and (8→12).
    ''' </summary>
    Public Shared Function GetManifestDepot(ByVal lRouteCodeID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_ManifestDepot)
        Dim listManifestDepot As New List(Of cls_ManifestDepot)
        Try
            Dim listTMS_Manifest As New List(Of cls_ManifestDepot)
            Dim typManifestDepot As cls_ManifestDepot
            Dim sFilterString As String = ""
            Dim lFromDepotID As Long
            Dim lToDepotID As Long

            Dim dvTMS_ConRouteLine As DataView
            dvTMS_ConRouteLine = clsRouteLine.GetDataViewRouteLines(lRouteCodeID, typConnection)
            ' This check runs before the filter, so a route whose lines are all of other types
            ' still passes here. The loop below then simply finds no rows.
            If dvTMS_ConRouteLine.Count < 1 Then
                Return listManifestDepot
            End If
            sFilterString = " RefType = 1"
            With dvTMS_ConRouteLine
                .RowFilter = sFilterString
                For li As Integer = 0 To .Count - 1
                    ' Val turns a non-numeric or empty ReferenceID into 0, so such a row still
                    ' produces a pair with depot 0.
                    lFromDepotID = Val(.Item(li).Item("ReferenceID").ToString)
                    ' The last depot row has no successor, so it only closes the previous pair.
                    If li + 1 < .Count Then
                        lToDepotID = Val(.Item(li + 1).Item("ReferenceID").ToString)

                        typManifestDepot = New cls_ManifestDepot
                        typManifestDepot.FromDepotID = lFromDepotID
                        typManifestDepot.ToDepotID = lToDepotID
                        listTMS_Manifest.Add(typManifestDepot)
                    End If
                Next
            End With
            listManifestDepot = listTMS_Manifest
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetManifestDepot = listManifestDepot
    End Function

    ''' <summary>
    ''' Updates the manifest row alone and saves no child collections. False is passed so the
    ''' statement is built without the option to leave the status alone. The transaction is opened,
    ''' committed and rolled back here only when IsInTransaction is False. Otherwise the caller owns
    ''' it and must roll back when this returns False.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestHeaderOnly(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_Manifest(typTMS_Manifest, typConnection, False)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult And Not IsInTransaction Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failed statement or failed commit both land here. The error is reported, then the
            ' connector's stored error is cleared once it has been handled.
            If Not bResult Then
                If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Saves the manifest row and then each child set in a fixed order. Every step runs only if all
    ''' earlier steps succeeded, so the first failure stops the chain. bDoNotUpdateStatus is passed
    ''' to the SQL builder, and bFromServer only reaches UpdateDocumentDeliveryDates. With
    ''' bWithinTxn True, nothing is committed or rolled back here, and the caller must act on a
    ''' False result.
    ''' </summary>
    Public Shared Function UpdateTMS_Manifest(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional bDoNotUpdateStatus As Boolean = False, Optional bUpdateFleet As Boolean = False, Optional bFromServer As Boolean = False) As Boolean
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""

            If Not bWithinTxn Then
                ' If a transaction cannot be opened, nothing is written and False is returned at
                ' once.
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If

            sSQL = GetSQL_Update_TMS_Manifest(typTMS_Manifest, typConnection, bDoNotUpdateStatus)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccessful Then bSuccessful = clsTMS_ManifestContainer.SaveManifestContainers(typTMS_Manifest, typConnection)
            If bSuccessful Then bSuccessful = clsTMS_ManifestExtraCost.SaveManifestExtraCosts(typTMS_Manifest, typConnection)
            If bSuccessful Then bSuccessful = UpdateDocumentDeliveryDates(typTMS_Manifest, typConnection, True, bFromServer)
            ' When the saved status equals the status ID looked up under MANIFEST_STATUS, child
            ' sub-manifests are cancelled inside the same transaction. A failure there fails the
            ' whole update.
            If bSuccessful AndAlso typTMS_Manifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then
                'Cancel all submanifests...
                bSuccessful = clsTMS_Manifest.CancelSubManifestByParentManifestID(typTMS_Manifest.ID, typConnection, True)
            End If
            ' Fleet rows are saved only on request, unlike the insert path, which always saves
            ' them.
            If bUpdateFleet = True Then
                If bSuccessful Then bSuccessful = clsTMS_ManifestFleet.SaveManifestFleet(typTMS_Manifest, typConnection)
            End If
            If bSuccessful Then bSuccessful = clsTMS_ManifestDriver.SaveManifestDriver(typTMS_Manifest, typConnection)
            If bSuccessful Then bSuccessful = clsTMS_ManifestTimes.SaveManifestTimes(typTMS_Manifest, typConnection)
            If bSuccessful Then bSuccessful = clsTMS_ManifestDeliveryRun.SaveDeliveryRuns(typTMS_Manifest, typConnection)
            If bSuccessful Then bSuccessful = clsTMS_ManifestDepot.SaveManifestDepot(typTMS_Manifest, typConnection)

            ' Commit is attempted only after every step succeeded. A failed step or a failed
            ' commit both lead to a rollback and an error report.
            If Not bWithinTxn Then
                If bSuccessful Then bSuccessful = typConnection.dbcConnector.CommitTransaction()
                If Not bSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
        Catch exError As Exception
            ' Rolls back only a transaction this method opened. Inside a caller's transaction, the
            ' caller decides.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Inserts the manifest row, reads its new identity, saves every child set, and, when
    ''' bUseAutoNo is True, writes a generated manifest number back to the row. The ID is stored on
    ''' the object as soon as the insert succeeds, so after a later failure and rollback the object
    ''' still carries that ID. The generated number is written only to the database row, not to
    ''' typTMS_Manifest.ManifestNumber.
    ''' </summary>
    Public Shared Function InsertTMS_Manifest(ByVal typTMS_Manifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bUseAutoNo As Boolean = True) As Boolean
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""

            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If

            sSQL = GetSQL_Insert_TMS_Manifest(typTMS_Manifest, typConnection, bUseAutoNo)
            Dim bResult As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then
                ' The identity is read straight after the insert, before any other statement runs,
                ' and is stored on the object. The child saves that follow use the object, so they
                ' receive the new ID.
                typTMS_Manifest.ID = typConnection.dbcConnector.Identity()
                bResult = clsTMS_ManifestContainer.SaveManifestContainers(typTMS_Manifest, typConnection)
            End If
            If bResult Then bResult = clsTMS_ManifestExtraCost.SaveManifestExtraCosts(typTMS_Manifest, typConnection)
            If bResult Then bResult = clsTMS_ManifestFleet.SaveManifestFleet(typTMS_Manifest, typConnection)
            If bResult Then bResult = clsTMS_ManifestDriver.SaveManifestDriver(typTMS_Manifest, typConnection)
            If bResult Then bResult = clsTMS_ManifestTimes.SaveManifestTimes(typTMS_Manifest, typConnection)
            If bResult Then bResult = clsTMS_ManifestDeliveryRun.SaveDeliveryRuns(typTMS_Manifest, typConnection)
            If bResult Then bResult = clsTMS_ManifestDepot.SaveManifestDepot(typTMS_Manifest, typConnection)
            ' The manifest number is computed in SQL from GetSQL_ManifestNo and written to the row
            ' by the new ID. It runs last, inside the same transaction, so a failure here also
            ' undoes the insert when this method owns the transaction.
            If bResult And bUseAutoNo Then
                sSQL = "DECLARE @ManifestNo AS Nvarchar(20) "
                sSQL &= " SET @ManifestNo = (" & GetSQL_ManifestNo(typTMS_Manifest, typConnection) & ")"
                sSQL &= " UPDATE TMS_Manifest SET ManifestNumber = @ManifestNo WHERE ID = " & typTMS_Manifest.ID
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If Not bWithinTxn Then
                ' Commit is attempted only if every step succeeded. Otherwise everything done
                ' since BeginTransaction is rolled back and reported.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
            bSuccessful = bResult
        Catch exError As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Assigns one consignment to a manifest by wrapping its tracking ID in a single-item list for
    ''' the batch SQL builder. A statement that refreshes the manifest's last-updated value is
    ''' prepended. Both statements run together, either in the caller's transaction or through
    ''' clsCommonFunctions.CompleteTransaction.
    ''' </summary>
    Public Shared Function SetConsignmentToManifest(ByVal iOrderPosition As Integer, _
                ByVal lTrackingID As Long, ByVal lManifestID As Long, ByVal lManifestFleetID As Long, _
                ByVal eManifestType As e_ManifestType, ByVal typTrackingParams As clsTrackingParams, _
                ByVal typConnection As IConnectionVars, Optional bUseExternalTxn As Boolean = False, _
                Optional ByVal lLocalManifestCalculationMethodID As Long = 0, _
                Optional ByVal bAddToDeliveryRuns As Boolean = False, _
                Optional ByVal bPreventAddToNonSchedRuns As Boolean = False, _
                Optional ByVal lDestinationDepotID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim listTrackingID As New List(Of Long)

            sSQL &= GetSQLManifest_SetLastUpdated(lManifestID, typConnection, 0)
            listTrackingID.Add(lTrackingID)
            sSQL &= GetSQL_SetConsignmentToManifest(iOrderPosition, listTrackingID, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection, lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns, "", lDestinationDepotID)
            ' If both builders return no SQL, the method leaves with its default False without
            ' touching the database.
            If sSQL = "" Then Exit Function
            ' With bUseExternalTxn True, the caller must already hold an open transaction and is
            ' responsible for committing it.
            If bUseExternalTxn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
            ' The order-position check runs whether or not the statements succeeded, so it is not
            ' tied to bReturn.
            CheckOrderPosition(iOrderPosition, lTrackingID, lManifestID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region

End Class
