' Reads, writes and searches rows of the WMS_Department table for the WMS_Department entity. The
' GetSQL_ functions build the SQL text by string concatenation. Insert and Update run that text
' inside a connector transaction, and the Get functions run it through GetDataSet and map each row
' with Populate_WMS_Department. Every method takes an IConnectionVars and uses its dbcConnector to
' reach the database and its chlHandler to report errors. Failures are reported rather than
' thrown, so callers see False, an empty object or an empty list instead.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports System.Text
Imports CentralHandlerLibrary

''' <summary>
''' Almost every member is Shared and uses only the connection passed in. GetDetails is an instance
''' method only because the iGetDetails interface requires one.
''' </summary>
Public Class clsDepartment
    Implements iGetDetails


    ''' <summary>
    ''' Copies one result row into a new entity, by column name, so the row must contain every
    ''' column that GetSQL_WMS_Department selects.
    ''' </summary>
    Public Shared Function Populate_WMS_Department(rowDepartment As DataRow, typConnection As IConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department

        Try
            With rowDepartment
                typWMS_Department.ID = .Item("ID")
                typWMS_Department.Code = .Item("Code").ToString
                typWMS_Department.Description = .Item("Description").ToString
                ' ID, ParentDepartmentID, the flag and the user columns are assigned without a
                ' DBNull check. A null in any of them throws, control jumps to the catch, and the
                ' partly filled object is still returned.
                typWMS_Department.ParentDepartmentID = .Item("ParentDepartmentID")
                typWMS_Department.CanContainProductFlag = .Item("CanContainProductFlag")

                ' Only the two date columns are checked for DBNull, so a null date leaves the
                ' entity's default value in place.
                If Not IsDBNull(.Item("DateCreated")) Then
                    typWMS_Department.DateCreated = .Item("DateCreated")
                End If

                If Not IsDBNull(.Item("LastUpdated")) Then
                    typWMS_Department.LastUpdated = .Item("LastUpdated")
                End If

                typWMS_Department.EnteredByID = .Item("EnteredByID")
                typWMS_Department.LastUserID = .Item("LastUserID")
                typWMS_Department.Active = .Item("Active")
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Returns True only when both the UPDATE statement and the commit succeed. A failure at either
    ''' step rolls back and reports the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateWMS_Department(typWMS_Department As cls_WMS_Department, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' The transaction is opened before the SQL is built. This way the catch block's
            ' rollback always has an open transaction to act on, even if building the text throws.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_WMS_Department(typWMS_Department, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit runs only after a successful execute. If the commit itself returns False,
            ' the next block still rolls back and reports.
            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or rollback sequence as UpdateWMS_Department, using
    ''' the INSERT text instead.
    ''' </summary>
    Public Shared Function InsertWMS_Department(typWMS_Department As cls_WMS_Department, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_WMS_Department(typWMS_Department, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been passed to the handler.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order. Adding a column means
    ''' editing both lists at the matching position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_Department(typWMS_Department As cls_WMS_Department, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_Department
                sSQL = " INSERT INTO [WMS_Department] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [ParentDepartmentID] "
                sSQL &= ", [CanContainProductFlag] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Code and Description pass through Str2SQL. The numeric and flag properties are
                ' concatenated directly, so their string form becomes the SQL literal.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .ParentDepartmentID
                sSQL &= ", " & .CanContainProductFlag
                ' Both timestamps come from the database server clock at insert time, not from the
                ' entity, so DateCreated and LastUpdated on the object are ignored here.
                sSQL &= ", getdate() "
                sSQL &= ", getdate() "
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .Active
                sSQL &= " ) "

            End With

        Catch excError As Exception
            ' On an exception the text becomes an EXEC of LogCriticalError naming this method. A
            ' caller that executes the result then runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' DateCreated and EnteredByID are left out of the SET list, so they keep the values written at
    ''' insert. LastUpdated is set to the server time on every update.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Department(typWMS_Department As cls_WMS_Department, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_Department
                sSQL = " UPDATE [WMS_Department] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [ParentDepartmentID] = " & .ParentDepartmentID
                sSQL &= ", [CanContainProductFlag] = " & .CanContainProductFlag
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [Active] = " & .Active
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Only the row whose ID equals the entity's ID is updated. An entity with an ID
                ' that matches no row updates nothing.
                sSQL &= .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the row with the entity's ID and returns it without running it.
    ''' Execution is left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_Department(typWMS_Department As cls_WMS_Department, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_Department] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_Department.ID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must be a complete clause such
    ''' as a WHERE or ORDER BY. An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_Department(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [ParentDepartmentID] "
            sSQL &= ", [CanContainProductFlag] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [WMS_Department] "
            ' A condition without a leading space still works, because the FROM text ends in a
            ' space.
            sSQL &= sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload below. If no row has that
    ''' ID, the result is a fresh, unpopulated entity.
    ''' </summary>
    Public Shared Function GetWMS_Department(lWMS_DepartmentID As Long, typConnection As IConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department

        Try
            typWMS_Department = GetWMS_Department(" WHERE [ID] = " & lWMS_DepartmentID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Only the first row of the result set is mapped. If the clause matches several rows, the rest
    ''' are ignored and their order depends on the clause given.
    ''' </summary>
    Public Shared Function GetWMS_Department(sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_Department(typConnection, sSearchClause)

            ' DatasetIsEmpty gives a three-way answer. Error is reported, True leaves the new
            ' empty entity as the result, and False maps row 0.
            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'No records found

                Case TrueFalseErrorType.False
                    typWMS_Department = Populate_WMS_Department(dstResults.Tables(0).Rows(0), typConnection)

                Case Else
                    'Not possible

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Returns all departments, or only active ones, ordered by ID. When nothing is found or an
    ''' error occurs, the list is empty rather than Nothing.
    ''' </summary>
    Public Shared Function GetAllDepartments(bActiveOnly As Boolean, typConnection As IConnectionVars) As List(Of cls_WMS_Department)
        Dim lstWMS_Department As New List(Of LANTAVIA.Entities.cls_WMS_Department)

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            If bActiveOnly Then
                ' With bActiveOnly set, the condition becomes "WHERE Active = 1 ORDER BY
                ' WMS_Department.ID ". Without it, the condition is only the ORDER BY, so inactive
                ' rows are included.
                sCondition = "WHERE Active = " & 1
            End If

            ' The ORDER BY is appended in both cases, so it must come after any WHERE text built
            ' above.
            sCondition &= " ORDER BY WMS_Department.ID "

            sSQL = GetSQL_WMS_Department(typConnection, sCondition)

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'No results

                Case TrueFalseErrorType.False
                    Dim typWMS_Department As cls_WMS_Department
                    ' Each row goes through Populate_WMS_Department. A row that fails inside that
                    ' call is still added in its partly filled state.
                    For Each drowDepartment As DataRow In dstResults.Tables(0).Rows
                        typWMS_Department = Populate_WMS_Department(drowDepartment, typConnection)
                        lstWMS_Department.Add(typWMS_Department)
                    Next

                Case Else
                    'Not possible

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return lstWMS_Department
    End Function

    ''' <summary>
    ''' Checks whether any row other than lExceptID already uses the given code. For a new record,
    ''' keep the default of 0. When editing, pass the record's own ID so it does not match itself.
    ''' </summary>
    Public Shared Function IsExist_WMS_Department(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            ' For example, the code "A1" with lExceptID 7 gives WHERE [Code] = (the Str2SQL form
            ' of "A1") AND [ID] <> 7.
            sSQL = GetSQL_WMS_Department(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error counts as "does not exist". Callers therefore cannot tell an
                    ' error apart from a free code.
                    Return False
                Case TrueFalseErrorType.True
                    'No records found
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    'Not possible
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        ' Reached only after an exception or the Case Else branch, and returns the initial False
        ' in both cases.
        Return blnReturn
    End Function

    ''' <summary>
    ''' Passes the search to clsCommonFunctions.GetDetail with this table and its Code and
    ''' Description column names. The ByRef lID, sCode and sDescription are filled by that call, and
    ''' its Boolean result is returned.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "WMS_Department", "Code", "Description", False, "", chlHandler, "")

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        ' Reached only when GetDetail throws, so an exception always produces False.
        Return False
    End Function

    ''' <summary>
    ''' Uses a recursive common table expression to return the given department together with every
    ''' descendant at any depth. Only ID, Code and Description are filled on each entity.
    ''' </summary>
    Public Shared Function FindAllChildDepartments(lParentDepartmentID As Long, typConnection As IConnectionVars) As List(Of cls_WMS_Department)
        Dim lstReturnValues As New List(Of cls_WMS_Department)

        Try
            Dim sbdSQL As New StringBuilder

            sbdSQL.AppendLine("DECLARE @ParentID AS Bigint ")
            sbdSQL.AppendLine("SET @ParentID = " & lParentDepartmentID)

            ' The leading semicolon ends the SET statement above before the WITH. T-SQL requires
            ' the statement before a WITH to be terminated.
            sbdSQL.AppendLine(";WITH Children")
            ' The anchor member selects the starting department itself, so it appears in the
            ' result. An ID that matches no row gives an empty list.
            sbdSQL.AppendLine("AS (SELECT ParentDepartment.ID, ParentDepartment.Code, ParentDepartment.Description")
            sbdSQL.AppendLine(" FROM WMS_Department AS ParentDepartment ")
            sbdSQL.AppendLine(" WHERE ParentDepartment.ID = " & lParentDepartmentID)

            sbdSQL.AppendLine("UNION ALL")
            sbdSQL.AppendLine("SELECT ChildDepartment.ID, ChildDepartment.Code, ChildDepartment.Description")
            sbdSQL.AppendLine(" FROM WMS_Department AS ChildDepartment ")
            ' Each pass adds the departments whose ParentDepartmentID matches an ID already found.
            ' For example, with 1 as the parent of 2 and 3, and 2 as the parent of 4, a start of 1
            ' yields 1, 2, 3 and 4. A cycle in the parent links keeps recursing until SQL Server's
            ' recursion limit raises an error, which then goes to the Error branch.
            sbdSQL.AppendLine(" INNER JOIN Children ON ChildDepartment.ParentDepartmentID = Children.ID)")
            sbdSQL.AppendLine("SELECT * FROM Children")

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sbdSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'Do Nothing

                Case TrueFalseErrorType.False
                    Dim typDepartment As cls_WMS_Department
                    Dim drowRecord As DataRow

                    For Each drowRecord In dstResults.Tables(0).Rows

                        ' Each row gets a new entity, and its other properties keep their default
                        ' values because they are not selected by the query.
                        typDepartment = New cls_WMS_Department
                        typDepartment.ID = drowRecord("ID")
                        typDepartment.Code = drowRecord("Code").ToString
                        typDepartment.Description = drowRecord("Description").ToString

                        lstReturnValues.Add(typDepartment)

                    Next

                Case Else
                    'Not possible

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return lstReturnValues
    End Function

    ''' <summary>
    ''' Runs the same recursive walk as FindAllChildDepartments but returns only the IDs, including
    ''' the starting ID itself.
    ''' </summary>
    Public Shared Function FindAllChildDepartmentIDs(lParentDepartmentID As Long, typConnection As IConnectionVars) As List(Of Long)
        Dim lstReturnValues As New List(Of Long)

        Try
            Dim sbdSQL As New StringBuilder

            sbdSQL.AppendLine("DECLARE @ParentID AS Bigint ")
            sbdSQL.AppendLine("SET @ParentID = " & lParentDepartmentID)

            sbdSQL.AppendLine(";WITH Children")
            sbdSQL.AppendLine("AS (SELECT ParentDepartment.ID")
            sbdSQL.AppendLine(" FROM WMS_Department AS ParentDepartment ")
            sbdSQL.AppendLine(" WHERE ParentDepartment.ID = " & lParentDepartmentID)

            sbdSQL.AppendLine("UNION ALL")
            sbdSQL.AppendLine("SELECT ChildDepartment.ID")
            sbdSQL.AppendLine(" FROM WMS_Department AS ChildDepartment ")
            sbdSQL.AppendLine(" INNER JOIN Children ON ChildDepartment.ParentDepartmentID = Children.ID)")
            sbdSQL.AppendLine("SELECT * FROM Children")

            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sbdSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'Do Nothing

                Case TrueFalseErrorType.False
                    Dim drowRecord As DataRow

                    For Each drowRecord In dstResults.Tables(0).Rows
                        ' The ID column value is added to a List(Of Long) through an implicit
                        ' conversion. The order follows whatever order SQL Server returns the rows
                        ' in, since the query has no ORDER BY.
                        lstReturnValues.Add(drowRecord("ID"))
                    Next

                Case Else
                    'Not possible

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return lstReturnValues
    End Function

End Class
