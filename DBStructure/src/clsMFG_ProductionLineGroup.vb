' Moves MFG_ProductionLineGroup rows, each linking a production line ID to a product group ID,
' between the database and cls_MFG_ProductionLineGroup objects. Reads build a SELECT with
' GetSQL_MFG_ProductionLineGroup, fetch it through typConnection.dbcConnector.GetDataSet and turn
' the first table into objects with Populate_MFG_ProductionLineGroupList. Writes open a
' transaction on the same connector, run SQL text from the GetSQL_ builders, then commit or roll
' back. Exceptions are caught and passed to chlHandler.Err_Handler instead of propagating.
' GetDetails, the iGetDetails member, looks up one Param row by ID or code and hands it back
' through ByRef arguments.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Data.SqlClient
Imports System.Reflection
Imports CentralHandlerLibrary
Imports AdvancedTextBox

Public Class clsMFG_ProductionLineGroup
    Implements iGetDetails

#Region "Population Routines"

    ''' <summary>
    ''' Builds one object per row of the first table, copying only ID, ProductionLineID and
    ''' ProductGroupID. An empty dataset (True) falls to Case Else and returns an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineGroupList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineGroup)
        Populate_MFG_ProductionLineGroupList = New List(Of cls_MFG_ProductionLineGroup)
        Dim tfeEmpty As TrueFalseErrorType
        Try
            ' DatasetIsEmpty reports True, False or Error; only False means rows are present.
            tfeEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tfeEmpty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typProductionLineGroup As New cls_MFG_ProductionLineGroup
                        ' Values are assigned straight from the row, so a DBNull in any of the
                        ' three columns throws. The Catch then reports it, and the list built up
                        ' to that row is still returned.
                        typProductionLineGroup.ID = dtrRow("ID")
                        typProductionLineGroup.ProductionLineID = dtrRow("ProductionLineID")
                        typProductionLineGroup.ProductGroupID = dtrRow("ProductGroupID")
                        Populate_MFG_ProductionLineGroupList.Add(typProductionLineGroup)
                    Next
                Case Else
                    'Do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert/Update Program"

    ''' <summary>
    ''' Create/Update routine
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As IConnectionVars) As Boolean
        ' Runs the single UPDATE from GetSQL_Update_MFG_ProductionLineGroup inside its own
        ' transaction and returns whether it was committed.
        Dim bRes As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sUpdate As String = GetSQL_Update_MFG_ProductionLineGroup(typMFG_ProductionLineGroup, typConnection)

            bRes = typConnection.dbcConnector.ExecTransaction(sUpdate)
            If bRes Then
                bRes = typConnection.dbcConnector.CommitTransaction()
            End If

            ' bRes is False if either the UPDATE or the commit failed. Both cases roll back and
            ' report the connector's stored error.
            If bRes = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRes
    End Function


    ''' <summary>
    ''' Replaces every group link of one production line. It deletes all rows for lProductionLineID,
    ''' then inserts each list item, all in one transaction. Each INSERT takes ProductionLineID from
    ''' the item itself, not from lProductionLineID, so callers must set it on every item. An empty
    ''' list commits the DELETE alone, which leaves the line with no groups.
    ''' </summary>
    Public Shared Function SaveMFG_ProductionLineGroup(ByVal lProductionLineID As Long, ByVal typMFG_ProductionLineGroup As List(Of cls_MFG_ProductionLineGroup), ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim sDelete As String
        Dim bRes As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            ' Example: lProductionLineID 7 gives "DELETE FROM MFG_ProductionLineGroup WHERE
            ' ProductionLineID = 7". The value is a Long, so it goes in unquoted.
            sDelete = "DELETE FROM MFG_ProductionLineGroup WHERE ProductionLineID = " & lProductionLineID
            bRes = typConnection.dbcConnector.ExecTransaction(sDelete)
            If bRes = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            For Each typProductionLineGroup As cls_MFG_ProductionLineGroup In typMFG_ProductionLineGroup
                ' Once any statement has failed, the rollback has already run, so the loop stops
                ' before sending more SQL. This also skips every insert when the DELETE failed.
                If bRes = False Then Exit For
                sSQL = GetSQL_Insert_MFG_ProductionLineGroup(typProductionLineGroup, typConnection)
                bRes = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bRes = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            Next

            ' Commits only when the DELETE and every INSERT succeeded. The commit result becomes
            ' the return value.
            If bRes Then
                bRes = typConnection.dbcConnector.CommitTransaction()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' The Insert Program.
    ''' </summary>
    ''' <param name="typMFG_ProductionLineGroup">A pointer to a cls_MFG_ProductionLineGroup object</param>
    ''' <param name="typConnection">A pointer to an LANTAVIA.Interfaces.IConnectionVars object</param>
    ''' <returns>A Boolean</returns>
    ''' <remarks>Calls ExecTransaction</remarks>
    Public Shared Function InsertMFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As IConnectionVars) As Boolean
        ' Inserts one row in its own transaction, following the same commit-or-rollback pattern as
        ' UpdateMFG_ProductionLineGroup.
        Dim sSQL As String
        Dim bRes As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_MFG_ProductionLineGroup(typMFG_ProductionLineGroup, typConnection)

            bRes = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRes Then
                bRes = typConnection.dbcConnector.CommitTransaction()
            End If

            If bRes = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Resets the connector's stored error after it has been reported. The other write
                ' routines leave it set.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRes
    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Gets the insert string for a MFG_ProductionLineGroup object.
    ''' </summary>
    ''' <param name="typMFG_ProductionLineGroup">A pointer to a cls_MFG_ProductionLineGroup object</param>
    ''' <param name="typConnection">A pointer to an LANTAVIA.Interfaces.IConnectionVars object</param>
    ''' <returns>A String</returns>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As IConnectionVars) As String
        ' Starts from an empty string, so the function returns "" if nothing below assigns a
        ' value.
        GetSQL_Insert_MFG_ProductionLineGroup = ""
        Try
            Dim typTemp As cls_MFG_ProductionLineGroup = typMFG_ProductionLineGroup

            ' The ID column is not listed, so only the two link columns are supplied. Example:
            ' ProductionLineID 3 and ProductGroupID 12 end in "VALUES  (   3, 12 ) ".
            GetSQL_Insert_MFG_ProductionLineGroup = " INSERT INTO [MFG_ProductionLineGroup] "
            GetSQL_Insert_MFG_ProductionLineGroup &= " ( "
            GetSQL_Insert_MFG_ProductionLineGroup &= "  [ProductionLineID] "
            GetSQL_Insert_MFG_ProductionLineGroup &= ", [ProductGroupID] "
            GetSQL_Insert_MFG_ProductionLineGroup &= " ) "
            GetSQL_Insert_MFG_ProductionLineGroup &= " VALUES "
            GetSQL_Insert_MFG_ProductionLineGroup &= " ( "
            ' Both values are concatenated without quotes, so they must render as numbers.
            GetSQL_Insert_MFG_ProductionLineGroup &= "  " & typTemp.ProductionLineID
            GetSQL_Insert_MFG_ProductionLineGroup &= ", " & typTemp.ProductGroupID
            GetSQL_Insert_MFG_ProductionLineGroup &= " ) "

            typTemp = Nothing
        Catch ex As Exception
            ' On failure the caller still gets runnable SQL: a call to LogCriticalError with this
            ' method's name, which ExecTransaction will execute in place of the insert.
            GetSQL_Insert_MFG_ProductionLineGroup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Gets the update string for a cls_MFG_ProductionLineGroup object.
    ''' </summary>
    ''' <param name="typMFG_ProductionLineGroup">A pointer to a cls_MFG_ProductionLineGroup object</param>
    ''' <param name="typConnection">A pointer to an LANTAVIA.Interfaces.IConnectionVars object</param>
    ''' <returns>A String</returns>
    Public Shared Function GetSQL_Update_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As IConnectionVars) As String
        ' Builds an UPDATE that rewrites both link columns of the row whose ID matches the object.
        ' Example: ID 5, ProductionLineID 3, ProductGroupID 12 gives "SET [ProductionLineID] = 3,
        ' [ProductGroupID] = 12 WHERE [ID] = 5".
        GetSQL_Update_MFG_ProductionLineGroup = ""
        Try
            Dim typTemp As cls_MFG_ProductionLineGroup = typMFG_ProductionLineGroup

            GetSQL_Update_MFG_ProductionLineGroup = " UPDATE [MFG_ProductionLineGroup] "
            GetSQL_Update_MFG_ProductionLineGroup &= " SET "
            GetSQL_Update_MFG_ProductionLineGroup &= "  [ProductionLineID] = " & typTemp.ProductionLineID
            GetSQL_Update_MFG_ProductionLineGroup &= ", [ProductGroupID] = " & typTemp.ProductGroupID
            GetSQL_Update_MFG_ProductionLineGroup &= " WHERE "
            GetSQL_Update_MFG_ProductionLineGroup &= " [ID] "
            GetSQL_Update_MFG_ProductionLineGroup &= " = "
            ' The row is picked only by typTemp.ID, so an object read from the database must keep
            ' the ID that Populate copied.
            GetSQL_Update_MFG_ProductionLineGroup &= typTemp.ID

            typTemp = Nothing
        Catch ex As Exception
            GetSQL_Update_MFG_ProductionLineGroup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the delete string for a cls_MFG_ProductionLineGroup object.
    ''' </summary>
    ''' <param name="typMFG_ProductionLineGroup">A pointer to an cls_MFG_ProductionLineGroup object to delete</param>
    ''' <returns>A String</returns>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As IConnectionVars) As String
        ' Produces T-SQL of the form "DELETE [MFG_ProductionLineGroup] WHERE [ID] = n". Unlike
        ' SaveMFG_ProductionLineGroup, it targets one row by ID.
        GetSQL_Delete_MFG_ProductionLineGroup = ""
        Try
            GetSQL_Delete_MFG_ProductionLineGroup = " DELETE [MFG_ProductionLineGroup] "
            GetSQL_Delete_MFG_ProductionLineGroup &= " WHERE "
            GetSQL_Delete_MFG_ProductionLineGroup &= " [ID] = " & typMFG_ProductionLineGroup.ID

        Catch ex As Exception
            GetSQL_Delete_MFG_ProductionLineGroup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the select string for a MFG_ProductionLineGroup object.
    ''' </summary>
    ''' <returns>A String</returns>
    Public Shared Function GetSQL_MFG_ProductionLineGroup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Selects the link rows joined twice to Param, once for the production line and once for
        ' the product group. Because both joins are INNER, links whose IDs have no Param row are
        ' left out. Populate reads only the first three columns, so the aliased Code and
        ' Description columns reach only callers that use the dataset directly.
        GetSQL_MFG_ProductionLineGroup = ""
        Try
            GetSQL_MFG_ProductionLineGroup = " SELECT "
            GetSQL_MFG_ProductionLineGroup &= "  [MFG_ProductionLineGroup].[ID] AS [ID]"
            GetSQL_MFG_ProductionLineGroup &= ", [MFG_ProductionLineGroup].[ProductionLineID] "
            GetSQL_MFG_ProductionLineGroup &= ", [MFG_ProductionLineGroup].[ProductGroupID] "
            GetSQL_MFG_ProductionLineGroup &= ", [ProductLine].[Code] AS ProductGroupCode"
            GetSQL_MFG_ProductionLineGroup &= ", [ProductLine].[Description] AS ProductGroupDescription"
            GetSQL_MFG_ProductionLineGroup &= ", [ProductGroup].[Code] AS ModelCode"
            GetSQL_MFG_ProductionLineGroup &= ", [ProductGroup].[Description] AS ModelDescription"
            GetSQL_MFG_ProductionLineGroup &= " FROM [MFG_ProductionLineGroup] "
            GetSQL_MFG_ProductionLineGroup &= " INNER JOIN Param AS ProductLine ON MFG_ProductionLineGroup.ProductionLineId = ProductLine.ID"
            GetSQL_MFG_ProductionLineGroup &= " INNER JOIN Param AS ProductGroup ON MFG_ProductionLineGroup.ProductGroupId = ProductGroup.ID"
            ' sCondition is appended verbatim and needs its own leading space and keyword.
            ' Example: " WHERE [MFG_ProductionLineGroup].[ID] = 5".
            GetSQL_MFG_ProductionLineGroup &= sCondition

        Catch ex As Exception
            GetSQL_MFG_ProductionLineGroup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Routines"

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and passes it to the String overload. The Long parameter type
    ''' picks this overload over the one taking a search clause.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroup(ByVal lMFG_ProductionLineGroupID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineGroup
        GetMFG_ProductionLineGroup = New cls_MFG_ProductionLineGroup
        Try

            GetMFG_ProductionLineGroup = GetMFG_ProductionLineGroup(" WHERE [MFG_ProductionLineGroup].[ID] = " & lMFG_ProductionLineGroupID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first matching row, or a new empty object when none match. If an exception is
    ''' caught, no return value is set, so the caller gets Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineGroup
        Dim typMFG_ProductionLineGroupList As New List(Of cls_MFG_ProductionLineGroup)
        Try

            Dim sSQL As String = GetSQL_MFG_ProductionLineGroup(typConnection, sSearchClause)
            typMFG_ProductionLineGroupList = Populate_MFG_ProductionLineGroupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Any rows after the first are ignored, so a clause that matches several links returns
            ' an arbitrary one of them.
            If typMFG_ProductionLineGroupList.Count > 0 Then
                Return typMFG_ProductionLineGroupList(0)
            Else
                Return New cls_MFG_ProductionLineGroup
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same query path as the single-row overload, but it keeps every matching row. No matches give
    ''' an empty list.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroupList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineGroup)
        GetMFG_ProductionLineGroupList = New List(Of cls_MFG_ProductionLineGroup)
        Try

            'Get the SQL for the object list.
            Dim sSQL As String = GetSQL_MFG_ProductionLineGroup(typConnection, sSearchClause)
            GetMFG_ProductionLineGroupList = Populate_MFG_ProductionLineGroupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Looks up a Param row by ID or by code, using chlHandler.DatabaseObject rather than an
    ''' IConnectionVars connection. It fills lID, sCode and sDescription and returns True only when
    ''' exactly one row matches. Otherwise the ByRef arguments are left unchanged and it returns
    ''' False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String
            Dim dtsDataSet As DataSet

            sSQL = ""
            sSQL &= " SELECT "
            sSQL &= "  [Param].[ID] "
            sSQL &= ", [Param].[Code] "
            sSQL &= ", [Param].[Description] "
            sSQL &= " FROM [Param] "
            Select Case eSearch
                Case eSearchField.ID  'This is a Unique key on the table, so we know that we will only get zero or 1 rows from this call
                    ' lID is a Long and goes into the SQL unquoted.
                    sSQL &= " WHERE [Param].[ID] = " & lID
                Case Else
                    sSQL &= " WHERE "
                    With chlHandler.DatabaseObject
                        Select Case eSearch
                            Case eSearchField.Code
                                ' sCode is passed through Str2SQL before it is concatenated into
                                ' the WHERE clause.
                                sSQL &= " [Code] = " & .Str2SQL(sCode)
                            Case Else
                                ' Any search field other than ID or Code returns False before a
                                ' query is run.
                                Return False
                        End Select
                    End With
            End Select

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' A code that matches more than one Param row counts as not found.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dtsDataSet.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsDataSet.Tables(0).Rows(0)("Description").ToString
                    ' Overwrites lID as well, so a search by code also hands back the row's ID.
                    lID = dtsDataSet.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been caught and reported, or if the empty-check
        ' returns a value no Case handles.
        Return False
    End Function

End Class
