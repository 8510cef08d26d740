' Maps rows of the StocktakeDepartment table to cls_StocktakeDepartment objects and builds the SQL
' that reads, inserts, updates and deletes them. Reads take a caller-supplied condition through
' GetSQL_StocktakeDepartment and the connector's GetDataSet into Populate_StocktakeDepartmentList.
' The single-record lookups then take the first item of that list. SaveStocktakeDepartment uses
' such a lookup to choose between insert and update, while SaveStocktakeDepartments inserts one
' row per department of a cls_Stocktake. When they fail, the SQL builders here return an EXEC
' LogCriticalError statement rather than an empty string.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsStocktakeDepartment

#Region "StocktakeDepartment"

#Region "Populate"

    ''' <summary>
    ''' Turns every row of the first table into an entity, using CInt, so the values must fit in
    ''' Integer. An empty dataset gives an empty list, and an Error result is reported and also
    ''' gives an empty list. An exception part way through keeps the rows already added.
    ''' </summary>
    Public Shared Function Populate_StocktakeDepartmentList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_StocktakeDepartment)

        Dim typStocktakeDepartmentList As New List(Of cls_StocktakeDepartment)

        Try

            Dim typError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case typError

                Case TrueFalseErrorType.False

                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows

                        Dim typStocktakeDepartment As New cls_StocktakeDepartment

                        With drwRow

                            typStocktakeDepartment.ID = CInt(.Item("ID"))
                            typStocktakeDepartment.StocktakeID = CInt(.Item("StocktakeID"))
                            typStocktakeDepartment.DepartmentID = CInt(.Item("DepartmentID"))

                        End With

                        typStocktakeDepartmentList.Add(typStocktakeDepartment)

                    Next

                Case TrueFalseErrorType.Error

                    ' Error Handling

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typStocktakeDepartmentList

    End Function

#End Region

#Region "Update Methods"
    ''' <summary>
    ''' Runs the UPDATE inside BeginTransaction, ExecTransaction and CommitTransaction. The result
    ''' becomes False on either an execute or a commit failure, which triggers a rollback and a
    ''' report of the connector's stored exception. Unlike InsertStocktakeDepartment, this method
    ''' does not clear the stored exception afterwards.
    ''' </summary>
    Public Shared Function UpdateStocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As Boolean

        ' By default assume failure
        UpdateStocktakeDepartment = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            ' Get SQL
            Dim sSQL As String = GetSQL_Update_StocktakeDepartment(typStocktakeDepartment, typConnection)

            ' Execute update
            UpdateStocktakeDepartment = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateStocktakeDepartment = True Then
                UpdateStocktakeDepartment = typConnection.dbcConnector.CommitTransaction()
            End If

            If UpdateStocktakeDepartment = False Then
                typConnection.dbcConnector.RollbackTransaction()

                ' Error Handling

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            ' Error Handling

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

#Region "Insert Methods"
    ''' <summary>
    ''' Executes the INSERT through ExecSQL with no transaction calls, so nothing is rolled back
    ''' here on failure. A False result reports the connector's stored exception and then clears it.
    ''' </summary>
    Public Shared Function InsertStocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As Boolean

        ' By default assume failure
        InsertStocktakeDepartment = False

        Try

            ' Get SQL
            Dim sSQL As String = GetSQL_Insert_StocktakeDepartment(typStocktakeDepartment, typConnection)

            ' Execute insert
            InsertStocktakeDepartment = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertStocktakeDepartment = False Then
                ' Error Handling

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' Clear exception
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Chooses insert or update by looking the record up by its own ID. A matching stored row takes
    ''' the update path. When no row matches, GetStocktakeDepartment returns a fresh
    ''' cls_StocktakeDepartment, and the insert path runs if that object's ID reads 0. Example: a
    ''' new entity with ID 0 queries WHERE [ID] = 0 and, if no row has ID 0, is inserted.
    ''' </summary>
    Public Shared Function SaveStocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As Boolean

        If CLng(GetStocktakeDepartment(CLng(typStocktakeDepartment.ID), typConnection).ID) = 0 Then
            SaveStocktakeDepartment = InsertStocktakeDepartment(typStocktakeDepartment, typConnection)
        Else
            SaveStocktakeDepartment = UpdateStocktakeDepartment(typStocktakeDepartment, typConnection)
        End If

    End Function

    ''' <summary>
    ''' Inserts one row per entry in typStocktake.DepartmentIDs, each through
    ''' InsertStocktakeDepartment. The result is overwritten on every pass, so it reflects only the
    ''' last insert, and earlier failures do not stop the loop. An empty DepartmentIDs returns
    ''' False. There is no Try here, so a CInt overflow on an ID outside the Integer range
    ''' propagates to the caller.
    ''' </summary>
    Public Shared Function SaveStocktakeDepartments(ByVal typStocktake As cls_Stocktake, ByVal typConnection As IConnectionVars) As Boolean
        For Each iItem As Long In typStocktake.DepartmentIDs
            SaveStocktakeDepartments = InsertStocktakeDepartment(New cls_StocktakeDepartment() With {
                                                              .StocktakeID = CInt(typStocktake.ID),
                                                              .DepartmentID = CInt(iItem)}, typConnection)
        Next
    End Function

    ''' <summary>
    ''' Builds the INSERT text for StocktakeID and DepartmentID, and ID is not part of the column
    ''' list. Example: StocktakeID 12 and DepartmentID 4 give VALUES (12, 4), apart from spacing.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStocktakeDepartment

                sSQL = " INSERT INTO [StocktakeDepartment] "
                sSQL += " ( "
                sSQL += "  [StocktakeID] "
                sSQL += ", [DepartmentID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .StocktakeID
                sSQL += ", " & .DepartmentID
                sSQL += " ) "

            End With

        Catch ex As Exception

            ' On failure the returned text is an EXEC of LogCriticalError naming this method, so a
            ' caller that executes the result runs that procedure instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Rewrites both foreign keys of the row matching .ID; for example, ID 9 ends the statement
    ''' with WHERE [ID] = 9.
    ''' </summary>
    Public Shared Function GetSQL_Update_StocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStocktakeDepartment

                sSQL = " UPDATE [StocktakeDepartment] "
                sSQL += " SET "
                sSQL += " [StocktakeID] = " & .StocktakeID
                sSQL += ", [DepartmentID] = " & .DepartmentID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Delete Functions"
    ''' <summary>
    ''' Only builds the DELETE text keyed on ID, and executing it is left to the caller. A failure
    ''' returns the LogCriticalError statement instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeDepartment(ByVal typStocktakeDepartment As cls_StocktakeDepartment, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String

        Try

            '  Get Delete SQL
            sSQL = " DELETE [StocktakeDepartment] "

            ' Create Where clause
            sSQL += " WHERE "

            ' Add primary key to where clause
            sSQL += " [ID] = " & typStocktakeDepartment.ID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Return new SQL statement
        Return sSQL

    End Function
#End Region

#Region "Get Functions"

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it needs its own leading keyword such as
    ''' WHERE. An empty condition selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_StocktakeDepartment(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [StocktakeID] "
            sSQL += ", [DepartmentID] "
            sSQL += " FROM [StocktakeDepartment] "
            sSQL += sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the Long ID in " WHERE [ID] = n" and delegates to the string overload; for example, 15
    ''' becomes WHERE [ID] = 15.
    ''' </summary>
    Public Shared Function GetStocktakeDepartment(ByVal lStocktakeDepartmentID As Long, ByVal typConnection As IConnectionVars) As cls_StocktakeDepartment

        Dim typStocktakeDepartment As New cls_StocktakeDepartment

        Try

            typStocktakeDepartment = GetStocktakeDepartment(" WHERE [ID] = " & lStocktakeDepartmentID, typConnection)

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typStocktakeDepartment

    End Function

    ''' <summary>
    ''' Returns the first matching entity, or a new cls_StocktakeDepartment when nothing matches or
    ''' an exception occurs. The result is therefore not Nothing, which lets SaveStocktakeDepartment
    ''' read its ID directly.
    ''' </summary>
    Public Shared Function GetStocktakeDepartment(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_StocktakeDepartment

        Try

            Dim typList As List(Of cls_StocktakeDepartment)
            Dim sSQL As String = clsStocktakeDepartment.GetSQL_StocktakeDepartment(typConnection, sSearchClause)

            typList = clsStocktakeDepartment.Populate_StocktakeDepartmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' When several rows match, only the first in the dataset's order is returned.
            If typList.Count > 0 Then

                ' Take first item from list
                Return typList.Item(0)

            Else

                Return New cls_StocktakeDepartment

            End If

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return New cls_StocktakeDepartment

        End Try

    End Function

    ''' <summary>
    ''' Returns every matching entity. An empty list covers no match, a dataset error and an
    ''' exception alike.
    ''' </summary>
    Public Shared Function GetStocktakeDepartmentList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_StocktakeDepartment)

        Dim typStocktakeDepartmentList As New List(Of cls_StocktakeDepartment)

        Try

            Dim sSQL As String = GetSQL_StocktakeDepartment(typConnection, sSearchClause)

            typStocktakeDepartmentList = Populate_StocktakeDepartmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typStocktakeDepartmentList

    End Function

#End Region
#End Region

End Class
