' Maps rows of the UserGroup_FunctionGroup table to and from cls_UserGroup_FunctionGroup entities
' by building SQL text and running it through the connector held by the connection object. Reads
' go from a WHERE clause through the SELECT builder and GetDataSet into
' Populate_UserGroup_FunctionGroupList, which turns the first table's rows into entities. Writes
' wrap one generated INSERT or UPDATE in a transaction, and SaveUserGroup_FunctionGroup picks
' between them by first looking the ID up. Each failure is passed to the connection's handler
' instead of being thrown, so callers see an empty entity, an empty list or False.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBStructure.clsGlobal
Imports LANTAVIA.Enums

Public Class clsUserGroup_FunctionGroup
    Public Shared Function Populate_UserGroup_FunctionGroupList(ByVal dtsDataset As System.Data.DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_UserGroup_FunctionGroup)
        Dim lstUserGroup_FunctionGroup_Out As New List(Of LANTAVIA.Entities.cls_UserGroup_FunctionGroup)

        Try
            ' DatasetIsEmpty answers in three states: FalseValue means there are rows to read,
            ' ErrorValue reports the connector's stored exception, and an empty result matches no
            ' case, so the list comes back empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseValue
                    ' Only the first table of the dataset is read.
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        With drwRow
                            Dim typUserGroup_FunctionGroup As New LANTAVIA.Entities.cls_UserGroup_FunctionGroup
                            ' A DBNull or non-numeric value makes CLng throw; the Catch then
                            ' reports it, and the rows already added are still returned.
                            typUserGroup_FunctionGroup.ID = CLng(.Item("ID"))
                            typUserGroup_FunctionGroup.UserGroupID = CLng(.Item("UserGroupID"))
                            typUserGroup_FunctionGroup.FunctionGroupID = CLng(.Item("FunctionGroupID"))
                            lstUserGroup_FunctionGroup_Out.Add(typUserGroup_FunctionGroup)
                        End With
                    Next

                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorValue
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstUserGroup_FunctionGroup_Out
    End Function
    Public Shared Function UpdateUserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            ' The transaction opens before the SQL is built, so each failure path below has to
            ' roll it back.
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQLUpdate As String
            sSQLUpdate = clsUserGroup_FunctionGroup.GetSQL_Update_UserGroup_FunctionGroup(typUserGroup_FunctionGroup, typConnection)

            bolResult = typConnection.dbcConnector.ExecTransaction(sSQLUpdate)

            If bolResult = True Then
                ' Commit runs only after the statement succeeded, and a failed commit also turns
                ' the result False.
                bolResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' Either a failed statement or a failed commit lands here; the rollback comes before
            ' the report.
            If bolResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception at any step after BeginTransaction also rolls back, so no half-applied
            ' change is left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolResult
    End Function
    Public Shared Function InsertUserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQLInsert As String
            sSQLInsert = clsUserGroup_FunctionGroup.GetSQL_Insert_UserGroup_FunctionGroup(typUserGroup_FunctionGroup, typConnection)

            bolResult = typConnection.dbcConnector.ExecTransaction(sSQLInsert)

            If bolResult = True Then
                bolResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bolResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After reporting, the connector's stored error is cleared so a later call does
                ' not report this one again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolResult
    End Function
    Public Shared Function SaveUserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' When no row has this ID, the lookup hands back a freshly constructed entity, and its ID
        ' is what gets compared. An entity with ID 42 that exists in the table is updated WHERE
        ' [ID] = 42; if 42 is not found and the ID reads 0, a new row is inserted.
        Dim lID As Long = GetUserGroup_FunctionGroup(typUserGroup_FunctionGroup.ID, typConnection).ID

        If lID = 0 Then
            Return InsertUserGroup_FunctionGroup(typUserGroup_FunctionGroup, typConnection)
        Else
            Return UpdateUserGroup_FunctionGroup(typUserGroup_FunctionGroup, typConnection)
        End If
    End Function
    ''' <summary>
    ''' The [ID] column is not written, and both values go into the text as numeric literals.
    ''' UserGroupID 3 and FunctionGroupID 7 give roughly INSERT INTO [UserGroup_FunctionGroup]
    ''' ([UserGroupID], [FunctionGroupID]) VALUES (3, 7).
    ''' </summary>
    Public Shared Function GetSQL_Insert_UserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLInsert As String = ""

        Try
            With typUserGroup_FunctionGroup
                sSQLInsert = " INSERT INTO [UserGroup_FunctionGroup] "
                sSQLInsert += " ( "
                sSQLInsert += "  [UserGroupID] "
                sSQLInsert += ", [FunctionGroupID] "
                sSQLInsert += " ) "
                sSQLInsert += " VALUES "
                sSQLInsert += " ( "
                sSQLInsert += "  " & .UserGroupID
                sSQLInsert += ", " & .FunctionGroupID
                sSQLInsert += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure in place of
            ' the insert, so running the returned text still does something defined.
            sSQLInsert = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLInsert
    End Function
    ''' <summary>
    ''' Both foreign keys are overwritten on the row found by ID. ID 12 with values 3 and 7 gives
    ''' SET [UserGroupID] = 3, [FunctionGroupID] = 7 WHERE [ID] = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_UserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLUpdate As String = ""

        Try
            With typUserGroup_FunctionGroup
                sSQLUpdate = " UPDATE [UserGroup_FunctionGroup] "
                sSQLUpdate += " SET "
                sSQLUpdate += " [UserGroupID] = " & .UserGroupID
                sSQLUpdate += ", [FunctionGroupID] = " & .FunctionGroupID
                sSQLUpdate += " WHERE "
                sSQLUpdate += " [ID] "
                sSQLUpdate += " = "
                sSQLUpdate += CStr(.ID)
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: a LogCriticalError call is returned in place of
            ' the update.
            sSQLUpdate = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLUpdate
    End Function
    ''' <summary>
    ''' Produces a statement that removes only the row whose [ID] equals the entity's ID; the
    ''' entity's other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UserGroup_FunctionGroup(ByVal typUserGroup_FunctionGroup As LANTAVIA.Entities.cls_UserGroup_FunctionGroup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLDelete As String

        Try
            sSQLDelete = " DELETE [UserGroup_FunctionGroup] "
            sSQLDelete += " WHERE "
            sSQLDelete += " [ID] = " & typUserGroup_FunctionGroup.ID
        Catch ex As Exception
            sSQLDelete = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLDelete
    End Function
    ''' <summary>
    ''' sCondition is added directly after the FROM clause, so it must bring its own leading space
    ''' and keyword, such as " WHERE [UserGroupID] = 3". The default empty condition selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_UserGroup_FunctionGroup(typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLSelect As String

        Try
            sSQLSelect = " SELECT "
            sSQLSelect += "  [ID] "
            sSQLSelect += ", [UserGroupID] "
            sSQLSelect += ", [FunctionGroupID] "
            sSQLSelect += " FROM [UserGroup_FunctionGroup] "
            sSQLSelect += sCondition
        Catch ex As Exception
            sSQLSelect = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLSelect
    End Function
    Public Shared Function GetUserGroup_FunctionGroup(ByVal lUserGroup_FunctionGroupID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_UserGroup_FunctionGroup
        Dim typUserGroup_FunctionGroup_Out As New LANTAVIA.Entities.cls_UserGroup_FunctionGroup

        Try
            ' The Long ID is turned into a WHERE clause, and the String overload below does the
            ' actual query.
            typUserGroup_FunctionGroup_Out = GetUserGroup_FunctionGroup(" WHERE [ID] = " & lUserGroup_FunctionGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typUserGroup_FunctionGroup_Out
    End Function
    ''' <summary>
    ''' The result is the first entity the populate step produces. No match, or a failure, gives a
    ''' new empty entity, never Nothing.
    ''' </summary>
    Public Shared Function GetUserGroup_FunctionGroup(ByVal sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_UserGroup_FunctionGroup
        Dim typUserGroup_FunctionGroup_Out As LANTAVIA.Entities.cls_UserGroup_FunctionGroup

        Try
            Dim sSQLSelect As String = clsUserGroup_FunctionGroup.GetSQL_UserGroup_FunctionGroup(typConnection, sSearchClause)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLSelect)
            Dim lstUserGroup_FunctionGroup As List(Of LANTAVIA.Entities.cls_UserGroup_FunctionGroup) = clsUserGroup_FunctionGroup.Populate_UserGroup_FunctionGroupList(dstDataset, typConnection)

            If lstUserGroup_FunctionGroup.Count > 0 Then
                ' When the clause matches several rows, only the first one is returned and the
                ' others are dropped.
                Return lstUserGroup_FunctionGroup(0)
            Else
                Return New LANTAVIA.Entities.cls_UserGroup_FunctionGroup
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The out variable is assigned only on this path, because the successful branches
            ' return straight from inside the Try.
            typUserGroup_FunctionGroup_Out = New LANTAVIA.Entities.cls_UserGroup_FunctionGroup
        End Try

        Return typUserGroup_FunctionGroup_Out
    End Function
    ''' <summary>
    ''' The clause follows the same rule as in the SELECT builder. On an exception the list built at
    ''' the start is returned, so callers always get a list, possibly empty.
    ''' </summary>
    Public Shared Function GetUserGroup_FunctionGroupList(ByVal sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_UserGroup_FunctionGroup)
        Dim lstUserGroup_FunctionGroup As New List(Of LANTAVIA.Entities.cls_UserGroup_FunctionGroup)

        Try
            Dim sSQLSelect As String = clsUserGroup_FunctionGroup.GetSQL_UserGroup_FunctionGroup(typConnection, sSearchClause)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLSelect)
            lstUserGroup_FunctionGroup = clsUserGroup_FunctionGroup.Populate_UserGroup_FunctionGroupList(dstDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstUserGroup_FunctionGroup
    End Function
End Class
