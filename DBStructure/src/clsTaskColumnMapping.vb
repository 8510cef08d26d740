' Reads, writes and builds SQL for rows of the TaskColumnMapping table, each row linking a
' HeaderID and a ColumnID to a ColumnIn text. Single rows are fetched by building a SELECT with
' GetSQL_TaskColumnMapping and mapping the first result row through Populate_TaskColumnMapping.
' Rows are saved by wrapping the generated INSERT or UPDATE text in a transaction on the connector
' held by IConnectionVars. The mapping-column functions query a derived table that joins each
' mapping to its header and to a Param row, so results can be filtered by scheduled task,
' principal and file format. Each method catches exceptions, reports them through the connection's
' handler and falls back to a default return value.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

Public Class clsTaskColumnMapping

#Region "Database Table Functions"

    ''' <summary>
    ''' Maps row iRow (default 0) of the first table into a new object. When DatasetIsEmpty reports
    ''' True, the object comes back with its default field values. Not_Initialised reports the
    ''' connector's stored error instead of an exception.
    ''' </summary>
    Public Shared Function Populate_TaskColumnMapping(ByVal dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TaskColumnMapping
        Dim typTaskColumnMapping As New cls_TaskColumnMapping

        Try

            Dim tfetError As TrueFalseErrorType

            tfetError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case tfetError

                Case TrueFalseErrorType.Not_Initialised
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'Do nothing

                Case TrueFalseErrorType.False
                    ' iRow is not checked against the row count. An index past the end throws, the
                    ' exception is caught, and the blank object is returned.
                    With dtsDataset.Tables(0).Rows(iRow)

                        typTaskColumnMapping.ID = .Item("ID")
                        typTaskColumnMapping.HeaderID = .Item("HeaderID")
                        typTaskColumnMapping.ColumnID = .Item("ColumnID")
                        ' ToString turns a DBNull ColumnIn into an empty string. The three numeric
                        ' fields above are converted implicitly, so a null in one of them throws,
                        ' and the object is returned filled only up to that field.
                        typTaskColumnMapping.ColumnIn = .Item("ColumnIn").ToString

                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMapping

    End Function

    ''' <summary>
    ''' Returns True only when both the statement and the commit succeed. The passed object is
    ''' written over the row whose ID matches its own ID.
    ''' </summary>
    Public Shared Function UpdateTaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As IConnectionVars) As Boolean
        UpdateTaskColumnMapping = False

        Try

            Dim sTempSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sTempSQL = GetSQL_Update_TaskColumnMapping(typTaskColumnMapping, typConnection)
            UpdateTaskColumnMapping = typConnection.dbcConnector.ExecTransaction(sTempSQL)

            ' The commit is attempted only after the statement succeeded, so a failed statement
            ' never reaches CommitTransaction.
            If UpdateTaskColumnMapping Then
                UpdateTaskColumnMapping = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failed statement and a failed commit both end here. The work is rolled back and
            ' the connector's stored error is reported. Unlike the insert path, that stored error
            ' is not cleared afterwards.
            If UpdateTaskColumnMapping = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            ' Rolling back in the exception path as well means the transaction begun above is
            ' ended whether the failure came back as a result or as an exception.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or roll back sequence as the update. ID is left out
    ''' of the INSERT column list and is not read back, so the passed object's ID is unchanged after
    ''' a successful insert.
    ''' </summary>
    Public Shared Function InsertTaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As IConnectionVars) As Boolean
        InsertTaskColumnMapping = False

        Try

            Dim sTempSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sTempSQL = GetSQL_Insert_TaskColumnMapping(typTaskColumnMapping, typConnection)
            InsertTaskColumnMapping = typConnection.dbcConnector.ExecTransaction(sTempSQL)

            If InsertTaskColumnMapping Then
                InsertTaskColumnMapping = typConnection.dbcConnector.CommitTransaction()
            End If

            If InsertTaskColumnMapping = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
                Exit Function
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Example: HeaderID 5, ColumnID 12 and ColumnIn "Amount" give " INSERT INTO
    ''' [TaskColumnMapping]  (   [HeaderID] , [ColumnID] , [ColumnIn]  )  VALUES  (   5, 12, "
    ''' followed by the Str2SQL text for "Amount" and " ) ". Only ColumnIn passes through Str2SQL.
    ''' The two numeric fields are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TaskColumnMapping = ""

        Try

            With typTaskColumnMapping

                GetSQL_Insert_TaskColumnMapping = " INSERT INTO [TaskColumnMapping] "
                GetSQL_Insert_TaskColumnMapping += " ( "
                GetSQL_Insert_TaskColumnMapping += "  [HeaderID] "
                GetSQL_Insert_TaskColumnMapping += ", [ColumnID] "
                GetSQL_Insert_TaskColumnMapping += ", [ColumnIn] "
                GetSQL_Insert_TaskColumnMapping += " ) "
                GetSQL_Insert_TaskColumnMapping += " VALUES "
                GetSQL_Insert_TaskColumnMapping += " ( "
                GetSQL_Insert_TaskColumnMapping += "  " & .HeaderID
                GetSQL_Insert_TaskColumnMapping += ", " & .ColumnID
                GetSQL_Insert_TaskColumnMapping += ", " & typConnection.dbcConnector.Str2SQL(.ColumnIn)
                GetSQL_Insert_TaskColumnMapping += " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_TaskColumnMapping = ""
        End Try

    End Function

    ''' <summary>
    ''' Sets all three data columns of the row whose ID equals the object's ID. For example, ID 7
    ''' ends the text with " WHERE  [ID]  = 7". The text is only built here; UpdateTaskColumnMapping
    ''' runs it.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_TaskColumnMapping = ""

        Try

            With typTaskColumnMapping

                GetSQL_Update_TaskColumnMapping = " UPDATE [TaskColumnMapping] "
                GetSQL_Update_TaskColumnMapping += " SET "
                GetSQL_Update_TaskColumnMapping += "  [HeaderID] = " & .HeaderID
                GetSQL_Update_TaskColumnMapping += ", [ColumnID] = " & .ColumnID
                GetSQL_Update_TaskColumnMapping += ", [ColumnIn] = " & typConnection.dbcConnector.Str2SQL(.ColumnIn)
                GetSQL_Update_TaskColumnMapping += " WHERE "
                GetSQL_Update_TaskColumnMapping += " [ID] "
                GetSQL_Update_TaskColumnMapping += " = "
                GetSQL_Update_TaskColumnMapping &= .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_TaskColumnMapping = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds text such as " DELETE [TaskColumnMapping]  WHERE  [ID] = 7" and does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_TaskColumnMapping = ""

        Try

            GetSQL_Delete_TaskColumnMapping = " DELETE [TaskColumnMapping] "
            GetSQL_Delete_TaskColumnMapping += " WHERE "
            GetSQL_Delete_TaskColumnMapping += " [ID] = " & typTaskColumnMapping.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_TaskColumnMapping = ""
        End Try

    End Function

    ''' <summary>
    ''' This overload removes every mapping that belongs to one header, rather than a single row by
    ''' ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskColumnMapping(ByVal lHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_TaskColumnMapping = ""

        Try

            GetSQL_Delete_TaskColumnMapping = " DELETE [TaskColumnMapping] "
            GetSQL_Delete_TaskColumnMapping += " WHERE "
            GetSQL_Delete_TaskColumnMapping += " [HeaderID] = " & lHeaderID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_TaskColumnMapping = ""
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause without any checks. It must therefore
    ''' bring its own leading space and its own WHERE or ORDER BY keyword. An empty condition
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TaskColumnMapping(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TaskColumnMapping = ""

        Try

            GetSQL_TaskColumnMapping = " SELECT "
            GetSQL_TaskColumnMapping += "  [ID] "
            GetSQL_TaskColumnMapping += ", [HeaderID] "
            GetSQL_TaskColumnMapping += ", [ColumnID] "
            GetSQL_TaskColumnMapping += ", [ColumnIn] "
            GetSQL_TaskColumnMapping += " FROM [TaskColumnMapping] "
            GetSQL_TaskColumnMapping += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_TaskColumnMapping = ""
        End Try

    End Function

    ''' <summary>
    ''' Turns the ID into a " WHERE [ID] = n" clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetTaskColumnMapping(ByVal lTaskColumnMappingID As Long, ByVal typConnection As IConnectionVars) As cls_TaskColumnMapping
        Dim typTaskColumnMapping As New cls_TaskColumnMapping

        Try

            typTaskColumnMapping = GetTaskColumnMapping(" WHERE [ID] = " & lTaskColumnMappingID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMapping

    End Function

    ''' <summary>
    ''' Only the first returned row is mapped. Any further matches are ignored, and no match yields
    ''' a blank object.
    ''' </summary>
    Public Shared Function GetTaskColumnMapping(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TaskColumnMapping
        Dim typTaskColumnMapping As New cls_TaskColumnMapping

        Try

            Dim sTempSQL As String = ""

            sTempSQL = GetSQL_TaskColumnMapping(typConnection, sSearchClause)

            typTaskColumnMapping = Populate_TaskColumnMapping(typConnection.dbcConnector.GetDataSet(sTempSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMapping

    End Function

    ''' <summary>
    ''' Finds the ColumnIn text for one output column name within a scheduled task, principal and
    ''' file format. Returns an empty string when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetColumnIn(lScheduledTaskID As Long, lPrincipalID As Long, sFileFormat As String, sColumnOut As String, typConnection As IConnectionVars, Optional ByVal bRemoveSpaces As Boolean = False) As String
        GetColumnIn = ""

        Try
            Dim sTempSQL As String = ""
            Dim sTempCondition As String = ""

            sTempCondition &= " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            sTempCondition &= " AND   [PrincipalID] = " & lPrincipalID
            sTempCondition &= " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
            If bRemoveSpaces Then
                ' Only the stored ColumnOut has its spaces removed. sColumnOut is compared as
                ' given, so a stored "Due Date" matches "DueDate" only when bRemoveSpaces is True
                ' and the caller passes the name without spaces.
                sTempCondition &= " AND   REPLACE([ColumnOut], ' ', '') = " & typConnection.dbcConnector.Str2SQL(sColumnOut)
            Else
                sTempCondition &= " AND   [ColumnOut] = " & typConnection.dbcConnector.Str2SQL(sColumnOut)
            End If


            sTempSQL = GetSQL_MappingColumns(typConnection, sTempCondition)
            Dim cdsDs As DataSet = typConnection.dbcConnector.GetDataSet(sTempSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(cdsDs)
                Case TrueFalseErrorType.Not_Initialised
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'do nothing
                Case TrueFalseErrorType.False
                    ' The query has no ORDER BY. If several mapping lines match, the database
                    ' decides which one comes first and is returned.
                    GetColumnIn = cdsDs.Tables(0).Rows(0).Item("ColumnIn").ToString
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Applies the same task, principal and file format filter as GetColumnIn, but without a column
    ''' name, so every mapping line of that combination is returned. If an exception occurs, the
    ''' empty table created at the start is returned.
    ''' </summary>
    Public Shared Function GetMappingColumnsDataTable(lScheduledTaskID As Long, lPrincipalID As Long, sFileFormat As String, typConnection As IConnectionVars) As DataTable
        GetMappingColumnsDataTable = New DataTable

        Try
            Dim sTempSQL As String = ""
            Dim sTempCondition As String = ""

            sTempCondition &= " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            sTempCondition &= " AND   [PrincipalID] = " & lPrincipalID
            sTempCondition &= " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)

            sTempSQL = GetSQL_MappingColumns(typConnection, sTempCondition)
            GetMappingColumnsDataTable = typConnection.dbcConnector.GetDataTable(sTempSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same filter as the DataTable variant but returns a DataView.
    ''' </summary>
    Public Shared Function GetMappingColumnsDataView(lScheduledTaskID As Long, lPrincipalID As Long, sFileFormat As String, typConnection As IConnectionVars) As DataView
        GetMappingColumnsDataView = New DataView

        Try

            Dim sTempSQL As String = ""
            Dim sTempCondition As String = ""

            sTempCondition &= " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            sTempCondition &= " AND   [PrincipalID] = " & lPrincipalID
            sTempCondition &= " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)

            sTempSQL = GetSQL_MappingColumns(typConnection, sTempCondition)

            GetMappingColumnsDataView = typConnection.dbcConnector.GetDataView(sTempSQL)
            ' A view with no underlying table is treated as a connector failure, and the
            ' connector's stored error is reported. The view is still returned to the caller.
            If GetMappingColumnsDataView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Wraps the join in a derived table so that sCondition can filter on the aliased names
    ''' ColumnOut and ColOrder and on the header fields directly. ColumnOut comes from
    ''' Param.TextField1 and ColOrder from Param.Numfield2. No ordering is applied here, so a caller
    ''' wanting rows in ColOrder order must add an ORDER BY through sCondition.
    ''' </summary>
    Public Shared Function GetSQL_MappingColumns(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_MappingColumns = ""

        Try
            GetSQL_MappingColumns &= " SELECT * FROM ( " & vbNewLine
            GetSQL_MappingColumns &= " SELECT " & vbNewLine
            GetSQL_MappingColumns &= "     Map.ID " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Map.HeaderID " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Map.ColumnID " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Map.ColumnIn " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Cols.TextField1 AS ColumnOut " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Cols.Numfield2 AS ColOrder " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Hdr.ScheduledTaskID " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Hdr.PrincipalID " & vbNewLine
            GetSQL_MappingColumns &= " " & vbTab & ", Hdr.FileFormat " & vbNewLine
            GetSQL_MappingColumns &= " FROM TaskColumnMapping Map " & vbNewLine
            ' LEFT JOINs keep mapping rows whose header or Param row is missing. Those columns
            ' then hold nulls, which never satisfy the equality filters the callers in this class
            ' add.
            GetSQL_MappingColumns &= " LEFT JOIN TaskColumnMappingHeader Hdr ON Hdr.ID = Map.HeaderID " & vbNewLine
            GetSQL_MappingColumns &= " LEFT JOIN Param Cols ON Cols.ID = Map.ColumnID " & vbNewLine
            ' The derived table must have an alias, and the appended condition follows that alias.
            GetSQL_MappingColumns &= " ) AS ColumnMappingLines " & vbNewLine

            GetSQL_MappingColumns &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_MappingColumns = ""
        End Try

    End Function
#End Region

End Class
