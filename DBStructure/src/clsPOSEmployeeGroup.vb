' Converts rows of the POSEmployeeGroup table into cls_POSEmployeeGroup objects and back, building
' SELECT, INSERT, UPDATE and DELETE statements by string concatenation. Reads go through
' GetSQL_POSEmployeeGroup with a caller-supplied clause, then the connector's GetDataSet, then a
' Populate function that copies columns by name. Writes go through a builder whose SQL text Insert
' or Update runs inside a transaction on the connector, committing on success and rolling back
' otherwise. Every method catches exceptions and reports them through the connection's handler
' instead of throwing. All state comes from the IConnectionVars argument; the class itself holds
' none.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces

''' <summary>
''' Only Shared functions are declared, so callers use the class name and pass the connection on
''' each call.
''' </summary>
Public Class clsPOSEmployeeGroup

#Region " Populate Functions "

    ''' <summary>
    ''' Creates and populates an POSEmployeeGroup from a given DataSet.
    ''' </summary>
    ''' <param name="dtsDataset">The DataSet to be used to create the POSEmployeeGroup.</param>
    ''' <param name="iRow">The row number used to extract the POSEmployeeGroup.</param>
    ''' <returns>The Newly Created and Populated POSEmployeeGroup.</returns>
    ''' <remarks>The row number is optional and defaults to the first row.</remarks>
    Public Shared Function Populate_POSEmployeeGroup(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSEmployeeGroup
        ' Created before the Try so the caller never gets Nothing; on an empty DataSet, a
        ' connector error or an exception it comes back with default values, or partly filled if a
        ' cast fails midway.
        Dim oPOSEmployeeGroup As New cls_POSEmployeeGroup
        Try
            ' The check has three outcomes: Error_Occured reports the connector's stored
            ' exception, False_Value means rows exist, and True_Value matches neither branch, so
            ' an empty result returns the default object.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult = TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf eResult = TrueFalseErrorType.False_Value Then
                ' Only table 0 is read and only the requested row; an iRow past the last row
                ' throws and ends in the Catch.
                With dtsDataset.Tables(0).Rows(iRow)
                    ' A DBNull in ID, Active or NotLoggedInGroup makes the cast throw, while
                    ' DBNull.ToString gives an empty Name or Description.
                    oPOSEmployeeGroup.ID = CType(.Item("ID"), Long)
                    oPOSEmployeeGroup.Name = .Item("Name").ToString
                    oPOSEmployeeGroup.Description = .Item("Description").ToString
                    oPOSEmployeeGroup.Active = CType(.Item("Active"), YesNoType)
                    oPOSEmployeeGroup.NotLoggedInGroup = CType(.Item("NotLoggedInGroup"), YesNoType)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPOSEmployeeGroup
    End Function

    ''' <summary>
    ''' Same empty and error rules as the single-row version, but it returns a list, which is empty
    ''' when the DataSet has no rows.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroups(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSEmployeeGroup)
        Dim oPOSEmployeeGroups As New List(Of cls_POSEmployeeGroup)
        Try
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult = TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf eResult = TrueFalseErrorType.False_Value Then
                ' Objects are added in table row order; if a cast fails on, say, the third row,
                ' the returned list keeps only the first two.
                For Each oRow As DataRow In dtsDataset.Tables(0).Rows
                    Dim oPOSEmployeeGroup As New cls_POSEmployeeGroup
                    With oRow
                        oPOSEmployeeGroup.ID = CType(.Item("ID"), Long)
                        oPOSEmployeeGroup.Name = .Item("Name").ToString
                        oPOSEmployeeGroup.Description = .Item("Description").ToString
                        oPOSEmployeeGroup.Active = CType(.Item("Active"), YesNoType)
                        oPOSEmployeeGroup.NotLoggedInGroup = CType(.Item("NotLoggedInGroup"), YesNoType)
                        oPOSEmployeeGroups.Add(oPOSEmployeeGroup)
                    End With
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPOSEmployeeGroups
    End Function


#End Region

#Region " Update Functions "

    ''' <summary>
    ''' Updates an POSEmployeeGroup stored in the database.
    ''' </summary>
    ''' <param name="typPOSEmployeeGroup">The POSEmployeeGroup to be used to update the database.</param>
    ''' <returns>True for successful update or False for an error.</returns>
    Public Shared Function UpdatePOSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The transaction is opened before the SQL is built, so if the builder fails, its
            ' fallback LogCriticalError statement is what runs inside this transaction.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSEmployeeGroup(typPOSEmployeeGroup, typConnection)
            ' Commit is tried only when execution succeeded, and its result replaces bReturnValue,
            ' so a failed commit also reaches the rollback below.
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturnValue = True Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Reports the connector's own stored exception, since no .NET exception was raised on
            ' this path.
            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception from any connector call also rolls back before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Inserts an POSEmployeeGroup into the database.
    ''' </summary>
    ''' <param name="typPOSEmployeeGroup">The POSEmployeeGroup to be used to update the database.</param>
    ''' <returns>True for successful insert or False for an error.</returns>
    Public Shared Function InsertPOSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSEmployeeGroup(typPOSEmployeeGroup, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturnValue = True Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, the insert path clears the connector's stored error
                ' after reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' The column list holds Name, Description, Active and NotLoggedInGroup only; ID is never
    ''' written. Strings go through Str2SQL and the two enums are written as their underlying
    ''' integer values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroup

                sSQL = " INSERT INTO [POSEmployeeGroup] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [NotLoggedInGroup] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & CType(.Active, Integer)
                sSQL &= ", " & CType(.NotLoggedInGroup, Integer)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On an exception the caller receives this EXEC statement naming the method in place
            ' of the INSERT, so executing the result runs LogCriticalError.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets all four non-key columns from the object, so any field left at its default overwrites
    ''' the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroup

                sSQL = " UPDATE [POSEmployeeGroup] "
                sSQL &= " SET "
                sSQL &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & CType(.Active, Integer)
                sSQL &= ", [NotLoggedInGroup] = " & CType(.NotLoggedInGroup, Integer)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The Long is appended as text; for ID 42 the statement ends in "WHERE [ID] = 42",
                ' and an ID of 0 typically matches no row.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; nothing in this class executes it, so the caller runs it and
    ''' handles any transaction.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSEmployeeGroup] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSEmployeeGroup.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region " Get Functions "

    ''' <summary>
    ''' sCondition is appended directly after the table name, so it must start with a space and a
    ''' keyword such as " WHERE ..."; the empty default selects every row. The selected column names
    ''' are the ones the Populate functions read.
    ''' </summary>
    Public Shared Function GetSQL_POSEmployeeGroup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Name] "
            sSQL &= ", [Description] "
            sSQL &= ", [Active] "
            sSQL &= ", [NotLoggedInGroup] "
            sSQL &= " FROM [POSEmployeeGroup] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overload resolution picks this version for a Long; it builds " WHERE [ID] = n" and defers to
    ''' the string overload.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroup(ByVal lPOSEmployeeGroupID As Long, ByVal typConnection As IConnectionVars) As cls_POSEmployeeGroup
        Dim oPOSEmployeeGroup As New cls_POSEmployeeGroup
        Try
            oPOSEmployeeGroup = GetPOSEmployeeGroup(" WHERE [ID] = " & lPOSEmployeeGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPOSEmployeeGroup
    End Function

    Public Shared Function GetPOSEmployeeGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSEmployeeGroup
        Dim oPOSEmployeeGroup As New cls_POSEmployeeGroup
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSEmployeeGroup(typConnection, sSearchClause)
            ' Populate_POSEmployeeGroup reads only row 0, so a clause matching several rows yields
            ' the first row the query returns, and no match yields a default object.
            oPOSEmployeeGroup = Populate_POSEmployeeGroup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPOSEmployeeGroup
    End Function

    Public Shared Function GetPOSEmployeeGroups(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSEmployeeGroup)
        Dim oPOSEmployeeGroups As New List(Of cls_POSEmployeeGroup)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSEmployeeGroup(typConnection, sSearchClause)
            ' A DataSet with no rows gives an empty list rather than Nothing.
            oPOSEmployeeGroups = Populate_POSEmployeeGroups(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oPOSEmployeeGroups
    End Function

#End Region

#Region "Verify Functions"

    ''' <summary>
    ''' Checks whether any other row already uses the Name in sCode. When renaming group 5, pass
    ''' lExceptID = 5 so that group's own row is not counted; the default 0 excludes only a row
    ''' whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_POSEmployeeGroup(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            ' sCode goes through Str2SQL while lExceptID is appended as a number.
            sSQL = GetSQL_POSEmployeeGroup(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            ' A connector error counts as not found, rows present mean True and an empty result
            ' means False; bReturnValue is reached only after an exception.
            If eResult = TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf eResult = TrueFalseErrorType.False_Value Then
                Return True
            ElseIf eResult = TrueFalseErrorType.True_Value Then
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

#End Region

End Class
