' Maps rows of the StocktakeAccessRating table to cls_StocktakeAccessRating objects and builds the
' SQL text that reads, inserts, updates and deletes them. The GetSQL_ functions only assemble
' strings from the entity's numeric fields. The Insert and Update functions pass that text to the
' connector inside a BeginTransaction, ExecTransaction, then CommitTransaction or
' RollbackTransaction sequence. GetStocktakeAccessRatings and SaveStocktakeAccessRatings work at
' the stocktake level, loading or writing the AccessRatingSelections collection of a cls_Stocktake
' keyed by its ID. Errors are reported through typConnection.chlHandler.Err_Handler rather than
' thrown, so failure shows up as a False result, an empty SQL string or an unfilled object.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsStocktakeAccessRating

#Region "StocktakeAccessRating"

#Region "Populate"

    ''' <summary>
    ''' Fills one entity from row iRow of the first table, with DatasetIsEmpty choosing the branch.
    ''' False copies the three columns, Error reports the connector's stored exception, and any
    ''' other result leaves the new object as constructed. An iRow past the last row, or a DBNull in
    ''' a column, throws inside the Try and is reported. The object is then returned with whatever
    ''' fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_StocktakeAccessRating(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StocktakeAccessRating

        Dim typStocktakeAccessRating As New cls_StocktakeAccessRating

        Try

            Dim typError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case typError

                Case TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)

                        ' CLng converts each column to Long, and the column names must match the
                        ' SELECT built by GetSQL_StocktakeAccessRating.
                        typStocktakeAccessRating.ID = CLng(.Item("ID"))
                        typStocktakeAccessRating.StocktakeID = CLng(.Item("StocktakeID"))
                        typStocktakeAccessRating.AccessRatingID = CLng(.Item("AccessRatingID"))

                    End With

                Case TrueFalseErrorType.Error

                    ' Error Handling

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typStocktakeAccessRating

    End Function

#End Region

#Region "Update Methods"
    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_StocktakeAccessRating in its own transaction. The result
    ''' is assigned through the function name, so it stays False unless ExecTransaction succeeds,
    ''' and then it takes the result of CommitTransaction.
    ''' </summary>
    Public Shared Function UpdateStocktakeAccessRating(ByVal typStocktakeAccessRating As cls_StocktakeAccessRating, ByVal typConnection As IConnectionVars) As Boolean

        ' By default assume failure
        UpdateStocktakeAccessRating = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            ' Get SQL
            sSQL = GetSQL_Update_StocktakeAccessRating(typStocktakeAccessRating, typConnection)

            ' Execute update
            UpdateStocktakeAccessRating = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is attempted only after a successful execute, and a failed commit turns the
            ' result False so the rollback below runs.
            If UpdateStocktakeAccessRating = True Then
                UpdateStocktakeAccessRating = typConnection.dbcConnector.CommitTransaction()
            End If

            If UpdateStocktakeAccessRating = False Then
                ' Both an execute failure and a commit failure arrive here, and the connector's
                ' stored exception is the one passed to the handler.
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
    ''' Follows the same transaction sequence as UpdateStocktakeAccessRating, but after reporting a
    ''' failure it also clears the connector's stored exception.
    ''' </summary>
    Public Shared Function InsertStocktakeAccessRating(ByVal typStocktakeAccessRating As cls_StocktakeAccessRating, ByVal typConnection As IConnectionVars) As Boolean

        ' By default assume failure
        InsertStocktakeAccessRating = False

        Try

            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            ' Get SQL
            sSQL = GetSQL_Insert_StocktakeAccessRating(typStocktakeAccessRating, typConnection)

            ' Execute insert
            InsertStocktakeAccessRating = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertStocktakeAccessRating = True Then
                InsertStocktakeAccessRating = typConnection.dbcConnector.CommitTransaction()
            End If
            If InsertStocktakeAccessRating = False Then
                typConnection.dbcConnector.RollbackTransaction()

                ' Error Handling

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' Clear exception
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            ' Error Handling

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT text without touching the database, and ID is not part of the column list.
    ''' Example: StocktakeID 12 and AccessRatingID 3 give a statement ending in VALUES (12, 3),
    ''' apart from spacing. If building throws, the error is reported and an empty string is
    ''' returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeAccessRating(ByVal typStocktakeAccessRating As cls_StocktakeAccessRating, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStocktakeAccessRating

                sSQL = " INSERT INTO [StocktakeAccessRating] "
                sSQL += " ( "
                sSQL += "  [StocktakeID] "
                sSQL += ", [AccessRatingID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .StocktakeID
                sSQL += ", " & .AccessRatingID
                sSQL += " ) "

            End With

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            sSQL = ""

        End Try

        Return sSQL

    End Function
#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Builds an UPDATE that rewrites both foreign keys of the row whose ID matches. Example: ID 7,
    ''' StocktakeID 12 and AccessRatingID 3 give SET [StocktakeID] = 12, [AccessRatingID] = 3 WHERE
    ''' [ID] = 7. Returns an empty string if building throws.
    ''' </summary>
    Public Shared Function GetSQL_Update_StocktakeAccessRating(ByVal typStocktakeAccessRating As cls_StocktakeAccessRating, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStocktakeAccessRating

                sSQL = " UPDATE [StocktakeAccessRating] "
                sSQL += " SET "
                sSQL += "  [StocktakeID] = " & .StocktakeID
                sSQL += ", [AccessRatingID] = " & .AccessRatingID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            sSQL = ""

        End Try

        Return sSQL

    End Function
#End Region
#Region "Delete Functions"
    ''' <summary>
    ''' Only builds the DELETE text for the row matching typStocktakeAccessRating.ID, and executing
    ''' it is left to the caller. T-SQL accepts DELETE without the FROM keyword.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeAccessRating(ByVal typStocktakeAccessRating As cls_StocktakeAccessRating, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            '  Get Delete SQL
            sSQL = " DELETE [StocktakeAccessRating] "

            ' Create Where clause
            sSQL += " WHERE "

            ' Add primary key to where clause
            sSQL += " [ID] = " & typStocktakeAccessRating.ID

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            sSQL = ""

        End Try

        ' Return new SQL statement
        Return sSQL

    End Function
#End Region

#Region "Get Functions"

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own WHERE or
    ''' ORDER BY keyword. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StocktakeAccessRating(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [StocktakeID] "
            sSQL += ", [AccessRatingID] "
            sSQL += " FROM [StocktakeAccessRating] "
            sSQL += sCondition

        Catch ex As Exception

            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            sSQL = ""

        End Try

        Return sSQL

    End Function
#End Region

#End Region

    ''' <summary>
    ''' Loads every access rating linked to typStocktake.ID and adds each AccessRatingID to
    ''' typStocktake.AccessRatingSelections. The collection is appended to, not replaced, so entries
    ''' already present remain. An empty result adds nothing, and an Error result is reported.
    ''' </summary>
    Public Shared Sub GetStocktakeAccessRatings(ByVal typStocktake As cls_Stocktake, ByVal typConnection As IConnectionVars)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_StocktakeAccessRating(typConnection, "WHERE StocktakeID = " & typStocktake.ID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        typStocktake.AccessRatingSelections.Add(CLng(drwRow("AccessRatingID")))
                    Next
                Case TrueFalseErrorType.Error
                    ' Error Handling

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Error Handling

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Writes one INSERT per entry in AccessRatingSelections through ExecTransaction, without
    ''' calling BeginTransaction, CommitTransaction or RollbackTransaction itself. It returns False
    ''' at the first failed insert, leaving earlier inserts as executed. It returns True when every
    ''' insert succeeds, including when the collection is empty, and an exception is reported and
    ''' yields False.
    ''' </summary>
    Public Shared Function SaveStocktakeAccessRatings(ByVal typStocktake As cls_Stocktake, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            For Each iItem As Long In typStocktake.AccessRatingSelections
                ' A fresh entity per item carries only StocktakeID and AccessRatingID, which are
                ' the only values the INSERT builder reads.
                sSQL = GetSQL_Insert_StocktakeAccessRating(New cls_StocktakeAccessRating() With
                                                           {
                                                           .StocktakeID = typStocktake.ID,
                                                           .AccessRatingID = iItem}, typConnection)
                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ' Error Handling
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
End Class
