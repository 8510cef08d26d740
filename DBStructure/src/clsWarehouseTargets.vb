''' <summary>
''' Maps rows of the WMS_WarehouseTargets table to target entities and builds the SQL text used to
''' read and write them. Retrieval builds a SELECT from GetSQL_WMS_WarehouseTargets plus a
''' caller-supplied clause, runs it through the connector's GetDataView, and turns the rows into
''' entities with Populate_WMS_WarehouseTargetsList. InsertWMS_WarehouseTargets and
''' UpdateWMS_WarehouseTargets each wrap a single statement in their own transaction.
''' SaveWarehouseTargets replaces a warehouse's whole target set with a delete followed by inserts,
''' and does not begin or commit a transaction itself. Every failure is passed to
''' typConnection.chlHandler.Err_Handler rather than thrown.
''' </summary>
Public Class clsWarehouseTargets

#Region "Hydrate"

    ''' <summary>
    ''' Reads the view by index, so rows arrive in the view's own order and respect any sort or
    ''' filter on it. Each row must expose the six columns that GetSQL_WMS_WarehouseTargets selects.
    ''' The method returns an empty list when the view is missing.
    ''' </summary>
    Public Shared Function Populate_WMS_WarehouseTargetsList(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets)

        Populate_WMS_WarehouseTargetsList = New List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets)

        Try

            ' A missing view or table is treated as a failed query: the connector's last stored
            ' error is reported and the list stays empty.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Else
                For lValue As Integer = 0 To dtvLines.Count - 1
                    Dim drv As DataRowView = dtvLines(lValue)
                    Dim typWMS_WarehouseTargets As New LANTAVIA.Entities.cls_WMS_WarehouseTargets
                    ' These assignments rely on late conversion from Object. A DBNull in any
                    ' column throws InvalidCastException, which the Catch below reports, and the
                    ' list then holds only the rows added before that row.
                    typWMS_WarehouseTargets.ID = drv("ID")
                    typWMS_WarehouseTargets.WarehouseID = drv("WarehouseID")
                    typWMS_WarehouseTargets.TargetMonth = drv("TargetMonth")
                    typWMS_WarehouseTargets.AvgPerSale = drv("AvgPerSale")
                    typWMS_WarehouseTargets.ItemsPerTxn = drv("ItemsPerTxn")
                    typWMS_WarehouseTargets.StoreTarget = drv("StoreTarget")
                    Populate_WMS_WarehouseTargetsList.Add(typWMS_WarehouseTargets)

                    drv = Nothing
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Returns True only when the UPDATE runs and the commit also succeeds. Any other outcome rolls
    ''' the transaction back and reports the error.
    ''' </summary>
    Public Shared Function UpdateWMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As LANTAVIA.Entities.cls_WMS_WarehouseTargets, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The transaction is opened before the SQL is built. The Catch below can therefore
            ' always issue a rollback, even when building the statement throws.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_WMS_WarehouseTargets(typWMS_WarehouseTargets, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is tried only after a successful execute. A failed commit sets bSuccess
            ' back to False, which sends the flow into the rollback branch as well.
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Covers both a failed execute and a failed commit. The connector's stored exception
            ' carries the cause, because ExecTransaction and CommitTransaction only return a
            ' Boolean.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception anywhere after BeginTransaction rolls back before reporting, so no
            ' transaction is left open on the connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return bSuccess

    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Same begin, execute, commit and rollback sequence as UpdateWMS_WarehouseTargets, used for a
    ''' single new row. The ID generated for the row is not read back into the entity.
    ''' </summary>
    Public Shared Function InsertWMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As LANTAVIA.Entities.cls_WMS_WarehouseTargets, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_WMS_WarehouseTargets(typWMS_WarehouseTargets, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "Save"
    ''' <summary>
    ''' Replaces all targets of one warehouse. It deletes every row with the warehouse's ID, then
    ''' inserts each entity in typWarehouse.WarehouseTargets. For example, a warehouse with ID 7 and
    ''' three targets produces one DELETE and three INSERTs. With an empty list only the delete
    ''' runs, and its result is returned. The method opens and commits no transaction, so grouping
    ''' the delete and inserts into one unit is left to the caller.
    ''' </summary>
    Public Shared Function SaveWarehouseTargets(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_WMS_WarehouseTargets(typWarehouse.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then
                For Each typWT As LANTAVIA.Entities.cls_WMS_WarehouseTargets In typWarehouse.WarehouseTargets
                    ' Each target is stamped with the warehouse ID before its INSERT is built.
                    ' This means the inserted rows belong to this warehouse even if an entity
                    ' carried another or zero WarehouseID.
                    typWT.WarehouseID = typWarehouse.ID
                    sSQL = GetSQL_Insert_WMS_WarehouseTargets(typWT, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' Stops at the first failed insert and skips the remaining targets. Rows
                    ' already written by this call are not undone here.
                    If Not bSuccess Then
                        Return False
                    End If

                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' ID is not in the column list, so its value comes from the database side. The three numeric
    ''' target values are formatted with InvariantCulture so the decimal separator is always a
    ''' point. For example, 12.5 in a culture that uses a comma becomes "12.5" and not "12,5", which
    ''' SQL would read as two separate values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As LANTAVIA.Entities.cls_WMS_WarehouseTargets, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_WarehouseTargets
                sSQL = " INSERT INTO [WMS_WarehouseTargets] "
                sSQL &= " ( "
                sSQL &= "  [WarehouseID] "
                sSQL &= ", [TargetMonth] "
                sSQL &= ", [AvgPerSale] "
                sSQL &= ", [ItemsPerTxn] "
                sSQL &= ", [StoreTarget] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .WarehouseID
                sSQL &= ", " & .TargetMonth
                sSQL &= ", " & Convert.ToString(.AvgPerSale, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.ItemsPerTxn, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.StoreTarget, Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller receives an EXEC LogCriticalError statement instead of
            ' the INSERT. Executing the returned text then runs that procedure in place of the row
            ' write.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Matches on ID and rewrites every other column, including WarehouseID, so an update can move
    ''' a target to another warehouse. For example, ID 42 ends with " WHERE [ID] = 42". Decimals use
    ''' InvariantCulture for the same reason as in the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_WarehouseTargets(ByVal typWMS_WarehouseTargets As LANTAVIA.Entities.cls_WMS_WarehouseTargets, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_WarehouseTargets
                sSQL = " UPDATE [WMS_WarehouseTargets] "
                sSQL &= " SET "
                sSQL &= "  [WarehouseID] = " & .WarehouseID
                sSQL &= ", [TargetMonth] = " & .TargetMonth
                sSQL &= ", [AvgPerSale] = " & Convert.ToString(.AvgPerSale, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ItemsPerTxn] = " & Convert.ToString(.ItemsPerTxn, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [StoreTarget] = " & Convert.ToString(.StoreTarget, Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

''' <summary>
''' Removes every target row of one warehouse and is used by SaveWarehouseTargets before it
''' re-inserts them. An ID of 0 matches rows whose WarehouseID is 0.
''' </summary>
Public Shared Function GetSQL_Delete_WMS_WarehouseTargets (ByVal lWarehouseID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

        sSQL = " DELETE [WMS_WarehouseTargets] "
        sSQL &= " WHERE "
        sSQL &= " [WarehouseID] = " & lWarehouseID

    Catch ex As Exception
        sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must bring its own leading
    ''' space and keyword, as in " WHERE [ID] = 5". An empty condition selects every row. The column
    ''' list must stay in step with the names read in Populate_WMS_WarehouseTargetsList.
    ''' </summary>
    Public Shared Function GetSQL_WMS_WarehouseTargets(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [TargetMonth] "
            sSQL &= ", [AvgPerSale] "
            sSQL &= ", [ItemsPerTxn] "
            sSQL &= ", [StoreTarget] "
            sSQL &= " FROM [WMS_WarehouseTargets] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Retrieve"

    ''' <summary>
    ''' Delegates to the string overload with " WHERE [ID] = n". An ID with no row therefore yields
    ''' a new empty entity rather than Nothing.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargets(ByVal lWMS_WarehouseTargetsID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_WarehouseTargets

        GetWMS_WarehouseTargets = New LANTAVIA.Entities.cls_WMS_WarehouseTargets

        Try

            GetWMS_WarehouseTargets = GetWMS_WarehouseTargets(" WHERE [ID] = " & lWMS_WarehouseTargetsID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first hydrated row, or a fresh empty entity when nothing matches. Without an
    ''' ORDER BY in the clause, the database decides which matching row comes first.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargets(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_WarehouseTargets

        Dim lstTmp As List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets) = New List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_WarehouseTargets(typConnection, sSearchClause)
            lstTmp = Populate_WMS_WarehouseTargetsList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
            If lstTmp.Count > 0 Then
                Return lstTmp(0)
            Else
                Return New LANTAVIA.Entities.cls_WMS_WarehouseTargets
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' lstTmp is created before the Try, so a failed query or an exception still returns an empty
    ''' list and not Nothing.
    ''' </summary>
    Public Shared Function GetWMS_WarehouseTargetsList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets)

        Dim lstTmp As List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets) = New List(Of LANTAVIA.Entities.cls_WMS_WarehouseTargets)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_WarehouseTargets(typConnection, sSearchClause)
            lstTmp = Populate_WMS_WarehouseTargetsList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstTmp

    End Function

#End Region

End Class
