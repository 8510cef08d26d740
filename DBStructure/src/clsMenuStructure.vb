' Reads, writes and deletes rows of the MenuStructure table, converting each row between a DataRow
' and a cls_MenuStructure object. Reads go through GetSQL_MenuStructure, whose column list matches
' what Populate_MenuStructure copies. Saving builds INSERT or UPDATE text for each item and runs
' it all in one transaction, remapping ParentID so that children of newly inserted items point at
' the new rows. Deleting an item first moves its direct children up to the deleted item's parent
' and then removes the row, also in one transaction. Every method takes the same IConnectionVars,
' using its connector for SQL and transactions and its handler for error reporting and the current
' user's ID.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsMenuStructure

    ''' <summary>
    ''' Populates data in a data row.
    ''' </summary>
    ''' <param name="rowData">row data</param>
    ''' <returns>an instance of <see cref="cls_MenuStructure"/></returns>
    Public Shared Function Populate_MenuStructure(rowData As DataRow, typConnection As IConnectionVars) As cls_MenuStructure

        ' The object is created outside the Try so the caller always gets one back; if a read
        ' fails partway, the fields after the failing one keep whatever the new instance started
        ' with.
        Dim typMenuStructure As New cls_MenuStructure
        Try

            With rowData
                ' Columns read without an IsDBNull check, such as ID, ParentID or Level, throw a
                ' cast error on NULL, which jumps to the catch; string columns use ToString, so
                ' NULL becomes an empty string.
                typMenuStructure.ID = .Item("ID")

                typMenuStructure.MenuName = .Item("MenuName").ToString
                typMenuStructure.Description = .Item("Description").ToString
                typMenuStructure.SortingPosition = .Item("SortingPosition")
                typMenuStructure.ParentID = .Item("ParentID")
                ' Nullable date columns are copied only when a value is present, so a NULL leaves
                ' the property as the new instance holds it.
                If Not IsDBNull(.Item("LastUpdated")) Then typMenuStructure.LastUpdated = .Item("LastUpdated")
                typMenuStructure.LastNTUserName = .Item("LastNTUserName").ToString
                typMenuStructure.LastUpdatedID = .Item("LastUpdatedID")
                typMenuStructure.Active = .Item("Active")
                typMenuStructure.SuperUserOnly = .Item("SuperUserOnly")
                typMenuStructure.Level = .Item("Level")
                typMenuStructure.MenuItemTypeEnum = .Item("MenuItemTypeEnum")
                typMenuStructure.CustomDocumentID = .Item("CustomDocumentID")
                typMenuStructure.CustomCreatedByID = .Item("CustomCreatedByID")
                If Not IsDBNull(.Item("CustomDateCreated")) Then typMenuStructure.CustomDateCreated = .Item("CustomDateCreated")
                typMenuStructure.CustomUpdatedByID = .Item("CustomUpdatedByID")
                If Not IsDBNull(.Item("CustomDateUpdated")) Then typMenuStructure.CustomDateUpdated = .Item("CustomDateUpdated")
                typMenuStructure.SearchField1Text = .Item("SearchField1Text").ToString
                typMenuStructure.ImageNameID = .Item("ImageNameID")
                ' GUID is read only when the row's table has that column, and the SELECT built by
                ' GetSQL_MenuStructure does not include it; NULL gives Guid.Empty, and text that
                ' is not a valid GUID throws FormatException into the catch.
                If rowData.Table.Columns.Contains("GUID") Then typMenuStructure.GUID = If(DBNull.Value.Equals(.Item("GUID")), Guid.Empty, Guid.Parse(.Item("GUID").ToString()))
            End With

            ' The loaded SortingPosition and ParentID are kept as the baseline for these two
            ' fields; this runs after the With block so the baseline matches what was read.
            typMenuStructure._OrigSortingPosition = typMenuStructure.SortingPosition
            typMenuStructure._OrigParentID = typMenuStructure.ParentID
        Catch ex As Exception
            ' Errors are reported through the connection's handler rather than rethrown.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMenuStructure

    End Function


    ''' <summary>
    ''' <para>Saves data into database.</para>
    ''' </summary>
    ''' <param name="lstMenuStructure"> list of menu structures.</param>
    ''' <returns>
    ''' <para><see langword="True"/> on success, <see langword="False"/> on error.</para>
    ''' </returns>
    Public Shared Function SaveMenuStructure(lstMenuStructure As List(Of cls_MenuStructure), typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean
            ' Maps the ID an item carries in the list to the ID it has in the database: existing
            ' rows map to themselves, and inserted rows map to the identity their insert produced.
            Dim dicMenuStructureIDs As New Dictionary(Of Long, Long)

            ' If the transaction cannot be started, the loop is skipped and bSuccess stays False,
            ' so control falls through to the rollback and error report below.
            bSuccess = typConnection.dbcConnector.BeginTransaction()
            If bSuccess Then

                ' Parents must come before their children in the list. The lookup below throws
                ' KeyNotFoundException for a ParentID not yet in the dictionary, and the catch
                ' then rolls back the whole save. Entries with ParentID > 0 are remapped when
                ' Active = Yes, or when the parent is already in the dictionary; all others
                ' keep their ParentID as given.
                For Each typMenuStructure As cls_MenuStructure In lstMenuStructure
                    If typMenuStructure._IsNew = False Then
                        ' Dictionary.Add throws ArgumentException when two listed items share an
                        ' ID, which sends the whole save to the catch and its rollback.
                        dicMenuStructureIDs.Add(typMenuStructure.ID, typMenuStructure.ID)
                    End If

                    ' If parent is also inserted, use its new ID instead of the old one
                    If typMenuStructure.ParentID > 0 And (typMenuStructure.Active = YesNoType.Yes Or dicMenuStructureIDs.ContainsKey(typMenuStructure.ParentID)) Then typMenuStructure.ParentID = dicMenuStructureIDs(typMenuStructure.ParentID)

                    ' By this point ParentID may already have been rewritten on the caller's
                    ' object, and that change stays even if the transaction is rolled back later.
                    ' Example: a new item with ID 5 inserted as row 120 is stored as 5 → 120, so a
                    ' later child with ParentID 5 is saved with ParentID 120.
                    If typMenuStructure._IsNew Then
                        'Insert
                        sSQL = GetSQL_Insert_MenuStructure(typMenuStructure, typConnection)
                        ' Identity is read straight after this insert so the dictionary gets the
                        ' ID of the row just created; the item's own ID property is left as it
                        ' was.
                        bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                        'save the ID so the children will update their ParentID
                        If bSuccess Then dicMenuStructureIDs.Add(typMenuStructure.ID, typConnection.dbcConnector.Identity)

                    ElseIf typMenuStructure._IsModified Or typMenuStructure._PositionChanged Then
                        'Update
                        sSQL = GetSQL_Update_MenuStructure(typMenuStructure, typConnection)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Items that are neither new, modified nor moved run no SQL and keep the
                    ' previous bSuccess; the first failed statement ends the loop.
                    If Not bSuccess Then Exit For
                Next

            End If

            ' The commit runs only when every statement succeeded, and a failed commit is handled
            ' like a failed statement.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                ' The rollback undoes any rows already written in this call, and the connector's
                ' last error is passed to the handler.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bSuccess

        Catch ex As Exception
            ' Reached for exceptions such as a parent ID missing from the dictionary or a
            ' duplicate ID; the transaction is rolled back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a string as SQL that inserts data into table MenuStructure.
    ''' </summary>
    ''' <param name="typMenuStructure">an instance of <see cref="cls_MenuStructure"/></param>
    ''' <returns><see cref="String"/></returns>
    Public Shared Function GetSQL_Insert_MenuStructure(typMenuStructure As LANTAVIA.Entities.cls_MenuStructure, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            ' The INSERT leaves out ID so the database assigns it; SaveMenuStructure relies on
            ' that identity to remap children.
            With typMenuStructure

                sSQL = " INSERT INTO [MenuStructure] "
                sSQL += " ( "
                sSQL += "  [MenuName] "
                sSQL += ", [Description] "
                sSQL += ", [SortingPosition] "
                sSQL += ", [ParentID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastNTUserName] "
                sSQL += ", [LastUpdatedID] "
                sSQL += ", [Active] "
                sSQL += ", [SuperUserOnly] "
                sSQL += ", [Level] "
                sSQL += ", [MenuItemTypeEnum] "
                sSQL += ", [CustomDocumentID] "
                sSQL += ", [CustomCreatedByID] "
                sSQL += ", [CustomDateCreated] "
                sSQL += ", [SearchField1Text] "
                sSQL += ", [ImageNameID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Strings pass through Str2SQL, while numbers and enum values are written with
                ' CStr, which gives an enum's numeric value.
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.MenuName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & CStr(.SortingPosition)
                sSQL += ", " & CStr(.ParentID)
                ' LastUpdated and CustomDateCreated come from the server clock, LastNTUserName is
                ' the account name of the user running the process, and both LastUpdatedID and
                ' CustomCreatedByID are the handler's UserID; an insert does not set
                ' CustomUpdatedByID or CustomDateUpdated.
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(Environment.UserName)
                sSQL += ", " & CStr(typConnection.chlHandler.UserID)
                sSQL += ", " & CStr(.Active)
                sSQL += ", " & CStr(.SuperUserOnly)
                sSQL += ", " & CStr(.Level)
                sSQL += ", " & CStr(.MenuItemTypeEnum)
                sSQL += ", " & CStr(.CustomDocumentID)
                sSQL += ", " & CStr(typConnection.chlHandler.UserID)
                sSQL += ", GETDATE() "
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SearchField1Text)
                sSQL += ", " & CStr(.ImageNameID)
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError naming this method,
            ' so whoever executes the string runs that procedure instead of the insert.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Returns a string as SQL that updates data to table MenuStructure.
    ''' </summary>
    ''' <param name="typMenuStructure">an instance of <see cref="cls_MenuStructure"/></param>
    ''' <returns><see cref="String"/></returns>
    Public Shared Function GetSQL_Update_MenuStructure(typMenuStructure As LANTAVIA.Entities.cls_MenuStructure, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typMenuStructure

                ' Every data column is rewritten from the object, not only changed ones; the
                ' created-by values are written back as the object holds them, while the update
                ' stamps come from the server clock and the handler's UserID.
                sSQL = " UPDATE [MenuStructure] "
                sSQL += " SET "
                sSQL += "  [MenuName] = " & typConnection.dbcConnector.Str2SQL(.MenuName)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [SortingPosition] = " & CStr(.SortingPosition)
                sSQL += ", [ParentID] = " & CStr(.ParentID)
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [LastNTUserName] = " & typConnection.dbcConnector.Str2SQL(Environment.UserName)
                sSQL += ", [LastUpdatedID] = " & CStr(typConnection.chlHandler.UserID)
                sSQL += ", [Active] = " & CStr(.Active)
                sSQL += ", [SuperUserOnly] = " & CStr(.SuperUserOnly)
                sSQL += ", [Level] = " & CStr(.Level)
                sSQL += ", [MenuItemTypeEnum] = " & CStr(.MenuItemTypeEnum)
                sSQL += ", [CustomDocumentID] = " & CStr(.CustomDocumentID)
                sSQL += ", [CustomCreatedByID] = " & CStr(.CustomCreatedByID)
                sSQL += ", [CustomDateCreated] = " & typConnection.dbcConnector.Date2SQL(.CustomDateCreated)
                sSQL += ", [CustomUpdatedByID] = " & CStr(typConnection.chlHandler.UserID)
                sSQL += ", [CustomDateUpdated] = GETDATE() "
                sSQL += ", [SearchField1Text] = " & typConnection.dbcConnector.Str2SQL(.SearchField1Text)
                sSQL += ", [ImageNameID] = " & CStr(.ImageNameID)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' Only the row whose ID equals the item's ID is affected; if no row has that ID,
                ' the statement changes nothing.
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            ' Same fallback as the insert: the caller receives a LogCriticalError call instead of
            ' the UPDATE.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Returns a string as SQL that deletes data from table MenuStructure.
    ''' </summary>
    ''' <param name="typMenuStructure">an instance of <see cref="cls_MenuStructure"/></param>
    ''' <returns><see cref="String"/></returns>
    Public Shared Function GetSQL_Delete_MenuStructure(typMenuStructure As LANTAVIA.Entities.cls_MenuStructure, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            ' Removes only the one row with this ID; unlike DeleteMenuStructure, it neither
            ' re-parents children nor opens a transaction.
            sSQL = " DELETE [MenuStructure] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMenuStructure.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function


    ''' <summary>
    ''' Returns sql string for reading data related to MenuStructure.
    ''' </summary>
    ''' <param name="sCondition">optional condition. Default value is Empty.</param>
    ''' <returns><see cref="String"/></returns>
    Public Shared Function GetSQL_MenuStructure(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            ' The column list matches what Populate_MenuStructure reads, except GUID.
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [MenuName] "
            sSQL += ", [Description] "
            sSQL += ", [SortingPosition] "
            sSQL += ", [ParentID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [LastNTUserName] "
            sSQL += ", [LastUpdatedID] "
            sSQL += ", [Active] "
            sSQL += ", [SuperUserOnly] "
            sSQL += ", [Level] "
            sSQL += ", [MenuItemTypeEnum] "
            sSQL += ", [CustomDocumentID] "
            sSQL += ", [CustomCreatedByID] "
            sSQL += ", [CustomDateCreated] "
            sSQL += ", [CustomUpdatedByID] "
            sSQL += ", [CustomDateUpdated] "
            sSQL += ", [SearchField1Text] "
            sSQL += ", [ImageNameID] "
            sSQL += " FROM [MenuStructure] "
            ' sCondition is appended unchanged after FROM, so it must be a complete clause such as
            ' "WHERE ..." or "ORDER BY ..."; an empty value returns every row.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Gets data from MenuStructure.
    ''' </summary>
    ''' <returns>List of <see cref="cls_MenuStructure"/></returns>
    Public Shared Function GetMenuStructure(typConnection As IConnectionVars) As List(Of cls_MenuStructure)

        Dim lstMenuStructure As New List(Of cls_MenuStructure)
        Try
            Dim sSQL As String = ""
            ' Ordering by Level and then SortingPosition returns rows with lower Level values
            ' first, with siblings in sort order within each level.
            sSQL = GetSQL_MenuStructure(typConnection, "ORDER BY Level, SortingPosition")
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typMenuStructure As cls_MenuStructure
            ' Unknown signals a read error and is reported, while True (no rows) falls through, so
            ' both cases return an empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each rowData As DataRow In dsData.Tables(0).Rows
                        typMenuStructure = Populate_MenuStructure(rowData, typConnection)
                        lstMenuStructure.Add(typMenuStructure)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstMenuStructure
    End Function
    Public Shared Function DeleteMenuStructure(lMenuStructureID As Long, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typMenuStructure As New cls_MenuStructure
            ' lMenuStructureID is a Long, so the concatenated condition contains only digits.
            Dim sSQL As String = GetSQL_MenuStructure(typConnection, " WHERE [ID] = " & lMenuStructureID)
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function leaves the default result False.
                    Exit Function
                Case TrueFalseErrorType.False
                    For Each rowData As DataRow In dsData.Tables(0).Rows
                        ' Only the first row is used; when no row matches, the freshly constructed
                        ' instance is passed to the overload unchanged.
                        typMenuStructure = Populate_MenuStructure(rowData, typConnection)
                        Exit For
                    Next
            End Select
            ' Delegates to the object overload, which re-parents the children and deletes the row
            ' in one transaction.
            bSuccess = DeleteMenuStructure(typMenuStructure, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    Public Shared Function DeleteMenuStructure(typMenuStructure As cls_MenuStructure, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = String.Empty
            ' Each guard exits with the default result False before any SQL runs, so a missing
            ' item or a zero ID is refused.
            If typMenuStructure Is Nothing Then Exit Function
            If typMenuStructure.ID = 0 Then Exit Function
            If typConnection.dbcConnector.BeginTransaction = False Then Exit Function

            'Who has this menu structure item as parent ?
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MenuStructure] WHERE [ParentID] = " & typMenuStructure.ID)

            ' The child rows are read after the transaction is opened; a read error rolls it back
            ' before anything is changed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.RollbackTransaction()
                    Exit Function

                Case TrueFalseErrorType.False
                    ' One UPDATE is appended per child row, and each copy matches all children by
                    ' ParentID, so the first copy moves every child and later copies find none
                    ' left. Example: deleting item 7 (ParentID 2) moves its Level 2 children to
                    ' ParentID 2 and Level 1, while grandchildren keep their ParentID and Level.
                    For Each drv As DataRowView In dsData.Tables(0).DefaultView
                        sSQL = sSQL & "UPDATE [MenuStructure] SET [ParentID] = " & typMenuStructure.ParentID
                        sSQL = sSQL & ", [Level] = [Level] -1 "
                        sSQL = sSQL & " WHERE [ParentID] = " & typMenuStructure.ID & vbNewLine
                    Next

                ' With no children, only the DELETE is sent.
                Case TrueFalseErrorType.True

            End Select

            ' The DELETE goes last in the same batch so children are re-pointed before their
            ' parent row disappears; statements are separated by line breaks and run by a single
            ' ExecTransaction call.
            sSQL = sSQL & "DELETE FROM [MenuStructure] WHERE [ID] = " & typMenuStructure.ID & vbNewLine
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit runs only after the batch succeeds, and any failure rolls back both the
            ' re-parenting and the delete.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Exceptions are reported and the result stays False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
End Class
