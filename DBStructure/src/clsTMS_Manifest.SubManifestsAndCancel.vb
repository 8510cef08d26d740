' Reads and cancels manifests and their sub-manifests, and reshapes consignment item lines for
' display in a grid. Each query is built as an SQL string and run through
' typConnection.dbcConnector, and its DatasetIsEmpty result separates three cases: no rows, rows,
' and an error, which goes to typConnection.chlHandler. Cancelling a parent first lists its
' sub-manifests that are not yet in the status CancelManifest writes. For each one it removes the
' consignments and then cancels it, all inside one transaction that only the outermost call begins
' and then commits or rolls back. The grid routines sort the lines, build an empty child table
' "Table0" with the same columns, and relate the two tables by consignment, and by status as well
' when the cached MANIFEST default asks for it.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports AdvancedTextBox
Imports System.Reflection

Partial Public Class clsTMS_Manifest
    Implements iGetDetails

#Region "Common"

    ''' <summary>
    ''' Returns the ID of an active warehouse at the manifest's FromDepot, or 0 when there is none
    ''' or an error occurs.
    ''' </summary>
    Public Shared Function GetManifestWarehouse(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Long
        GetManifestWarehouse = 0
        Try
            Dim strSQL As String = ""
            strSQL += " SELECT TOP 1 WMS_Warehouse.ID " & vbCrLf
            strSQL += " FROM TMS_Manifest " & vbCrLf
            ' Because of the LEFT JOIN, an existing manifest whose depot has no active warehouse
            ' still yields one row, with a null ID. DBNull.ToString gives "", and Val("") is 0, so
            ' the function returns 0 through the FalseValue branch.
            strSQL += " LEFT JOIN WMS_Warehouse " & vbCrLf
            strSQL += "    ON  WMS_Warehouse.DepotID = TMS_Manifest.FromDepotID  " & vbCrLf
            strSQL += "    AND WMS_Warehouse.Active = " & YesNoType.Yes & vbCrLf
            strSQL += " WHERE TMS_Manifest.ID = " & lManifestID & vbCrLf
            Dim dstSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSet)
                Case TrueFalseErrorType.TrueValue
                    ' No Warehouse
                Case TrueFalseErrorType.FalseValue
                    ' Val tolerates an empty string, whereas a direct CLng on "" would throw.
                    GetManifestWarehouse = CLng(Val(dstSet.Tables(0).Rows(0)("ID").ToString))
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds only a trailing fragment of a WHERE clause, so the caller must append it after a
    ''' condition of its own. For IDs 5 and 7 the result is " OR ManifestLine.ManifestID = 5 OR
    ''' ManifestLine.ManifestID = 7", with a line break after each part. A missing or empty list
    ''' returns "".
    ''' </summary>
    Public Shared Function GetSQL_SubManifestConNotes(ByVal lstSubManifest As List(Of cls_TMS_Manifest), ByVal typConnection As IConnectionVars) As String
        GetSQL_SubManifestConNotes = ""
        Try
            Dim strSQL As String = ""
            If lstSubManifest Is Nothing OrElse lstSubManifest.Count < 1 Then
                Exit Function
            End If

            For Each typManifest As cls_TMS_Manifest In lstSubManifest
                ' The OR is written before each term, so the text always starts with OR and never
                ' ends with one.
                strSQL += " OR" & vbCrLf
                strSQL += " ManifestLine.ManifestID = " & typManifest.ID & vbCrLf
            Next
            GetSQL_SubManifestConNotes = strSQL
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "TMS_Manifest related code"

    ''' <summary>
    ''' Returns a Hashtable that maps each locked manifest's ReferenceCode to the Username holding
    ''' the lock. An empty table means either that there are no locks or that the query failed; the
    ''' failure is reported through Err_Handler only.
    ''' </summary>
    Public Shared Function CheckManifestRecordLock(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bCheckSubManifestRecordLock As Boolean = False) As Hashtable
        CheckManifestRecordLock = New Hashtable
        Try
            Dim strSQL As String = ""
            Dim empRecordLocks As New Hashtable
            strSQL += " DECLARE @ManifestID AS BIGINT"
            strSQL += " DECLARE @ReferenceTypeID_Manifest AS BIGINT"
            strSQL += " DECLARE @CheckSubManifest AS INT"

            ' With the flag set, the query matches manifests whose ParentID equals the given ID.
            ' The result then lists locks on the sub-manifests, not on the parent itself. Without
            ' the flag it checks only the manifest's own row.
            If bCheckSubManifestRecordLock = True Then
                strSQL += " SET @CheckSubManifest = 1 "
            Else
                strSQL += " SET @CheckSubManifest = 0 "
            End If
            strSQL += " SET @ManifestID = " & lManifestID
            ' The lock type is stored as the ID of the Param row with Param RECORD_LOCK_TYPE and
            ' Numfield1 equal to the Manifest lock type. RecordLock.RefTypeID is compared against
            ' that ID.
            strSQL += " SET @ReferenceTypeID_Manifest = (SELECT ID FROM [Param] WHERE [Param] = " & typConnection.dbcConnector.Str2SQL("RECORD_LOCK_TYPE") & " AND Numfield1 = " & Val(eRecordLockType.Manifest) & ")"

            strSQL += " SELECT " & vbTab
            strSQL += " " & vbTab & "R.ReferenceCode"
            strSQL += " " & vbTab & ", U.Username"
            strSQL += " FROM "
            strSQL += " " & vbTab & "TMS_Manifest M"
            strSQL += " " & vbTab & "INNER JOIN RecordLock R ON "
            strSQL += " " & vbTab & "("
            strSQL += " " & vbTab & vbTab & "R.RefTypeID = @ReferenceTypeID_Manifest"
            strSQL += " " & vbTab & vbTab & "AND @ManifestID ="
            strSQL += " " & vbTab & vbTab & vbTab & "CASE WHEN @CheckSubManifest = 1 THEN"
            strSQL += " " & vbTab & vbTab & vbTab & vbTab & "M.ParentID "
            strSQL += " " & vbTab & vbTab & vbTab & "ELSE"
            strSQL += " " & vbTab & vbTab & vbTab & vbTab & "M.ID "
            strSQL += " " & vbTab & vbTab & vbTab & "END "
            strSQL += " " & vbTab & vbTab & "AND M.ID = R.ReferenceID "
            strSQL += " " & vbTab & ")"
            ' The LEFT JOIN keeps locks whose user row is missing. For those, Username reads back
            ' as "" through DBNull.ToString.
            strSQL += " " & vbTab & "LEFT JOIN [User] U ON R.UserID = U.ID"
            strSQL += " ORDER BY "
            strSQL += " " & vbTab & "R.ReferenceCode"

            Dim dstSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSet)
                Case TrueFalseErrorType.TrueValue

                Case TrueFalseErrorType.FalseValue
                    With dstSet.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            ' The assignment uses the indexer, not Add, so a repeated
                            ' ReferenceCode overwrites the earlier entry instead of throwing.
                            empRecordLocks(.Rows(i)("ReferenceCode").ToString) = .Rows(i)("Username").ToString
                        Next
                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
            CheckManifestRecordLock = empRecordLocks
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "TMS_Manifest Line related code"

#End Region

#Region "Sub Manifest related code"

    ''' <summary>
    ''' Loads full manifest objects for every child of the parent whose StatusID differs from the
    ''' MANIFEST_STATUS value that CancelManifest sets, so cancelled sub-manifests are left out. A
    ''' parent ID below 1, or a database error, gives an empty list.
    ''' </summary>
    Public Shared Function GetSubManifest(ByVal lParentManifestID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Manifest)
        GetSubManifest = New List(Of cls_TMS_Manifest)
        Try
            If lParentManifestID < 1 Then
                Exit Function
            End If
            Dim lstManifests As New List(Of cls_TMS_Manifest)
            Dim strSQL As String = ""
            ' The filter text is passed into GetSQL_TMS_Manifest, so the column names must match
            ' that query's FROM clause.
            strSQL = GetSQL_TMS_Manifest(" WHERE ParentID = " & lParentManifestID & " AND StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ReturnTypes.NumField1, False), typConnection)

            Dim typCurrentManifest As cls_TMS_Manifest
            Dim dstSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSet)
                Case TrueFalseErrorType.TrueValue
                    'no manifest
                Case TrueFalseErrorType.FalseValue
                    For i As Integer = 0 To dstSet.Tables(0).Rows.Count - 1
                        typCurrentManifest = Populate_TMS_Manifest(dstSet, typConnection, i)
                        ' Rows that Populate_TMS_Manifest returns with an ID of 0 or less are
                        ' dropped rather than added to the list.
                        If typCurrentManifest.ID > 0 Then
                            lstManifests.Add(typCurrentManifest)
                        End If
                    Next
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' On an error the function leaves before the list is assigned, so the caller
                    ' gets the empty list created at the start, never a partial one.
                    Exit Function
            End Select
            GetSubManifest = lstManifests
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gives the IDs of the same non-cancelled children as GetSubManifest without loading whole
    ''' manifest objects. Unlike GetSubManifest, it has no guard against a parent ID below 1.
    ''' </summary>
    Public Shared Function GetNonCancelledSubManifestID(ByVal lParentManifestID As Long, ByVal typConnection As IConnectionVars) As List(Of Long)
        GetNonCancelledSubManifestID = New List(Of Long)
        Try
            Dim lstManifests As New List(Of Long)
            Dim strSQL As String = ""
            strSQL = "SELECT ID FROM TMS_Manifest "
            strSQL += " WHERE  "
            strSQL += " ParentID = " & lParentManifestID
            strSQL += " AND StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ReturnTypes.NumField1, False)
            ' Ascending ID order makes CancelSubManifestByParentManifestID process sub-manifests
            ' lowest ID first. When that loop stops on a failure, the point where it stopped is
            ' therefore predictable.
            strSQL += " ORDER BY ID "

            Dim dstSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstSet)
                Case TrueFalseErrorType.TrueValue
                    'no manifest
                Case TrueFalseErrorType.FalseValue
                    With dstSet.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            lstManifests.Add(CLng(Val(.Rows(i)("ID").ToString)))
                        Next
                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
            GetNonCancelledSubManifestID = lstManifests
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Cancels every non-cancelled child of the parent, not the parent itself. With bWithinTxn
    ''' True, the caller's open transaction is used and the caller must commit or roll back.
    ''' Otherwise this call owns the transaction. A parent ID of 0 returns False without touching
    ''' the database.
    ''' </summary>
    Public Shared Function CancelSubManifestByParentManifestID(ByVal lParentManifestID As Long, ByVal typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        CancelSubManifestByParentManifestID = False
        Dim bResult As Boolean = False
        Try
            If lParentManifestID = 0 Then
                Exit Function
            End If
            Dim bCanContinue As Boolean = True
            If bWithinTxn = False Then
                ' If the transaction cannot be started, Exit Function returns the False assigned
                ' to the function name, not bResult.
                bCanContinue = typConnection.dbcConnector.BeginTransaction
                If bCanContinue = False Then
                    Exit Function
                End If
            End If
            If bCanContinue = True Then
                Dim lstSubManifest As List(Of Long) = clsTMS_Manifest.GetNonCancelledSubManifestID(lParentManifestID, typConnection)
                For Each lSubManifestID As Long In lstSubManifest
                    ' Consignments are removed before the status change, with the can-be-cancelled
                    ' check turned off. Both calls receive True for bWithinTxn, so they join this
                    ' transaction instead of committing on their own.
                    bCanContinue = RemoveAllConsignmentFromManifest(lSubManifestID, typConnection, True, False)
                    If bCanContinue = True Then bCanContinue = clsTMS_Manifest.CancelManifest(lSubManifestID, typConnection, True, Nothing)
                    If bCanContinue = False Then
                        ' The first failing sub-manifest stops the loop. When this call owns the
                        ' transaction, the rollback below also undoes the sub-manifests already
                        ' processed.
                        Exit For
                    End If
                Next
            End If
            If bWithinTxn = False Then
                If bCanContinue = True Then
                    ' A failed commit also leads into the rollback and error report below.
                    bCanContinue = typConnection.dbcConnector.CommitTransaction
                End If
                If bCanContinue = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
            ' Inside a caller's transaction, a failure is only returned here; nothing is rolled
            ' back and no error is reported.
            bResult = bCanContinue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region "TMS_Manifest cancel related code"
    ''' <summary>
    ''' Runs the RemoveTrackingFromManifest stored procedure for the manifest. It is skipped when
    ''' bCheckCanItBeCancelled is True and CanManifestBeCancelled says no. Transaction ownership
    ''' follows the same bWithinTxn rule as the other cancel routines.
    ''' </summary>
    Public Shared Function RemoveAllConsignmentFromManifest(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False, Optional ByVal bCheckCanItBeCancelled As Boolean = True) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim bCanContinue As Boolean = True
            If bWithinTxn = False Then
                bCanContinue = typConnection.dbcConnector.BeginTransaction
                If Not bCanContinue Then
                    ' Returns False through the function's default value, because bResult is not
                    ' reached.
                    Exit Function
                End If
            End If

            If bCheckCanItBeCancelled = True Then
                ' A negative answer here needs no exception: it simply stops the EXEC below and
                ' leads into the rollback path when this call owns the transaction.
                bCanContinue = CanManifestBeCancelled(lManifestID, typConnection)
            End If

            Dim strSQL As String = ""
            strSQL = "EXEC dbo.RemoveTrackingFromManifest " & lManifestID

            If bCanContinue = True Then

                ' ExecTransaction runs the statement inside the transaction that is already open,
                ' whether this method began it or the caller did.
                bCanContinue = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bWithinTxn = False Then
                If bCanContinue Then
                    bCanContinue = typConnection.dbcConnector.CommitTransaction
                End If

                If Not bCanContinue Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

            bResult = bCanContinue
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets the manifest to the MANIFEST_STATUS value it excludes elsewhere. In the same batch it
    ''' sets every fleet on the manifest to NoLongerOnManifest, then writes an audit entry from the
    ''' manifest's previous status. A caller may pass typManifest, and its StatusID is then taken as
    ''' that previous status.
    ''' </summary>
    Public Shared Function CancelManifest(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False, Optional typManifest As cls_TMS_Manifest = Nothing) As Boolean
        CancelManifest = False
        Try
            Dim strSQL As String = ""
            Dim lManifestStatusID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ReturnTypes.NumField1, False)

            If typManifest Is Nothing Then
                typManifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)
            End If

            ' The fleet list is read before any update, so the batch covers the fleets attached to
            ' the manifest at the time of the call.
            Dim lstManifestFleets As List(Of cls_TMS_ManifestFleet) = clsTMS_ManifestFleet.GetManifestFleets(lManifestID, typConnection)
            strSQL = GetSQL_SetTMS_ManifestStatus(lManifestID, lManifestStatusID, typConnection)

            ' The fleet updates are appended to the status update, so all of these statements run
            ' as one batch and succeed or fail together.
            For i As Integer = 0 To lstManifestFleets.Count - 1
                strSQL += clsFleet.GetSQL_SetFleetStatus(lstManifestFleets(i).FleetID, eFleetStatus.NoLongerOnManifest, typConnection)
            Next

            If bWithinTxn Then
                ' Inside a caller's transaction only ExecTransaction runs. CompleteTransaction is
                ' used when this method must handle the transaction itself.
                CancelManifest = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                CancelManifest = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If

            ' The audit entry is written only after a successful update, and after the commit when
            ' this call owns the transaction. When typManifest is Nothing it is read above, before
            ' the update has run.
            If CancelManifest Then
                ' The new status is looked up again with the same arguments as lManifestStatusID
                ' above.
                AdManifestStatusChangeToAuditLog(lManifestID, typManifest.ManifestNumber, clsParamVar.GetID(typConnection, "MANIFEST_STATUS", -1, ReturnTypes.NumField1, False), typManifest.StatusID, typConnection, bWithinTxn)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Consignment Procesing"
    ''' <summary>
    ''' Detaches the grid from its DataView and suspends view updates, sorts the lines, and lets the
    ''' DataView overload rebuild the tables and relation. It then clears the sort and binds the
    ''' view again. The MANIFEST defaults are loaded once into a shared field and reused by later
    ''' calls.
    ''' </summary>
    Public Shared Sub ProcessConNoteItems(ByRef grdXtraGrid As LANTAVIAGrid.XtraDBGrid, ByVal sGridName As String, ByVal sRelationName As String, ByVal typConnection As IConnectionVars, Optional ByVal bIsPackage As Boolean = False)

        Try
            Dim dtvLines As DataView = grdXtraGrid.DataSource, sTmp As String = String.Empty
            grdXtraGrid.DefaultView.BeginUpdate()

            ' While the tables and relation are being rebuilt, the grid must not be bound to the
            ' view.
            grdXtraGrid.DataSource = Nothing
            If _typManifestDefaults Is Nothing Then
                _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            If Not bIsPackage AndAlso _typManifestDefaults.GetValue_DefaultValue("GROUP_BY_CONSIGN_STATUS") = clsYesNoVar.Yes(typConnection) Then
                ' Sort by status as well so that consignments are grouped by status
                dtvLines.Sort = "ConsignmentID, StatusID, CNItemLineID "
            Else
                ' For packages, or when grouping by status is off, the sort is by consignment and
                ' item line only. This matches the relation that the DataView overload builds on
                ' ConsignmentID alone.
                dtvLines.Sort = "ConsignmentID, CNItemLineID "
            End If
            ProcessConNoteItems(dtvLines, sGridName, sRelationName, typConnection, bIsPackage)
            ' The sort is cleared before binding again, so the grid shows the view in the table's
            ' own order.
            dtvLines.Sort = ""

            grdXtraGrid.DataSource = dtvLines
            grdXtraGrid.DefaultView.EndUpdate()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds "Table0" as an empty copy of the lines table and calls the row-level
    ''' AddConsignmentToItemsTable for each item line that is not deleted. It then drops the rows
    ''' marked Deleted = Yes, zeroes CNItemLineID on the remaining rows, and relates the lines table
    ''' to Table0 under sRelationName. The relation is built on ConsignmentID, plus StatusID when
    ''' grouping by status is on and bFromPackage is False.
    ''' </summary>
    Public Shared Sub ProcessConNoteItems(ByVal dtvLines As DataView, ByVal sGridName As String, ByVal sRelationName As String, typConnection As IConnectionVars, Optional bFromPackage As Boolean = False)

        Try
            Dim iStartingRow As Integer = 0
            If _typManifestDefaults Is Nothing Then
                _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            Dim dtbConsignLines As DataTable = dtvLines.Table.Clone
            dtbConsignLines.TableName = "Table0"
            ' The relation named sRelationName is removed before "Table0", because a table still
            ' used by a relation cannot be taken out of the DataSet.
            If Not dtvLines.Table.DataSet.Tables("Table0") Is Nothing Then
                If dtvLines.Table.DataSet.Relations.Count > 0 Then
                    For iRelation As Integer = 0 To dtvLines.Table.DataSet.Relations.Count - 1
                        If dtvLines.Table.DataSet.Relations(iRelation).RelationName = sRelationName Then
                            dtvLines.Table.DataSet.Relations.RemoveAt(iRelation)
                            Exit For
                        End If
                    Next
                End If
                dtvLines.Table.DataSet.Tables.Remove("Table0")
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbConsignLines)
            ' The clone may have been taken before this column existed, so "Deleted" is added to
            ' each table separately to keep their columns matching.
            If Not dtvLines.Table.Columns.Contains("Deleted") Then
                dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If
            ' AcceptChanges marks every row Unchanged, so the row edits and deletes that follow
            ' start from a committed state.
            dtvLines.Table.AcceptChanges()

            If Not dtbConsignLines.Columns.Contains("Deleted") Then
                dtbConsignLines.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If

            ' Only item lines with a positive CNItemLineID are visited. iStartingRow counts every
            ' visited row, including those skipped as deleted, so it tracks the row's position in
            ' this filtered view.
            dtvLines.RowFilter = "CNItemLineID > 0 "
            For Each drvLines As DataRowView In dtvLines
                If Val(drvLines("Deleted").ToString) = 0 Then
                    AddConsignmentToItemsTable(drvLines, dtvLines, sGridName, iStartingRow, typConnection, bFromPackage)
                End If
                iStartingRow += 1
            Next
            dtvLines.Table.AcceptChanges()

            ' Removes the rows whose Deleted flag is Yes once the loop has finished. Because the
            ' loop reads the flag as each row is reached, a row marked during the loop is skipped
            ' when its turn comes.
            Dim drsDelete() As DataRow = dtvLines.Table.Select("Deleted = " & YesNoType.Yes)
            For i As Integer = 0 To drsDelete.Length - 1
                drsDelete(i).Delete()
            Next
            ' After AcceptChanges, the rows marked for deletion leave the table entirely instead
            ' of lingering in the Deleted state.
            dtvLines.Table.AcceptChanges()

            dtvLines.RowFilter = ""
            For Each drvLines As DataRowView In dtvLines
                ' Every remaining row is zeroed, so on this table the CNItemLineID > 0 filter
                ' above matches nothing afterwards.
                drvLines("CNItemLineID") = 0
            Next

            If Not bFromPackage AndAlso _typManifestDefaults.GetValue_DefaultValue("GROUP_BY_CONSIGN_STATUS") = clsYesNoVar.Yes(typConnection) Then
                ' Relate on consignment and status so that consignments with different status are not merged into one group
                dtvLines.Table.DataSet.Relations.Add(sRelationName, _
                                                 New DataColumn() {dtvLines.Table.Columns("ConsignmentID"), dtvLines.Table.Columns("StatusID")}, _
                                                 New DataColumn() {dtbConsignLines.Columns("ConsignmentID"), dtbConsignLines.Columns("StatusID")}, False)
            Else
                ' Passing False for createConstraints adds no unique constraint on the parent
                ' column. The lines table can therefore hold several rows with the same
                ' ConsignmentID.
                dtvLines.Table.DataSet.Relations.Add(New DataRelation(sRelationName, dtvLines.Table.Columns("ConsignmentID"), dtbConsignLines.Columns("ConsignmentID"), False))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the row at position iRow of dtvLines to the overload that takes a single DataRowView,
    ''' leaving the other arguments unchanged.
    ''' </summary>
    Private Shared Sub AddConsignmentToItemsTable(ByVal dtvLines As DataView, ByRef dtvConsLines As DataView, ByVal iRow As Integer, ByVal sGridName As String, ByVal iStartingRow As Integer, typConnection As IConnectionVars, Optional ByVal bFromPackage As Boolean = False)
        Try
            AddConsignmentToItemsTable(dtvLines(iRow), dtvConsLines, sGridName, iStartingRow, typConnection, bFromPackage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


End Class
