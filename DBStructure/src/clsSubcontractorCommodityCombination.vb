''' <summary>
''' Maps rows of TMS_SubcontractorCommodityCombination to cls_TMS_SubcontractorCommodityCombination
''' objects and back by building SQL text and running it through the connector held in
''' typConnection. Reads flow from GetTMS_SubcontractorCommodityCombination to
''' GetTMS_SubcontractorCommodityCombinationList, which builds a SELECT with
''' GetSQL_TMS_SubcontractorCommodityCombination, fetches a DataSet and hands its first table to
''' Populate_TMS_SubcontractorCommodityCombinationList. Insert and Update begin, commit or roll back
''' their own transaction around one statement. SaveSubcontractorCommodityCombinatioms calls
''' ExecTransaction without beginning, committing or rolling back, so it must run inside a
''' transaction its caller owns. Errors go to chlHandler.Err_Handler instead of being rethrown here,
''' and the caller gets an empty list, a new object, False or a logging statement.
''' </summary>
Public Class clsSubcontractorCommodityCombination
    Public Shared Function Populate_TMS_SubcontractorCommodityCombinationList(
                ByVal dtvLines As DataView,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As List(Of cls_TMS_SubcontractorCommodityCombination)
        ' The empty list is created first, so the caller still gets a list when the view is
        ' Nothing or an exception occurs; rows added before an exception remain in it.
        Populate_TMS_SubcontractorCommodityCombinationList = New List(Of cls_TMS_SubcontractorCommodityCombination)
        Try
            ' A missing view or table gives an empty list rather than an error.
            If dtvLines IsNot Nothing AndAlso dtvLines.Table IsNot Nothing Then
                For Each row As DataRowView In dtvLines
                    Dim typTMS_SubcontractorCommodityCombination As New cls_TMS_SubcontractorCommodityCombination
                    ' Each column comes back as Object and is converted on assignment; a DBNull or
                    ' an unconvertible value raises an exception, which ends the loop in the Catch
                    ' with the rows read so far.
                    typTMS_SubcontractorCommodityCombination.ID = row.Item("ID")
                    typTMS_SubcontractorCommodityCombination.SubcontractorCommodityID = row.Item("SubcontractorCommodityID")
                    typTMS_SubcontractorCommodityCombination.CommodityID = row.Item("CommodityID")
                    Populate_TMS_SubcontractorCommodityCombinationList.Add(typTMS_SubcontractorCommodityCombination)
                    ' This only clears the loop variable and has no effect on the iteration.
                    row = Nothing
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function UpdateTMS_SubcontractorCommodityCombination(
                ByVal typTMS_SubcontractorCommodityCombination As cls_TMS_SubcontractorCommodityCombination,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As Boolean
        ' The result stays False unless both the statement and the commit succeed.
        UpdateTMS_SubcontractorCommodityCombination = False
        Try
            ' The transaction is opened before the SQL is built; if building fails, the returned
            ' EXEC LogCriticalError text is what gets executed.
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_SubcontractorCommodityCombination(typTMS_SubcontractorCommodityCombination, typConnection)
            ' The commit is attempted only when the statement succeeded, and its result replaces
            ' the return value.
            UpdateTMS_SubcontractorCommodityCombination = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateTMS_SubcontractorCommodityCombination Then
                UpdateTMS_SubcontractorCommodityCombination = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This one check covers both a failed statement and a failed commit; the connector's
            ' stored error is reported but, unlike the insert path, not cleared afterwards.
            If Not UpdateTMS_SubcontractorCommodityCombination Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            ' Any exception rolls back the open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function InsertTMS_SubcontractorCommodityCombination(
                ByVal typTMS_SubcontractorCommodityCombination As cls_TMS_SubcontractorCommodityCombination,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As Boolean
        ' The result stays False unless both the statement and the commit succeed.
        InsertTMS_SubcontractorCommodityCombination = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_SubcontractorCommodityCombination(typTMS_SubcontractorCommodityCombination, typConnection)
            ' The commit is attempted only when the insert succeeded.
            InsertTMS_SubcontractorCommodityCombination = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertTMS_SubcontractorCommodityCombination Then
                InsertTMS_SubcontractorCommodityCombination = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertTMS_SubcontractorCommodityCombination Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' Clearing the stored error after reporting it keeps a later failure from showing
                ' this stale exception.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function


    ''' <summary>
    ''' Replaces the whole set of combinations for one subcontractor commodity: all existing rows
    ''' for its ID are deleted, then one row is inserted per item in Combinations. With no Begin or
    ''' Commit here, a False return leaves the earlier statements pending in the caller's
    ''' transaction, which the caller must roll back.
    ''' </summary>
    Public Shared Function SaveSubcontractorCommodityCombinatioms(typSubContractorCommodity As cls_TMS_SubcontractorCommodity, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' delete the old combinations
            Dim sSQL As String = $"DELETE FROM TMS_SubcontractorCommodityCombination WHERE SubcontractorCommodityID = {typSubContractorCommodity.ID}"
            ' If the delete fails, no inserts are attempted.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                Return False
            End If

            'insert new rows
            For Each scc In typSubContractorCommodity.Combinations
                ' Each item's parent ID is overwritten on the caller's objects, so the new rows
                ' always point at this commodity. With ID 42 and an item whose CommodityID is 7,
                ' the insert gets VALUES ( 42, 7 ).
                scc.SubcontractorCommodityID = typSubContractorCommodity.ID
                sSQL = clsSubcontractorCommodityCombination.GetSQL_Insert_TMS_SubcontractorCommodityCombination(scc, typConnection)
                ' The first failing insert stops the loop; the delete and any earlier inserts stay
                ' uncommitted.
                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ' An exception returns False without rolling back, leaving that to the transaction's
            ' owner.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    Public Shared Function GetSQL_Insert_TMS_SubcontractorCommodityCombination(
               ByVal typTMS_SubcontractorCommodityCombination As cls_TMS_SubcontractorCommodityCombination,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As String
        ' ID is left out of the column list, and the object's ID is not updated after the insert.
        GetSQL_Insert_TMS_SubcontractorCommodityCombination = ""
        Try
            With typTMS_SubcontractorCommodityCombination
                GetSQL_Insert_TMS_SubcontractorCommodityCombination = " INSERT INTO [TMS_SubcontractorCommodityCombination] "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= " ( "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= "  [SubcontractorCommodityID] "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= ", [CommodityID] "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= " ) "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= " VALUES "
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= " ( "
                ' Values are concatenated unquoted as numbers; SubcontractorCommodityID 42 and
                ' CommodityID 7 give " VALUES  (   42, 7 ) ".
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= "  " & .SubcontractorCommodityID
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= ", " & .CommodityID
                GetSQL_Insert_TMS_SubcontractorCommodityCombination &= " ) "
            End With
        Catch ex As Exception
            ' On failure the method returns a statement that runs LogCriticalError with this
            ' method's name, so a caller that executes the result logs the error instead of
            ' inserting.
            GetSQL_Insert_TMS_SubcontractorCommodityCombination = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_TMS_SubcontractorCommodityCombination(
               ByVal typTMS_SubcontractorCommodityCombination As cls_TMS_SubcontractorCommodityCombination,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As String
        ' Updates exactly the row matched by ID; ID 5, SubcontractorCommodityID 42 and CommodityID
        ' 7 give SET [SubcontractorCommodityID] = 42, [CommodityID] = 7 WHERE [ID] = 5.
        GetSQL_Update_TMS_SubcontractorCommodityCombination = ""
        Try
            With typTMS_SubcontractorCommodityCombination
                GetSQL_Update_TMS_SubcontractorCommodityCombination = " UPDATE [TMS_SubcontractorCommodityCombination] "
                GetSQL_Update_TMS_SubcontractorCommodityCombination &= " SET "
                GetSQL_Update_TMS_SubcontractorCommodityCombination &= " [SubcontractorCommodityID] = " & .SubcontractorCommodityID
                GetSQL_Update_TMS_SubcontractorCommodityCombination &= ", [CommodityID] = " & .CommodityID
                GetSQL_Update_TMS_SubcontractorCommodityCombination &= " WHERE "
                GetSQL_Update_TMS_SubcontractorCommodityCombination &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            ' As with the insert builder, a failure yields a logging statement in place of the
            ' update.
            GetSQL_Update_TMS_SubcontractorCommodityCombination = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_TMS_SubcontractorCommodityCombination(
               ByVal typTMS_SubcontractorCommodityCombination As cls_TMS_SubcontractorCommodityCombination,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As String
        Try
            ' Deletes a single row by ID, for example WHERE [ID] = 5;
            ' SaveSubcontractorCommodityCombinatioms uses its own delete by parent ID instead.
            GetSQL_Delete_TMS_SubcontractorCommodityCombination = " DELETE [TMS_SubcontractorCommodityCombination] "
            GetSQL_Delete_TMS_SubcontractorCommodityCombination &= " WHERE "
            GetSQL_Delete_TMS_SubcontractorCommodityCombination &= " [ID] = " & typTMS_SubcontractorCommodityCombination.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_SubcontractorCommodityCombination = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the FROM clause, so it must supply its own
    ''' leading space and WHERE keyword, as in " WHERE [ID] = 5"; the empty default selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_SubcontractorCommodityCombination(
                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
               Optional ByVal sCondition As String = ""
            ) As String
        Try
            GetSQL_TMS_SubcontractorCommodityCombination = " SELECT "
            GetSQL_TMS_SubcontractorCommodityCombination &= "  [ID] "
            GetSQL_TMS_SubcontractorCommodityCombination &= ", [SubcontractorCommodityID] "
            GetSQL_TMS_SubcontractorCommodityCombination &= ", [CommodityID] "
            GetSQL_TMS_SubcontractorCommodityCombination &= " FROM [TMS_SubcontractorCommodityCombination] "
            GetSQL_TMS_SubcontractorCommodityCombination &= sCondition
        Catch ex As Exception
            GetSQL_TMS_SubcontractorCommodityCombination = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetTMS_SubcontractorCommodityCombination(lTMS_SubcontractorCommodityCombinationID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_SubcontractorCommodityCombination
        ' When no row matches or an error occurs, a new empty object is returned rather than
        ' Nothing, so callers cannot detect a miss with a null check.
        GetTMS_SubcontractorCommodityCombination = New cls_TMS_SubcontractorCommodityCombination
        Try
            Dim lstCombinations As List(Of cls_TMS_SubcontractorCommodityCombination) = GetTMS_SubcontractorCommodityCombinationList(" WHERE [ID] = " & lTMS_SubcontractorCommodityCombinationID, typConnection)
            ' Only the first matching row is used; any further rows with the same ID are ignored.
            If lstCombinations IsNot Nothing AndAlso lstCombinations.Count > 0 Then
                GetTMS_SubcontractorCommodityCombination = lstCombinations(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetTMS_SubcontractorCommodityCombinationList(
                ByVal sSearchClause As String,
               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
            ) As List(Of cls_TMS_SubcontractorCommodityCombination)
        GetTMS_SubcontractorCommodityCombinationList = New List(Of cls_TMS_SubcontractorCommodityCombination)
        Try
            Dim dsTMS_SubcontractorCommodityCombination As DataSet = Nothing
            Dim sSQL As String = GetSQL_TMS_SubcontractorCommodityCombination(typConnection, sSearchClause)
            dsTMS_SubcontractorCommodityCombination = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns three states: Boolean_False means rows exist and are mapped
            ' from the first table, Boolean_True means no rows and the empty list is kept, and any
            ' other value means the query failed.
            Dim bDatasetIsEmpty As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsTMS_SubcontractorCommodityCombination)

            If bDatasetIsEmpty = LANTAVIA.Enums.TrueFalseErrorType.Boolean_False Then
                GetTMS_SubcontractorCommodityCombinationList = Populate_TMS_SubcontractorCommodityCombinationList(New DataView(dsTMS_SubcontractorCommodityCombination.Tables(0)), typConnection)
            ElseIf bDatasetIsEmpty = LANTAVIA.Enums.TrueFalseErrorType.Boolean_True Then
            Else
                ' The error case reports the connector's stored exception and still returns the
                ' empty list.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

End Class
