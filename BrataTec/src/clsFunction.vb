' Reads, writes and deletes rows of the [Function] table, whose description can be translated per
' language in [Function_ML]. Reads go through GetSQL_Function, which joins the current language's
' translation and marks every row as existing. Populate_Function turns one result row into a
' cls_Function, and GetFunctions collects such objects into a SortedList keyed by SortingPosition.
' SaveFunctions writes a list back inside one transaction, choosing per entry between delete,
' update and insert, and remaps parent IDs to the IDs the database assigns. All SQL is built as
' text, with strings passed through Str2SQL and numbers concatenated directly.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
''' The work is done by shared helpers; GetDetails is the only instance member and serves lookups
''' through the iGetDetails interface.
''' </summary>
Public Class clsFunction
    Implements iGetDetails

#Region "Private"

    ''' <summary>
    ''' Runs the full update, including Description, directly through ExecSQL rather than through
    ''' the transaction SaveFunctions uses. Returns False and reports the connector's error when
    ''' execution fails.
    ''' </summary>
    Friend Shared Function UpdateFunction(ByVal typFunction As cls_Function) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_Update_Function(typFunction)
            If gdbcConnector.ExecSQL(sSQL) Then
                bSuccess = True
            Else
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    Friend Shared Function InsertFunction(ByVal typFunction As cls_Function) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_Insert_Function(typFunction)
            If gdbcConnector.ExecSQL(sSQL) Then
                bSuccess = True
            Else
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "Public"

    ''' <summary>
    ''' Builds one cls_Function from row lRow of the first table. When the dataset is empty or the
    ''' check fails, the object comes back with its default values, so the return value alone does
    ''' not tell a missing row from a failure. If a converted column holds DBNull, the conversion
    ''' throws, the error is reported and the object is returned only partly filled.
    ''' </summary>
    Public Shared Function Populate_Function(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_Function
        Dim typFunction As New cls_Function

        Try
            Select Case gdbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorOccured
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.False
                    'Do nothing
            End Select

            With dtsDataset.Tables(0).Rows(lRow)
                typFunction.ID = CLng(.Item("ID"))
                typFunction.Code = .Item("Code").ToString
                typFunction.Description = .Item("Description").ToString
                typFunction.SortingPosition = CLng(.Item("SortingPosition"))
                typFunction.ParentID = CLng(.Item("ParentID"))
                typFunction.Type = CInt(.Item("Type"))
                ' LastUpdated may be NULL, so it is copied only when present and otherwise keeps
                ' its default.
                If Not IsDBNull(.Item("LastUpdated")) Then typFunction.LastUpdated = .Item("LastUpdated")
                typFunction.UserID = CLng(.Item("UserID"))
                typFunction.Notes = .Item("Notes").ToString
                ' IsExisting is the constant 1 added by GetSQL_Function, so every object loaded
                ' through it counts as existing when SaveFunctions decides between update and
                ' insert.
                typFunction._IsExisting = CInt(.Item("IsExisting"))
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunction
    End Function

    ''' <summary>
    ''' Loads by primary key by concatenating the ID into a WHERE clause and passing it to the
    ''' string overload.
    ''' </summary>
    Public Shared Function GetFunction(ByVal lFunctionID As Long) As cls_Function
        Dim typFunction As New cls_Function

        Try
            typFunction = clsFunction.GetFunction(" WHERE [ID] = " & lFunctionID)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunction
    End Function

    ''' <summary>
    ''' sSearchClause is appended after the outer SELECT of GetSQL_Function, so it can also filter
    ''' on Description and IsExisting. Only the first matching row is used.
    ''' </summary>
    Public Shared Function GetFunction(ByVal sSearchClause As String) As cls_Function
        Dim typFunction As New cls_Function

        Try
            Dim sSQL As String
            Dim dtsData As DataSet

            sSQL = clsFunction.GetSQL_Function(sSearchClause)
            dtsData = gdbcConnector.GetDataSet(sSQL)
            typFunction = Populate_Function(dtsData, 0)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunction
    End Function

#End Region

#Region "Internal"

    ''' <summary>
    ''' ID and IsExisting are not written: the database supplies the ID, and LastUpdated comes from
    ''' the server clock through GETDATE(). The description goes into the base table whatever the
    ''' current language is.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_Function(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try
            With typFunction
                sSQL = " INSERT INTO [Function] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [SortingPosition] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [Type] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UserID] "
                sSQL &= ", [Notes] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & gdbcConnector.Str2SQL(.Code)
                sSQL &= ", " & gdbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .SortingPosition
                sSQL &= ", " & .ParentID
                sSQL &= ", " & .Type
                sSQL &= ", GETDATE()"
                sSQL &= ", " & .UserID
                sSQL &= ", " & gdbcConnector.Str2SQL(.Notes)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetSQL_Update_Function(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try

            With typFunction
                sSQL = " UPDATE [Function] "
                sSQL &= " SET "
                sSQL &= " [Code] = " & gdbcConnector.Str2SQL(.Code)
                sSQL &= " ,[Description] = " & gdbcConnector.Str2SQL(.Description)
                sSQL &= " ,[SortingPosition] = " & .SortingPosition
                sSQL &= " ,[ParentID] = " & .ParentID
                sSQL &= " ,[Type] = " & CInt(.Type)
                ' Today is midnight of the current date, so LastUpdated is refreshed only when the
                ' object carries a time from today or later, for example one set to Now before
                ' saving. A value from an earlier day, such as one loaded from a row last saved
                ' yesterday, leaves the column as it is.
                If .LastUpdated > Today Then sSQL &= " ,[LastUpdated] = GETDATE() "
                sSQL &= " ,[UserID] = " & .UserID
                sSQL &= " ,[Notes] = " & gdbcConnector.Str2SQL(.Notes)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same update without [Description]. SaveFunctions uses it when editing in a non-default
    ''' language, so the base-table description keeps the default-language text while the
    ''' translation goes to [Function_ML].
    ''' </summary>
    Friend Shared Function GetSQL_Update_Function_NonML(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try

            With typFunction
                sSQL = " UPDATE [Function] "
                sSQL &= " SET "
                sSQL &= " [Code] = " & gdbcConnector.Str2SQL(.Code)
                sSQL &= " ,[SortingPosition] = " & .SortingPosition
                sSQL &= " ,[ParentID] = " & .ParentID
                sSQL &= " ,[Type] = " & CInt(.Type)
                If .LastUpdated > Today Then sSQL &= " ,[LastUpdated] = GETDATE() "
                sSQL &= " ,[UserID] = " & .UserID
                sSQL &= " ,[Notes] = " & gdbcConnector.Str2SQL(.Notes)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns two statements in one batch, joined by a line break: the first deletes the row
    ''' itself, the second deletes rows whose ParentID is this ID and whose Type is 10. Only that
    ''' one level of children is removed by this text.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_Function(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [Function] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFunction.ID & vbCrLf

            sSQL &= " DELETE FROM [function] WHERE ParentID = " & typFunction.ID & " AND Type = 10 "
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' The inner query picks Description for the current language through the LEFT JOIN, so
    ''' functions without a translation still appear. Wrapping the query as a derived table named
    ''' [Function] lets sCondition use the computed columns and unprefixed names. The condition must
    ''' bring its own WHERE or ORDER BY keyword.
    ''' </summary>
    Public Shared Function GetSQL_Function(Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [Function].[ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [SortingPosition] "
            sSQL &= ", [ParentID] "
            sSQL &= ", [Type] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UserID] "
            sSQL &= ", [Notes] "
            ' No comma is added between the generated Description expression and the next column,
            ' so the generated text must end with its own separator.
            sSQL &= ", " & gchlHandler.GenerateMLFieldStatement("Description", "Function", "Function_ML", "")
            ' Constant marker that Populate_Function reads into _IsExisting.
            sSQL &= "  1 AS [IsExisting] "
            sSQL &= " FROM [Function] "
            sSQL &= " LEFT JOIN [Function_ML] ON [Function_ML].[FunctionID] = [Function].[ID] "
            sSQL &= " AND [Function_ML].[LanguageID] = " & gchlHandler.Language.CurrentLanguageID
            sSQL &= " ) AS [Function] "
            sSQL &= sCondition
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Saves the list in index order within one transaction. Returns True only if every statement
    ''' and the commit succeed; on the first failure the loop stops and the transaction is rolled
    ''' back.
    ''' </summary>
    Friend Shared Function SaveFunctions(ByVal lstFunctions As SortedList) As Boolean
        Dim bSuccess As Boolean = True

        Try
            ' Maps each entry's in-memory ID to its database ID: existing entries map to
            ' themselves, and new entries map to the identity value returned by their insert.
            Dim hshEntryID As New Hashtable()

            gdbcConnector.BeginTransaction()

            'Save Functions
            For i As Integer = 0 To lstFunctions.Count - 1
                Dim typFunction As cls_Function = lstFunctions.GetByIndex(i)
                Dim sSQL As String

                'Link options to cloned entries
                If typFunction.ParentID > 0 Then
                    ' Parents must come earlier in the list order than their children, because the
                    ' lookup finds only IDs already saved in this loop. For example, a new parent
                    ' held as ID 3 and inserted as 57 turns a child's ParentID of 3 into 57. A
                    ' ParentID of 0 or less is left as it is.
                    typFunction.ParentID = hshEntryID.Item(typFunction.ParentID)
                End If

                'Save to database
                If typFunction._IsExisting = YesNoType.Yes Then
                    'Update existing
                    hshEntryID.Item(typFunction.ID) = typFunction.ID

                    If typFunction._IsDeleted Then
                        ' Concatenates the removal of function-group links, the row with its Type
                        ' 10 children, and all its translations into one batch run in the open
                        ' transaction.
                        sSQL = Mod_Function_FunctionGroup.GetSQL_Delete_Function_FunctionGroup(0, typFunction.ID, 0)
                        sSQL &= clsFunction.GetSQL_Delete_Function(typFunction)
                        sSQL &= clsFunction_ML.GetSQL_Delete_Function_ML(typFunction)
                        bSuccess = gdbcConnector.ExecTransaction(sSQL)
                    Else
                        With gchlHandler.Language
                            ' In the default language the description lives in [Function] itself.
                            ' In any other language the base row is updated without it, and the
                            ' translation is written afterwards, but only if the base update
                            ' succeeded.
                            If .CurrentLanguageID = .DefaultLanguageID Then
                                sSQL = clsFunction.GetSQL_Update_Function(typFunction)
                            Else
                                sSQL = clsFunction.GetSQL_Update_Function_NonML(typFunction)
                            End If

                            bSuccess = gdbcConnector.ExecTransaction(sSQL)
                            If bSuccess Then
                                If .DefaultLanguageID <> .CurrentLanguageID Then
                                    bSuccess = clsFunction_ML.Update_Function_ML(typFunction)
                                End If
                            End If
                        End With
                    End If

                Else
                    'Insert new
                    If typFunction._IsDeleted = False Then
                        ' Entries marked deleted that were never saved produce no statement.
                        ' Appending SELECT @@IDENTITY to the insert batch returns the new row's ID
                        ' as the result set.
                        sSQL = clsFunction.GetSQL_Insert_Function(typFunction)
                        sSQL &= "SELECT @@IDENTITY AS [ID] "

                        Dim dtsData As DataSet = gdbcConnector.GetDataSet(sSQL)

                        If gdbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.ErrorOccured Then
                            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            bSuccess = False
                        Else
                            ' Records the new ID under the entry's in-memory ID so that later
                            ' children can be remapped to it.
                            hshEntryID.Item(typFunction.ID) = dtsData.Tables(0).Rows(0).Item("ID")
                            bSuccess = True
                        End If
                    End If
                End If

                If bSuccess = False Then Exit For
            Next

            ' The commit runs only after every entry has succeeded; a failed commit is also rolled
            ' back and reported.
            If bSuccess Then bSuccess = gdbcConnector.CommitTransaction()
            If bSuccess = False Then
                gdbcConnector.RollbackTransaction()
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Loads every function ordered by SortingPosition. The SortedList is keyed by that position,
    ''' so when two rows share a position only the later one is kept. On a query error the list
    ''' comes back empty.
    ''' </summary>
    Friend Shared Function GetFunctions() As SortedList
        Dim lstFunctions As New SortedList

        Try
            Dim sSQL As String
            Dim dtsData As DataSet

            sSQL = clsFunction.GetSQL_Function("ORDER BY SortingPosition")
            dtsData = gdbcConnector.GetDataSet(sSQL)

            Select Case gdbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.ErrorOccured
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.True
                    'Do nothing
                Case TrueFalseErrorType.False
                    'Do nothing
            End Select

            ' An empty result runs the loop zero times and returns an empty list.
            For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                Dim typFunction As cls_Function = clsFunction.Populate_Function(dtsData, i)
                lstFunctions.Item(typFunction.SortingPosition) = typFunction
            Next
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstFunctions

    End Function

    ''' <summary>
    ''' Loads the same way as the parameterless overload, restricted by type. FunctionGroup also
    ''' brings in Function_ rows, so groups and their functions come back in one list. Rows that
    ''' share a SortingPosition overwrite each other here as well.
    ''' </summary>
    Friend Shared Function GetFunctions(ByVal eType As enumFunctionType) As SortedList
        Dim lstFunctions As New SortedList

        Try
            Dim sSQL As String

            If eType = enumFunctionType.FunctionGroup Then
                sSQL = clsFunction.GetSQL_Function("WHERE Type IN(" & enumFunctionType.FunctionGroup & ", " & enumFunctionType.Function_ & ") ORDER BY SortingPosition")
            ElseIf eType = enumFunctionType.WebAll Then
                ' Both kinds that the web function screen offers, in one tree.
                sSQL = clsFunction.GetSQL_Function("WHERE Type IN(" & enumFunctionType.WebMenuFunction & ", " & enumFunctionType.WebSecurityFunction & ") ORDER BY SortingPosition")
            Else
                sSQL = clsFunction.GetSQL_Function("WHERE Type = " & eType & " ORDER BY SortingPosition")
            End If

            Dim dtsData As DataSet = gdbcConnector.GetDataSet(sSQL)

            Select Case gdbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.ErrorOccured
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.True
                    'Do nothing
                Case TrueFalseErrorType.False
                    'Do nothing
            End Select

            For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                Dim typFunction As cls_Function = clsFunction.Populate_Function(dtsData, i)
                lstFunctions.Item(typFunction.SortingPosition) = typFunction
            Next
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstFunctions

    End Function

#End Region

#Region "iGetDetails Interface"

    ''' <summary>
    ''' Delegates to GetDetail against the [Function] table, using Code as the code column and
    ''' Description as the description column. If an exception is caught, the function ends without
    ''' a Return and so yields False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Return DBStructure.clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "Function", "Code", "Description", False, "", chlHandler, "")

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
