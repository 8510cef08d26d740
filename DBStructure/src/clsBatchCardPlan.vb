''' <summary>
''' Data access for VALLATRO_BatchCardPlan schedule entries. It loads, saves, merges, deletes and finds
''' entries, and rolls the planned dates up to batch cards and master batches.
''' </summary>
Public Class clsBatchCardPlan

    '*****************************************************
    'Routine to Get and Populate Business Object Properties
    '*****************************************************

    Public Shared Function Populate_VALLATRO_BatchCardPlan(ByVal drRow As DataRowView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Dim typVALLATRO_BatchCardPlan As New LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Try
            ' Each field is copied straight from the named column of the row. If any read throws,
            ' for example because a column is missing or a non-date column such as Quantity holds
            ' DBNull, the handler is told and the partly filled entity is still returned. The
            ' return value alone does not show whether every field was read.
            typVALLATRO_BatchCardPlan.ID = drRow.Item("ID")
            typVALLATRO_BatchCardPlan.BatchPlanHeaderID = drRow.Item("BatchPlanHeaderID")
            typVALLATRO_BatchCardPlan.WarehouseID = drRow.Item("WarehouseID")
            typVALLATRO_BatchCardPlan.TopMostMasterBatchID = drRow.Item("TopMostMasterBatchID")
            typVALLATRO_BatchCardPlan.DependencyDepth = drRow.Item("DependencyDepth")
            typVALLATRO_BatchCardPlan.BatchCardID = drRow.Item("BatchCardID")
            typVALLATRO_BatchCardPlan.WorkCentreID = drRow.Item("WorkCentreID")
            typVALLATRO_BatchCardPlan.ShiftID = drRow.Item("ShiftID")
            ' Both dates are set only when the column is not DBNull, so a null date leaves the
            ' entity's default value for that property in place.
            If Not IsDBNull(drRow.Item("BatchDateTime")) Then typVALLATRO_BatchCardPlan.BatchDateTime = drRow.Item("BatchDateTime")
            If Not IsDBNull(drRow.Item("ShiftStartDate")) Then typVALLATRO_BatchCardPlan.ShiftStartDate = drRow.Item("ShiftStartDate")
            typVALLATRO_BatchCardPlan.DurationHours = drRow.Item("DurationHours")
            typVALLATRO_BatchCardPlan.Quantity = drRow.Item("Quantity")
            typVALLATRO_BatchCardPlan.UOMID = drRow.Item("UOMID")
            'Read only fields
            typVALLATRO_BatchCardPlan._StatusID = Val(drRow.Item("StatusID").ToString)
            ' The read-only fields come from the left-joined VALLATRO_BatchCard in
            ' GetSQL_VALLATRO_BatchCardPlan, so they are null when no card matches. Reading them
            ' as text through Val turns such a null into 0 instead of failing a direct cast.
            typVALLATRO_BatchCardPlan._CompletedQty = Val(drRow.Item("QtyCompleted").ToString)
            typVALLATRO_BatchCardPlan._FMWorkCentreID = Val(drRow.Item("FMWorkCentreID").ToString)
            typVALLATRO_BatchCardPlan._FormulaID = Val(drRow.Item("FormulaID").ToString)
            typVALLATRO_BatchCardPlan._ProductID = Val(drRow.Item("ProductID").ToString)


        Catch ex As Exception
            ' After an error the entity is still returned, holding whatever fields were set before
            ' the failing column.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlan
    End Function

    ''' <summary>
    ''' Reads the row at index lRow of the first table, so GetVALLATRO_BatchCardPlans can walk one
    ''' result set row by row. The default of 0 serves single-row lookups such as
    ''' GetVALLATRO_BatchCardPlan.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardPlan(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Dim typVALLATRO_BatchCardPlan As New LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Try
            ' DatasetIsEmpty answers three ways: Error_ when the dataset could not be checked,
            ' False_ when it has rows, and True_ when it has none.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    ' On a dataset error the connector's last exception is reported and a blank
                    ' entity is returned.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' Only the not-empty case reads data. An empty result (True_) falls through and
                ' returns a new, unfilled entity, which is how "not found" reaches callers.
                Case LANTAVIA.Enums.TrueFalseErrorType.False_

                    ' lRow must be below the first table's row count; an index past the end throws
                    ' and ends in the Catch below with a blank entity.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typVALLATRO_BatchCardPlan.ID = .Item("ID")
                        typVALLATRO_BatchCardPlan.BatchPlanHeaderID = .Item("BatchPlanHeaderID")
                        typVALLATRO_BatchCardPlan.WarehouseID = .Item("WarehouseID")
                        typVALLATRO_BatchCardPlan.BatchCardID = .Item("BatchCardID")
                        typVALLATRO_BatchCardPlan.DependencyDepth = .Item("DependencyDepth")

                        typVALLATRO_BatchCardPlan.TopMostMasterBatchID = .Item("TopMostMasterBatchID")
                        typVALLATRO_BatchCardPlan.WorkCentreID = .Item("WorkCentreID")
                        typVALLATRO_BatchCardPlan.ShiftID = .Item("ShiftID")
                        If Not IsDBNull(.Item("BatchDateTime")) Then typVALLATRO_BatchCardPlan.BatchDateTime = .Item("BatchDateTime")
                        If Not IsDBNull(.Item("ShiftStartDate")) Then typVALLATRO_BatchCardPlan.ShiftStartDate = .Item("ShiftStartDate")
                        typVALLATRO_BatchCardPlan.DurationHours = .Item("DurationHours")
                        typVALLATRO_BatchCardPlan.Quantity = .Item("Quantity")
                        typVALLATRO_BatchCardPlan.UOMID = .Item("UOMID")
                        'Read only fields
                        typVALLATRO_BatchCardPlan._StatusID = Val(.Item("StatusID").ToString)
                        ' Unlike the DataRowView overload, QtyCompleted is assigned directly, with
                        ' DBNull mapped to 0. The value is not parsed from text through Val.
                        typVALLATRO_BatchCardPlan._CompletedQty = If(IsDBNull(.Item("QtyCompleted")), 0, .Item("QtyCompleted"))
                        typVALLATRO_BatchCardPlan._FMWorkCentreID = Val(.Item("FMWorkCentreID").ToString)
                        typVALLATRO_BatchCardPlan._FormulaID = Val(.Item("FormulaID").ToString)
                        typVALLATRO_BatchCardPlan._ProductID = Val(.Item("ProductID").ToString)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlan
    End Function

    '*************************************************
    'Routine to Update 
    '*************************************************
    Public Shared Function UpdateVALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Starts as False, so an exception while building or running the statement reports
        ' failure.
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The statement writes every column of the entity to the row whose ID equals the
            ' entity's ID, so ID must already hold the target row's key.
            sSQL = GetSQL_Update_VALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRetVal Then
                ' A failed execute is passed to the handler with the connector's last exception as
                ' well as being returned as False.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    '*************************************************************
    'Routine to help Insert
    '*************************************************************
    Public Shared Function InsertOrMergeVALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                              Optional ByRef glNewBatchPlanIDs As List(Of Long) = Nothing,
                                                              Optional ByRef lBatchCardPlanID As Long = 0) As Boolean
        ' Saves an entry so that at most one row holds a given warehouse, card, work centre, shift
        ' and calendar day, as tested by the natural-key ExistVALLATRO_BatchCardPlan. A match
        ' merges into that row; otherwise the row is updated by ID or inserted.
        Dim bRetVal As Boolean = False
        Try
            ' Fixed at True, so the additive branch below runs whenever the natural-key match is a
            ' different row from the entity's own ID.
            Dim bMerge As Boolean = True '--  Set it to always merge with existing

            Dim lCheckBatchCardPlanID As Long
            Dim bRetVal2 As Boolean

            ' The natural-key lookup also hands back, through lCheckBatchCardPlanID, the ID of the
            ' first matching row.
            If ExistVALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection, lCheckBatchCardPlanID) Then
                ' When the matched row is another row, its Quantity and DurationHours are added to
                ' the incoming values. Example: incoming 40 and 2.0 with an existing row of 100
                ' and 5.0 writes 140 and 7.0 to the existing row. When the match is the entity's
                ' own row, the values overwrite rather than add, so saving the same entry twice
                ' does not double it.
                If bMerge AndAlso lCheckBatchCardPlanID <> typVALLATRO_BatchCardPlan.ID Then
                    Dim typExistingVALLATRO_BatchCardPlan = GetVALLATRO_BatchCardPlan(lCheckBatchCardPlanID, typConnection)
                    ' The totals are written into the caller's entity object, so after the call
                    ' that object holds the merged figures, not the ones it was passed with.
                    typVALLATRO_BatchCardPlan.Quantity += typExistingVALLATRO_BatchCardPlan.Quantity
                    typVALLATRO_BatchCardPlan.DurationHours += typExistingVALLATRO_BatchCardPlan.DurationHours
                End If
                ' The entity takes the matched row's ID so the update lands on that row. Any row
                ' the entity pointed at before is not touched by this method.
                typVALLATRO_BatchCardPlan.ID = lCheckBatchCardPlanID
                bRetVal2 = UpdateVALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
                ' An early Return False skips the new-ID bookkeeping below, as does the merge path
                ' as a whole.
                If Not bRetVal2 Then Return False
            Else
                ' Without a natural-key match, the entity's own ID decides between update and
                ' insert. An ID of 0 or below always counts as absent, so new entities go to the
                ' insert branch.
                If ExistVALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan.ID, typConnection) Then
                    bRetVal2 = UpdateVALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
                    If Not bRetVal2 Then Return False
                Else
                    ' InsertVALLATRO_BatchCardPlan sets the entity's ID from the new identity,
                    ' which the list and ByRef ID below pass back.
                    bRetVal2 = InsertVALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
                    If Not bRetVal2 Then Return False
                End If
                ' The caller's list gets the ID only on this non-merge path, after both an update
                ' by ID and an insert. Passing Nothing skips this step.
                If Not glNewBatchPlanIDs Is Nothing Then
                    glNewBatchPlanIDs.Add(typVALLATRO_BatchCardPlan.ID)
                End If
                ' lBatchCardPlanID is written back only when the caller passed a value above 0; a
                ' caller passing 0 gets nothing back through it.
                If lBatchCardPlanID > 0 Then lBatchCardPlanID = typVALLATRO_BatchCardPlan.ID
            End If

            ' True is reached only when no step returned False and nothing threw.
            bRetVal = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    '*************************************************************
    'Routine to help Insert
    '*************************************************************
    Public Shared Function InsertVALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Runs the INSERT and then reads the connector's Identity into the entity's ID, so callers
        ' such as InsertOrMergeVALLATRO_BatchCardPlan can see the new key.
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_VALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Identity is read straight after the execute, before its result is checked, so this
            ' assignment also happens when the execute reported failure.
            typVALLATRO_BatchCardPlan.ID = typConnection.dbcConnector.Identity()
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    '*************************************************
    'Routine to Check if Exists
    '*************************************************
    Public Shared Function ExistVALLATRO_BatchCardPlan(ByVal lBatchCardPlanID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Tests whether a row with this ID is visible through GetSQL_VALLATRO_BatchCardPlan. That
        ' query cross-applies GetCompletionShiftDetails, so a row for which that function returns
        ' nothing also counts as absent.
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            ' IDs of 0 or below return False without querying, which
            ' InsertOrMergeVALLATRO_BatchCardPlan relies on to treat unsaved entities as new.
            If lBatchCardPlanID > 0 Then
                sWhere = " WHERE [ID] = " & CStr(lBatchCardPlanID)
                sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sWhere)
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                        ' A query error is reported and the method returns False, the same as "not
                        ' found", so callers cannot tell the two apart from the result.
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Case LANTAVIA.Enums.TrueFalseErrorType.False_
                        bRetVal = True
                    Case LANTAVIA.Enums.TrueFalseErrorType.True_
                        bRetVal = False
                End Select
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Natural-key lookup: a row matches on warehouse, batch card, work centre, shift and the
    ''' calendar day of BatchDateTime. The first match's ID comes back through lFoundID.
    ''' </summary>
    Public Shared Function ExistVALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                      Optional ByRef lFoundID As Long = 0) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            sWhere = " WHERE [WarehouseID] = " & CStr(typVALLATRO_BatchCardPlan.WarehouseID)
            sWhere += " AND [BatchCardID] = " & CStr(typVALLATRO_BatchCardPlan.BatchCardID)
            sWhere += " AND [WorkCentreID] = " & CStr(typVALLATRO_BatchCardPlan.WorkCentreID)
            sWhere += " AND [ShiftID] = " & CStr(typVALLATRO_BatchCardPlan.ShiftID)
            ' DATEDIFF in days counts midnight boundaries crossed. A result of 0 means the same
            ' calendar day whatever the times, so 08:00 and 22:30 on one day match, while 23:59
            ' and 00:01 of the next day do not.
            sWhere += " AND DATEDIFF(d,[BatchDateTime]," & typConnection.dbcConnector.Date2SQL(typVALLATRO_BatchCardPlan.BatchDateTime) & ")=0 "
            sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sWhere)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    ' Only the first row of the default view is read. The query has no ORDER BY,
                    ' so when several rows match, which ID is returned is not fixed by this code.
                    lFoundID = dtsDataset.Tables(0).DefaultView(0).Item("ID")
                    bRetVal = True
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                    bRetVal = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' General lookup by a caller-built condition, which must start with WHERE because it is
    ''' appended after the derived table. When found, the first row's ID, TopMostMasterBatchID,
    ''' DependencyDepth and BatchPlanHeaderID come back through the ByRef arguments.
    ''' </summary>
    Public Shared Function ExistVALLATRO_BatchCardPlan(ByVal sWhere As String,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                      Optional ByRef lFoundID As Long = 0,
                                                      Optional ByRef lTopMostMasterBatchID As Long = 0,
                                                      Optional ByRef iDependencyDepth As Integer = 0,
                                                      Optional ByRef lBatchPlanHeaderID As Long = 0,
                                                      Optional ByVal lTopNumRecords As Long = 0) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            ' lTopNumRecords becomes a TOP n on the outer select; 0 means no limit. Without an
            ' ORDER BY in sWhere, which row comes first is not fixed.
            sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sWhere, lTopNumRecords)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    lFoundID = dtsDataset.Tables(0).DefaultView(0).Item("ID")
                    ' These columns are cast directly from the row, so a DBNull in any of them
                    ' throws and ends in the Catch with False returned. Any ByRef values already
                    ' assigned keep their new values.
                    lTopMostMasterBatchID = dtsDataset.Tables(0).DefaultView(0).Item("TopMostMasterBatchID")
                    iDependencyDepth = dtsDataset.Tables(0).DefaultView(0).Item("DependencyDepth")
                    lBatchPlanHeaderID = dtsDataset.Tables(0).DefaultView(0).Item("BatchPlanHeaderID")
                    bRetVal = True
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                    bRetVal = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    '*************************************************
    'Routine to Delete 
    '*************************************************
    Public Shared Function Delete_VALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Deletes the single row whose ID equals the entity's ID, using the statement from
        ' GetSQL_Delete_VALLATRO_BatchCardPlan.
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_VALLATRO_BatchCardPlan(typVALLATRO_BatchCardPlan, typConnection)
            ' An ID matching no row still produces a valid DELETE; the result is whatever ExecSQL
            ' reports for it.
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function
    '*************************************************
    'SQL routine for Insert 
    '*************************************************
    Public Shared Function GetSQL_Insert_VALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' ID is not in the column list, so the database assigns it and
        ' InsertVALLATRO_BatchCardPlan reads it back through Identity. The column list and the
        ' VALUES list must stay in the same order.
        Dim sRetVal As String = ""
        Try
            With typVALLATRO_BatchCardPlan
                sRetVal = " INSERT INTO [VALLATRO_BatchCardPlan] "
                sRetVal = sRetVal & " ( "
                sRetVal = sRetVal & "  [BatchPlanHeaderID] "
                sRetVal = sRetVal & ", [WarehouseID] "
                sRetVal = sRetVal & ", [TopMostMasterBatchID] "
                sRetVal = sRetVal & ", [DependencyDepth] "
                sRetVal = sRetVal & ", [BatchCardID] "
                sRetVal = sRetVal & ", [WorkCentreID] "
                sRetVal = sRetVal & ", [ShiftID] "
                sRetVal = sRetVal & ", [BatchDateTime] "
                sRetVal = sRetVal & ", [ShiftStartDate] "
                sRetVal = sRetVal & ", [DurationHours] "
                sRetVal = sRetVal & ", [Quantity] "
                sRetVal = sRetVal & ", [UOMID] "
                sRetVal = sRetVal & " ) "
                sRetVal = sRetVal & " VALUES "
                sRetVal = sRetVal & " ( "
                ' Numbers are written inline as text through CStr, and dates go through Date2SQL.
                ' The statement therefore carries literal values and no parameters.
                sRetVal = sRetVal & "  " & CStr(.BatchPlanHeaderID)
                sRetVal = sRetVal & ", " & CStr(.WarehouseID)
                sRetVal = sRetVal & ", " & CStr(.TopMostMasterBatchID)
                sRetVal = sRetVal & ", " & CStr(.DependencyDepth)
                sRetVal = sRetVal & ", " & CStr(.BatchCardID)
                sRetVal = sRetVal & ", " & CStr(.WorkCentreID)
                sRetVal = sRetVal & ", " & CStr(.ShiftID)
                ' Both dates are always written, including one left at its default because the
                ' source column was DBNull when the entity was populated.
                sRetVal = sRetVal & ", " & typConnection.dbcConnector.Date2SQL(.BatchDateTime)
                sRetVal = sRetVal & ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sRetVal = sRetVal & ", " & CStr(.DurationHours)
                sRetVal = sRetVal & ", " & CStr(.Quantity)
                sRetVal = sRetVal & ", " & CStr(.UOMID)
                sRetVal = sRetVal & " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text is an EXEC LogCriticalError call naming this
            ' method, so a caller that executes the result runs that call instead of a half-built
            ' statement.
            sRetVal = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sRetVal
    End Function


    '*************************************************
    'SQL routine for update 
    '*************************************************
    Public Shared Function GetSQL_Update_VALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Produces an UPDATE that sets every stored column from the entity and keys on ID. Fields
        ' not set on the entity overwrite the row with their defaults.
        Dim sRetVal As String = ""
        Try
            With typVALLATRO_BatchCardPlan
                sRetVal = " UPDATE [VALLATRO_BatchCardPlan] "
                sRetVal = sRetVal & " SET "
                sRetVal = sRetVal & "  [BatchPlanHeaderID] = " & CStr(.BatchPlanHeaderID)
                sRetVal = sRetVal & ", [WarehouseID] = " & CStr(.WarehouseID)
                sRetVal = sRetVal & ", [TopMostMasterBatchID] = " & CStr(.TopMostMasterBatchID)
                sRetVal = sRetVal & ", [DependencyDepth] = " & CStr(.DependencyDepth)
                sRetVal = sRetVal & ", [BatchCardID] = " & CStr(.BatchCardID)
                sRetVal = sRetVal & ", [WorkCentreID] = " & CStr(.WorkCentreID)
                sRetVal = sRetVal & ", [ShiftID] = " & CStr(.ShiftID)
                ' ShiftStartDate is written from the entity. When the entity was filled by
                ' Populate, that value came from GetCompletionShiftDetails, not from the stored
                ' column, because the select aliases that function's result as ShiftStartDate.
                sRetVal = sRetVal & ", [BatchDateTime] = " & typConnection.dbcConnector.Date2SQL(.BatchDateTime)
                sRetVal = sRetVal & ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sRetVal = sRetVal & ", [DurationHours] = " & CStr(.DurationHours)
                sRetVal = sRetVal & ", [Quantity] = " & CStr(.Quantity)
                sRetVal = sRetVal & ", [UOMID] = " & CStr(.UOMID)
                sRetVal = sRetVal & " WHERE "
                sRetVal = sRetVal & " [ID] "
                sRetVal = sRetVal & " = "
                sRetVal = sRetVal & CStr(.ID)
            End With
        Catch ex As Exception
            sRetVal = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sRetVal
    End Function

    '*************************************************
    'SQL routine for Delete 
    '*************************************************
    Public Shared Function GetSQL_Delete_VALLATRO_BatchCardPlan(ByVal typVALLATRO_BatchCardPlan As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Builds a DELETE keyed on the entity's ID. This statement removes at most one row.
        Dim sRetVal As String = ""
        Try
            sRetVal = " DELETE [VALLATRO_BatchCardPlan] "
            sRetVal = sRetVal & " WHERE "
            sRetVal = sRetVal & " [ID] = " & CStr(typVALLATRO_BatchCardPlan.ID)
        Catch ex As Exception
            sRetVal = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sRetVal
    End Function
    ''' <summary>
    ''' Unlike the select helpers, this overload adds the WHERE keyword itself, so sWhereClause must
    ''' be the bare condition. An empty clause yields a statement ending in WHERE, which the server
    ''' rejects.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_BatchCardPlan(ByVal sWhereClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sRetVal As String = ""
        Try
            sRetVal = " DELETE [VALLATRO_BatchCardPlan] "
            sRetVal = sRetVal & " WHERE "
            sRetVal = sRetVal & sWhereClause
        Catch ex As Exception
            sRetVal = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sRetVal
    End Function
    '*************************************************
    'SQL routine for Select
    '*************************************************
    Public Shared Function GetSQL_VALLATRO_BatchCardPlan(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal lTopNumRecords As Long = 0) As String
        ' Wraps the real select in a derived table named BatchCardPlan so that sCondition can
        ' filter on the output names, such as the computed ShiftStartDate or the card's StatusID,
        ' without table prefixes.
        Dim sRetVal As String = ""

        Try
            sRetVal = " SELECT "
            ' TOP is added only for positive counts, so 0 or a negative value returns every
            ' matching row.
            If lTopNumRecords > 0 Then
                sRetVal = sRetVal & " TOP " & lTopNumRecords.ToString
            End If
            sRetVal &= " * FROM ("
            sRetVal = sRetVal & " SELECT "
            sRetVal = sRetVal & "  BCP.[ID] "
            sRetVal = sRetVal & ", BCP.[BatchPlanHeaderID] "
            sRetVal = sRetVal & ", BCP.[WarehouseID] "
            sRetVal = sRetVal & ", BCP.[TopMostMasterBatchID] "
            sRetVal = sRetVal & ", BCP.[DependencyDepth] "
            sRetVal = sRetVal & ", BCP.[BatchCardID] "
            sRetVal = sRetVal & ", BCP.[WorkCentreID] "
            sRetVal = sRetVal & ", BCP.[ShiftID] "
            sRetVal = sRetVal & ", BCP.[BatchDateTime] "
            ' ShiftStartDate in the result is the ShiftStartDateTime returned by
            ' GetCompletionShiftDetails for the stored ShiftStartDate and ShiftID, not the stored
            ' column. Filters and Populate therefore see the function's value.
            sRetVal = sRetVal & ", NEWSHIFTDATE.ShiftStartDateTime AS [ShiftStartDate] "
            sRetVal = sRetVal & ", BCP.[DurationHours] "
            sRetVal = sRetVal & ", BCP.[Quantity] "
            sRetVal = sRetVal & ", BCP.[UOMID] "
            sRetVal = sRetVal & ", BC.[FormulaID] "
            sRetVal = sRetVal & ", BC.[StatusID] "
            sRetVal = sRetVal & ", BC.[QtyCompleted] "
            sRetVal = sRetVal & ", BC.[ParentBatchCardID] "
            sRetVal = sRetVal & ", BC.[FMWorkCentreID] "
            sRetVal = sRetVal & ", BC.[ProductID] "
            sRetVal = sRetVal & " FROM [VALLATRO_BatchCardPlan] BCP "
            ' A LEFT JOIN keeps plan rows whose card is missing; the card columns are then null,
            ' which Populate maps to 0.
            sRetVal = sRetVal & " LEFT JOIN [VALLATRO_BatchCard] BC ON BC.ID = BCP.BatchCardID "
            ' CROSS APPLY keeps only plan rows for which GetCompletionShiftDetails returns at
            ' least one row. A row for which it returns several appears once per returned row.
            sRetVal = sRetVal & " CROSS APPLY dbo.GetCompletionShiftDetails([ShiftStartDate],[ShiftID]) NEWSHIFTDATE "
            sRetVal &= " ) AS BatchCardPlan "
            ' sCondition is appended after the closing alias, so it must be empty or begin with
            ' WHERE (or ORDER BY), as every caller in this class does.
            sRetVal = sRetVal & sCondition

        Catch ex As Exception
            sRetVal = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sRetVal
    End Function

    '*************************************************
    'Get ALL Instance  from SQL and Populate List
    '*************************************************
    Public Shared Function GetVALLATRO_BatchCardPlans(ByVal lBatchCardID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan)
        ' All plan rows for one batch card, via the condition-based overload below. An unknown
        ' card gives an empty list.
        Dim typVALLATRO_BatchCardPlans As New List(Of LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan)
        Try
            typVALLATRO_BatchCardPlans = GetVALLATRO_BatchCardPlans(" WHERE [BatchCardID] = " & CStr(lBatchCardID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlans
    End Function
    '*************************************************
    'Get  Instance  from SQL and Populate Procedure  
    '*************************************************
    Public Shared Function GetVALLATRO_BatchCardPlan(ByVal lVALLATRO_BatchCardPlanID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        ' One plan row by ID. When no row matches, Populate returns a new entity with default
        ' values rather than Nothing.
        Dim typVALLATRO_BatchCardPlan As New LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Try
            typVALLATRO_BatchCardPlan = GetVALLATRO_BatchCardPlan(" WHERE [ID] = " & CStr(lVALLATRO_BatchCardPlanID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlan
    End Function
    '*************************************************
    'Get  Instance  from SQL and Populate Procedure  
    '*************************************************
    Public Shared Function GetVALLATRO_BatchCardPlan(ByVal dtDateShiftStart As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        ' Returns the raw DataSet of plan rows for one work centre and shift whose computed
        ' ShiftStartDate falls on the given day.
        Dim dtsBatchCardPlan As New DataSet
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition = " WHERE [WorkCentreID] = " & lWorkCentreID.ToString
            sCondition &= " AND [ShiftID] = " & lShiftID.ToString
            ' DATEADD(dd,0,DATEDIFF(dd,0,x)) counts whole days from day zero and adds them back,
            ' which truncates x to midnight. A shift starting at 06:00 on a day therefore matches
            ' dtDateShiftStart when both fall on that day, whatever time dtDateShiftStart holds.
            sCondition &= " AND DATEADD(dd,0,DATEDIFF(DD,0,ShiftStartDate)) = " & typConnection.dbcConnector.Date2SQL(dtDateShiftStart.Date)
            sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sCondition)
            dtsBatchCardPlan = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dtsBatchCardPlan
    End Function
    '*************************************************
    'Get ALL Instance  from SQL and Populate List
    '*************************************************
    Public Shared Function GetVALLATRO_BatchCardPlans(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan)
        ' Runs the select once and turns each row into an entity. Each row is filled by the
        ' dataset overload of Populate with its index.
        Dim typVALLATRO_BatchCardPlans As New List(Of LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sSearchClause)
            Dim dtsData As DataSet
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Each Populate call re-runs DatasetIsEmpty on the same dataset before reading row i.
            ' An exception part way through is handled by the Catch, which returns the rows
            ' gathered so far.
            For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                Dim typVALLATRO_BatchCardPlan As New LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
                typVALLATRO_BatchCardPlan = Populate_VALLATRO_BatchCardPlan(dtsData, typConnection, i)
                typVALLATRO_BatchCardPlans.Add(typVALLATRO_BatchCardPlan)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlans
    End Function
    '*************************************************
    'Get  Instance  from SQL and Populate Procedure  
    '*************************************************
    Public Shared Function GetVALLATRO_BatchCardPlan(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        ' Returns only the first row of the result. Without an ORDER BY in the condition, which
        ' row that is when several match is not fixed.
        Dim typVALLATRO_BatchCardPlan As New LANTAVIA.Entities.cls_VALLATRO_BatchCardPlan
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_VALLATRO_BatchCardPlan(typConnection, sSearchClause)
            Dim dtsData As DataSet
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            typVALLATRO_BatchCardPlan = Populate_VALLATRO_BatchCardPlan(dtsData, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typVALLATRO_BatchCardPlan
    End Function

    ''' <summary>
    ''' Sets each master batch's ScheduleStartDate to the earliest plan start across all batch cards
    ''' belonging to it. The inner query reduces plan rows to one start and end per card, and the
    ''' middle query reduces those to one start per master.
    ''' </summary>
    Public Shared Function UpdateMasterBatchWithSchedule(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lMasterBatchID As Long = 0, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE MAST "
            sSQL &= " SET ScheduleStartDate = MasterStart"
            sSQL &= " FROM VALLATRO_MasterBatch MAST"
            sSQL &= " INNER JOIN "
            sSQL &= "  (SELECT "
            sSQL &= "   MasterBatchID"
            sSQL &= "   ,MIN(SCHED.SchStart) AS MasterStart"
            sSQL &= "   ,MAX(SCHED.SchEndDate) AS MasterEnd"
            sSQL &= "   FROM VALLATRO_BatchCard BC"
            sSQL &= "   INNER JOIN"
            sSQL &= "   ( SELECT "
            sSQL &= "     BatchCardID "
            sSQL &= "     ,COUNT(*) AS CountRecs "
            sSQL &= "     ,MIN(BatchDateTime) AS SchStart "
            ' End time is BatchDateTime plus DurationHours converted to minutes. DATEADD drops the
            ' fraction of that number, so 1.5 hours adds 90 minutes and 0.01 hours adds 0.6, which
            ' becomes 0.
            sSQL &= "     ,MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as SchEndDate "
            sSQL &= "     FROM [VALLATRO_BatchCardPlan] "
            sSQL &= "     GROUP BY BatchCardID"
            sSQL &= "   ) SCHED "
            sSQL &= "   ON SCHED.BatchCardID = BC.ID"
            ' Master batches with no cards that have plan rows drop out of the inner joins and
            ' keep their current ScheduleStartDate.
            sSQL &= " GROUP BY BC.MasterBatchID "
            sSQL &= " ) MasterDates "
            sSQL &= " ON MasterDates.MasterBatchID = MAST.ID"
            ' 0 or below updates every master batch with plan rows; a positive ID limits the
            ' update to that master.
            If lMasterBatchID > 0 Then
                sSQL &= " WHERE MasterBatchID = " & lMasterBatchID.ToString
            End If
            ' With bInTransaction False the method opens, commits or rolls back its own
            ' transaction. With True it only executes inside the caller's transaction and leaves
            ' commit and rollback to the caller.
            If Not bInTransaction Then
                bRetVal = typConnection.dbcConnector.BeginTransaction
            End If
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
            If Not bInTransaction Then
                ' The commit is attempted only after a successful execute, and a failed commit
                ' turns the result False.
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            End If
            ' Rolls back when either the execute or the commit failed, but only for a transaction
            ' this method opened itself.
            If Not bRetVal And Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' The rows are grouped on the plan row's own TopMostMasterBatchID, so this does not go through
    ''' VALLATRO_BatchCard as UpdateMasterBatchWithSchedule does.
    ''' </summary>
    Public Shared Function UpdateTopLevelMasterBatchWithSchedule(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal TopMostMasterBatchID As Long = 0, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE MAST "
            sSQL &= " SET ScheduleStartDate = MasterStartDate"
            sSQL &= " FROM VALLATRO_MasterBatch MAST"
            sSQL &= " INNER JOIN "
            sSQL &= " ( SELECT "
            sSQL &= "   TopMostMasterBatchID "
            sSQL &= "   ,COUNT(*) AS CountRecs "
            sSQL &= "   ,MIN(BatchDateTime) AS MasterStartDate "
            ' End times follow the same formula as the other schedule updates, with the fraction
            ' of DurationHours*60 dropped by DATEADD.
            sSQL &= "   ,MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as MasterEndDate "
            sSQL &= "   FROM [VALLATRO_BatchCardPlan] "
            sSQL &= "   GROUP BY TopMostMasterBatchID "
            sSQL &= " ) SCHED "
            sSQL &= " ON SCHED.TopMostMasterBatchID = MAST.ID"
            ' A positive ID restricts the update to that master batch; 0 or below updates every
            ' master batch that appears as a TopMostMasterBatchID in the plan.
            If TopMostMasterBatchID > 0 Then
                sSQL &= " WHERE SCHED.TopMostMasterBatchID = " & TopMostMasterBatchID.ToString
            End If
            ' Transaction handling follows UpdateMasterBatchWithSchedule: it is self-contained
            ' when bInTransaction is False and left to the caller otherwise.
            If Not bInTransaction Then
                bRetVal = typConnection.dbcConnector.BeginTransaction
            End If
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
            If Not bInTransaction Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bRetVal And Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    Public Shared Function UpdateBatchCardWorkCentres(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lBatchCardID As Long = 0, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Dim sSQL As String = ""

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Writes each batch card's ScheduledDate and ScheduledEndDate from its plan rows: the earliest
    ''' BatchDateTime, and the latest BatchDateTime plus DurationHours. Example: rows at 08:00 for 2
    ''' hours and 13:00 for 3.5 hours give 08:00 and 16:30.
    ''' </summary>
    Public Shared Function UpdateBatchCardsWithSchedule(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lBatchCardID As Long = 0, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE BC "
            sSQL &= " SET BC.ScheduledDate = SchStart "
            sSQL &= " ,BC.ScheduledEndDate = SchEndDate "
            sSQL &= " FROM VALLATRO_BatchCard BC "
            sSQL &= " INNER JOIN "
            sSQL &= " ( SELECT "
            sSQL &= " " & vbTab & "BatchCardID "
            sSQL &= " " & vbTab & ",COUNT(*) AS CountRecs "
            sSQL &= " " & vbTab & ",MIN(BatchDateTime) AS SchStart "
            sSQL &= " " & vbTab & ",MAX(DATEADD(mi,DurationHours*60.0,BatchDateTime)) as SchEndDate "
            sSQL &= "   FROM [VALLATRO_BatchCardPlan] "
            sSQL &= "   GROUP BY BatchCardID "
            sSQL &= " ) SCHED "
            ' The inner join leaves cards without plan rows unchanged, so deleting a card's last
            ' plan row does not clear its dates here.
            sSQL &= " ON SCHED.BatchCardID = BC.ID "
            ' A positive ID updates only that card; 0 or below updates every card that has plan
            ' rows.
            If lBatchCardID > 0 Then
                sSQL &= " WHERE BatchCardID = " & lBatchCardID.ToString
            End If
            ' Transaction handling matches the other schedule updates: self-contained unless
            ' bInTransaction is True.
            If Not bInTransaction Then
                bRetVal = typConnection.dbcConnector.BeginTransaction
            End If
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
            If Not bInTransaction Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bRetVal And Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Sets each batch card's EstDueDate from what it feeds. It uses the parent card's
    ''' ScheduledDate when there is a parent, otherwise the top-most card's ScheduledDate, otherwise
    ''' the master batch's ScheduleDueDate. The dates it reads are the ones
    ''' UpdateBatchCardsWithSchedule writes, so it reflects the plan only after that has run.
    ''' </summary>
    Public Shared Function UpdateBatchCardWithEstimatedDueDate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                               Optional ByVal lBatchCardID As Long = 0,
                                                               Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE BC " & vbCrLf
            sSQL &= " SET BC.EstDueDate = " & vbCrLf
            sSQL &= " CASE " & vbCrLf
            ' A card whose ParentBatchCardID matches no card goes on to the top-most card test; it
            ' does not use the parent branch.
            sSQL &= " " & vbTab & "WHEN PARENT.ID IS NOT NULL  " & vbCrLf
            sSQL &= " " & vbTab & "THEN PARENT.ScheduledDate " & vbCrLf
            sSQL &= " " & vbTab & "ELSE " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "CASE WHEN TOPBC.ID IS NOT NULL " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "THEN TOPBC.ScheduledDate " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "ELSE MB.ScheduleDueDate " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "END " & vbCrLf
            sSQL &= vbTab & "END " & vbCrLf
            sSQL &= " FROM VALLATRO_BatchCard BC " & vbCrLf
            sSQL &= " LEFT JOIN VALLATRO_MasterBatch MB ON MB.ID = BC.MasterBatchID " & vbCrLf
            sSQL &= " LEFT JOIN VALLATRO_BatchCard PARENT on PARENT.ID = BC.ParentBatchCardID " & vbCrLf
            sSQL &= " LEFT JOIN VALLATRO_BatchCard TOPBC on TOPBC.ID = BC.TopMostBatchCardID  " & vbCrLf
            ' The extra join condition stops a card whose TopMostBatchCardID is its own ID from
            ' taking its own ScheduledDate as its due date. Such a card falls through to the
            ' master batch's ScheduleDueDate.
            sSQL &= " " & vbTab & vbTab & vbTab & "AND BC.ID <> BC.TopMostBatchCardID -- Not when points to itself " & vbCrLf
            sSQL &= " LEFT JOIN VALLATRO_MasterBatch AS TOPMB ON TOPMB.ID = TOPBC.MasterBatchID " & vbCrLf
            sSQL &= "" & vbCrLf
            ' With a positive ID, the rows updated are the cards whose parent or top-most card is
            ' the given card, not that card itself. With 0 or below, every batch card is updated.
            If lBatchCardID > 0 Then
                sSQL &= " WHERE PARENT.ID = " & lBatchCardID.ToString & vbCrLf
                sSQL &= " OR TOPBC.ID = " & lBatchCardID.ToString & vbCrLf
            End If
            ' Transaction handling matches the other schedule updates. A caller passing
            ' bInTransaction True must commit or roll back itself.
            If Not bInTransaction Then
                bRetVal = typConnection.dbcConnector.BeginTransaction
            End If
            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
            If Not bInTransaction Then
                If bRetVal Then bRetVal = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bRetVal And Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

End Class
