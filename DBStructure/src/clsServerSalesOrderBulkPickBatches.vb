' Reads, inserts and updates rows of the ServerSalesOrderBulkPickBatches table, mapping each row
' to a cls_ServerSalesOrderBulkPickBatches entity. All methods are shared, and each takes an
' IConnectionVars whose dbcConnector runs SQL and transactions and whose chlHandler receives
' errors. Reads go from the select builder through GetDataSet into
' Populate_ServerSalesOrderBulkPickBatchesList. Writes go through
' SaveServerSalesOrderBulkPickBatches, which looks the row up by ID and then calls Insert or
' Update, each running one generated statement in its own transaction. Errors are reported and not
' rethrown, so callers see failure through return values: False, Nothing, an empty list or, from
' the SQL builders, a LogCriticalError call in place of the statement.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' The class has no fields or instance members, so the connection passed to each call supplies all
''' the state a call uses.
''' </summary>
Public Class clsServerSalesOrderBulkPickBatches

#Region "Populate Methods"

    ''' <summary>
    ''' Turns the first table of a dataset into entities, one per row and in row order.
    ''' DatasetIsEmpty has three outcomes: False reads the rows, True gives an empty list with no
    ''' report, and ErrorOccurred reports the connector's stored exception and also gives an empty
    ''' list. An exception part-way through the rows is reported, and the rows already added are
    ''' still returned. The column names read here must match the ones selected by
    ''' GetSQL_ServerSalesOrderBulkPickBatches.
    ''' </summary>
    Public Shared Function Populate_ServerSalesOrderBulkPickBatchesList(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_ServerSalesOrderBulkPickBatches)
        Dim lstServerSalesOrderBulkPickBatchesList As New List(Of cls_ServerSalesOrderBulkPickBatches)
        Dim enmIsEmpty As TrueFalseErrorType
        Try
            'Check if the dataset is empty
            enmIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            'Check for errors in the dataset operation
            If enmIsEmpty <> TrueFalseErrorType.ErrorOccurred Then
                'Only read the rows if the dataset is not empty
                If enmIsEmpty = TrueFalseErrorType.[False] Then
                    For Each dtrRow As System.Data.DataRow In dtsDataset.Tables(0).Rows
                        Dim typServerSalesOrderBulkPickBatches As New cls_ServerSalesOrderBulkPickBatches
                        typServerSalesOrderBulkPickBatches.ID = dtrRow.Item("ID")
                        typServerSalesOrderBulkPickBatches.BoxNumber = dtrRow.Item("BoxNumber")
                        typServerSalesOrderBulkPickBatches.BulkPickSlipID = dtrRow.Item("BulkPickSlipID")
                        typServerSalesOrderBulkPickBatches.ProductID = dtrRow.Item("ProductID")
                        ' ToString turns a DBNull serial/batch value into an empty string, so a
                        ' null in this column does not stop the row from being mapped.
                        typServerSalesOrderBulkPickBatches.SerialBatch = dtrRow.Item("SerialBatch").ToString
                        ' Only the two dates are null-checked. A null date leaves the property at
                        ' the value the new entity started with, and the insert and update
                        ' builders later write that value back through Date2SQL.
                        If Not IsDBNull(dtrRow.Item("UseByDate")) Then typServerSalesOrderBulkPickBatches.UseByDate = dtrRow.Item("UseByDate")
                        If Not IsDBNull(dtrRow.Item("MfgDate")) Then typServerSalesOrderBulkPickBatches.MfgDate = dtrRow.Item("MfgDate")
                        typServerSalesOrderBulkPickBatches.GradeID = dtrRow.Item("GradeID")
                        typServerSalesOrderBulkPickBatches.QtyShipped = dtrRow.Item("QtyShipped")
                        typServerSalesOrderBulkPickBatches.QtyPicked = dtrRow.Item("QtyPicked")
                        typServerSalesOrderBulkPickBatches.PickedFlag = dtrRow.Item("PickedFlag")
                        typServerSalesOrderBulkPickBatches.ProductUOMID = dtrRow.Item("ProductUOMID")
                        typServerSalesOrderBulkPickBatches.PackageID = dtrRow.Item("PackageID")
                        typServerSalesOrderBulkPickBatches.BinLocationID = dtrRow.Item("BinLocationID")

                        lstServerSalesOrderBulkPickBatchesList.Add(typServerSalesOrderBulkPickBatches)
                        dtrRow = Nothing
                    Next
                End If
            Else
                ' Reached only when DatasetIsEmpty returns ErrorOccurred. The error passed on is
                ' the one the connector returns from GetErrorException, not an exception raised in
                ' this method.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstServerSalesOrderBulkPickBatchesList
    End Function

#End Region

#Region "Update method(s)"

    ''' <summary>
    ''' Overwrites every data column of the row whose ID matches the entity, inside one transaction
    ''' opened here. Update leaves the connector's stored error in place after reporting it, while
    ''' Insert clears it.
    ''' </summary>
    Public Shared Function UpdateServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As Boolean
        Dim SQLString As String
        Dim blnUpdatedOK As Boolean
        Try
            typConnection.dbcConnector.BeginTransaction()
            'update the BPS
            SQLString = GetSQL_Update_ServerSalesOrderBulkPickBatches(typServerSalesOrderBulkPickBatches, typConnection)
            blnUpdatedOK = typConnection.dbcConnector.ExecTransaction(SQLString)

            If blnUpdatedOK = True Then
                ' The flag takes the commit result only after ExecTransaction has succeeded, so a
                ' commit is never attempted for a statement that failed.
                blnUpdatedOK = typConnection.dbcConnector.CommitTransaction
            End If

            ' Both a failed statement and a failed commit end here: the transaction is rolled back
            ' and the connector's stored error is reported.
            If blnUpdatedOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The exception path also rolls back, then reports the caught exception itself instead
            ' of the connector's stored error.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnUpdatedOK
    End Function

#End Region

#Region "Insert method(s)"

    ''' <summary>
    ''' Follows the same begin, execute, commit-or-rollback sequence as the update. The entity's ID
    ''' is not part of the insert, so the new row's ID comes from the table and is not copied back
    ''' onto the passed entity.
    ''' </summary>
    Public Shared Function InsertServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As Boolean
        Dim SQLString As String
        Dim blnInsertedOK As Boolean
        Try
            typConnection.dbcConnector.BeginTransaction()
            'insert new BPS
            SQLString = GetSQL_Insert_ServerSalesOrderBulkPickBatches(typServerSalesOrderBulkPickBatches, typConnection)
            blnInsertedOK = typConnection.dbcConnector.ExecTransaction(SQLString)

            If blnInsertedOK = True Then
                blnInsertedOK = typConnection.dbcConnector.CommitTransaction
            End If

            If blnInsertedOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing happens only after Err_Handler has been given the stored error, so the
                ' report still carries it.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnInsertedOK
    End Function

#End Region

#Region "Save Method(s)"

    ''' <summary>
    ''' The fetched row decides the statement. For example, an entity with ID 57 whose row exists
    ''' fetches ID 57 and runs UPDATE ... WHERE [ID] = 57. An entity with ID 0, or with an ID that
    ''' has no row, gets back a new, unfilled entity; when that entity's ID is 0, the insert runs
    ''' and the table assigns a fresh ID.
    ''' </summary>
    Public Shared Function SaveServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As Boolean
        Dim typTempServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches
        Dim blnAns As Boolean
        typTempServerSalesOrderBulkPickBatches = GetServerSalesOrderBulkPickBatches(typServerSalesOrderBulkPickBatches.ID, typConnection)
        ' When the stored line could not be read, nothing is written.
        If typTempServerSalesOrderBulkPickBatches Is Nothing Then
            Return False
        End If
        ' The ID tested is the fetched entity's, not the caller's, so the caller's ID only serves
        ' as the search key.
        If typTempServerSalesOrderBulkPickBatches.ID = 0 Then
            blnAns = InsertServerSalesOrderBulkPickBatches(typServerSalesOrderBulkPickBatches, typConnection)
        Else
            blnAns = UpdateServerSalesOrderBulkPickBatches(typServerSalesOrderBulkPickBatches, typConnection)
        End If
        Return blnAns
    End Function

#End Region

#Region "Sql Command Generator Methods"

    ''' <summary>
    ''' Builds one INSERT with 13 columns and 13 values in matching order, so a new column has to be
    ''' added at the same position in both lists. Numbers are joined in as text with &amp;, text
    ''' goes through Str2SQL, and dates go through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As String
        Dim SQLString As String = ""
        Try
            With typServerSalesOrderBulkPickBatches
                SQLString = " INSERT INTO [ServerSalesOrderBulkPickBatches] "
                SQLString += " ( "
                'Auto-increment column is not inserted.
                SQLString += "  [BoxNumber] "
                SQLString += ", [BulkPickSlipID] "
                SQLString += ", [ProductID] "
                SQLString += ", [SerialBatch] "
                SQLString += ", [UseByDate] "
                SQLString += ", [MfgDate] "
                SQLString += ", [GradeID] "
                SQLString += ", [QtyShipped] "
                SQLString += ", [QtyPicked] "
                SQLString += ", [PickedFlag] "
                SQLString += ", [ProductUOMID] "
                SQLString += ", [PackageID] "
                SQLString += ", [BinLocationID] "
                SQLString += " ) "
                SQLString += " VALUES "
                SQLString += " ( "

                SQLString += "  " & .BoxNumber
                SQLString += ", " & .BulkPickSlipID
                SQLString += ", " & .ProductID
                SQLString += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                SQLString += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                SQLString += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                SQLString += ", " & .GradeID
                SQLString += ", " & .QtyShipped
                SQLString += ", " & .QtyPicked
                SQLString += ", " & .PickedFlag
                SQLString += ", " & .ProductUOMID
                SQLString += ", " & .PackageID
                SQLString += ", " & .BinLocationID

                SQLString += " ) "

            End With

        Catch ex As Exception
            ' On an exception the returned text becomes an EXEC LogCriticalError call naming this
            ' method, and InsertServerSalesOrderBulkPickBatches then runs that inside its
            ' transaction in place of the insert.
            SQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQLString
    End Function

    ''' <summary>
    ''' Sets all 13 data columns, so fields the caller did not change are rewritten with their
    ''' current entity values. For example, ID 57 makes the statement end in WHERE [ID] = 57, and
    ''' any other row is left untouched.
    ''' </summary>
    Public Shared Function GetSQL_Update_ServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As String
        Dim SQLString As String = ""
        Try
            With typServerSalesOrderBulkPickBatches
                SQLString = " UPDATE [ServerSalesOrderBulkPickBatches] "
                SQLString += " SET "

                SQLString += " [BoxNumber] = " & .BoxNumber
                SQLString += ", [BulkPickSlipID] = " & .BulkPickSlipID
                SQLString += ", [ProductID] = " & .ProductID
                SQLString += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                SQLString += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                SQLString += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                SQLString += ", [GradeID] = " & .GradeID
                SQLString += ", [QtyShipped] = " & .QtyShipped
                SQLString += ", [QtyPicked] = " & .QtyPicked
                SQLString += ", [PickedFlag] = " & .PickedFlag
                SQLString += ", [ProductUOMID] = " & .ProductUOMID
                SQLString += ", [PackageID] = " & .PackageID
                SQLString += ", [BinLocationID] = " & .BinLocationID

                SQLString += " WHERE "
                SQLString += " [ID] "
                SQLString += " = "
                SQLString &= .ID

            End With

        Catch ex As Exception
            ' As in the insert builder, a failure returns a LogCriticalError call, which
            ' UpdateServerSalesOrderBulkPickBatches then executes instead of the update.
            SQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQLString
    End Function

    ''' <summary>
    ''' Builds DELETE [ServerSalesOrderBulkPickBatches] WHERE [ID] = n from the entity's ID. None of
    ''' the methods in this class calls it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ServerSalesOrderBulkPickBatches(ByVal typServerSalesOrderBulkPickBatches As cls_ServerSalesOrderBulkPickBatches, ByVal typConnection As IConnectionVars) As String
        Dim SQLString As String
        Try
            SQLString = " DELETE [ServerSalesOrderBulkPickBatches] "

            SQLString += " WHERE "
            SQLString += " [ID] = " & typServerSalesOrderBulkPickBatches.ID

        Catch ex As Exception
            SQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQLString
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, which ends in a space, so the caller
    ''' supplies the WHERE keyword itself. The default empty string selects every row. The 14
    ''' selected names are the ones Populate_ServerSalesOrderBulkPickBatchesList reads.
    ''' </summary>
    Public Shared Function GetSQL_ServerSalesOrderBulkPickBatches(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim SQLString As String
        Try
            SQLString = " SELECT "
            SQLString += "  [ID] "
            SQLString += ", [BoxNumber] "
            SQLString += ", [BulkPickSlipID] "
            SQLString += ", [ProductID] "
            SQLString += ", [SerialBatch] "
            SQLString += ", [UseByDate] "
            SQLString += ", [MfgDate] "
            SQLString += ", [GradeID] "
            SQLString += ", [QtyShipped] "
            SQLString += ", [QtyPicked] "
            SQLString += ", [PickedFlag] "
            SQLString += ", [ProductUOMID] "
            SQLString += ", [PackageID] "
            SQLString += ", [BinLocationID] "
            SQLString += " FROM [ServerSalesOrderBulkPickBatches] "
            SQLString += sCondition
        Catch ex As Exception
            SQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SQLString
    End Function

#End Region

#Region "Get Entity(s) Method(s)"

    'Always return a single object
    Public Shared Function GetServerSalesOrderBulkPickBatches(ByVal lServerSalesOrderBulkPickBatchesID As Long, ByVal typConnection As IConnectionVars) As cls_ServerSalesOrderBulkPickBatches
        ' The new object is replaced by whatever the search overload returns, so callers can get a
        ' filled entity, an unfilled one when no row matches, or Nothing after a failed read.
        Dim typServerSalesOrderBulkPickBatches As New cls_ServerSalesOrderBulkPickBatches

        Try
            ' For ID 57 the clause is " WHERE [ID] = 57", which makes the select end in FROM
            ' [ServerSalesOrderBulkPickBatches]  WHERE [ID] = 57.
            typServerSalesOrderBulkPickBatches = GetServerSalesOrderBulkPickBatches(" WHERE [ID] = " & lServerSalesOrderBulkPickBatchesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typServerSalesOrderBulkPickBatches
    End Function

    'Always return a single object
    Public Shared Function GetServerSalesOrderBulkPickBatches(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ServerSalesOrderBulkPickBatches
        ' When several rows match the clause, only the first in dataset order is returned.
        Dim SQLString As String
        Dim lstServerSalesOrderBulkPickBatchesList As List(Of cls_ServerSalesOrderBulkPickBatches)

        Try
            SQLString = GetSQL_ServerSalesOrderBulkPickBatches(typConnection, sSearchClause)

            ' Populate_ServerSalesOrderBulkPickBatchesList already reports a read error on this
            ' dataset. The check below tests the same dataset again only to turn that error into
            ' Nothing.
            Dim dtsDataset As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(SQLString)
            lstServerSalesOrderBulkPickBatchesList = Populate_ServerSalesOrderBulkPickBatchesList(dtsDataset, typConnection)
            ' A failed read gives Nothing, as an exception does, rather than an empty entity.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.ErrorOccurred Then
                Return Nothing
            End If
            'Return the first object
            If lstServerSalesOrderBulkPickBatchesList.Count > 0 Then
                Return lstServerSalesOrderBulkPickBatchesList(0)
            End If

            ' No row matched. SaveServerSalesOrderBulkPickBatches treats this unfilled entity as a
            ' row that is not stored yet.
            Return New cls_ServerSalesOrderBulkPickBatches
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This is reached only after an exception, so callers then get Nothing instead of an empty
        ' entity, as they do after a failed read.
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns every batch row of one bulk pick slip, using the same select builder and row mapper.
    ''' For slip 12 the select ends in FROM [ServerSalesOrderBulkPickBatches] WHERE BulkPickSlipID =
    ''' 12. No rows, a failed read and an exception from GetDataSet all give an empty list, so an
    ''' empty result does not tell the caller which of these happened.
    ''' </summary>
    Public Shared Function GetServerSalesOrderBulkPickBatchesList(ByVal lBulkPickSlipID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_ServerSalesOrderBulkPickBatches)
        Dim SQLString As String
        Dim lstServerSalesOrderBulkPickBatchesList As New List(Of cls_ServerSalesOrderBulkPickBatches)
        Try
            SQLString = GetSQL_ServerSalesOrderBulkPickBatches(typConnection, "WHERE BulkPickSlipID = " & lBulkPickSlipID)

            lstServerSalesOrderBulkPickBatchesList = Populate_ServerSalesOrderBulkPickBatchesList(typConnection.dbcConnector.GetDataSet(SQLString), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstServerSalesOrderBulkPickBatchesList
    End Function


#End Region

End Class
