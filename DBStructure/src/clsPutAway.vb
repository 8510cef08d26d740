' Reads, writes, cancels and unassigns put-away headers in the WMS_PutAway table, and builds a
' suggested set of put-away lines and batch/bin rows from current stock. The shared save methods
' build SQL text with the GetSQL_ helpers and run it through typConnection.dbcConnector. They
' chain the header, line, batch-bin and job or batch-card commitment steps so that each later step
' runs only while the earlier ones returned True, then commit or roll back any transaction they
' opened. PopulateSuggestedBins drives the suggestion path: GetPutAwaySQL fetches stock,
' ProcessPackages and RemoveExtraPackages reshape it, and an instance's CalculateSuggestedBins
' allocates bins product by product while raising ProductProcessed and checking Cancel. Failures
' are reported through typConnection.chlHandler.Err_Handler rather than thrown to the caller.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Text
Imports LANTAVIA.Interfaces
Imports System.Data.SqlClient
Imports AdvancedTextBox
Imports DBStructure.Mod_GlobalVariables

''' <summary>
''' Most members are Shared and need no instance. An instance is created only for the suggestion
''' pipeline, because CalculateSuggestedBins and the helpers it calls read and reset the
''' per-instance cancel flag and raise the ProductProcessed event.
''' </summary>
Public Class clsPutAway

    ''' <summary>
    ''' Maps one row of the first table, at index lRow, onto a new cls_WMS_PutAway. An empty dataset
    ''' gives back a blank object. An error state reported by DatasetIsEmpty is passed to the error
    ''' handler and the blank object is still returned. Any exception during the mapping is
    ''' reported, and the object is returned with only the fields assigned before the failure.
    ''' </summary>
    Public Shared Function Populate_WMS_PutAway(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_PutAway
        Populate_WMS_PutAway = New cls_WMS_PutAway
        Try
            ' DatasetIsEmpty is tri-state (True_, False_, Error_Encountered), so the error case
            ' must be separated out before the empty test.
            Dim eTest As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eTest <> TrueFalseErrorType.Error_Encountered Then
                If eTest = TrueFalseErrorType.True_ Then
                    Exit Function

                End If
                ' lRow defaults to 0, which reads the first row. An index past the last row throws
                ' and ends up in the Catch.
                With dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' The non-date columns are cast directly without a DBNull test, so a NULL in
                    ' any of them throws and the mapping stops at that column.
                    Populate_WMS_PutAway.ID = CType(.Item("ID"), Long)
                    Populate_WMS_PutAway.PutAwayNo = .Item("PutAwayNo").ToString
                    ' Only PutAwayDate, LastUpdated and DateEntered tolerate NULL. When they are
                    ' NULL they keep the object's default date.
                    If Not IsDBNull(.Item("PutAwayDate")) Then
                        Populate_WMS_PutAway.PutAwayDate = CType(.Item("PutAwayDate"), Date)

                    End If
                    Populate_WMS_PutAway.StatusID = CType(.Item("StatusID"), Long)
                    Populate_WMS_PutAway.WarehouseID = CType(.Item("WarehouseID"), Long)
                    Populate_WMS_PutAway.BinLocationID = CType(.Item("BinLocationID"), Long)
                    Populate_WMS_PutAway.PrincipalID = CType(.Item("PrincipalID"), Long)
                    Populate_WMS_PutAway.ProductID = CType(.Item("ProductID"), Long)
                    Populate_WMS_PutAway.ProductGroupID = CType(.Item("ProductGroupID"), Long)
                    Populate_WMS_PutAway.MfgJobID = CType(.Item("MfgJobID"), Long)
                    Populate_WMS_PutAway.BatchCardID = CType(.Item("BatchCardID"), Long)
                    Populate_WMS_PutAway.StockOrderID = CType(.Item("StockOrderID"), Long)
                    Populate_WMS_PutAway.PurchaseOrderID = CType(.Item("PurchaseOrderID"), Long)
                    ' SystemType is stored as a number and cast straight to e_SystemType, so an
                    ' unknown stored value produces an enum value with no named member rather than
                    ' an error.
                    Populate_WMS_PutAway.SystemType = CType(.Item("SystemType"), e_SystemType)
                    Populate_WMS_PutAway.Instructions = .Item("Instructions").ToString
                    If Not IsDBNull(.Item("LastUpdated")) Then
                        Populate_WMS_PutAway.LastUpdated = CType(.Item("LastUpdated"), Date)

                    End If
                    Populate_WMS_PutAway.LastUserID = CType(.Item("LastUserID"), Long)
                    If Not IsDBNull(.Item("DateEntered")) Then
                        Populate_WMS_PutAway.DateEntered = CType(.Item("DateEntered"), Date)

                    End If
                    Populate_WMS_PutAway.EnteredByID = CType(.Item("EnteredByID"), Long)
                    Populate_WMS_PutAway.PrintedFlag = CType(.Item("PrintedFlag"), YesNoType)
                    Populate_WMS_PutAway.AssignedToID = CType(.Item("AssignedToID"), Long)
                End With
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Saves an existing header and its children inside a transaction that this method opens
    ''' itself. For an issue linked to a manufacturing job or batch card, the existing commitments
    ''' are rolled back before the lines and batch bins are rewritten and reapplied afterwards, so
    ''' they are recomputed from the new batch bins. The result variable is threaded through every
    ''' step, so the first False skips the remaining work, except the completion event, and leads to
    ''' a rollback.
    ''' </summary>
    Public Shared Function UpdateWMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal bIsIssue As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdateWMS_PutAway = False
        Try
            Dim sSQL As String = ""
            Dim typMfgJob As New cls_MFG_Job
            Dim typBatchCard As New cls_VALLATRO_BatchCard
            Dim objMfgJob As New clsMFGJob(typConnection)
            ' If the transaction cannot be started, the method returns False without reporting
            ' anything.
            If typConnection.dbcConnector.BeginTransaction = False Then
                Exit Function

            End If
            sSQL = GetSQL_Update_WMS_PutAway(typWMS_PutAway, typConnection)
            UpdateWMS_PutAway = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commitment handling applies only to issues (bIsIssue) that reference a job. A plain
            ' put-away skips straight to saving lines.
            If UpdateWMS_PutAway = True And typWMS_PutAway.MfgJobID > 0 And bIsIssue = True Then
                ' The job loaded here is kept in typMfgJob and reused by ReApplyCommittments
                ' further down. Both calls therefore work on the same snapshot taken before the
                ' lines changed.
                typMfgJob = objMfgJob.GetMFG_Job(typWMS_PutAway.MfgJobID, False, True)
                sSQL = objMfgJob.GetSQL_RollbackLinesCommit(typMfgJob, False)
                UpdateWMS_PutAway = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If
            If UpdateWMS_PutAway = True And typWMS_PutAway.BatchCardID > 0 And bIsIssue = True Then
                ' As with the job, typBatchCard is loaded once here and its ID and WarehouseID are
                ' reused when the commitments are reapplied.
                typBatchCard = clsBatchCard.GetVALLATRO_BatchCard(typWMS_PutAway.BatchCardID, typConnection, False, False)
                UpdateWMS_PutAway = clsBatchCard.RollbackCommitments(typBatchCard.ID, typBatchCard.WarehouseID, False, typConnection)

            End If
            ' Lines are saved before batch bins, and both are saved after the rollback of
            ' commitments and before they are reapplied. Reordering these steps would reapply
            ' commitments against the old rows.
            If UpdateWMS_PutAway = True Then
                UpdateWMS_PutAway = clsPutAwayLine.SavePutAwayLines(typWMS_PutAway, typConnection)

            End If
            If UpdateWMS_PutAway = True Then
                UpdateWMS_PutAway = clsPutAwayBatchBin.SaveBatchBins(typWMS_PutAway, bIsIssue, typConnection)

            End If

            If UpdateWMS_PutAway = True And typWMS_PutAway.MfgJobID > 0 And bIsIssue = True Then
                UpdateWMS_PutAway = objMfgJob.ReApplyCommittments(typMfgJob, False)

            End If
            If UpdateWMS_PutAway = True And typWMS_PutAway.BatchCardID > 0 And bIsIssue = True Then
                UpdateWMS_PutAway = clsBatchCard.ReApplyCommittments(typBatchCard.ID, False, typBatchCard.WarehouseID, typConnection)

            End If
            ' The completion event is created whenever the saved status equals the ID mapped to
            ' ePutawayStatus.Complete. This test does not look at the success flag, and the call's
            ' result is not used.
            If typWMS_PutAway.StatusID = clsParamVar.GetID(typConnection, "PUT_AWAY_STATUS", ePutawayStatus.Complete, ReturnTypes.NumField1, False) Then
                clsEvent.CreatePutawayEvent(eEventType.PUTAWAY_COMPLETED, typWMS_PutAway.ID, Guid.NewGuid, typConnection, True)

            End If
            ' The commit is attempted only when every earlier step succeeded. A failed commit also
            ' falls into the rollback branch below.
            If UpdateWMS_PutAway = True Then
                UpdateWMS_PutAway = typConnection.dbcConnector.CommitTransaction

            End If
            ' On failure, the error is reported only if the connector is holding an exception, and
            ' that exception is then cleared so it is not reported again by a later call.
            If UpdateWMS_PutAway = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If

            End If

        Catch ex As Exception
            ' Any unexpected exception rolls back the transaction opened above before it is
            ' reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Inserts a new header and then runs the same commitment, line and batch-bin sequence as
    ''' UpdateWMS_PutAway. The put-away number is generated by SQL in the same batch as the INSERT.
    ''' With bWithinTxn set to True, the caller owns the transaction: this method neither begins,
    ''' commits nor rolls back, and just returns the combined result.
    ''' </summary>
    Public Shared Function InsertWMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal bIsIssue As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        InsertWMS_PutAway = False
        Dim sSql As String = ""
        Dim typMfgJob As New cls_MFG_Job
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Dim dtsDataset As DataSet
        Dim objMfgJob As New clsMFGJob(typConnection)
        Try
            ' The batch declares @PutawayNo first because GetSQL_Insert_WMS_PutAway writes
            ' @PutawayNo into the VALUES list rather than a literal number.
            sSql = " DECLARE @PutawayNo AS NVarchar(20) "
            ' GenerateNumber supplies SQL text that is wrapped in parentheses and assigned to the
            ' variable, so the number is produced on the server during the same execution as the
            ' insert.
            sSql &= "SET @PutAwayNo = (" & clsCommonFunctions.GenerateNumber("STOCK_PUTAWAY", typConnection) & ") "
            sSql = sSql & GetSQL_Insert_WMS_PutAway(typWMS_PutAway, typConnection)

            ' When the caller already holds a transaction, starting another one is skipped.
            ' ExecTransaction below then runs in the caller's transaction.
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    Exit Function

                End If

            End If
            InsertWMS_PutAway = typConnection.dbcConnector.ExecTransaction(sSql)

            If InsertWMS_PutAway = True Then
                ' Identity is read right after the insert to pick up the new row's ID, which the
                ' child saves below need to link lines and batch bins.
                typWMS_PutAway.ID = typConnection.dbcConnector.Identity()

                ' The generated number exists only on the server, so it is read back by ID and
                ' copied onto the object. If the read finds nothing, PutAwayNo keeps its previous
                ' value.
                sSql = "SELECT PutAwayNo FROM WMS_PutAway WHERE ID = " & CStr(typWMS_PutAway.ID)
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSql)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False_ Then
                    typWMS_PutAway.PutAwayNo = dtsDataset.Tables(0).Rows(0).Item("PutAwayNo").ToString()

                End If
                ' An identity of 0 is treated as a failed insert even though ExecTransaction
                ' returned True.
                If typWMS_PutAway.ID = 0 Then
                    InsertWMS_PutAway = False

                End If

            End If
            If InsertWMS_PutAway = True And typWMS_PutAway.MfgJobID > 0 And bIsIssue = True Then
                typMfgJob = objMfgJob.GetMFG_Job(typWMS_PutAway.MfgJobID, False, True)
                sSql = objMfgJob.GetSQL_RollbackLinesCommit(typMfgJob, False)
                InsertWMS_PutAway = typConnection.dbcConnector.ExecTransaction(sSql)

            End If
            If InsertWMS_PutAway = True And typWMS_PutAway.BatchCardID > 0 And bIsIssue = True Then
                typBatchCard = clsBatchCard.GetVALLATRO_BatchCard(typWMS_PutAway.BatchCardID, typConnection, False, False)
                InsertWMS_PutAway = clsBatchCard.RollbackCommitments(typBatchCard.ID, typBatchCard.WarehouseID, False, typConnection)

            End If
            If InsertWMS_PutAway = True Then
                InsertWMS_PutAway = clsPutAwayLine.SavePutAwayLines(typWMS_PutAway, typConnection)

            End If
            If InsertWMS_PutAway = True Then
                InsertWMS_PutAway = clsPutAwayBatchBin.SaveBatchBins(typWMS_PutAway, bIsIssue, typConnection)

            End If
            If InsertWMS_PutAway = True And typWMS_PutAway.MfgJobID > 0 And bIsIssue = True Then
                InsertWMS_PutAway = objMfgJob.ReApplyCommittments(typMfgJob, False)

            End If
            If InsertWMS_PutAway = True And typWMS_PutAway.BatchCardID > 0 And bIsIssue = True Then
                InsertWMS_PutAway = clsBatchCard.ReApplyCommittments(typBatchCard.ID, False, typBatchCard.WarehouseID, typConnection)

            End If
            ' Commit and rollback happen only when this method opened the transaction. With
            ' bWithinTxn set to True, a False result is returned for the caller to act on.
            If bWithinTxn = False Then
                If InsertWMS_PutAway = True Then
                    InsertWMS_PutAway = typConnection.dbcConnector.CommitTransaction

                End If
                If InsertWMS_PutAway = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Unlike UpdateWMS_PutAway, this branch calls the error handler on any failure
                    ' without first checking that the connector holds an exception, and it does
                    ' not clear the exception afterwards.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End If

            End If

        Catch ex As Exception
            ' Inside a caller's transaction, an exception is reported but the rollback is left to
            ' the caller.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Cancels a put-away after checking its status, optionally asking the user, and checking the
    ''' record lock. It then writes the Cancelled status together with SQL that rolls back the
    ''' put-away's batch bins, as one batch. It returns False when the put-away is complete, already
    ''' cancelled, declined by the user, locked, or when an exception occurs.
    ''' </summary>
    Public Shared Function CancelPutaway(ByVal lPutAwayID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sSerialBatch As String = ""
            Dim typPutaway As cls_WMS_PutAway = clsPutAway.GetWMS_PutAway(lPutAwayID, typConnection)
            ' The stored StatusID is a parameter row ID, so it is mapped to the ePutawayStatus
            ' enum before the cases are compared. A status not listed here, such as not started,
            ' goes straight on to the lock check.
            Select Case clsPutAwayStatusVar.GetEnumValue(typPutaway.StatusID, typConnection)
                Case ePutawayStatus.Complete
                    typConnection.chlHandler.MLMsg_Handler("clsPutAway_1", MsgBoxStyle.Exclamation)
                    Return False

                Case ePutawayStatus.Cancelled
                    typConnection.chlHandler.MLMsg_Handler("clsPutAway_2", MsgBoxStyle.Exclamation)
                    Return False

                Case ePutawayStatus.InProgress
                    ' The confirmation is asked only when an in-progress put-away is assigned to a
                    ' user. An unassigned in-progress put-away is cancelled without asking.
                    If typPutaway.AssignedToID > 0 Then
                        Dim sUserName As String = ""
                        ' sSerialBatch is reused as an output buffer: here it receives the user
                        ' detail shown in the confirmation message, and the lock check below
                        ' overwrites it.
                        clsCommonFunctions.GetDetail(typPutaway.AssignedToID, sSerialBatch, sUserName, eSearchField.Key_ID, "User", "UserName", "Name", False, "", typConnection.chlHandler)
                        If typConnection.chlHandler.MLMsg_Handler("clsPutaway_3", MsgBoxStyle.Question + MsgBoxStyle.YesNo, sSerialBatch) = MsgBoxResult.No Then
                            Return False

                        End If

                    End If
            End Select
            Dim sProgress As String = ""
            ' Any result other than False_, meaning locked or an error during the check, blocks
            ' the cancel. The lock details returned in sSerialBatch are shown in the message.
            If clsRecordLock.CheckLock(CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Prompt, CStr(eRecordLockType.PutAway))), lPutAwayID, False, typConnection, sSerialBatch, sProgress) <> TrueFalseErrorType.False_ Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sSerialBatch)
                Return False

            End If
            ' The status is changed on the object loaded from the database, so the update below
            ' rewrites every updatable column with the values that were just read.
            typPutaway.StatusID = clsPutAwayStatusVar.GetStatusID(ePutawayStatus.Cancelled, typConnection)
            sSQL = GetSQL_Update_WMS_PutAway(typPutaway, typConnection)
            ' The batch-bin rollback SQL is appended to the header update so that both statements
            ' run in the same execution.
            sSQL = sSQL & clsPutAwayBatchBin.GetSQL_RollbackPutAwayBatchBins(typPutaway.ID, typPutaway.BinLocationID, typPutaway.WarehouseID, True, typConnection)
            ' With a caller-owned transaction, only ExecTransaction is used. Otherwise
            ' CompleteTransaction is given the whole batch to run in its own transaction.
            If bWithinTxn = True Then
                CancelPutaway = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                CancelPutaway = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Clears the assignee, sets the status to the ID mapped to NotStarted and stamps LastUpdated
    ''' with the server time, in a single ExecSQL outside any transaction. The result is whatever
    ''' ExecSQL returns. An ID with no matching row is not detected here.
    ''' </summary>
    Public Shared Function UnAssignPutaway(ByVal lPutAwayID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = $" UPDATE WMS_PutAway SET AssignedToID = 0, LastUpdated = GetDate(), StatusID = {clsParamVar.GetID(typConnection, "PUT_AWAY_STATUS", ePutawayStatus.NotStarted, ReturnTypes.NumField1, False)} WHERE ID = " & CStr(lPutAwayID)
            UnAssignPutaway = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            UnAssignPutaway = False

        End Try

    End Function

    Public Shared Function GetSQL_Insert_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_WMS_PutAway = ""
        Try
            With typWMS_PutAway
                GetSQL_Insert_WMS_PutAway = " INSERT INTO [WMS_PutAway] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & " ( "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & "  [PutAwayNo] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [PutAwayDate] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [StatusID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [WarehouseID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [BinLocationID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [PrincipalID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [ProductID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [ProductGroupID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [MfgJobID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [BatchCardID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [StockOrderID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [PurchaseOrderID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [SystemType] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [Instructions] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [LastUpdated] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [LastUserID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [DateEntered] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [EnteredByID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [PrintedFlag] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & ", [AssignedToID] "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & " ) "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & " VALUES "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & " ( "
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & "  @PutawayNo "
                GetSQL_Insert_WMS_PutAway &= ", " & typConnection.dbcConnector.Date2SQL(.PutAwayDate)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.StatusID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.WarehouseID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.BinLocationID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.PrincipalID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.ProductID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.ProductGroupID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.MfgJobID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.BatchCardID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.StockOrderID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.PurchaseOrderID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.SystemType)
                GetSQL_Insert_WMS_PutAway &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                ' LastUpdated and DateEntered are set to the server's getdate(), so any values
                ' held on the object for these columns are ignored on insert.
                GetSQL_Insert_WMS_PutAway &= ", getdate() "
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.LastUserID)
                GetSQL_Insert_WMS_PutAway &= ", getdate() "
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.EnteredByID)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.PrintedFlag)
                GetSQL_Insert_WMS_PutAway &= ", " & CStr(.AssignedToID)
                GetSQL_Insert_WMS_PutAway = GetSQL_Insert_WMS_PutAway & " ) "
            End With

        Catch ex As Exception
            ' On an exception, the returned text is an EXEC LogCriticalError statement naming this
            ' method. A caller that executes the result then logs the failure instead of running a
            ' half-built INSERT.
            GetSQL_Insert_WMS_PutAway = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every header column except DateEntered, EnteredByID and
    ''' PrintedFlag. Those three keep their stored values: PrintedFlag changes only through
    ''' UpdatePrintedFlag. The row is matched on the object's ID, so the object must come from a
    ''' load or an insert. LastUpdated is always set to the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_WMS_PutAway = ""
        Try
            With typWMS_PutAway
                GetSQL_Update_WMS_PutAway = " UPDATE [WMS_PutAway] "
                GetSQL_Update_WMS_PutAway = GetSQL_Update_WMS_PutAway & " SET "
                ' PutAwayNo is written back as a literal here. After an insert, the number read
                ' back into the object is the value written.
                GetSQL_Update_WMS_PutAway &= "  [PutAwayNo] = " & typConnection.dbcConnector.Str2SQL(.PutAwayNo)
                GetSQL_Update_WMS_PutAway &= ", [PutAwayDate] = " & typConnection.dbcConnector.Date2SQL(.PutAwayDate)
                GetSQL_Update_WMS_PutAway &= ", [StatusID] = " & CStr(.StatusID)
                GetSQL_Update_WMS_PutAway &= ", [WarehouseID] = " & CStr(.WarehouseID)
                GetSQL_Update_WMS_PutAway &= ", [BinLocationID] = " & CStr(.BinLocationID)
                GetSQL_Update_WMS_PutAway &= ", [PrincipalID] = " & CStr(.PrincipalID)
                GetSQL_Update_WMS_PutAway &= ", [ProductID] = " & CStr(.ProductID)
                GetSQL_Update_WMS_PutAway &= ", [ProductGroupID] = " & CStr(.ProductGroupID)
                GetSQL_Update_WMS_PutAway &= ", [MfgJobID] = " & CStr(.MfgJobID)
                GetSQL_Update_WMS_PutAway &= ", [BatchCardID] = " & CStr(.BatchCardID)
                GetSQL_Update_WMS_PutAway &= ", [StockOrderID] = " & CStr(.StockOrderID)
                GetSQL_Update_WMS_PutAway &= ", [PurchaseOrderID] = " & CStr(.PurchaseOrderID)
                GetSQL_Update_WMS_PutAway &= ", [SystemType] = " & CStr(.SystemType)
                GetSQL_Update_WMS_PutAway &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                GetSQL_Update_WMS_PutAway &= ", [LastUpdated] = getdate() "
                GetSQL_Update_WMS_PutAway &= ", [LastUserID] = " & CStr(.LastUserID)
                GetSQL_Update_WMS_PutAway &= ", [AssignedToID] = " & CStr(.AssignedToID)
                GetSQL_Update_WMS_PutAway = GetSQL_Update_WMS_PutAway & " WHERE "
                GetSQL_Update_WMS_PutAway = GetSQL_Update_WMS_PutAway & " [ID] "
                GetSQL_Update_WMS_PutAway = GetSQL_Update_WMS_PutAway & " = "
                GetSQL_Update_WMS_PutAway = GetSQL_Update_WMS_PutAway & CStr(.ID)
            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the caller receives a logging statement in
            ' place of a broken UPDATE.
            GetSQL_Update_WMS_PutAway = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE of the single header matched by ID. Line and batch-bin rows are not included
    ''' in this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_WMS_PutAway = ""
        Try
            GetSQL_Delete_WMS_PutAway = " DELETE [WMS_PutAway] "
            GetSQL_Delete_WMS_PutAway = GetSQL_Delete_WMS_PutAway & " WHERE "
            GetSQL_Delete_WMS_PutAway = GetSQL_Delete_WMS_PutAway & " [ID] = " & CStr(typWMS_PutAway.ID)
        Catch ex As Exception
            GetSQL_Delete_WMS_PutAway = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the header SELECT. Its column set matches exactly what Populate_WMS_PutAway reads, so
    ''' a column added to one must be added to the other. sCondition is appended as raw text and
    ''' must carry its own keyword and leading space, for example " WHERE [ID] = 5". An empty
    ''' condition selects every header.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PutAway(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_PutAway = ""
        Try
            GetSQL_WMS_PutAway = " SELECT "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & "  [ID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [PutAwayNo] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [PutAwayDate] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [StatusID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [WarehouseID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [BinLocationID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [PrincipalID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [ProductID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [ProductGroupID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [MfgJobID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & " ,[BatchCardID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [StockOrderID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [PurchaseOrderID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [SystemType] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [Instructions] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [LastUpdated] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [LastUserID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [DateEntered] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [EnteredByID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [PrintedFlag] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & ", [AssignedToID] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & " FROM [WMS_PutAway] "
            GetSQL_WMS_PutAway = GetSQL_WMS_PutAway & sCondition
        Catch ex As Exception
            GetSQL_WMS_PutAway = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Loads one header by ID through the clause-based overload. A missing ID yields a blank object
    ''' with ID 0 rather than Nothing.
    ''' </summary>
    Public Shared Function GetWMS_PutAway(ByVal lWMS_PutAwayID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_WMS_PutAway
        GetWMS_PutAway = New cls_WMS_PutAway
        Try
            GetWMS_PutAway = clsPutAway.GetWMS_PutAway(" WHERE [ID] = " & CStr(lWMS_PutAwayID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row. Any further rows
    ''' that match the clause are ignored.
    ''' </summary>
    Public Shared Function GetWMS_PutAway(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_WMS_PutAway
        GetWMS_PutAway = New cls_WMS_PutAway
        Try
            Dim sSQL As String = ""
            sSQL = clsPutAway.GetSQL_WMS_PutAway(typConnection, sSearchClause)
            GetWMS_PutAway = clsPutAway.Populate_WMS_PutAway(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Sets PrintedFlag to the literal 1 for one header, outside any transaction. This is the only
    ''' place in this class that changes the flag after insert, because the UPDATE builder leaves
    ''' the column untouched.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(ByVal lPutawayID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "UPDATE WMS_PutAway SET PrintedFlag = " & CStr(1) & " WHERE ID = " & CStr(lPutawayID)
            UpdatePrintedFlag = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            UpdatePrintedFlag = False

        End Try

    End Function

#Region " EVENTS "

    ''' <summary>
    ''' Raised once per stock row examined by CalculateSuggestedBins, so that a caller can show
    ''' progress and decide whether to set Cancel.
    ''' </summary>
    Public Event ProductProcessed(sender As Object, e As TableProgress)
    ''' <summary>
    ''' Progress payload carrying the total row count, the zero-based index of the row just handled,
    ''' and a text message.
    ''' </summary>
    Public Class TableProgress
        Inherits EventArgs
        ' Properties for the current record
        Public NumRecords As Integer
        ''' <summary>
        ''' Holds the loop index, so the final event for N rows reports N - 1 rather than N.
        ''' </summary>
        Public NumProcessed As Integer
        Public Message As String = ""
        Public Sub New(ByVal iNumRecords As Integer, ByVal iNumprocessed As Integer, ByVal sMessage As String)
            NumRecords = iNumRecords
            NumProcessed = iNumprocessed
            Message = sMessage
        End Sub
    End Class
    ''' <summary>
    ''' The cancel flag shared between the event handler and CalculateSuggestedBins. It is reset to
    ''' False at the start of each run, so setting it before the run has no effect.
    ''' </summary>
    Private _bCancel As Boolean
    Public Property Cancel() As Boolean
        Get
            Return _bCancel
        End Get
        Set(ByVal bCancel As Boolean)
            _bCancel = bCancel
        End Set
    End Property

#End Region

#Region " POPULATE STOCK TO PUTAWAY "

    ''' <summary>
    ''' Fills typPutaway.Lines and typPutaway.BatchBins with suggested rows. It queries stock
    ''' matching the header, loads empty product and batch-bin grid views from their grid SQL
    ''' templates, reshapes packages, allocates bins and totals picked quantities, then copies the
    ''' selected results onto the object. When no stock matches, it returns True with nothing added.
    ''' A query error returns False after reporting.
    ''' </summary>
    Public Shared Function PopulateSuggestedBins(ByVal typPutaway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String
            Dim bUseSelectedProductsOnly As Boolean
            Dim bUseStorageType As Boolean
            Dim typDefaults As New clsDefaultValueVar(typConnection, "BIN_LOCATION")
            Dim objPutaway As New clsPutAway
            ' Both options come from the BIN_LOCATION default values and are compared with the Yes
            ' value, so any other stored value counts as No.
            bUseSelectedProductsOnly = typDefaults.GetValue_DefaultValue("PUTAWAY_USE_SELECTED_PRODUCTS_ONLY") = clsYesNoVar.Yes(typConnection)
            bUseStorageType = typDefaults.GetValue_DefaultValue("SHOW_BINSTORAGETYPE") = clsYesNoVar.Yes(typConnection)
            sSQL = GetPutAwaySQL(typPutaway.SystemType, typConnection, typPutaway, bUseSelectedProductsOnly)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False_
                    Exit Select

                Case TrueFalseErrorType.True_
                    Return True

                Case TrueFalseErrorType.Error_Encountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select
            ' The product grid template is loaded with the placeholder put-away ID -1 and language
            ' 1, while the stock query uses the current language ID.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdStockPutawayProduct'", typConnection).SQL_Statement

            ' The template gives the columns for the product view. The rows that count are added
            ' later by PopulateProductStock from the stock query.
            sSQL = sSQL.Replace("%IsSelected%", CStr(YesNoType.Yes))
            sSQL = sSQL.Replace("%PutAwayID%", CStr(-1))
            sSQL = sSQL.Replace("%LangID%", CStr(1))
            Dim dtvProducts As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvProducts Is Nothing = False AndAlso dtvProducts.Table IsNot Nothing Then
                ' SetDefault is applied to the whole dataset behind the view before rows are
                ' added, so new rows created from the table start from those defaults.
                gcmlFunction.SetDefault(dtvProducts.Table.DataSet, "")

            End If
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdStockPutawayBatchBin'", typConnection).SQL_Statement
            sSQL = sSQL.Replace("%PutAwayID%", CStr(-1))
            sSQL = sSQL.Replace("%LangID%", CStr(1))
            ' The package filter placeholder is emptied because no package list exists yet. Pallet
            ' lines are fetched separately by PopulatePackageLines.
            sSQL = sSQL.Replace("%OtherPackageID%", "")
            Dim dtvBatchBins As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvBatchBins Is Nothing = False AndAlso dtvBatchBins.Table IsNot Nothing Then
                gcmlFunction.SetDefault(dtvBatchBins.Table.DataSet, "")

            End If

            ' The order matters. ProcessPackages adds one batch-bin row per package and marks the
            ' package's stock rows as processed. RemoveExtraPackages then drops packages not on
            ' the stock order. CalculateSuggestedBins copies only unprocessed stock rows into
            ' loose batch bins.
            objPutaway.ProcessPackages(dtsDataset, dtvBatchBins, typConnection)
            RemoveExtraPackages(dtsDataset, dtvBatchBins, typPutaway, typConnection)
            Dim lPalletUOMID As Long
            ' lPalletUOMID starts at 0. CalculateSuggestedBins takes it ByRef, but
            ' PopulateProductStock passes it on ByVal, so the ID found by PopulateBins does not
            ' come back out and each product repeats the lookup.
            objPutaway.CalculateSuggestedBins(typConnection, typPutaway.WarehouseID, typPutaway.BinLocationID, dtsDataset, dtvProducts, dtvBatchBins, typDefaults, lPalletUOMID, bUseStorageType, "PackageID", "PackageID", "PalletLines")

            ' Picked totals are computed only after the bins are assigned, because the allocation
            ' sets the PickedQty values that are summed.
            CalculatePickBalance(dtvProducts, dtvBatchBins, typConnection)
            For x As Integer = 0 To dtvProducts.Count - 1
                ' Only products still flagged as selected become put-away lines, and a line with
                ' ProductID 0 is discarded.
                If gcmlFunction.GetValue(dtvProducts.Item(x).Item("IsSelected").ToString, -1) = YesNoType.Yes Then
                    Dim typPutawayLine As cls_WMS_PutAwayLine = clsPutAwayLine.Populate_WMS_PutAwayLine(dtvProducts, typConnection, x)
                    If typPutawayLine.ProductID > 0 Then
                        typPutaway.Lines.Add(typPutawayLine)

                    End If
                End If

            Next
            ' Reads the second table of the batch-bin dataset, which PopulatePackageLines adds as
            ' the pallet lines.
            Dim dtvPackageLines As New DataView(dtvBatchBins.Table.DataSet.Tables(1))
            ' Earlier steps leave filters on this view (a product filter from
            ' CalculatePickBalance, a package filter from PopulatePackageLines), so it is cleared
            ' before every row is copied.
            dtvBatchBins.RowFilter = ""
            For x As Integer = 0 To dtvBatchBins.Count - 1
                Dim typPutawayBatchBin As cls_WMS_PutAwayBatchBin = clsPutAwayBatchBin.Populate_WMS_PutAwayBatchBin(dtvBatchBins, typConnection, x)
                ' Only rows with a nonzero picked quantity are added to the put-away. The
                ' package-line handling below still runs for every row, whether it was added or
                ' not.
                If typPutawayBatchBin.PickedQty <> 0 Then
                    typPutaway.BatchBins.Add(typPutawayBatchBin)

                End If
                If typPutawayBatchBin.PackageID > 0 Then
                    ' ProcessPackages blanks ProductDesc for packages holding several products, so
                    ' such a row is given ProductID 0 here.
                    If dtvBatchBins.Item(x).Item("ProductDesc").ToString = "" Then
                        typPutawayBatchBin.ProductID = 0
                    End If
                    ' Each package batch bin gets the pallet lines whose PackageID matches its
                    ' own.
                    dtvPackageLines.RowFilter = "PackageID = " & CStr(typPutawayBatchBin.PackageID)
                    For y As Integer = 0 To dtvPackageLines.Count - 1
                        Dim typPackageLine As cls_WMS_PackageLine = clsPackageLine.Populate_WMS_PackageLine(dtvPackageLines, typConnection, y)
                        typPutawayBatchBin.PackageLines.Add(typPackageLine)

                    Next

                Else
                    ' PackageID values of 0 or below are normalised to 0. Split rows created by
                    ' PopulateBins can carry negative package IDs.
                    typPutawayBatchBin.PackageID = 0

                End If

            Next
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes PickedQty onto each product row with ProductID above 0. The value is the picked
    ''' quantity of that product's loose batch-bin rows (PackageID below 1) plus the Quantity of its
    ''' pallet lines, when a second table exists. For example, loose rows picked 10 and 4 plus a
    ''' pallet line of 20 give 34. Packages are counted through their lines, so a mixed pallet is
    ''' split correctly across products.
    ''' </summary>
    Private Shared Sub CalculatePickBalance(ByVal dtvProducts As DataView, ByVal dtvBatches As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim dtvPackages As DataView = Nothing
            If dtvBatches.Table.DataSet.Tables.Count > 1 Then
                dtvPackages = New DataView(dtvBatches.Table.DataSet.Tables(1))

            End If
            For x As Integer = 0 To dtvProducts.Count - 1
                If Val(dtvProducts(x).Item("ProductID").ToString) > 0 Then
                    ' The batch-bin view is left filtered to the last product processed, and the
                    ' caller clears the filter before using the view.
                    dtvBatches.RowFilter = "ProductID = " & dtvProducts(x).Item("ProductID")
                    Dim decTotalQty As Decimal = 0
                    For y As Integer = 0 To dtvBatches.Count - 1
                        If Val(dtvBatches(y).Item("PackageID").ToString) < 1 Then
                            decTotalQty += gcmlFunction.GetValue(dtvBatches(y).Item("PickedQty").ToString, 6)
                        End If
                    Next

                    If dtvPackages Is Nothing = False Then
                        dtvPackages.RowFilter = "ProductID = " & dtvProducts(x).Item("ProductID")
                        For y As Integer = 0 To dtvPackages.Count - 1
                            decTotalQty = decTotalQty + gcmlFunction.GetValue(dtvPackages(y).Item("Quantity").ToString, 6)

                        Next

                    End If
                    dtvProducts(x).Item("PickedQty") = decTotalQty
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Allocates bins for the stock rows in dtsProducts. The first row of each distinct ProductID
    ''' triggers PopulateProductStock, which gathers all later rows for that product, so repeated
    ''' products are skipped. A failure clears both views and returns. Unless cancelled, package
    ''' bins, pallet lines and default bins are then filled in, in that order.
    ''' </summary>
    Public Sub CalculateSuggestedBins(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lWarehouseID As Long, ByVal lBinLocationID As Long, ByVal dtsProducts As DataSet, ByVal dtvProducts As DataView, ByVal dtvBatchBins As DataView, ByVal typBinDefaults As clsDefaultValueVar, ByRef lPalletUOMID As Long, ByVal bUseStorageType As Boolean, ByVal sPalletLineParentField As String, ByVal sPalletLineChildField As String, ByVal sRelationName As String)
        Try
            Dim lProductList As New List(Of Long)
            Dim lProductID As Long
            ' Resetting here means Cancel can only take effect when an event handler sets it
            ' during this run.
            _bCancel = False

            For x As Integer = 0 To dtsProducts.Tables(0).Rows.Count - 1
                lProductID = CType(dtsProducts.Tables(0).Rows(x).Item("ProductID"), Long)
                ' Because a product's first occurrence has the lowest index, the forward scan in
                ' PopulateBatchBinDetails starting from x covers all of that product's rows.
                If lProductList.Contains(lProductID) = False Then
                    If PopulateProductStock(dtsProducts, lBinLocationID, x, dtvProducts, dtvBatchBins, typConnection, typBinDefaults, lPalletUOMID, bUseStorageType, lWarehouseID) = False Then
                        ' Clearing and accepting both tables leaves the caller with empty views,
                        ' so a partial allocation is never returned after a failure.
                        dtvBatchBins.Table.Clear()
                        dtvBatchBins.Table.AcceptChanges()
                        dtvProducts.Table.Clear()
                        dtvProducts.Table.AcceptChanges()
                        Return
                    Else
                        lProductList.Add(lProductID)

                    End If

                End If
                ' RaiseEvent calls handlers synchronously, so a handler that sets Cancel stops the
                ' loop right after the current row.
                RaiseEvent ProductProcessed(Me, New TableProgress(dtsProducts.Tables(0).Rows.Count, x, "Processing ... "))
                If _bCancel = True Then
                    Exit For
                End If
            Next
            ' After a cancel, the rows gathered so far stay in the views, but no package bins,
            ' pallet lines or default bins are added.
            If _bCancel = False Then
                ' Package rows with ProductID 0 (mixed packages) get their bins here, because
                ' PopulateBins handled only rows filtered by a product ID.
                Me.PopulateAllPackageBins(dtvBatchBins, lWarehouseID, typConnection)
                ' A failure here also clears both tables, matching the failure handling inside the
                ' loop.
                If Me.PopulatePackageLines(dtvBatchBins, typConnection, sPalletLineParentField, sPalletLineChildField, sRelationName) = False Then
                    dtvBatchBins.Table.Clear()
                    dtvBatchBins.Table.AcceptChanges()
                    dtvProducts.Table.Clear()
                    dtvProducts.Table.AcceptChanges()
                    Return
                End If
                ' Runs last and fills in the header's bin for rows still without one. It iterates
                ' the view as PopulatePackageLines left it, filtered to PackageID > 0.
                PopulateDefaultBins(dtvBatchBins, lBinLocationID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the stock query from the grdStockPutAwayGet grid template by replacing its
    ''' placeholders. These are the principal, product group and product filters, the stock-level
    ''' CASE branches, the source-document joins, the batch-card columns and the selected flag. The
    ''' template's Order_By is appended at the end. On error it reports and returns an empty string.
    ''' </summary>
    Public Shared Function GetPutAwaySQL(ByVal eSystemType As e_SystemType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typPutaway As cls_WMS_PutAway, ByVal bUseSelectedProductsOnly As Boolean) As String
        Try
            Dim sSQL As New StringBuilder
            Dim sWhere As String = ""
            Dim sSOHJoin As String = ""
            Dim sBatchCardFields As String = ""
            Dim sInnerJoins As String = ""
            Dim sPackageInnerJoin As String = ""
            Dim typSQL As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE [Name] = 'grdStockPutAwayGet'", typConnection)
            Dim lPrincipalID As Long
            ' For WMS, the principal filter applies only when the header has a principal, and
            ' %PrincipalID% then receives 0. For other system types, both use the principal
            ' returned by GetIMS_PrincipalID.
            If eSystemType = e_SystemType.WMS Then
                If typPutaway.PrincipalID > 0 Then
                    sWhere = sWhere & " AND PrincipalID = " & CStr(typPutaway.PrincipalID)
                End If
                lPrincipalID = typPutaway.PrincipalID
            Else
                sWhere = sWhere & " AND PrincipalID = " & CStr(WMS_CommonFunction.GetIMS_PrincipalID(eSystemType, typConnection))
                lPrincipalID = WMS_CommonFunction.GetIMS_PrincipalID(eSystemType, typConnection)
            End If
            If typPutaway.ProductGroupID > 0 Then
                sWhere = sWhere & " AND ProductGroupID = " & CStr(typPutaway.ProductGroupID)
            End If
            If typPutaway.ProductID > 0 Then
                sWhere = sWhere & " AND ProductID = " & CStr(typPutaway.ProductID)
            End If
            ' Placeholder columns keep the template's column list the same when no batch card is
            ' involved: an empty MixName and an IssueNo of 0.
            sBatchCardFields = ", '' AS MixName " & vbNewLine
            sBatchCardFields = sBatchCardFields & ", 0 AS IssueNo " & vbNewLine
            ' The job fragment adds a CASE branch: if the job's picked minus used quantity is
            ' below the bin's free stock (SOH minus reserved), that remainder is used, floored at
            ' 0. For example, picked 10 and used 4 against free stock 20 yields 6, while picked 3
            ' and used 5 yields 0.
            If typPutaway.MfgJobID > 0 Then
                sSOHJoin = " WHEN MFG_JobPartsUsed.PickedQty - MFG_JobPartsUsed.UsedQty < "
                sSOHJoin = sSOHJoin & " (WMS_ProdWHBatchBin.SOHQty - WMS_ProdWHBatchBin.ReservedQty) THEN" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "CASE WHEN MFG_JobPartsUsed.PickedQty - MFG_JobPartsUsed.UsedQty < 0 THEN" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & vbTab & "0" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "ELSE" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & vbTab & "MFG_JobPartsUsed.PickedQty - MFG_JobPartsUsed.UsedQty" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "END " & vbNewLine

            End If
            ' This assignment replaces, rather than appends to, any job fragment built above, so
            ' when both IDs are set only the batch-card branch and its columns remain.
            If typPutaway.BatchCardID > 0 Then
                sSOHJoin = " WHEN VALLATRO_BatchCardPartsUsed.PickedQty - VALLATRO_BatchCardPartsUsed.UsedQty < "
                sSOHJoin = sSOHJoin & " (WMS_ProdWHBatchBin.SOHQty - WMS_ProdWHBatchBin.ReservedQty) THEN" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "CASE WHEN VALLATRO_BatchCardPartsUsed.PickedQty - VALLATRO_BatchCardPartsUsed.UsedQty < 0 THEN" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & vbTab & "0" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "ELSE" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & vbTab & "VALLATRO_BatchCardPartsUsed.PickedQty - VALLATRO_BatchCardPartsUsed.UsedQty" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "END " & vbNewLine
                sBatchCardFields = ", VALLATRO_BatchCardPartsUsed.MixName " & vbNewLine
                sBatchCardFields = sBatchCardFields & ", VALLATRO_BatchCardPartsUsed.IssueNo " & vbNewLine

            End If
            ' The stock-order branch is appended, and it takes the received quantity when that
            ' does not exceed the bin's free stock.
            If typPutaway.StockOrderID > 0 Then
                sSOHJoin = sSOHJoin & "WHEN OrderBatchDetail.SOHQtyReceived <= (WMS_ProdWHBatchBin.SOHQty - WMS_ProdWHBatchBin.ReservedQty) THEN" & vbNewLine
                sSOHJoin = sSOHJoin & vbTab & "OrderBatchDetail.SOHQtyReceived" & vbNewLine

            End If
            ' GetInnerJoin also fills sPackageInnerJoin ByRef. The value stays empty unless the
            ' header references a stock order.
            sInnerJoins = GetInnerJoin(typPutaway, typConnection, sPackageInnerJoin)
            sSQL.Append(typSQL.SQL_Statement)

            ' StringBuilder.Replace replaces every occurrence of a placeholder, and a placeholder
            ' missing from the template is simply left alone.
            sSQL.Replace("%JoinStockLevels%", sSOHJoin)
            sSQL.Replace("%WarehouseID%", CStr(typPutaway.WarehouseID))
            sSQL.Replace("%BinLocationID%", CStr(typPutaway.BinLocationID))
            sSQL.Replace("%PrincipalID%", CStr(lPrincipalID))
            sSQL.Replace("%WarehouseID%", CStr(typPutaway.WarehouseID))
            sSQL.Replace("%InnerJoins%", sInnerJoins)
            sSQL.Replace("%BatchCardFields%", sBatchCardFields)
            sSQL.Replace("%Generate_Where%", sWhere)
            sSQL.Replace("%PackageInnerJoin%", sPackageInnerJoin)
            sSQL.Replace("%LangID%", CStr(sysInfo.CurrentLanguageID))
            ' With "selected products only" on, rows arrive with IsSelected = No, and
            ' PopulateProductStock builds batch bins only for rows flagged Yes. With the option
            ' off, every row starts selected.
            If bUseSelectedProductsOnly = True Then
                sSQL.Replace("%IsSelected%", CStr(YesNoType.No))
            Else
                sSQL.Replace("%IsSelected%", CStr(YesNoType.Yes))
            End If
            sSQL.Append(" ORDER BY " & typSQL.Order_By)
            Return sSQL.ToString()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the INNER JOIN text that ties WMS_ProdWHBatchBin rows to the header's source
    ''' document: manufacturing job parts, batch-card parts, stock-order received batches or
    ''' purchase-order batches. Every join matches on product, serial/batch, grade and both dates.
    ''' sPackageInnerJoin is set for stock orders only.
    ''' </summary>
    Private Shared Function GetInnerJoin(ByVal typPutaway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef sPackageInnerJoin As String) As String
        Try
            Dim sSql As New StringBuilder
            If typPutaway.MfgJobID > 0 Then
                sSql.AppendLine(" INNER JOIN MFG_JobPartsUsed ON MFG_JobPartsUsed.JobID = " & CStr(typPutaway.MfgJobID))
                sSql.AppendLine(" AND MFG_JobPartsUsed.ProductID = WMS_ProdWHBatchBin.ProductID ")
                sSql.AppendLine(" AND MFG_JobPartsUsed.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch ")
                sSql.AppendLine(" AND MFG_JobPartsUsed.GradeID = WMS_ProdWHBatchBin.GradeID ")
                ' The date conditions treat two NULLs as equal, so batches without a use-by or
                ' manufacturing date still match.
                sSql.AppendLine(" AND (MFG_JobPartsUsed.UseByDate = WMS_ProdwHBatchBin.UseByDate ")
                sSql.AppendLine("      OR (MFG_JobPartsUsed.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) ")
                sSql.AppendLine(" AND (MFG_JobPartsUsed.MfgDate = WMS_ProdwHBatchBin.MfgDate ")
                sSql.AppendLine("      OR (MFG_JobPartsUsed.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) ")
                ' Job and batch-card stock is restricted to batch-bin rows with PrincipalID -1 in
                ' the header's warehouse.
                sSql.AppendLine(" AND WMS_ProdWHBatchBin.PrincipalID = -1 AND WMS_ProdWHBatchBin.WarehouseID = " & CStr(typPutaway.WarehouseID))
            End If
            If typPutaway.BatchCardID > 0 Then
                sSql.AppendLine(" INNER JOIN VALLATRO_BatchCardPartsUsed ON VALLATRO_BatchCardPartsUsed.BatchCardID = " & CStr(typPutaway.BatchCardID))
                sSql.AppendLine(" AND VALLATRO_BatchCardPartsUsed.ProductID = WMS_ProdWHBatchBin.ProductID ")
                sSql.AppendLine(" AND VALLATRO_BatchCardPartsUsed.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch ")
                sSql.AppendLine(" AND VALLATRO_BatchCardPartsUsed.GradeID = WMS_ProdWHBatchBin.GradeID ")
                sSql.AppendLine(" AND (VALLATRO_BatchCardPartsUsed.UseByDate = WMS_ProdwHBatchBin.UseByDate ")
                sSql.AppendLine("      OR (VALLATRO_BatchCardPartsUsed.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) ")
                sSql.AppendLine(" AND (VALLATRO_BatchCardPartsUsed.MfgDate = WMS_ProdwHBatchBin.MfgDate ")
                sSql.AppendLine("      OR (VALLATRO_BatchCardPartsUsed.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) ")
                sSql.AppendLine(" AND WMS_ProdWHBatchBin.PrincipalID = -1 AND WMS_ProdWHBatchBin.WarehouseID = " & CStr(typPutaway.WarehouseID))
            End If

            If typPutaway.StockOrderID > 0 Then
                sSql.AppendLine("INNER JOIN (")
                ' Received quantities are summed per bin, batch, grade, dates, stock notes and
                ' product, so that several order lines for the same batch collapse into one row.
                ' For example, details of 5 and 7 in one bin become 12. This summed SOHQtyReceived
                ' is what the stock-order CASE branch compares against free stock.
                sSql.AppendLine(" SELECT SUM(OrderBatchDetail.SOHQtyReceived) AS SOHQtyReceived")
                sSql.AppendLine(", OrderBatchDetail.BinLocationID ")
                sSql.AppendLine(", OrderBatchDetail.SerialBatch ")
                sSql.AppendLine(", OrderBatchDetail.GradeID ")
                sSql.AppendLine(", OrderBatchDetail.UseByDate ")
                sSql.AppendLine(", OrderBatchDetail.MfgDate ")
                sSql.AppendLine(", OrderBatchDetail.StockNotesID ")
                sSql.AppendLine(", OrderLine.ProductID ")
                sSql.AppendLine("   FROM StockOrderLine AS OrderLine ")
                sSql.AppendLine("   INNER JOIN StockOrderBatchDetail AS OrderBatchDetail ON OrderBatchDetail.StockOrderLineID = OrderLine.ID")
                sSql.AppendLine("   WHERE OrderLine.StockOrderID = " & CStr(typPutaway.StockOrderID))
                sSql.AppendLine(" GROUP BY OrderBatchDetail.BinLocationID, OrderBatchDetail.SerialBatch, OrderBatchDetail.GradeID")
                sSql.AppendLine(", OrderBatchDetail.UseByDate, OrderBatchDetail.MfgDate, OrderBatchDetail.StockNotesID, OrderLine.ProductID")
                sSql.AppendLine(" ) AS OrderBatchDetail ON OrderBatchDetail.ProductID = WMS_ProdWHBatchBin.ProductID ")
                sSql.AppendLine(" AND OrderBatchDetail.BinLocationID = WMS_ProdWHBatchBin.BinLocationID ")
                sSql.AppendLine(" AND OrderBatchDetail.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch ")
                sSql.AppendLine(" AND OrderBatchDetail.GradeID = WMS_ProdWHBatchBin.GradeID ")
                ' ISNULL with the same date on both sides makes missing dates compare equal,
                ' because a NULL never equals NULL in SQL.
                sSql.AppendLine(" AND ISNULL(OrderBatchDetail.UseByDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') ")
                sSql.AppendLine(" AND ISNULL(OrderBatchDetail.MfgDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.MfgDate, '1900-01-01') ")
                sSql.AppendLine(" AND OrderBatchDetail.StockNotesID = WMS_ProdWHBatchBin.StockNotesID ")
                ' Package rows are limited to packages recorded against this stock order.
                sPackageInnerJoin = "INNER JOIN StockOrderPackage on StockOrderPackage.PackageID = WMS_Package.ID and StockOrderPackage.StockOrderID = " & CStr(typPutaway.StockOrderID)

            End If
            ' The purchase-order join is added for any nonzero ID, unlike the other sources, which
            ' require a value above 0.
            If typPutaway.PurchaseOrderID <> 0 Then
                sSql.AppendLine("INNER JOIN PurchaseOrderLine AS OrderLine ON OrderLine.PurchaseOrderID = " & CStr(typPutaway.PurchaseOrderID))
                sSql.AppendLine(" AND OrderLine.ProductID = WMS_ProdWHBatchBin.ProductID  ")
                sSql.AppendLine("INNER JOIN PurchaseOrderBatchDetail AS OrderBatchDetail ON OrderBatchDetail.PurchaseOrderLineID = OrderLine.ID ")
                sSql.AppendLine(" AND OrderBatchDetail.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch ")
                sSql.AppendLine(" AND OrderBatchDetail.GradeID = WMS_ProdWHBatchBin.GradeID ")
                sSql.AppendLine(" AND ISNULL(OrderBatchDetail.UseByDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') ")
                sSql.AppendLine(" AND ISNULL(OrderBatchDetail.MfgDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.MfgDate, '1900-01-01') ")
                sSql.AppendLine(" AND OrderBatchDetail.BinLocationID = WMS_ProdWHBatchBin.BinLocationID ")
            End If
            Return sSql.ToString()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' For stock-order put-aways only, removes packages that are not recorded in StockOrderPackage
    ''' for the order. Each removed package loses both its stock rows and its package row in the
    ''' batch-bin view, and the remaining stock is then trimmed toward the document quantity.
    ''' </summary>
    Public Shared Sub RemoveExtraPackages(ByVal dtsStock As DataSet, ByVal dtvBatchBins As DataView, ByVal typPutaway As cls_WMS_PutAway, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim lPackageList As New List(Of Long)
            Dim lstDeletedRows As New List(Of DataRow)
            If typPutaway.StockOrderID > 0 Then
                Dim dtsOrderPackages As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM StockOrderPackage WHERE StockOrderID = " & CStr(typPutaway.StockOrderID))
                For Each drExistingPackage As DataRow In dtsOrderPackages.Tables(0).Rows
                    lPackageList.Add(CType(drExistingPackage.Item("PackageID"), Long))
                Next
                For Each drNewPackage As DataRow In dtsStock.Tables(0).Rows
                    ' Only packaged rows (PackageID > 0) are tested. Loose stock rows are never
                    ' removed here.
                    If drNewPackage.Item("PackageID") > 0 AndAlso lPackageList.Contains(CType(drNewPackage.Item("PackageID"), Long)) = False Then
                        lstDeletedRows.Add(drNewPackage)
                    End If
                Next
                ' Rows are collected first and deleted afterwards, so the Rows collection is not
                ' changed while it is being enumerated.
                For Each drDeleted As DataRow In lstDeletedRows
                    dtvBatchBins.RowFilter = "PackageID = " & drDeleted.Item("PackageID")

                    ' The view's default row-state filter hides deleted rows, so Delete(0) shrinks
                    ' Count by one each time until no row for the package remains.
                    Do While dtvBatchBins.Count > 0
                        dtvBatchBins.Delete(0)
                    Loop
                    drDeleted.Delete()
                Next
                ' AcceptChanges removes the deleted rows for good before the quantities are
                ' recalculated.
                dtsStock.AcceptChanges()
                dtvBatchBins.RowFilter = ""
                dtvBatchBins.Table.AcceptChanges()
                ReduceStckToDocumentQty(dtsStock, typConnection)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Reduces loose stock rows when the stock total exceeds the document quantity. It returns
    ''' early when the DocumentQty column is absent or the first row's DocumentQty is NULL. An empty
    ''' table makes Rows(0) throw, which lands in the Catch.
    ''' </summary>
    Private Shared Sub ReduceStckToDocumentQty(ByVal dtsProducts As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            If dtsProducts.Tables(0).Columns.Contains("DocumentQty") = False OrElse IsDBNull(dtsProducts.Tables(0).Rows(0).Item("DocumentQty")) = True Then
                Return
            End If

            Dim decDocumentQty As Decimal = CType(dtsProducts.Tables(0).Rows(0).Item("DocumentQty"), Decimal)
            Dim decPackageQty As Decimal
            Dim decRequiredQty As Decimal = 0
            Dim decDocumentTotalQty As Decimal = 0
            Dim lProdWHBatchBinID As Long
            Dim lstDeletedRows As New List(Of DataRow)
            For Each drStock As DataRow In dtsProducts.Tables(0).Rows
                ' decRequiredQty sums StockQty over all rows, and decPackageQty sums StockQty over
                ' packaged rows only.
                decRequiredQty = CType(decRequiredQty + drStock.Item("StockQty"), Decimal)
                ' DocumentQty is added once per run of consecutive rows sharing a
                ' ProdWHBatchBinID, so the rows must be grouped by that ID to avoid counting a bin
                ' twice. Because the tracker starts at 0, the first row is always counted unless
                ' its own ID is 0.
                If lProdWHBatchBinID <> drStock.Item("ProdWHBatchBinID") Then
                    decDocumentTotalQty = CType(decDocumentTotalQty + drStock.Item("DocumentQty"), Decimal)

                End If
                If drStock.Item("PackageID") > 0 Then
                    decPackageQty = CType(decPackageQty + drStock.Item("StockQty"), Decimal)

                End If
                lProdWHBatchBinID = CType(drStock.Item("ProdWHBatchBinID"), Long)
            Next
            ' Nothing is changed when stock does not exceed the document total.
            If decRequiredQty > decDocumentTotalQty Then
                Dim bNoLoosePieces As Boolean
                ' When all stock is packaged, or the packages alone cover the document total,
                ' every loose row is removed.
                If decRequiredQty - decPackageQty = 0 Or decPackageQty >= decDocumentTotalQty Then
                    bNoLoosePieces = True

                End If
                ' Otherwise, loose rows are consumed in order against decTempQty. A row no larger
                ' than the counter is removed, and the first larger row is reduced by the counter,
                ' which then drops to 0. For example, loose rows of 30 and 20, a package of 10 and
                ' a document total of 40 give a counter of 10, so the first row becomes 20.
                Dim decTempQty As Decimal = decRequiredQty - decDocumentTotalQty - decPackageQty
                For Each drStock As DataRow In dtsProducts.Tables(0).Rows
                    If drStock.Item("PackageID") = 0 Then
                        If bNoLoosePieces = True OrElse drStock.Item("StockQty") <= decTempQty Then
                            lstDeletedRows.Add(drStock)
                            decTempQty = CType(decTempQty - drStock.Item("StockQty"), Decimal)

                        Else
                            With drStock
                                .Item("StockQty") = .Item("StockQty") - decTempQty

                            End With
                            decTempQty = 0

                        End If

                    End If

                Next
                ' Deletions are collected and applied after the loop, and AcceptChanges then
                ' removes the rows from the table.
                For Each drStock As DataRow In lstDeletedRows
                    drStock.Delete()

                Next
                dtsProducts.AcceptChanges()

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Assigns bins to mixed-product package rows (PackageID &gt; 0 with ProductID 0) in the
    ''' batch-bin view. Each such row takes the first bin returned by GetPackagePutAwayBins where
    ''' LocationProducts is empty, and its full StockQty becomes the picked quantity. When no bin is
    ''' found, the row stays unassigned for PopulateDefaultBins.
    ''' </summary>
    Private Sub PopulateAllPackageBins(ByVal dtvBatchBins As DataView, ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sSql As String = ""
            Dim dtsDataset As DataSet
            Dim lPackageID As Long
            Dim lPrincipalID As Long
            For x As Integer = 0 To dtvBatchBins.Count - 1
                With dtvBatchBins.Item(x)
                    ' Val treats NULL or blank values as 0, so rows without a product count as
                    ' mixed packages.
                    If Val(.Item("PackageID").ToString) > 0 And Val(.Item("ProductID").ToString) = 0 Then
                        lPackageID = CType(dtvBatchBins(x).Item("PackageID"), Long)
                        lPrincipalID = CType(dtvBatchBins(x).Item("PrincipalID"), Long)
                        sSql = "SELECT TOP 1 Bins.* "
                        sSql = sSql & " FROM dbo.GetPackagePutAwayBins(" & CStr(lPackageID) & ", " & CStr(lWarehouseID) & ", " & CStr(lPrincipalID) & ", 1, "
                        sSql = sSql & CStr(sysInfo.CurrentLanguageID) & " ) AS Bins"
                        sSql = sSql & " WHERE LocationProducts = '' "
                        dtsDataset = typConnection.dbcConnector.GetDataSet(sSql)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                            Case TrueFalseErrorType.False_
                                .Item("BinLocationCode") = dtsDataset.Tables(0).Rows(0).Item("BinLocationCode")
                                .Item("BinLocationID") = dtsDataset.Tables(0).Rows(0).Item("BinLocationID")
                                .Item("PickedQty") = .Item("StockQty")

                            Case TrueFalseErrorType.Error_Encountered
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                        End Select

                    End If

                End With

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Fetches the pallet lines for every package present in the batch-bin view and adds them to
    ''' the view's dataset as Table1. It then relates them to Table through the given parent and
    ''' child columns under sRelationName, without constraints, so lines without a matching parent
    ''' are allowed. It returns False only on a query error or exception.
    ''' </summary>
    Private Function PopulatePackageLines(ByVal dtvBins As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sPalletLineParentField As String, ByVal sPalletLineChildField As String, ByVal sRelationName As String) As Boolean
        Try
            Dim lPackageList As New List(Of Long)
            Dim whereStmt As String = ""
            Dim typSQL As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdStockPutawayPalletLines'", typConnection)
            Dim sSQL As New System.Text.StringBuilder(typSQL.SQL_Statement)
            Dim dtsPalletLines As DataSet
            Dim dtsStock As DataSet = dtvBins.Table.DataSet
            ' This filter stays on the view after return, so anything that next iterates the same
            ' view sees only package rows.
            dtvBins.RowFilter = "PackageID > 0 "
            For x As Integer = 0 To dtvBins.Count - 1
                If lPackageList.Contains(CType(dtvBins(x).Item("PackageID"), Long)) = False Then
                    ' The ID list is built as ", id1, id2" with a leading comma, so the template's
                    ' %OtherPackageID% slot must expect text that starts with a comma. With no
                    ' packages, it is replaced by an empty string.
                    whereStmt = whereStmt & (", " & dtvBins.Item(x).Item("PackageID"))
                    lPackageList.Add(CType(dtvBins(x).Item("PackageID"), Long))

                End If

            Next
            sSQL.Replace("%PutAwayID%", CStr(0))
            sSQL.Replace("%OtherPackageID%", whereStmt)
            sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))
            dtsPalletLines = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            ' Only the error state stops the method. An empty result still goes on to add the
            ' table.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPalletLines)
                Case TrueFalseErrorType.Error_Encountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select
            ' A DataTable can belong to only one DataSet, so it is renamed and removed from the
            ' query's dataset before it is added to the stock dataset.
            dtsPalletLines.Tables(0).TableName = "Table1"
            Dim dtbPalletLines As DataTable = dtsPalletLines.Tables(0)
            dtsPalletLines.Tables.Remove(dtbPalletLines)
            dtsStock.Tables.Add(dtbPalletLines)

            With dtsStock.Tables
                ' The relation is added only when both tables and both key columns exist.
                ' Otherwise the pallet lines are added without a link.
                If .Contains("Table") = True AndAlso .Item("Table").Columns.Contains(sPalletLineParentField) = True AndAlso .Contains("Table1") Then
                    If .Item("Table1").Columns.Contains(sPalletLineChildField) = True Then
                        Dim dtcMasterKey As DataColumn = .Item("Table").Columns(sPalletLineParentField)
                        Dim dtcForeignKey As DataColumn = .Item("Table1").Columns(sPalletLineChildField)
                        dtsStock.Relations.Add(sRelationName, dtcMasterKey, dtcForeignKey, False)

                    End If

                End If

            End With
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Creates one product row from stock row iRow, copying only the columns the product table also
    ''' has. A selected product has its batch-bin rows built and its total StockQty gathered across
    ''' all its rows. An unselected product takes just this row's StockQty and gets no batch-bin
    ''' rows. PopulateBins then allocates bins for the product, and the batch-bin filter is cleared.
    ''' </summary>
    Private Function PopulateProductStock(ByVal dtsStockLevel As DataSet, ByVal lBinLocationID As Long, ByVal iRow As Integer, ByVal dtvProducts As DataView, ByVal dtvBatchBins As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typBinDefaults As clsDefaultValueVar, ByVal lPalletUOMID As Long, ByVal bUseStorageType As Boolean, ByVal lWarehouseID As Long) As Boolean
        Try
            Dim bResult As Boolean = True
            Dim decBatchQty As Decimal
            Dim dtrRow As DataRow
            dtrRow = dtvProducts.Table.NewRow
            For y As Integer = 0 To dtsStockLevel.Tables(0).Columns.Count - 1
                With dtsStockLevel.Tables(0)
                    If dtvProducts.Table.Columns.Contains(.Columns.Item(y).ColumnName) = True Then
                        dtrRow.Item(.Columns.Item(y).ColumnName) = .Rows(iRow).Item(y)

                    End If

                End With

            Next
            ' IsSelected is compared with YesNoType.Yes. Any other value, including No from
            ' GetPutAwaySQL, takes the unselected path.
            If dtsStockLevel.Tables(0).Rows(iRow).Item("IsSelected") = YesNoType.Yes Then
                bResult = PopulateBatchBinDetails(dtsStockLevel, iRow, dtvBatchBins, decBatchQty, typConnection)
            Else
                decBatchQty = CType(dtsStockLevel.Tables(0).Rows(iRow).Item("StockQty"), Decimal)

            End If
            If bResult = False Then
                Return False

            End If
            ' StockQty is set after the column copy so it holds the total rather than the first
            ' row's quantity.
            dtrRow.Item("StockQty") = decBatchQty
            dtvProducts.Table.Rows.Add(dtrRow)
            ' Changes are accepted on both tables before PopulateBins, which filters and indexes
            ' the batch-bin rows just added.
            dtvProducts.Table.AcceptChanges()
            dtvBatchBins.Table.AcceptChanges()
            PopulateBins(CType(dtrRow.Item("ProductID"), Long), lBinLocationID, dtvBatchBins, typBinDefaults, typConnection, lPalletUOMID, bUseStorageType, lWarehouseID)

            dtvBatchBins.RowFilter = ""
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Scans the stock rows from iRow to the end for lProductID, or for row iRow's product when
    ''' lProductID is 0. Every match adds its StockQty to decTotalQty, which accumulates onto the
    ''' caller's value. Only rows not marked IsProcessed, meaning rows not taken by a package,
    ''' become new batch-bin rows. For example, matches of 5 and 3, where the 3 belongs to a
    ''' package, add 8 and one row.
    ''' </summary>
    Public Function PopulateBatchBinDetails(ByVal dtsStockLevel As DataSet, ByVal iRow As Integer, ByVal dtvBatchBins As DataView, ByRef decTotalQty As Decimal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lProductID As Long = 0) As Boolean
        Try
            Dim drNewRow As DataRow
            If lProductID = 0 Then
                lProductID = CType(dtsStockLevel.Tables(0).Rows(iRow).Item("ProductID"), Long)

            End If
            For x As Integer = iRow To dtsStockLevel.Tables(0).Rows.Count - 1
                If dtsStockLevel.Tables(0).Rows(x).Item("ProductID") = lProductID Then
                    decTotalQty = CType(decTotalQty + dtsStockLevel.Tables(0).Rows(x).Item("StockQty"), Decimal)

                    ' ProcessPackages marks package stock rows as processed, so they are not
                    ' duplicated as loose batch bins.
                    If Val(dtsStockLevel.Tables(0).Rows(x).Item("IsProcessed").ToString) = 0 Then
                        drNewRow = dtvBatchBins.Table.NewRow
                        With dtsStockLevel.Tables(0)
                            For y As Integer = 0 To dtsStockLevel.Tables(0).Columns.Count - 1
                                ' PackageID is not copied, so each new loose row keeps the table's
                                ' default for that column.
                                If dtvBatchBins.Table.Columns.Contains(.Columns.Item(y).ColumnName) = True AndAlso .Columns.Item(y).ColumnName <> "PackageID" Then
                                    drNewRow.Item(.Columns.Item(y).ColumnName) = .Rows(x).Item(y)

                                End If

                            Next

                        End With
                        dtvBatchBins.Table.Rows.Add(drNewRow)

                    End If

                End If

            Next
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Allocates bins to one product's batch-bin rows. It requests ranked candidate bins, splits
    ''' loose stock into pallet-sized portions, and in exclusivity mode tracks in memory how much
    ''' each candidate bin has taken. When the bins run out, any remainder goes into a copied row
    ''' without a bin.
    ''' </summary>
    Public Sub PopulateBins(ByVal lProductID As Long, ByVal lBinLocationID As Long, ByVal dtvBatchBins As DataView, ByVal typBinDefaults As clsDefaultValueVar, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef lPalletUOMID As Long, ByVal bUseStorageType As Boolean, ByVal lWarehouseID As Long)
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim decStockQty As Decimal
            Dim iBinCount As Integer
            Dim typAltUOM As cls_ProdAltUOM
            Dim lPrincipalID As Long
            Dim lRowIndex As Integer
            Dim lstDataRowView As New List(Of DataRowView)
            Dim drLoose As DataRow
            Dim sExcludeBins As String = ""
            Dim decRemainingStockQty As Decimal = 0
            Dim decQtyUsedNow As Decimal = 0
            Dim decCapacityAvailableAsQty As Decimal
            Dim iBinIndex As Integer = 0
            Dim bFoundBin As Boolean = False
            Dim bPackageLine As Boolean = False
            Dim bCheckBinExclusivity As Boolean = True
            Dim iOverLoadBinCount As Integer
            Dim typProdUOM As cls_ProdAltUOM
            Dim bUseProdWHDefaultBinOnly As Boolean
            Dim bDoNotSplitPalletByPalletQty As Boolean
            bUseProdWHDefaultBinOnly = False
            bDoNotSplitPalletByPalletQty = False
            ' Using only the product-warehouse default bin turns off the exclusivity check, which
            ' changes both the candidate query and the walk through the candidates.
            If typBinDefaults.GetValue_DefaultValue("USE_PROD_WH_DEFAULT_BIN_ONLY") = clsYesNoVar.Yes(typConnection) Then
                bUseProdWHDefaultBinOnly = True
            End If
            bDoNotSplitPalletByPalletQty = clsClientPreferences.GetClientPrefYesNo("DO_NOT_SPLIT_PUTAWAY_BY_PALLET_QT", typConnection) = YesNoType.Yes
            If bUseProdWHDefaultBinOnly = True Then
                bCheckBinExclusivity = False
            End If
            ' The filter limits the view to this product. lstDataRowView captures those rows
            ' before any split rows are added, so the loop below handles only the original rows.
            dtvBatchBins.RowFilter = "ProductID = " & CStr(lProductID)
            ' The pallet unit is found in two steps: the UOM_TYPE parameter for the pallet enum
            ' gives a type ID, which then finds the UNIT_OF_MEASURE parameter.
            If lPalletUOMID = 0 Then
                Dim lUOMTypeID As Long = CLng(typConnection.prmParameters.GetParamID("UOM_TYPE", SearchParam_Types.Prompt, CStr(eUOMType.Pallet)))
                lPalletUOMID = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.Prompt, CStr(lUOMTypeID)))

            End If
            ' The exclusion list covers every row in the whole table, not just this product's
            ' rows, so bins already given to earlier products are avoided.
            sExcludeBins = GetUsedBinList(dtvBatchBins, lBinLocationID, typConnection)
            typAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lPalletUOMID)
            typProdUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(lProductID, typConnection)
            For x As Integer = 0 To dtvBatchBins.Count - 1
                ' Loose rows with a pallet conversion need one bin per pallet: StockQty 250 with
                ' ConversionQty 100 gives Ceiling(2.5) = 3. Package rows, and all rows when
                ' splitting is disabled, count as 1.
                If typAltUOM.ID > 0 And Val(dtvBatchBins.Item(x).Item("PackageID").ToString) <= 0 And bDoNotSplitPalletByPalletQty = False Then
                    iBinCount += Math.Ceiling(dtvBatchBins(x).Item("StockQty") / typAltUOM.ConversionQty)

                Else 'Just add one bin location for this batch bin as it goes into pallets and the qtys are not under 1
                    iBinCount += 1

                End If
                lstDataRowView.Add(dtvBatchBins(x))
                ' The principal used in the bin query is taken from the last row in the filtered
                ' view.
                lPrincipalID = CType(dtvBatchBins(x).Item("PrincipalID"), Long)
            Next
            'this is for the situation where the search is just for pallet bins or just for cspa bins.
            If bUseStorageType = True Then
                ' With storage types on, a product whose warehouse storage type is Pallet returns
                ' here, and its rows are left without bins.
                If clsProductWarehouse.GetWMS_ProdWH(lWarehouseID, lPrincipalID, lProductID, typConnection).BinStorageType = BinStorageType.Pallet Then
                    Return
                End If
            End If

            ' In exclusivity mode, 1000 times the needed count of candidates is requested, because
            ' the walk skips any candidate marked full.
            iOverLoadBinCount = iBinCount
            If bCheckBinExclusivity = True Then
                iOverLoadBinCount = iBinCount * 1000

            End If
            Dim sbSql As New System.Text.StringBuilder
            ' The _ExcludeUsed function is used when the database defines it under any of the
            ' listed function types. Otherwise the base function is used, and the exclusion and
            ' empty-LocationProducts filters are applied in SQL only when exclusivity is off.
            sbSql.AppendLine(" IF EXISTS(SELECT * FROM sys.objects ")
            sbSql.AppendLine("   WHERE object_id = OBJECT_ID(N'[dbo].[GetProductPutAwayBins_ExcludeUsed]') ")
            sbSql.AppendLine("   AND type IN ( N'FN', N'IF', N'TF', N'FS', N'FT' )) ")
            sbSql.AppendLine("      BEGIN ")
            ' QtyUsedNow and BinIsFull start at 0 on every candidate and work as in-memory
            ' counters across all rows handled in this call.
            sbSql.AppendLine("         SELECT TOP " & CStr(iOverLoadBinCount) & " Bins.*, ")
            sbSql.AppendLine("             0 AS QtyUsedNow, 0 AS BinIsFull ")
            sbSql.AppendLine("         FROM dbo.GetProductPutAwayBins_ExcludeUsed(" & CStr(lProductID) & ", " & CStr(lWarehouseID) & ", " & CStr(lPrincipalID) & ", 1, '" & sExcludeBins & "', ")
            sbSql.AppendLine(CStr(sysInfo.CurrentLanguageID) & " ) AS Bins")
            sbSql.AppendLine("      END ")
            sbSql.AppendLine(" ELSE ")
            sbSql.AppendLine("      BEGIN ")
            sbSql.AppendLine("         SELECT TOP " & CStr(iOverLoadBinCount) & " Bins.*, ")
            sbSql.AppendLine("             0 AS QtyUsedNow, 0 AS BinIsFull ")
            sbSql.AppendLine("         FROM dbo.GetProductPutAwayBins(" & CStr(lProductID) & ", " & CStr(lWarehouseID) & ", " & CStr(lPrincipalID) & ", 1, ")
            sbSql.AppendLine(CStr(sysInfo.CurrentLanguageID) & " ) AS Bins")
            If bCheckBinExclusivity = False Then
                sbSql.AppendLine("         WHERE LocationProducts = '' ")
                If sExcludeBins <> "" Then
                    sbSql.AppendLine("         AND BinLocationID NOT IN(" & sExcludeBins & ")")

                End If

            End If
            ' This ordering by RangeRanking, AccessRating and BinLocationCode belongs only to the
            ' fallback branch. The _ExcludeUsed branch returns rows in whatever order the function
            ' gives.
            sbSql.AppendLine("         ORDER BY ")
            sbSql.AppendLine("         RangeRanking, AccessRating, BinLocationCode")
            sbSql.AppendLine("      END ")
            sSQL = sbSql.ToString
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False_

                Case TrueFalseErrorType.Error_Encountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return

                ' With no candidates, the method returns and leaves the rows for the later
                ' default-bin step.
                Case Else
                    Return

            End Select
            'Title we now add bins to the flat list so each row will have a location.
            lRowIndex = -1
            For x As Integer = 0 To lstDataRowView.Count - 1

                ' Package rows take one bin with their whole quantity, and quantity capping is
                ' skipped for them below.
                If Val(dtvBatchBins.Item(x).Item("PackageID").ToString) > 0 Then
                    bPackageLine = True
                    iBinCount = 1
                    decRemainingStockQty = CType(lstDataRowView.Item(x).Item("StockQty"), Decimal)
                Else
                    bPackageLine = False
                    decRemainingStockQty = CType(lstDataRowView.Item(x).Item("StockQty"), Decimal)
                    ' Loose stock is split only when a pallet conversion above 1 exists and
                    ' splitting is allowed. The first portion is one pallet: for 250 with
                    ' conversion 100, the first portion is 100 and the remaining 150 is handled by
                    ' the split loop.
                    If typAltUOM.ConversionQty > 1 And bDoNotSplitPalletByPalletQty = False Then
                        iBinCount = CType(Math.Ceiling(dtvBatchBins.Item(x).Item("StockQty") / typAltUOM.ConversionQty), Integer)

                    Else
                        iBinCount = 1
                    End If

                    If iBinCount > 1 Then
                        decRemainingStockQty = CType(typAltUOM.ConversionQty, Decimal)

                    End If
                End If
                decStockQty = CType(lstDataRowView.Item(x).Item("StockQty"), Decimal)
                ' Rows that need a single bin keep their whole StockQty as the portion.
                If iBinCount = 1 Or typAltUOM.ConversionQty <= 1 Then
                    decRemainingStockQty = CType(lstDataRowView.Item(x).Item("StockQty"), Decimal)
                Else
                    decRemainingStockQty = CType(typAltUOM.ConversionQty, Decimal)

                End If
                ' Without exclusivity, each row moves to the next candidate. The exception is
                ' default-bin-only mode with a single candidate already at index 0, where every
                ' row reuses that bin.
                If bCheckBinExclusivity = False AndAlso Not (bUseProdWHDefaultBinOnly = True And dtsDataset.Tables(0).Rows.Count = 1 And lRowIndex = 0) Then
                    lRowIndex += 1
                End If
                ' Exclusivity walk: candidates after the current index are tried in order,
                ' skipping those marked full. A negative available capacity marks the bin full. A
                ' loose portion larger than the remaining space is trimmed to fit. For example,
                ' capacity 80 with 30 used turns a 100 portion into 50, after which QtyUsedNow is
                ' 80 and the bin is marked full.
                If bCheckBinExclusivity = True Then
                    bFoundBin = False
                    Do While bFoundBin = False
                        If bUseProdWHDefaultBinOnly = False OrElse dtsDataset.Tables(0).Rows.Count > 1 Then
                            lRowIndex += 1

                        End If
                        If lRowIndex >= dtsDataset.Tables(0).Rows.Count Then
                            Exit Do

                        End If
                        lBinLocationID = CType(dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationID"), Long)
                        If dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = 0 Then
                            decQtyUsedNow = CType(dtsDataset.Tables(0).Rows(lRowIndex).Item("QtyUsedNow"), Decimal)
                            decCapacityAvailableAsQty = clsBinUsage.BinCapacityAvailableAsQty(lBinLocationID, lProductID, typConnection, typProdUOM)
                            If decCapacityAvailableAsQty < 0 Then
                                'this can happen if the product is set to WMS_BinLocationProduct.AllProductsLocation = 1
                                'which means that 0 can be stored in the bin there is no restriction.
                                dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = "1"
                            End If
                            If decRemainingStockQty > decCapacityAvailableAsQty - decQtyUsedNow And bPackageLine = False Then
                                If decCapacityAvailableAsQty - decQtyUsedNow > 0 Then
                                    decRemainingStockQty = decCapacityAvailableAsQty - decQtyUsedNow
                                End If
                            End If
                            ' A bin whose available capacity is 0 accepts the portion whole and is
                            ' then marked full, since any quantity reaches 0.
                            If decRemainingStockQty <= decCapacityAvailableAsQty - decQtyUsedNow Or decCapacityAvailableAsQty = 0 Then
                                dtsDataset.Tables(0).Rows(lRowIndex).Item("QtyUsedNow") = decQtyUsedNow + decRemainingStockQty
                                If decQtyUsedNow + decRemainingStockQty >= decCapacityAvailableAsQty Then
                                    dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = 1
                                End If
                                bFoundBin = True
                            End If
                        End If
                    Loop
                    ' When no candidate fits, the index is pushed past the end so that the check
                    ' below stops the whole row loop. Later rows then keep no bin.
                    If bFoundBin = False Then
                        lRowIndex = dtsDataset.Tables(0).Rows.Count + 1
                    End If

                End If
                If lRowIndex >= dtsDataset.Tables(0).Rows.Count Then
                    Exit For
                End If
                ' The portion becomes both the picked and the stock quantity of the original row.
                ' The rest of the row's quantity goes into new copied rows.
                lBinLocationID = CType(dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationID"), Long)
                lstDataRowView.Item(x).Item("BinLocationCode") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationCode")
                lstDataRowView.Item(x).Item("BinLocationDesc") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationDesc")
                lstDataRowView.Item(x).Item("BinLocationID") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationID")
                lstDataRowView.Item(x).Item("PickedQty") = decRemainingStockQty
                lstDataRowView.Item(x).Item("StockQty") = decRemainingStockQty
                dtvBatchBins.Table.AcceptChanges()

                ' decStockQty becomes what is left after the first portion.
                decStockQty = decStockQty - decRemainingStockQty
                iBinIndex = 1
                ' Each pass creates one copied row for the next portion. In exclusivity mode the
                ' search restarts from the first candidate, so bins only partly used earlier can
                ' take more.
                Do While decStockQty > 0
                    clsCommonFunctions.DebugWriteline(CStr(decStockQty))
                    ' The whole remainder is offered as the next portion. Only the exclusivity
                    ' walk trims it to fit a bin, so without exclusivity, 150 left over goes to
                    ' the next candidate in one row.
                    decRemainingStockQty = decStockQty
                    If decRemainingStockQty = 0 Then
                        Exit Do
                    End If
                    iBinIndex += 1
                    If bCheckBinExclusivity = True Then 'check to see if the bin is full before using the next available bin.
                        lRowIndex = -1

                        bFoundBin = False
                        Do While bFoundBin = False
                            If bUseProdWHDefaultBinOnly = False OrElse dtsDataset.Tables(0).Rows.Count > 1 Then
                                lRowIndex += 1
                            End If
                            If lRowIndex >= dtsDataset.Tables(0).Rows.Count Then
                                Exit Do
                            End If
                            lBinLocationID = CType(dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationID"), Long)
                            If dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = "0" Then
                                decQtyUsedNow = CType(dtsDataset.Tables(0).Rows(lRowIndex).Item("QtyUsedNow"), Decimal)
                                decCapacityAvailableAsQty = clsBinUsage.BinCapacityAvailableAsQty(lBinLocationID, lProductID, typConnection)
                                If decCapacityAvailableAsQty < 0 Then
                                    'this can happen if the product is set to WMS_BinLocationProduct.AllProductsLocation = 1
                                    'which means that 0 can be stored in the bin there is no restriction.
                                    dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = "1"
                                End If
                                If decRemainingStockQty > decCapacityAvailableAsQty - decQtyUsedNow And bPackageLine = False Then
                                    If decCapacityAvailableAsQty - decQtyUsedNow > 0 Then
                                        decRemainingStockQty = decCapacityAvailableAsQty - decQtyUsedNow
                                    End If
                                End If
                                If decRemainingStockQty <= decCapacityAvailableAsQty - decQtyUsedNow Or decCapacityAvailableAsQty = 0 Then
                                    bFoundBin = True
                                    dtsDataset.Tables(0).Rows(lRowIndex).Item("QtyUsedNow") = decQtyUsedNow + decRemainingStockQty
                                    If decQtyUsedNow + decRemainingStockQty >= decCapacityAvailableAsQty Then
                                        dtsDataset.Tables(0).Rows(lRowIndex).Item("BinIsFull") = 1
                                    End If
                                End If
                            End If
                        Loop
                        If bFoundBin = False Then
                            lRowIndex = dtsDataset.Tables(0).Rows.Count + 1
                        End If
                    Else
                        If bUseProdWHDefaultBinOnly = False OrElse dtsDataset.Tables(0).Rows.Count > 1 Then
                            lRowIndex += 1
                        End If
                    End If
                    ' The copy keeps every column except BinLocationCode, PickedQty and
                    ' BinLocationID, including the source's BinLocationDesc.
                    drLoose = CopyRow(dtvBatchBins, lstDataRowView.Item(x), typConnection) 'Copies all the invariate fields which are not the QTy, the BinLocationID or the Code.
                    ' A copy of a row with a negative PackageID gets that value minus one. Rows
                    ' with PackageID 0 are copied unchanged.
                    If drLoose.Item("PackageID") < 0 Then
                        drLoose.Item("PackageID") -= 1
                    End If
                    ' When the candidates run out, the remainder goes into one last row with no
                    ' bin ID or code set, and the split loop ends.
                    If lRowIndex > dtsDataset.Tables(0).Rows.Count - 1 Then
                        drLoose.Item("PickedQty") = decStockQty
                        drLoose.Item("StockQty") = decStockQty
                        decStockQty -= CType(0, Decimal)
                        iBinIndex = iBinCount
                        dtvBatchBins.Table.Rows.Add(drLoose)
                        Exit Do
                    End If
                    clsCommonFunctions.DebugWriteline(CStr(dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationCode") & " " & lRowIndex))
                    drLoose.Item("BinLocationCode") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationCode")
                    drLoose.Item("BinLocationDesc") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationDesc")
                    drLoose.Item("BinLocationID") = dtsDataset.Tables(0).Rows(lRowIndex).Item("BinLocationID")
                    drLoose.Item("PickedQty") = decRemainingStockQty
                    drLoose.Item("StockQty") = decRemainingStockQty
                    decStockQty = decStockQty - decRemainingStockQty
                    dtvBatchBins.Table.Rows.Add(drLoose)
                Loop
                dtvBatchBins.Table.AcceptChanges()
                ' Without exclusivity, running out of candidates also stops the handling of the
                ' product's remaining rows.
                If bCheckBinExclusivity = False And lRowIndex > dtsDataset.Tables(0).Rows.Count - 1 Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Returns a new row of the view's table, copying every column by position except
    ''' BinLocationCode, PickedQty and BinLocationID. rowSource must come from a table with the same
    ''' column layout. If the copy fails, the partly copied row is returned after the error is
    ''' reported.
    ''' </summary>
    Private Function CopyRow(ByVal dtvBatchBins As DataView, ByVal rowSource As DataRowView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataRow
        CopyRow = dtvBatchBins.Table.NewRow
        Try
            For x As Integer = 0 To dtvBatchBins.Table.Columns.Count - 1
                Select Case dtvBatchBins.Table.Columns.Item(x).ColumnName
                    Case "BinLocationCode", "PickedQty", "BinLocationID"

                    Case Else
                        CopyRow.Item(x) = rowSource.Item(x)

                End Select
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns a comma-separated list of the positive bin IDs used anywhere in the batch-bin table,
    ''' excluding lBinLocationID, and ends it with "0" so that it is never empty inside NOT IN(...).
    ''' For example, rows in bins 12, 0 and 15 with header bin 12 give "15,0". Duplicate IDs are
    ''' kept.
    ''' </summary>
    Private Function GetUsedBinList(ByVal dtvBatchBins As DataView, ByVal lBinLocationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetUsedBinList = ""
        Dim sExcludeList As New System.Text.StringBuilder
        Try
            For x As Integer = 0 To dtvBatchBins.Table.Rows.Count - 1
                If dtvBatchBins.Table.Rows(x).Item("BinLocationID") <> lBinLocationID And dtvBatchBins.Table.Rows(x).Item("BinLocationID") > 0 Then
                    sExcludeList.Append(dtvBatchBins.Table.Rows(x).Item("BinLocationID") & ",")
                End If
            Next
            sExcludeList.Append("0")
            GetUsedBinList = sExcludeList.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Gives the header bin's code, description and ID to every visible row whose BinLocationID is
    ''' 0 or blank, and sets PickedQty to StockQty when PickedQty is 0. Rows hidden by the view's
    ''' current filter are not touched.
    ''' </summary>
    Private Sub PopulateDefaultBins(ByVal dtvBatchBins As DataView, ByVal lBinLocationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sCode As String = ""
            Dim sDesc As String = ""
            clsCommonFunctions.GetDetail(lBinLocationID, sCode, sDesc, eSearchField.Key_ID, "WMS_BinLocation", "Code", "Description", False, "", typConnection.chlHandler)
            For x As Integer = 0 To dtvBatchBins.Count - 1
                If Val(dtvBatchBins.Item(x).Item("BinLocationID").ToString) = 0 Then
                    dtvBatchBins.Item(x).Item("BinLocationCode") = sCode
                    dtvBatchBins.Item(x).Item("BinLocationDesc") = sDesc
                    dtvBatchBins.Item(x).Item("BinLocationID") = lBinLocationID
                    If dtvBatchBins.Item(x).Item("PickedQty") = 0 Then
                        dtvBatchBins.Item(x).Item("PickedQty") = dtvBatchBins.Item(x).Item("StockQty")
                    End If
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Turns packaged stock rows into batch-bin rows, one per distinct positive PackageID. Where
    ''' the packages hold less of a batch bin than its stock, a loose stock row for the difference
    ''' is added if none exists yet. Each package's stock rows are then limited to their package
    ''' quantity and marked processed, so PopulateBatchBinDetails skips them.
    ''' </summary>
    Public Function ProcessPackages(ByVal dtsStockLevel As DataSet, ByVal dtvBatchBins As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim dtvPackageLines As New DataView(dtsStockLevel.Tables(0))
            Dim dtvProductLines As New DataView(dtsStockLevel.Tables(0))
            Dim decTotalQty As Decimal
            Dim dtrNewBatchBin As DataRow
            Dim lPackages As New List(Of Long)
            Dim lPackageID As Long
            For x As Integer = 0 To dtsStockLevel.Tables(0).Rows.Count - 1
                ' Val turns NULL or blank PackageIDs into 0, so unpackaged rows are never
                ' collected as packages.
                lPackageID = CType(Val(dtsStockLevel.Tables(0).Rows(x).Item("PackageID").ToString), Long)
                If Val(lPackageID) > 0 Then
                    If lPackages.Contains(lPackageID) = False Then
                        lPackages.Add(lPackageID)

                    End If

                End If

            Next
            For x As Integer = 0 To lPackages.Count - 1
                dtvPackageLines.RowFilter = "PackageID = " & CStr(lPackages.Item(x))

                Dim decCreatedPackageQty As Decimal = 0
                For y As Integer = 0 To dtvPackageLines.Count - 1
                    ' decCreatedPackageQty is the package's total and becomes the StockQty of its
                    ' batch-bin row.
                    decCreatedPackageQty += dtvPackageLines.Item(y).Item("PackageQty")
                    ' The total counts the package quantity across all rows for this batch bin.
                    ' For example, stock 50 with 30 packaged leaves 20, and a loose row with
                    ' StockQty and PackageQty of 20 is added.
                    decTotalQty = GetTotalPackageQty(CType(dtvPackageLines.Item(y).Item("ProdWHBatchBinID"), Long), dtsStockLevel, typConnection)
                    If decTotalQty < dtvPackageLines.Item(y).Item("StockQty") Then
                        ' The new loose row is added only when no row with PackageID exactly 0
                        ' exists for the batch bin, so the remainder is created once per bin.
                        dtvProductLines.RowFilter = "ProdWHBatchBinID = " & dtvPackageLines.Item(y).Item("ProdWHBatchBinID") & " AND PackageID = 0 "
                        If dtvProductLines.Count = 0 Then
                            dtrNewBatchBin = CopyRow(dtvPackageLines, dtvPackageLines.Item(y), typConnection)
                            dtrNewBatchBin.Item("PackageID") = 0
                            dtrNewBatchBin.Item("PalletNo") = ""
                            dtrNewBatchBin.Item("DocumentQty") = 0
                            dtrNewBatchBin.Item("StockQty") = dtvPackageLines.Item(y).Item("StockQty") - decTotalQty
                            dtrNewBatchBin.Item("PackageQty") = dtrNewBatchBin.Item("StockQty")
                            dtrNewBatchBin.Item("BinLocationCode") = dtvPackageLines.Item(y).Item("BinLocationCode")
                            dtrNewBatchBin.Item("BinLocationDesc") = dtvPackageLines.Item(y).Item("BinLocationDesc")
                            ' The added row has PackageID 0 and so stays outside the package
                            ' filter that this loop indexes, which means the loop count is
                            ' unchanged.
                            dtsStockLevel.Tables(0).Rows.Add(dtrNewBatchBin)
                        End If
                    End If
                    ' From here on, the package's stock row counts only its packaged quantity.
                    dtvPackageLines.Item(y).Item("StockQty") = dtvPackageLines.Item(y).Item("PackageQty")
                    dtvPackageLines.Item(y).Item("IsProcessed") = YesNoType.Yes
                Next

                ' The package row is built by PopulateNewRow from the first line of the package in
                ' the filtered view.
                dtrNewBatchBin = clsCommonFunctions.PopulateNewRow(dtvPackageLines, 0, dtvBatchBins.Table, typConnection)
                dtrNewBatchBin.Item("StockQty") = decCreatedPackageQty
                dtrNewBatchBin.Item("PackageID") = CType(lPackages.Item(x), Long)
                ' A package holding more than one product loses its product code, description and
                ' ID. PopulateAllPackageBins and PopulateSuggestedBins rely on these blank values.
                If IsPackageOneProductOnly(dtvPackageLines, typConnection) = False Then
                    dtrNewBatchBin.Item("ProductCode") = ""
                    dtrNewBatchBin.Item("ProductDesc") = ""
                    dtrNewBatchBin.Item("ProductID") = 0

                End If
                ' A package with several lines has its serial/batch cleared and its dates set to
                ' NULL, since there is no single value to show.
                If dtvPackageLines.Count > 1 Then
                    dtrNewBatchBin.Item("SerialBatch") = ""

                    dtrNewBatchBin.Item("MfgDate") = DBNull.Value
                    dtrNewBatchBin.Item("UseByDate") = DBNull.Value

                End If
                dtvBatchBins.Table.Rows.Add(dtrNewBatchBin)
            Next
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sums PackageQty over every stock row with the given ProdWHBatchBinID, including rows from
    ''' other packages, so the result is the total packaged quantity for that batch bin.
    ''' </summary>
    Private Function GetTotalPackageQty(ByVal lProdWHBatchBinID As Long, ByVal dtsStockLevel As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        Try
            Dim dtvPackage As New DataView(dtsStockLevel.Tables(0))
            dtvPackage.RowFilter = "ProdWHBatchBinID = " & CStr(lProdWHBatchBinID)
            For x As Integer = 0 To dtvPackage.Count - 1
                GetTotalPackageQty += gcmlFunction.GetValue(dtvPackage(x).Item("PackageQty").ToString, 6)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns False when any line's ProductID differs from the first nonzero ProductID in the
    ''' view, and True otherwise, including for an empty view.
    ''' </summary>
    Private Function IsPackageOneProductOnly(ByVal dtvPackageLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        IsPackageOneProductOnly = True
        Dim lProductID As Long
        Try
            For x As Integer = 0 To dtvPackageLines.Count - 1
                ' A ProductID of 0 is not taken as the reference, so the first nonzero ID found
                ' becomes the one compared against.
                If lProductID = 0 Then
                    lProductID = CType(dtvPackageLines.Item(x).Item("ProductID"), Long)
                End If
                If dtvPackageLines.Item(x).Item("ProductID") <> lProductID Then
                    IsPackageOneProductOnly = False
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
