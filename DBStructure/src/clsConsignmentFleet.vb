' Maps TMS_ConsignmentFleet rows to cls_TMS_ConsignmentFleet objects and builds the SQL that
' selects, inserts, updates and deletes them. Reads go from GetSQL_TMS_ConsignmentFleet through
' the connector's GetDataSet into Populate_TMS_ConsignmentFleetList. Writes pass SQL text from the
' GetSQL_ builders to the shared connector's ExecTransaction. UpdateTMS_ConsignmentFleet, and
' InsertTMS_ConsignmentFleet when bWithinTxn is False, begin and end their own transaction.
' SaveFleets never begins, commits or rolls back, so the caller must open a transaction on the
' same connector and decide its outcome. Errors are reported through chlHandler.Err_Handler and
' are not rethrown, and a failed builder returns an EXEC LogCriticalError statement.
Imports System.Text
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Public Class clsConsignmentFleet
#Region " Populate TMS_ConsignmentFleet "
    ''' <summary>
    ''' Reads only the first table. An empty dataset gives an empty list. In the error state the
    ''' fault is reported and an empty list comes back. If a row throws, the Catch reports it and
    ''' the rows added before it are returned.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentFleetList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentFleet)
        Dim lList As New List(Of cls_TMS_ConsignmentFleet)
        Try
            ' DatasetIsEmpty is three-valued, so a failed query is told apart from one that
            ' returned no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Return lList
                Case TrueFalseErrorType.False
                    For Each aRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_ConsignmentFleet As New cls_TMS_ConsignmentFleet

                        If Not IsDBNull(aRow.Item("ID")) Then
                            typTMS_ConsignmentFleet.ID = aRow.Item("ID")
                        End If
                        ' ConsignmentID is read with no DBNull check, so a null value throws and
                        ' ends the loop through the Catch below.
                        typTMS_ConsignmentFleet.ConsignmentID = aRow.Item("ConsignmentID")
                        If Not IsDBNull(aRow.Item("FleetID")) Then
                            typTMS_ConsignmentFleet.FleetID = aRow.Item("FleetID")
                        End If
                        If Not IsDBNull(aRow.Item("CNItemLineID")) Then
                            typTMS_ConsignmentFleet.CNItemLineID = aRow.Item("CNItemLineID")
                        End If
                        ' These columns are read only when present. GetSQL_TMS_ConsignmentFleet
                        ' selects FleetNo but not PrevFleetID, so lines loaded through it keep
                        ' _PrevFleetID at its default.
                        If dtsDataset.Tables(0).Columns.Contains("PrevFleetID") Then
                            If Not IsDBNull(aRow.Item("PrevFleetID")) Then
                                typTMS_ConsignmentFleet._PrevFleetID = aRow.Item("PrevFleetID")
                            End If
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("FleetNo") Then
                            ' ToString lets a null FleetNo, which the LEFT JOIN produces when no
                            ' Fleet row matches, be stored without throwing.
                            typTMS_ConsignmentFleet._FleetNo = aRow.Item("FleetNo").ToString()
                        End If

                        lList.Add(typTMS_ConsignmentFleet)
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lList
    End Function
#End Region
#Region " Update TMS_ConsignmentFleet "
    ''' <summary>
    ''' Runs a single UPDATE in its own transaction and returns True only when both the execute and
    ''' the commit succeed. Any other outcome rolls back and reports the connector's stored error.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentFleet(ByVal typTMS_ConsignmentFleet As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars) As Boolean
        UpdateTMS_ConsignmentFleet = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_TMS_ConsignmentFleet(typTMS_ConsignmentFleet, typConnection)
            UpdateTMS_ConsignmentFleet = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is tried only after a successful execute. A False from the commit falls into
            ' the rollback branch below.
            If UpdateTMS_ConsignmentFleet Then UpdateTMS_ConsignmentFleet = typConnection.dbcConnector.CommitTransaction()
            If Not UpdateTMS_ConsignmentFleet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region " Insert TMS_ConsignmentFleet "
    ''' <summary>
    ''' When bWithinTxn is True, the caller owns the transaction: nothing is begun, committed or
    ''' rolled back here, and a False from ExecTransaction is returned without being reported. The
    ''' new row's ID is not read back.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentFleet(ByVal typTMS_ConsignmentFleet As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        InsertTMS_ConsignmentFleet = False

        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_TMS_ConsignmentFleet(typTMS_ConsignmentFleet, typConnection)
            InsertTMS_ConsignmentFleet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bWithinTxn Then
                If InsertTMS_ConsignmentFleet Then InsertTMS_ConsignmentFleet = typConnection.dbcConnector.CommitTransaction()
                If Not InsertTMS_ConsignmentFleet Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Clears the reported error so a later GetErrorException does not surface it a
                    ' second time.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Picks a statement for each line. _Deleted gives a DELETE, ID &gt; 0 gives an UPDATE, and
    ''' anything else gives an INSERT. It stops at the first failed statement and returns False.
    ''' Statements already run are left for the caller's transaction to commit or roll back. Failed
    ''' executes are not reported here; only exceptions are.
    ''' </summary>
    Public Shared Function SaveFleets(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = True

        Try
            Dim sSQL As String
            For Each fleetLine As cls_TMS_ConsignmentFleet In typConsignment.FleetLines
                ' Stamps the parent ID on every line before its SQL is built, so the consignment
                ' must already have its ID.
                fleetLine.ConsignmentID = typConsignment.ID

                ' Checked before ID, so a flagged line is deleted even if it was never inserted.
                ' With ID 0 the DELETE matches WHERE [ID] = 0.
                If fleetLine._Deleted Then
                    sSQL = GetSQL_Delete_TMS_ConsignmentFleet(fleetLine, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                ElseIf fleetLine.ID > 0 Then
                    sSQL = GetSQL_Update_TMS_ConsignmentFleet(fleetLine, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess Then
                        ' Manifest rows are touched only when the fleet changed. Example:
                        ' _PrevFleetID 5 and FleetID 7 make manifest fleet rows for fleet 5 on
                        ' this item line point to 7.
                        If fleetLine._PrevFleetID <> fleetLine.FleetID Then
                            sSQL = GetSQL_UpdateManifestFleet(typConsignment.ID, fleetLine, typConnection)
                            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If
                    End If
                Else    'Insert new fleet line
                    sSQL = GetSQL_Insert_TMS_ConsignmentFleet(fleetLine, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bSuccess Then
                        ' Stores the key the database generated, so the next save takes the UPDATE
                        ' branch instead of inserting again. It relies on Identity reading the
                        ' insert just executed.
                        fleetLine.ID = typConnection.dbcConnector.Identity()
                    End If
                End If

                If Not bSuccess Then Exit For
            Next
        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' ID is left out, so the database assigns it. Values are concatenated unquoted. Example:
    ''' ConsignmentID 12, FleetID 3 and CNItemLineID 40 give VALUES ( 12, 3, 40 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentFleet(ByVal typTMS_ConsignmentFleet As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TMS_ConsignmentFleet = ""
        Try
            With typTMS_ConsignmentFleet
                GetSQL_Insert_TMS_ConsignmentFleet = " INSERT INTO [TMS_ConsignmentFleet] " 'mandatory
                GetSQL_Insert_TMS_ConsignmentFleet &= " ( "
                GetSQL_Insert_TMS_ConsignmentFleet &= "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentFleet &= ", [FleetID] "
                GetSQL_Insert_TMS_ConsignmentFleet &= ", [CNItemLineID] "
                GetSQL_Insert_TMS_ConsignmentFleet &= " ) "
                GetSQL_Insert_TMS_ConsignmentFleet &= " VALUES "
                GetSQL_Insert_TMS_ConsignmentFleet &= " ( "

                GetSQL_Insert_TMS_ConsignmentFleet &= "  " & .ConsignmentID
                GetSQL_Insert_TMS_ConsignmentFleet &= ", " & .FleetID
                GetSQL_Insert_TMS_ConsignmentFleet &= ", " & .CNItemLineID
                GetSQL_Insert_TMS_ConsignmentFleet &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the returned text runs the LogCriticalError procedure with this method's
            ' name, so a caller that executes it logs the fault instead of running broken SQL. The
            ' other builders do the same.
            GetSQL_Insert_TMS_ConsignmentFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region " Update TMS_ConsignmentFleet "
    ''' <summary>
    ''' Rewrites all three data columns of the row whose ID matches. Example: ID 9 ends in WHERE
    ''' [ID] = 9.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentFleet(ByVal typTMS_ConsignmentFleet As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_TMS_ConsignmentFleet = ""
        Try
            With typTMS_ConsignmentFleet
                GetSQL_Update_TMS_ConsignmentFleet = " UPDATE [TMS_ConsignmentFleet] " 'mandatory
                GetSQL_Update_TMS_ConsignmentFleet &= " SET "
                GetSQL_Update_TMS_ConsignmentFleet &= " [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_ConsignmentFleet &= ", [FleetID] = " & .FleetID
                GetSQL_Update_TMS_ConsignmentFleet &= ", [CNItemLineID] = " & .CNItemLineID
                GetSQL_Update_TMS_ConsignmentFleet &= " WHERE "
                GetSQL_Update_TMS_ConsignmentFleet &= " [ID] "
                GetSQL_Update_TMS_ConsignmentFleet &= " = "
                GetSQL_Update_TMS_ConsignmentFleet &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ConsignmentFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Delete TMS_ConsignmentFleet"
    ''' <summary>
    ''' Deletes by ID alone; no other column is checked.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentFleet(ByVal typTMS_ConsignmentFleet As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars) As String
        Try

            GetSQL_Delete_TMS_ConsignmentFleet = " DELETE [TMS_ConsignmentFleet] " 'mandatory
            GetSQL_Delete_TMS_ConsignmentFleet &= " WHERE "
            GetSQL_Delete_TMS_ConsignmentFleet &= " [ID] = " & typTMS_ConsignmentFleet.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_ConsignmentFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region " Create Get (All) SQL "
    ''' <summary>
    ''' Wraps the join in a derived table aliased TMS_ConsignmentFleet, so sCondition can use bare
    ''' column names, including FleetNo, without qualifiers. sCondition is appended verbatim and
    ''' must carry its own keyword, e.g. " WHERE [ConsignmentID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentFleet(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TMS_ConsignmentFleet = ""
        Try
            GetSQL_TMS_ConsignmentFleet = "SELECT * FROM "
            GetSQL_TMS_ConsignmentFleet &= " (SELECT "
            GetSQL_TMS_ConsignmentFleet &= "  [TMS_ConsignmentFleet].[ID] "
            GetSQL_TMS_ConsignmentFleet &= ", [TMS_ConsignmentFleet].[ConsignmentID] "
            GetSQL_TMS_ConsignmentFleet &= ", [Fleet].[ID] AS FleetID"
            GetSQL_TMS_ConsignmentFleet &= ", [Fleet].[FleetNo] "
            GetSQL_TMS_ConsignmentFleet &= ", [TMS_ConsignmentFleet].[CNItemLineID] "
            GetSQL_TMS_ConsignmentFleet &= " FROM [TMS_ConsignmentFleet] "
            ' LEFT JOIN keeps lines with no matching Fleet row. Their FleetID then comes back
            ' null, because it is taken from Fleet.ID, and Populate leaves it at its default.
            GetSQL_TMS_ConsignmentFleet &= " LEFT JOIN Fleet ON [Fleet].ID = [TMS_ConsignmentFleet].FleetID "
            GetSQL_TMS_ConsignmentFleet &= " ) AS [TMS_ConsignmentFleet] "
            GetSQL_TMS_ConsignmentFleet &= sCondition
        Catch ex As Exception
            GetSQL_TMS_ConsignmentFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds an IF EXISTS block that acts only when a TMS_ManifestLine row carries this
    ''' consignment and item line. It either adds or repoints TMS_ManifestFleet rows for those
    ''' manifests.
    ''' </summary>
    Public Shared Function GetSQL_UpdateManifestFleet(lConsignmentID As Long, ByVal typFleetLine As cls_TMS_ConsignmentFleet, ByVal typConnection As IConnectionVars) As String
        Try
            Dim sSQL As New StringBuilder
            sSQL.AppendLine($"IF EXISTS(SELECT ID FROM TMS_ManifestLine WHERE ConsignmentID = {lConsignmentID} AND CNItemLineID = {typFleetLine.CNItemLineID})")
            sSQL.AppendLine("BEGIN")
            ' A _PrevFleetID of 0 is treated as "no fleet before". One TMS_ManifestFleet row is
            ' inserted per matching manifest line, so two matching lines on the same manifest give
            ' two rows.
            If typFleetLine._PrevFleetID = 0 Then
                sSQL.AppendLine("INSERT INTO TMS_ManifestFleet(ManifestID, FleetID) ")
                sSQL.AppendLine($" SELECT ManifestID, {typFleetLine.FleetID} FROM TMS_ManifestLine")
                sSQL.AppendLine($" WHERE ConsignmentID = {lConsignmentID} AND CNItemLineID = {typFleetLine.CNItemLineID}")
            Else
                sSQL.AppendLine($"UPDATE TMS_ManifestFleet SET FleetID = {typFleetLine.FleetID}")
                sSQL.AppendLine("FROM TMS_ManifestFleet ")
                ' The join to TMS_Manifest limits the update to manifest fleet rows whose manifest
                ' header exists.
                sSQL.AppendLine("INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestFleet.ManifestID")
                sSQL.AppendLine("INNER JOIN TMS_ManifestLine on TMS_ManifestLine.ManifestID = TMS_ManifestFleet.ManifestID")
                sSQL.AppendLine($"WHERE TMS_ManifestLine.ConsignmentID = {lConsignmentID} AND TMS_ManifestLine.CNItemLineID = {typFleetLine.CNItemLineID}")
                ' Matching on the previous fleet leaves the manifest's other fleets unchanged.
                sSQL.AppendLine($"AND TMS_ManifestFleet.FleetID = {typFleetLine._PrevFleetID}")
            End If
            sSQL.AppendLine("END")
            Return sSQL.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

        End Try
    End Function

#Region " Get All TMS_ConsignmentFleet "
    ''' <summary>
    ''' Delegates with " WHERE [ID] = n". An unmatched ID gives a new empty object, while a failure
    ''' in the overload gives Nothing, which replaces the default.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentFleet(ByVal lTMS_ConsignmentFleetID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentFleet
        Dim typTMS_ConsignmentFleet As New cls_TMS_ConsignmentFleet
        Try
            typTMS_ConsignmentFleet = GetTMS_ConsignmentFleet(" WHERE [ID] = " & lTMS_ConsignmentFleetID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentFleet
    End Function
    ''' <summary>
    ''' Three outcomes are distinct: the first matching row, a new empty object when nothing
    ''' matches, or Nothing after an exception.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentFleet(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentFleet
        Try
            Dim sSQL As String = GetSQL_TMS_ConsignmentFleet(typConnection, sSearchClause)
            Dim lList As List(Of cls_TMS_ConsignmentFleet) = Populate_TMS_ConsignmentFleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lList.Count > 0 Then Return lList(0)
            Return New cls_TMS_ConsignmentFleet
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' All matching rows in query order. A failure before Populate returns leaves the empty list
    ''' created above.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentFleetList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentFleet)
        Dim lList As New List(Of cls_TMS_ConsignmentFleet)
        Try
            Dim sSQL As String = GetSQL_TMS_ConsignmentFleet(typConnection, sSearchClause)
            lList = Populate_TMS_ConsignmentFleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lList
    End Function
#End Region
End Class
