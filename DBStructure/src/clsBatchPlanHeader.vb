' Reads, checks for, inserts and updates VALLATRO_BatchPlanHeader rows by building SQL text,
' running it through typConnection.dbcConnector and mapping the results. Every read goes through
' GetSQL_VALLATRO_BatchPlanHeader, which wraps the table in a subquery so callers can append a
' bare WHERE clause. The loaded dataset is then handed to Populate_VALLATRO_BatchPlanHeader.
' Writes pair a GetSQL_Insert or GetSQL_Update builder with ExecSQL. The builders return an EXEC
' LogCriticalError statement when they fail, so a caller that executes their text still runs a
' complete statement.
Imports System.Reflection
Imports CentralHandlerLibrary.FileName
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Builds, runs and maps the SQL for VALLATRO_BatchPlanHeader rows. Every method reports failures to
''' chlHandler and returns a default value instead of throwing.
''' </summary>
Public Class clsBatchPlanHeader
    ''' <summary>
    ''' Maps one row of a loaded dataset to a cls_VALLATRO_BatchPlanHeader.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchPlanHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_VALLATRO_BatchPlanHeader
        ' Created before the Try so a caller always gets an object back. On a query error, an
        ' empty dataset or an exception, its fields keep the defaults of a new instance.
        Dim cls_VALLATRO_BatchPlanHeaderRtn As New cls_VALLATRO_BatchPlanHeader

        Try
            ' The result is -1 on a query error, 0 when there are rows, and 1 when the dataset is
            ' empty (see ExistVALLATRO_BatchPlanHeader).
            Dim typTestDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' The error branch fills no fields and reports the exception the connector holds, not
            ' one raised here.
            If typTestDataset = -1 Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typTestDataset = 0 Then
                ' lRow picks which row to map and defaults to the first. A row index past the end
                ' throws, and the Catch returns the blank object.
                With dtsDataset.Tables(0).Rows(lRow)
                    cls_VALLATRO_BatchPlanHeaderRtn.ID        = .Item("ID")
                    cls_VALLATRO_BatchPlanHeaderRtn.TopMostMasterBatchID = .Item("TopMostMasterBatchID")
                    cls_VALLATRO_BatchPlanHeaderRtn.MasterBatchID = .Item("MasterBatchID")
                    cls_VALLATRO_BatchPlanHeaderRtn.BatchCardID = .Item("BatchCardID")
                    ' Only the four date columns are checked for DBNull, and a null leaves the
                    ' instance default in place. The other columns are assigned directly, so a
                    ' DBNull in one of them throws inside the With. The object is then returned
                    ' filled only up to that column.
                    If Not IsDBNull(.Item("UsingStartDate")) Then _
                        cls_VALLATRO_BatchPlanHeaderRtn.UsingStartDate  = .Item("UsingStartDate")
                    If Not IsDBNull(.Item("UsingDueDate")) Then _
                        cls_VALLATRO_BatchPlanHeaderRtn.UsingDueDate = .Item("UsingDueDate")
                    cls_VALLATRO_BatchPlanHeaderRtn.UsingStartASAP = .Item("UsingStartASAP")
                    cls_VALLATRO_BatchPlanHeaderRtn.UsingHaveReadyBy = .Item("UsingHaveReadyBy")
                    If Not IsDBNull(.Item("DateScheduleRun")) Then _
                        cls_VALLATRO_BatchPlanHeaderRtn.DateScheduleRun = .Item("DateScheduleRun")
                    cls_VALLATRO_BatchPlanHeaderRtn.ScheduledByUserID = .Item("ScheduledByUserID")
                    If Not IsDBNull(.Item("DateScheduleUpdated")) Then _
                        cls_VALLATRO_BatchPlanHeaderRtn.DateScheduleUpdated = .Item("DateScheduleUpdated")
                    cls_VALLATRO_BatchPlanHeaderRtn.UpdatedByUserID = .Item("UpdatedByUserID")

                    ' This column exists only because of the LEFT JOIN in
                    ' GetSQL_VALLATRO_BatchPlanHeader, so a dataset from another query fails here.
                    ' For a header with no matching master batch the value is DBNull, and ToString
                    ' turns it into an empty string.
                    cls_VALLATRO_BatchPlanHeaderRtn._TopMostMasterBatchNumber = .Item("TopMostMasterBatchNumber").ToString()
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cls_VALLATRO_BatchPlanHeaderRtn
    End Function

    ''' <summary>
    ''' Looks the row up by the three batch IDs rather than by ID. It reports the row's ID through
    ''' the ByRef lFoundID, so it can tell an insert from an update.
    ''' </summary>
    Public Shared Function ExistVALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchHeader As cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars, Optional ByRef lFoundID As Long = 0) As Boolean
        ExistVALLATRO_BatchPlanHeader = False
        Try
            Dim strSQL As String = ""
            Dim sCondition As String = ""
            ' The IDs go into the SQL as their numeric text. For example, 40, 57 and 12 give "
            ' WHERE [TopMostMasterBatchID] = 40 AND [MasterBatchID] = 57 AND [BatchCardID] = 12".
            sCondition = " WHERE [TopMostMasterBatchID] = " & typVALLATRO_BatchHeader.TopMostMasterBatchID
            sCondition &= " AND [MasterBatchID] = " & typVALLATRO_BatchHeader.MasterBatchID
            sCondition &= " AND [BatchCardID] = " & typVALLATRO_BatchHeader.BatchCardID
            ' The condition is appended after the subquery alias, so the columns are named without
            ' a table prefix.
            strSQL = GetSQL_VALLATRO_BatchPlanHeader(typConnection, sCondition)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim typTestDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' On the error branch and on an exception the result stays False and lFoundID keeps
            ' whatever the caller passed in. Only the empty branch resets it to 0.
            If typTestDataset = -1 Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typTestDataset = 0 Then
                ' Only the first row of the default view is read. If several rows share the same
                ' three IDs, the others are ignored.
                lFoundID = dtsDataset.Tables(0).DefaultView.Item(0)("ID")
                ExistVALLATRO_BatchPlanHeader = True
            ElseIf typTestDataset = 1 Then
                lFoundID = 0
                ExistVALLATRO_BatchPlanHeader = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose ID equals the object's ID, including the three
    ''' batch keys. Any field left at its default in the object replaces the stored value, so the
    ''' object should come from a full load first.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchPlanHeader as cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars) As Boolean
        UpdateVALLATRO_BatchPlanHeader = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_VALLATRO_BatchPlanHeader(typVALLATRO_BatchPlanHeader, typConnection)
            ' ExecSQL's Boolean is the method's result. On False, the connector's stored exception
            ' is reported before returning.
            UpdateVALLATRO_BatchPlanHeader = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not UpdateVALLATRO_BatchPlanHeader Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the object as a new row. ID is not in the column list, so the object's ID is never
    ''' sent.
    ''' </summary>
    Public Shared Function InsertVALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchPlanHeader as cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars) As Boolean
        InsertVALLATRO_BatchPlanHeader = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_VALLATRO_BatchPlanHeader(typVALLATRO_BatchPlanHeader, typConnection)
            InsertVALLATRO_BatchPlanHeader = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not InsertVALLATRO_BatchPlanHeader Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list and the VALUES list are built in the same order. A column added to one must
    ''' be added to the other at the same position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchPlanHeader As cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_VALLATRO_BatchPlanHeader = ""

        Try
            With typVALLATRO_BatchPlanHeader
                GetSQL_Insert_VALLATRO_BatchPlanHeader = " INSERT INTO [VALLATRO_BatchPlanHeader] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= " ( "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= "  [TopMostMasterBatchID] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [MasterBatchID] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [BatchCardID] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [UsingStartDate] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [UsingDueDate] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [UsingStartASAP] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [UsingHaveReadyBy] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [DateScheduleRun] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [ScheduledByUserID] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [DateScheduleUpdated] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", [UpdatedByUserID] "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= " ) "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= " VALUES "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= " ( "
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= "  " & .TopMostMasterBatchID
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .MasterBatchID
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .BatchCardID
                ' Dates pass through Date2SQL before being concatenated. Every other value is
                ' appended as its VB string form.
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & typConnection.dbcConnector.Date2SQL(.UsingStartDate)
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & typConnection.dbcConnector.Date2SQL(.UsingDueDate)
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .UsingStartASAP
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .UsingHaveReadyBy
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & typConnection.dbcConnector.Date2SQL(.DateScheduleRun)
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .ScheduledByUserID
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & typConnection.dbcConnector.Date2SQL(.DateScheduleUpdated)
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= ", " & .UpdatedByUserID
                GetSQL_Insert_VALLATRO_BatchPlanHeader &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the partly built text is replaced with an EXEC of LogCriticalError
            ' carrying the method name. A caller that runs the result therefore executes that call
            ' instead of a broken INSERT.
            GetSQL_Insert_VALLATRO_BatchPlanHeader = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the UPDATE for Update_VALLATRO_BatchPlanHeader. It sets all eleven data columns from
    ''' the object and keys the row on its ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchPlanHeader As cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_VALLATRO_BatchPlanHeader = ""

        Try
            With typVALLATRO_BatchPlanHeader
                GetSQL_Update_VALLATRO_BatchPlanHeader = " UPDATE [VALLATRO_BatchPlanHeader] "
                GetSQL_Update_VALLATRO_BatchPlanHeader &= " SET "
                GetSQL_Update_VALLATRO_BatchPlanHeader &= "  [TopMostMasterBatchID] = " & .TopMostMasterBatchID
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [MasterBatchID] = " & .MasterBatchID
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [BatchCardID] = " & .BatchCardID
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [UsingStartDate] = " & typConnection.dbcConnector.Date2SQL(.UsingStartDate)
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [UsingDueDate] = " & typConnection.dbcConnector.Date2SQL(.UsingDueDate)
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [UsingStartASAP] = " & .UsingStartASAP
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [UsingHaveReadyBy] = " & .UsingHaveReadyBy
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [DateScheduleRun] = " & typConnection.dbcConnector.Date2SQL(.DateScheduleRun)
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [ScheduledByUserID] = " & .ScheduledByUserID
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [DateScheduleUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateScheduleUpdated)
                GetSQL_Update_VALLATRO_BatchPlanHeader &= ", [UpdatedByUserID] = " & .UpdatedByUserID
                GetSQL_Update_VALLATRO_BatchPlanHeader &= " WHERE "
                GetSQL_Update_VALLATRO_BatchPlanHeader &= " [ID] "
                GetSQL_Update_VALLATRO_BatchPlanHeader &= " = "
                ' ID is the only key in the WHERE, so the three batch IDs can change through this
                ' statement.
                GetSQL_Update_VALLATRO_BatchPlanHeader &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_VALLATRO_BatchPlanHeader = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the row with the object's ID. No method in this class
    ''' executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_BatchPlanHeader(ByVal typVALLATRO_BatchPlanHeader As cls_VALLATRO_BatchPlanHeader, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_VALLATRO_BatchPlanHeader = ""

        Try
            GetSQL_Delete_VALLATRO_BatchPlanHeader = " DELETE [VALLATRO_BatchPlanHeader] "
            GetSQL_Delete_VALLATRO_BatchPlanHeader &= " WHERE "
            GetSQL_Delete_VALLATRO_BatchPlanHeader &= " [ID] = " & typVALLATRO_BatchPlanHeader.ID
        Catch ex As Exception
            GetSQL_Delete_VALLATRO_BatchPlanHeader = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The inner SELECT is aliased PlanHeader so a caller's condition can use bare column names,
    ''' including the joined TopMostMasterBatchNumber. sCondition is appended as is and so must
    ''' start with WHERE. Left empty, it selects every row.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchPlanHeader(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_VALLATRO_BatchPlanHeader = ""

        Try
            GetSQL_VALLATRO_BatchPlanHeader = " SELECT * FROM ("
            GetSQL_VALLATRO_BatchPlanHeader &= " SELECT "
            GetSQL_VALLATRO_BatchPlanHeader &= "  [VALLATRO_BatchPlanHeader].[ID] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[TopMostMasterBatchID] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[MasterBatchID] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[BatchCardID] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[UsingStartDate] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[UsingDueDate] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[UsingStartASAP] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[UsingHaveReadyBy] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[DateScheduleRun] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[ScheduledByUserID] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[DateScheduleUpdated] "
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_BatchPlanHeader].[UpdatedByUserID] "
            ' A LEFT JOIN keeps headers with no matching master batch and gives them a NULL batch
            ' number. Populate_VALLATRO_BatchPlanHeader reads that column.
            GetSQL_VALLATRO_BatchPlanHeader &= ", [VALLATRO_MasterBatch].BatchNumber AS TopMostMasterBatchNumber"
            GetSQL_VALLATRO_BatchPlanHeader &= " FROM [VALLATRO_BatchPlanHeader] "
            GetSQL_VALLATRO_BatchPlanHeader &= " LEFT JOIN [VALLATRO_MasterBatch] ON [VALLATRO_MasterBatch].ID = [VALLATRO_BatchPlanHeader].[TopMostMasterBatchID] "
            GetSQL_VALLATRO_BatchPlanHeader &= " ) AS PlanHeader "
            GetSQL_VALLATRO_BatchPlanHeader &= sCondition
        Catch ex As Exception
            GetSQL_VALLATRO_BatchPlanHeader = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the search-clause overload. That overload
    ''' does the query and the mapping.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchPlanHeader(ByVal lVALLATRO_BatchPlanHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_VALLATRO_BatchPlanHeader
        GetVALLATRO_BatchPlanHeader = New cls_VALLATRO_BatchPlanHeader
        Try
            GetVALLATRO_BatchPlanHeader = GetVALLATRO_BatchPlanHeader(" WHERE [ID] = " & lVALLATRO_BatchPlanHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs any caller-supplied WHERE clause against the wrapped query but maps only row 0. Extra
    ''' matches are dropped, and no match gives a blank object.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchPlanHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_VALLATRO_BatchPlanHeader
        GetVALLATRO_BatchPlanHeader = New cls_VALLATRO_BatchPlanHeader
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_VALLATRO_BatchPlanHeader(typConnection, sSearchClause)
            GetVALLATRO_BatchPlanHeader = Populate_VALLATRO_BatchPlanHeader(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Finds a header by its three batch IDs, with a fallback for callers that pass no top-most ID.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchPlanHeader(ByVal lTopMostMasterBatchID As Long, ByVal lMasterBatchID As Long, ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars) As cls_VALLATRO_BatchPlanHeader
        GetVALLATRO_BatchPlanHeader = New cls_VALLATRO_BatchPlanHeader

        Try
            Dim strSQL As String = ""
            Dim strSearch As String = ""
            ' With no top-most ID but a master ID, the master batch is treated as its own top-most
            ' one. For example, (0, 57, 12) searches TopMostMasterBatchID = 57, MasterBatchID = 57
            ' and BatchCardID = 12.
            If (lTopMostMasterBatchID = 0 And lMasterBatchID > 0) Then
                strSearch = " WHERE [TopMostMasterBatchID] = " & lMasterBatchID
            Else
                strSearch = " WHERE [TopMostMasterBatchID] = " & lTopMostMasterBatchID
            End If
            strSearch &= " AND [MasterBatchID] = " & lMasterBatchID
            strSearch &= " AND [BatchCardID] = " & lBatchCardID

            strSQL = GetSQL_VALLATRO_BatchPlanHeader(typConnection, strSearch)
            ' As in the other lookups, only the first matching row is mapped.
            GetVALLATRO_BatchPlanHeader = Populate_VALLATRO_BatchPlanHeader(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
