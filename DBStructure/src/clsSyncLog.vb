' Reads and writes the SyncLog table in the same way as the SyncFixScripts class: SELECT, INSERT
' and DELETE text is built by concatenation, reads go through GetDataSet into
' Populate_SyncLogList, and the insert runs inside its own transaction. A log row is written from
' a cls_SyncConfig plus a message rather than from a log entity, so each InsertSyncLog call
' appends one row stamped with the server time. Exceptions are caught inside each method and
' passed to the connection's Err_Handler.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports System.Data.DataView
Imports System.Drawing.Printing

Public Class clsSyncLog

    ''' <summary>
    ''' Returns one entity per row of the first table, or an empty list on an error status or any
    ''' status other than True_No_Error.
    ''' </summary>
    Shared Function Populate_SyncLogList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of LANTAVIA.Entities.cls_SyncLog)

        Dim lstSyncLog As New List(Of LANTAVIA.Entities.cls_SyncLog)
        Try

            Dim typErrorStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typErrorStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.True_For_Error
                    '--- Error Handling
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case LANTAVIA.Enums.TrueFalseErrorType.True_No_Error

                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typSyncLog As New LANTAVIA.Entities.cls_SyncLog
                        ' ID, SyncConfigID, Result and RecordsUpdated are assigned with no DBNull
                        ' check, so a null in any of them jumps to the Catch and only the earlier
                        ' rows are returned. Only SyncDateTime is checked for null; when it is
                        ' null the property keeps the entity's default.
                        typSyncLog.ID = drwRow("ID")
                        typSyncLog.SyncConfigID = drwRow("SyncConfigID")
                        If Not IsDBNull(drwRow("SyncDateTime")) Then
                            typSyncLog.SyncDateTime = drwRow("SyncDateTime")
                        End If
                        typSyncLog.Result = drwRow("Result")
                        typSyncLog.RecordsUpdated = drwRow("RecordsUpdated")

                        lstSyncLog.Add(typSyncLog)

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSyncLog
    End Function

#Region "Insert"

    ''' <summary>
    ''' Writes one log row inside its own transaction, committing only if execution succeeded. On
    ''' failure it rolls back, reports the connector's error and resets it.
    ''' </summary>
    Shared Function InsertSyncLog(typConnection As IConnectionVars, syncConfig As cls_SyncConfig, message As String) As Boolean

        InsertSyncLog = False
        Try
            '=================================================
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_SyncLog(typConnection, syncConfig, message)

            InsertSyncLog = typConnection.dbcConnector.ExecTransaction(sSQL)
            '-------------------------------------------------
            If InsertSyncLog Then
                InsertSyncLog = typConnection.dbcConnector.CommitTransaction
            End If
            If InsertSyncLog = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
            '=================================================
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Result comes from syncConfig.SyncStatus and RecordsUpdated from syncConfig.RecordsUpdated,
    ''' both concatenated unquoted. SyncDateTime is the server's GETDATE().
    ''' </summary>
    Shared Function GetSQL_Insert_SyncLog(typConnection As IConnectionVars, syncConfig As cls_SyncConfig, message As String) As String

        GetSQL_Insert_SyncLog = ""
        Try
            GetSQL_Insert_SyncLog = " INSERT INTO [SyncLog] "
            GetSQL_Insert_SyncLog += " ( "
            GetSQL_Insert_SyncLog += "  [SyncConfigID] "
            GetSQL_Insert_SyncLog += ", [SyncDateTime] "
            GetSQL_Insert_SyncLog += ", [Result] "
            GetSQL_Insert_SyncLog += ", [RecordsUpdated] "
            GetSQL_Insert_SyncLog += ", [Message] "
            GetSQL_Insert_SyncLog += " ) "
            GetSQL_Insert_SyncLog += " VALUES "
            GetSQL_Insert_SyncLog += " ( "
            GetSQL_Insert_SyncLog += " " & syncConfig.ID
            GetSQL_Insert_SyncLog += ", GETDATE()"
            GetSQL_Insert_SyncLog += ", " & syncConfig.SyncStatus
            GetSQL_Insert_SyncLog += ", " & syncConfig.RecordsUpdated
            ' Left keeps at most the first 500 characters before Str2SQL is applied, so a
            ' 620-character message is stored as its first 500 and a shorter one unchanged; Left
            ' of Nothing gives an empty string.
            GetSQL_Insert_SyncLog += ", " & typConnection.dbcConnector.Str2SQL(Left(message, 500))
            GetSQL_Insert_SyncLog += " ) "

        Catch ex As Exception
            ' On an exception the returned text calls LogCriticalError with this method's name,
            ' and InsertSyncLog executes that in place of the insert.
            GetSQL_Insert_SyncLog = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Only builds the DELETE text for the log entity's ID, for example " DELETE [SyncLog]  WHERE
    ''' [ID] = 3"; the caller runs it.
    ''' </summary>
    Shared Function GetSQL_Delete_SyncLog(typSyncLog As LANTAVIA.Entities.cls_SyncLog, typConnection As IConnectionVars) As String

        GetSQL_Delete_SyncLog = ""
        Try
            GetSQL_Delete_SyncLog = " DELETE [SyncLog] "
            GetSQL_Delete_SyncLog += " WHERE "
            GetSQL_Delete_SyncLog += " [ID] = " & typSyncLog.ID
        Catch ex As Exception
            GetSQL_Delete_SyncLog = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Appends sCondition verbatim after FROM, so it must carry its own WHERE or ORDER BY keyword;
    ''' an empty condition selects every log row.
    ''' </summary>
    Shared Function GetSQL_SyncLog(typConnection As IConnectionVars, Optional sCondition As String = "") As String

        GetSQL_SyncLog = ""
        Try
            GetSQL_SyncLog = " SELECT "
            GetSQL_SyncLog += "  [ID] "
            GetSQL_SyncLog += ", [SyncConfigID] "
            GetSQL_SyncLog += ", [SyncDateTime] "
            GetSQL_SyncLog += ", [Result] "
            GetSQL_SyncLog += ", [Message] "
            GetSQL_SyncLog += ", [RecordsUpdated] "
            GetSQL_SyncLog += ", [LastSyncDateTime] "
            GetSQL_SyncLog += " FROM [SyncLog] "
            GetSQL_SyncLog += sCondition

        Catch ex As Exception
            GetSQL_SyncLog = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the String overload with " WHERE [ID] = n"; an ID with no row yields a new
    ''' empty entity.
    ''' </summary>
    Shared Function GetSyncLog(lSyncLogID As Long, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SyncLog

        GetSyncLog = New LANTAVIA.Entities.cls_SyncLog
        Try
            GetSyncLog = GetSyncLog(" WHERE [ID] = " & lSyncLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first matching log entity, or a new empty one when nothing matches; later
    ''' matches are discarded.
    ''' </summary>
    Shared Function GetSyncLog(sSearchClause As String, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SyncLog

        GetSyncLog = Nothing
        Dim lstSyncLog As New List(Of LANTAVIA.Entities.cls_SyncLog)()
        Try
            Dim sSQL As String = GetSQL_SyncLog(typConnection, sSearchClause)
            lstSyncLog = Populate_SyncLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstSyncLog.Count > 0 Then
                Return lstSyncLog.Item(0)
            Else
                Return New LANTAVIA.Entities.cls_SyncLog
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns every log entity matching the clause. The list is created before the Try, so an
    ''' exception leaves it empty.
    ''' </summary>
    Shared Function GetSyncLogList(sSearchClause As String, typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_SyncLog)

        GetSyncLogList = New List(Of LANTAVIA.Entities.cls_SyncLog)
        Try

            Dim sSQL As String = GetSQL_SyncLog(typConnection, sSearchClause)
            GetSyncLogList = Populate_SyncLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
