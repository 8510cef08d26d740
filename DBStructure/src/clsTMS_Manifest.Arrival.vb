' Manifest arrival handling for clsTMS_Manifest. Two validators check whether customer or sales
' orders on a manifest's consignments are still open, report up to ten of them, and return False
' to block. A helper returns manifest line IDs filtered by tracking status. SetManifestToArrived
' moves an in-transit manifest, its child manifests and its fleet inside one transaction.
' ProcessManifestArrivedRequest takes a queue row, clears the manifest's record locks, sets it to
' Loaded, writes a tracking record for each line and frees its fleet. Those steps run without a
' transaction.
#if _MYTYPE <> "Empty" then
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports System.Text.RegularExpressions
Imports LANTAVIA.Entities
Imports DBStructure.clsTMS_FleetTracking
Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Returns True when nothing blocks. It also returns True when the CHECK_ORDER_STATUS client
    ''' preference is anything but Yes, so the check is skipped. It returns False when open orders
    ''' are found, when the query errors, or when an exception is raised, in which case control
    ''' falls through to the final Return False.
    ''' </summary>
    Private Shared Function ValidateCustomerOrderStatus(lManifestID As Long, sManifestNo As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' -------------------------------------------------------------------------------
        ' Description:
        '
        ' returns true if successfully validated
        '
        ' -------------------------------------------------------------------------------
        Try

            Dim sSql As String = ""
            Dim dsData As DataSet
            Dim sOrders As String = ""

            If ClsClientPreferences.GetClientPrefDefaultID("CHECK_ORDER_STATUS", typConnection) <> clsYesNoVar.Yes(typConnection) Then Return True

            ' Ensure that there are outstaing physical customer orders we want to block fleet from being removed for
            sSql = "SELECT TOP 10 CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS OrderNo "
            ' Each manifest line leads through its consignment to the customer order; only orders
            ' whose operational status is outside the excluded list are returned.
            sSql &= " FROM TMS_ManifestLine "
            sSql &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
            sSql &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID "
            sSql &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            ' The NOT IN list holds two parameter IDs, looked up from status codes 6 and 9, and is
            ' closed at the ")" below. An order in either of those statuses never blocks.
            sSql &= " AND CustomerOrder.OperationalStatusID NOT IN( " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 6, LANTAVIA.Enums.ReturnTypes.NumField1, False) 'does not block if "closed"
            'status 9 = cancel.
            sSql &= ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 9, LANTAVIA.Enums.ReturnTypes.NumField1, False) 'does not block if "Cancelled"
            sSql &= ")"
            ' Grouping makes each order/backorder pair appear once even when several manifest
            ' lines share it, and TOP 10 caps the listed orders. Example: three lines on order
            ' 1234 with backorder 00 give the single row "1234-00".
            sSql &= " GROUP BY CustomerOrder.OrderNo, CustomerOrder.BackOrderNo "
            dsData = typConnection.dbcConnector.GetDataSet(sSql)
            'Query to check db for any error -- Start
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                ' DatasetIsEmpty returning False means rows came back, so at least one open order
                ' blocks the manifest.
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each row As DataRow In dsData.Tables(0).Rows
                        ' Each order is indented on its own line so the list reads as a block
                        ' inside the message.
                        sOrders &= "    " & row("OrderNo").ToString & ControlChars.NewLine
                    Next
                    ' When messages are suppressed, the same multilingual text is written to the
                    ' error log instead of being shown in a dialog.
                    If typConnection.chlHandler.SuppressMessages Then
                        typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_5", sManifestNo, sOrders))
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_5", MsgBoxStyle.Exclamation,
                                            sManifestNo, sOrders)
                    End If
                    Return False
                ' An empty result leaves the Select and reaches Return True.
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    ' A query failure counts as not validated, so the caller is blocked.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            'Query to check db for any error -- End

            Return True
        Catch ex As Exception
            ' After the error is reported, execution leaves the Try and returns False below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Follows the same flow as ValidateCustomerOrderStatus, but it is gated differently. It only
    ''' runs when the LMS module is installed and the manifest default
    ''' CHECK_ORDER_STATUS_SALES_ORDER, read from the shared _typManifestDefaults, is Yes.
    ''' </summary>
    Private Shared Function ValidateSalesOrderStatus(lManifestID As Long, sManifestNo As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' -------------------------------------------------------------------------------
        ' Description: similar to ValidateCustomerOrderStatus, but for SalesOrders
        '
        ' returns true if successfully validated
        '
        ' -------------------------------------------------------------------------------
        Try

            ' Without LMS there are no sales orders to check, so validation passes.
            If Not ClsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LMS, typConnection, False) Then Return True ' do not run if LMS is not installed

            If _typManifestDefaults.GetValue_DefaultValue("CHECK_ORDER_STATUS_SALES_ORDER") <> clsYesNoVar.Yes(typConnection) Then Return True 'do not run if the presence of SalesOrders is not to be checked

            Dim sSql As String = ""
            Dim dsData As DataSet
            Dim sOrders As String = ""

            sSql = "SELECT TOP 10 SalesOrder.OrderNo + '-' + SalesOrder.BackOrderNo AS OrderNo" & ControlChars.NewLine
            sSql &= " FROM TMS_ManifestLine " & ControlChars.NewLine
            sSql &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID " & ControlChars.NewLine
            ' SalesOrder.ID is matched against the consignment's CustomerOrderID column, the same
            ' column the customer order check joins on.
            sSql &= " INNER JOIN SalesOrder ON SalesOrder.ID = TMS_Consignment.CustomerOrderID " & ControlChars.NewLine
            sSql &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID & ControlChars.NewLine
            ' Excluded statuses come from SALES_ORDER_PHYSICAL_STATUS codes 6 and 10, not the
            ' customer order codes 6 and 9. The embedded newlines only affect the SQL text's
            ' layout.
            sSql &= " AND SalesOrder.OperationalStatusID NOT IN( " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, LANTAVIA.Enums.ReturnTypes.NumField1, False) & ControlChars.NewLine 'does not block if "closed"
            sSql &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 10, LANTAVIA.Enums.ReturnTypes.NumField1, False) & ControlChars.NewLine 'does not block if "Cancelled"
            sSql &= ")" & ControlChars.NewLine
            sSql &= " GROUP BY SalesOrder.OrderNo, SalesOrder.BackOrderNo "
            dsData = typConnection.dbcConnector.GetDataSet(sSql)
            'Query to check db for any error -- Start
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                ' Rows found means open sales orders remain. They are reported with message
                ' frmTMS_Manifest_106 and validation fails.
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each row As DataRow In dsData.Tables(0).Rows
                        sOrders &= "    " & row("OrderNo").ToString & ControlChars.NewLine
                    Next
                    If typConnection.chlHandler.SuppressMessages Then
                        typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("frmTMS_Manifest_106", sManifestNo, sOrders))
                    Else
                        typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_106", MsgBoxStyle.Exclamation,
                                            sManifestNo, sOrders)
                    End If
                    Return False
                ' No rows: execution falls out of the Select to Return True.
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            'Query to check db for any error -- End

            Return True
        Catch ex As Exception
            ' Unlike the customer order check, this returns False directly inside the Catch.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each status passed in is treated as an e_TrackingStatus code and mapped to its
    ''' TRACKING_STATUS parameter ID to build the IN list. For example, two statuses give
    ''' "LineStatusID IN(x, y)". No rows, a query error and an exception all yield an empty list, so
    ''' the caller cannot tell them apart.
    ''' </summary>
    Private Shared Function GetManifestLineIDs(lManifestID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, ParamArray eValidLineStatus As Long()) As List(Of Long)
        ' --------------------------------------------------------------------------
        ' Desc:
        '
        ' returns the manifest line IDs for the respective manifest
        ' --------------------------------------------------------------------------
        Dim lstIDs As New List(Of Long)

        Try
            Dim bAddComma As Boolean
            Dim sSql As String = ""
            Dim dsData As DataSet
            sSql = "SELECT ID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            sSql &= " AND LineStatusID IN("
            'Manipulate the 'eValidLineStatus' to get list of values 
            For Each eStatus As e_TrackingStatus In eValidLineStatus
                ' bAddComma starts False, so the first ID is written without a leading comma and
                ' every later one gets ", ".
                If bAddComma Then sSql &= ", "
                sSql &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", eStatus, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                bAddComma = True
            Next
            sSql &= ")"
            dsData = typConnection.dbcConnector.GetDataSet(sSql)
            'Query to check db for any error -- Start
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    For Each row As DataRow In dsData.Tables(0).Rows
                        ' The ID column value is converted implicitly to Long when added.
                        lstIDs.Add(row("ID"))
                    Next
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The stored exception is cleared after reporting, so a later check of the
                    ' connector's error does not see this failure again.
                    typConnection.dbcConnector.ClearErrorException()
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstIDs
    End Function

    ''' <summary>
    ''' Only a manifest whose status is MANIFEST_STATUS code 1 is changed; any other status returns
    ''' True untouched. The manifest is loaded by ID when not supplied. The manifest update, child
    ''' manifest update and fleet reset share one transaction and commit or roll back together.
    ''' </summary>
    Public Shared Function SetManifestToArrived(lManifestID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional typManifest As cls_TMS_Manifest = Nothing) As Boolean
        '------------------------------------------------------------------------
        ' Desc:
        '
        ' Sets manifest status to arrived.
        '------------------------------------------------------------------------
        Dim bSuccess As Boolean
        Dim sSql As String
        Dim lOldStatusID As Long

        Try

            If typManifest Is Nothing Then
                '  If the manifest object is not passed in using GetTMS_Manifest to return it
                typManifest = GetTMS_Manifest(lManifestID, typConnection, True)
            End If

            ' A manifest in any other status is treated as already handled, so the method reports
            ' success rather than failure.
            If typManifest.StatusID <> clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 1, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then
                ' Cannot arrive a manifest that is not into transit
                Return True
            End If

            ' CheckLock fills sMsg. Any result other than False, whether locked or an error, shows
            ' that message and aborts before a transaction is opened.
            Dim sMsg As String = ""
            'Check edit lock first
            If clsRecordLock.CheckLock(LANTAVIA.Enums.eRecordLockType.clsTMS_Manifest, lManifestID, False, typConnection, sMsg, "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdLocked", MsgBoxStyle.Exclamation, sMsg)
                Return False
            End If

            ' If the transaction cannot start, bSuccess stays False and the rollback and error
            ' branch below handles it.
            bSuccess = typConnection.dbcConnector.BeginTransaction

            If bSuccess Then
                ' The previous status is kept so the audit entry can record the transition. The
                ' start time is stamped with the local clock.
                lOldStatusID = typManifest.StatusID
                typManifest.ActStartDateTime = Now
                typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 2, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                sSql = GetSQL_Update_TMS_Manifest(typManifest, typConnection, False)
                ' The audit log call that follows runs whether or not this update succeeded, and
                ' its result does not feed bSuccess.
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                'Adds to the manifest status change in the audit log.
                AdManifestStatusChangeToAuditLog(lManifestID, typManifest.ManifestNumber, typManifest.StatusID, lOldStatusID, typConnection, True)
            End If

            ' Set any child manifests arrived if this is a header
            If bSuccess AndAlso typManifest.IsParent = YesNoType.Yes Then
                ' Child manifests are matched only by ParentID and get only the new status, with
                ' no timestamps or audit entries of their own.
                sSql = $"UPDATE TMS_Manifest SET StatusID = {clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 2, LANTAVIA.Enums.ReturnTypes.NumField1, False)} WHERE ParentID = {lManifestID}"
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            'Revert fleet status back to 'Not Assigned' so that it can show again in the Face.
            If bSuccess Then
                ' Every fleet record linked to the manifest through TMS_ManifestFleet is set to
                ' VEHICLE_STATUS code 1 in one UPDATE ... FROM join.
                sSql = $" UPDATE [Fleet] SET [FleetStatusID] = {clsParamVar.GetID(typConnection, "VEHICLE_STATUS", 1, LANTAVIA.Enums.ReturnTypes.NumField1, False)} "
                sSql &= " FROM TMS_ManifestFleet "
                sSql &= " INNER JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                sSql &= $" WHERE TMS_ManifestFleet.ManifestID = {lManifestID}"
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' Commit happens only if every step succeeded. Otherwise the whole transaction,
            ' including the manifest status change, is rolled back.
            If bSuccess Then typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Acts on a queue row that must supply ManifestID and UserID. A missing or DBNull value throws
    ''' during conversion and is reported, and the method returns False. The manifest is moved to
    ''' Loaded only from Unclosed; a manifest already Loaded returns True.
    ''' </summary>
    Private Shared Function ProcessManifestArrivedRequest(typConnection As IConnectionVars,
                                                      rowManifestQueue As DataRow) As Boolean
        ' ----------------------------------------------------------
        ' Desc: Processes an 'arrive manifest' request - currently
        '       very limited and only sets the manifest status 
        '       to 'Loaded' if not already the case.
        ' ----------------------------------------------------------
        Dim bSuccess As Boolean
        Try
            Dim sSql As String = ""
            Dim lManifestID As Long = rowManifestQueue("ManifestID")
            Dim lUserID As Long = rowManifestQueue("UserID")
            Dim typManifest As cls_TMS_Manifest

            ' A zero manifest ID is treated as nothing to do and counts as success.
            If lManifestID = 0 Then Return True

            typManifest = GetTMS_Manifest(lManifestID, typConnection, True)

            ' The stored status ID is mapped back to its e_ManifestStatus code before the cases
            ' are compared.
            Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", typManifest.StatusID, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                Case e_ManifestStatus.Loaded
                    ' Already loaded
                    Return True
                ' Unclosed has no body, so it continues to the update below; every other status is
                ' refused.
                Case e_ManifestStatus.Unclosed
                Case Else
                    ' Cannot load this manifest
                    Return False
            End Select

            ' Every RecordLock row for this manifest under the manifest lock type is deleted,
            ' whoever holds it, before the status changes.
            Dim lRecordLockRefType_ID As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", LANTAVIA.Enums.SearchParam_Types.AllTypes, eRecordLockType.clsTMS_Manifest, LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            sSql = "DELETE FROM RecordLock WHERE RefTypeID = " & lRecordLockRefType_ID & " AND ReferenceID = " & lManifestID

            bSuccess = typConnection.dbcConnector.ExecSQL(sSql)

            If bSuccess Then
                ' The finish time and last updated time both take the local clock, and the queue
                ' row's user is recorded as the updater.
                typManifest.StatusID = GetManifestStatusID(e_ManifestStatus.Loaded, typConnection)
                typManifest.ActFinishDateTime = Now
                typManifest.LastUpdated = Now
                typManifest.UpdatedByID = lUserID

                bSuccess = UpdateTMS_Manifest(typManifest, typConnection, False, False, False, True)

                ' Handle activities when the manifest is set to Loaded
                Dim lstManifestLines As List(Of cls_TMS_ManifestLine) = clsManifestLine.GetTMS_ManifestLineList($"WHERE ManifestID = {lManifestID}", typConnection)

                ' One tracking record per consignment, at the manifest's destination depot, is
                ' created even if UpdateTMS_Manifest returned False. The results of these calls
                ' are not checked.
                For Each typManifestLine As cls_TMS_ManifestLine In lstManifestLines
                    CreateLatestTrackingRecordForFleet(typConnection, typManifestLine.ConsignmentID, Now, typManifest.ID, typManifest.ToDepotID, 0)
                Next

                If bSuccess Then
                    typManifest.ManifestFleet = clsTMS_ManifestFleet.GetManifestFleets(typManifest.ID, typConnection)
                    sSql = ""
                    ' One status statement per fleet is concatenated and executed as a single
                    ' batch, so bSuccess reflects the whole batch.
                    For i As Integer = 0 To typManifest.ManifestFleet.Count - 1
                        sSql &= clsFleet.GetSQL_SetFleetStatus(typManifest.ManifestFleet(i).FleetID, eFleetStatus.NotAssigned, typConnection)
                    Next
                    bSuccess = typConnection.dbcConnector.ExecSQL(sSql)
                End If

            End If

        Catch ex As Exception
            ' The exception is reported and the method returns False. Steps already executed here,
            ' such as the lock deletion, are not undone.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

End Class
#End If
