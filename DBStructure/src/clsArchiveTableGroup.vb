' Reads and writes rows of the ArchiveTableGroup table as cls_ArchiveTableGroup objects by
' building SQL text and running it through the connector held in the IConnectionVars passed to
' each shared method. Reads run GetSQL_ArchiveTableGroup, then the connector's GetDataSet, then
' Populate_ArchiveTableGroupList, and the single-group lookup also attaches that group's archive
' tables. Writes open a transaction, run the generated INSERT or UPDATE, save the child archive
' tables through clsArchiveTable inside the same transaction, and commit only when every step
' reported success, rolling back otherwise. Most methods catch exceptions, pass them to the
' connection's handler, and then return an empty list, an empty object or False.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports CommonLibrary

''' <summary>
''' Every data-access member is Shared; the only instance member is GetDetails, which lets an
''' instance serve as an AdvancedTextBox lookup source.
''' </summary>
Public Class clsArchiveTableGroup
    Implements AdvancedTextBox.iGetDetails

#Region "SELECT"

    ''' <summary>
    ''' Turns the first table of a result set into objects, one per row. An empty or failed dataset
    ''' yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function Populate_ArchiveTableGroupList(ByVal dtsDataset As DataSet,
                                           ByVal typConnection As IConnectionVars) As List(Of cls_ArchiveTableGroup)
        Dim lstArchiveTableGroup As New List(Of cls_ArchiveTableGroup)

        Try
            Dim teDatasetIsEmpty As TrueFalseErrorType

            ' DatasetIsEmpty has three outcomes: ErrorX (the connector failed), True (no rows) and
            ' False (rows present).
            teDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If teDatasetIsEmpty = TrueFalseErrorType.ErrorX Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return lstArchiveTableGroup
            End If

            ' ErrorX was handled above, so anything other than False here means the dataset is
            ' empty.
            If teDatasetIsEmpty <> TrueFalseErrorType.False Then Return lstArchiveTableGroup

            With dtsDataset.Tables(0)
                For Each drwDataRow As DataRow In .Rows
                    Dim typArchiveTableGroup As New cls_ArchiveTableGroup
                    ' The ID, user and module columns go through CLng with no DBNull check, so a
                    ' NULL in any of them throws and ends the loop in the Catch below.
                    typArchiveTableGroup.ID = CLng(drwDataRow!ID)
                    typArchiveTableGroup.Code = drwDataRow!Code.ToString
                    typArchiveTableGroup.Description = drwDataRow!Description.ToString
                    typArchiveTableGroup.EnteredByID = CLng(drwDataRow!EnteredByID)
                    ' A NULL date leaves the property at whatever value the new object already
                    ' holds.
                    If Not IsDBNull(drwDataRow!EnteredDate) Then typArchiveTableGroup.EnteredDate = CDate(drwDataRow!EnteredDate)
                    typArchiveTableGroup.LastUserID = CLng(drwDataRow!LastUserID)
                    If Not IsDBNull(drwDataRow!LastUpdated) Then typArchiveTableGroup.LastUpdated = CDate(drwDataRow!LastUpdated)
                    typArchiveTableGroup.ModuleID = CLng(drwDataRow!ModuleID)
                    ' The three flag columns are cast straight to YesNoType, so the stored numbers
                    ' must match that enum's values.
                    typArchiveTableGroup.Active = CType(drwDataRow!Active, YesNoType)
                    typArchiveTableGroup.AlwaysPurgeOnlyFlag = CType(drwDataRow!AlwaysPurgeOnlyFlag, YesNoType)
                    typArchiveTableGroup.PurgeOnlyDefaultFlag = CType(drwDataRow!PurgeOnlyDefaultFlag, YesNoType)
                    lstArchiveTableGroup.Add(typArchiveTableGroup)
                Next
            End With

        Catch ex As Exception
            ' Rows added before the failure stay in the list, so a mid-loop exception returns a
            ' partial list.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstArchiveTableGroup
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, which ends in a space, so both "
    ''' WHERE [ID] = 7" and "WHERE ..." join correctly. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ArchiveTableGroup(ByVal typConnection As IConnectionVars,
                                                    Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [EnteredByID] "
            sSQL += ", [EnteredDate] "
            sSQL += ", [LastUserID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [ModuleID] "
            sSQL += ", [Active] "
            sSQL += ", [AlwaysPurgeOnlyFlag] "
            sSQL += ", [PurgeOnlyDefaultFlag] "
            sSQL += " FROM [ArchiveTableGroup] "
            sSQL += sCondition
        Catch Er As Exception
            ' On failure the caller gets an EXEC of LogCriticalError naming this method, and that
            ' statement runs in place of the SELECT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Er, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause: an ID of 42 becomes " WHERE [ID] = 42", which is passed to
    ''' the string overload below.
    ''' </summary>
    Public Shared Function GetArchiveTableGroup(ByVal lArchiveTableGroupID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bPopulateTables As Boolean = False) As cls_ArchiveTableGroup
        Dim typArchiveTableGroup As New cls_ArchiveTableGroup

        Try
            typArchiveTableGroup = GetArchiveTableGroup(" WHERE [ID] = " & lArchiveTableGroupID, typConnection, bPopulateTables)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If the string overload throws, it reaches End Function without a Return and yields
        ' Nothing, which is what this method then returns.
        Return typArchiveTableGroup
    End Function

    ''' <summary>
    ''' Only the first matching row is returned. When nothing matches, the result is a fresh empty
    ''' cls_ArchiveTableGroup rather than Nothing.
    ''' </summary>
    Public Shared Function GetArchiveTableGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bPopulateTables As Boolean = False) As cls_ArchiveTableGroup
        Try
            Dim sSQL As String, lstArchiveTableGroupList As List(Of cls_ArchiveTableGroup)
            sSQL = GetSQL_ArchiveTableGroup(typConnection, sSearchClause)
            lstArchiveTableGroupList = Populate_ArchiveTableGroupList(typConnection.dbcConnector.GetDataSet((sSQL)), typConnection)

            If lstArchiveTableGroupList.Count > 0 Then
                ' The group's child rows are loaded through clsArchiveTable, matched on their
                ' ArchiveTableGroupID column against this group's ID.
                lstArchiveTableGroupList(0).ArchiveTables = clsArchiveTable.GetArchiveTableList("WHERE ArchiveTableGroupID = " & lstArchiveTableGroupList(0).ID, typConnection)
                Return lstArchiveTableGroupList.Item(0)
            Else
                Return New cls_ArchiveTableGroup
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetArchiveTableGroupList(ByVal sSearchClause As String,
                                        ByVal typConnection As IConnectionVars) As List(Of cls_ArchiveTableGroup)
        Dim lstArchiveTableGroup As New List(Of cls_ArchiveTableGroup)
        Try
            Dim sSQL As String
            sSQL = GetSQL_ArchiveTableGroup(typConnection, sSearchClause)
            lstArchiveTableGroup = Populate_ArchiveTableGroupList(typConnection.dbcConnector.GetDataSet((sSQL)), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstArchiveTableGroup
    End Function

    ''' <summary>
    ''' Checks whether another row already uses the given code. lExceptID excludes one row, so
    ''' editing group 5 with code "X" passes 5 and does not find itself.
    ''' </summary>
    Public Shared Function IsExist_ArchiveTableGroup(ByVal sCode As String,
                                          ByVal typConnection As IConnectionVars,
                                          Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bIsExist As Boolean = False

        Try
            Dim sSQL As String, dtsResult As DataSet

            ' The code is quoted through Str2SQL, and the excluded ID is appended as a plain
            ' number.
            sSQL = GetSQL_ArchiveTableGroup(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) &
                                                    " AND [ID] <> " & lExceptID)

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.ErrorX
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' Rows were found, so the code is already taken.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only when an exception was caught, so a failure reads as "code not in use".
        Return bIsExist
    End Function

#End Region

#Region "INSERT"
    ''' <summary>
    ''' Runs the INSERT and the child-table save as one transaction. It returns True only if the
    ''' insert, the child save and the commit all succeed.
    ''' </summary>
    Public Shared Function InsertArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup,
                                         ByVal typConnection As IConnectionVars) As Boolean

        Dim bInsertArchiveTableGroup As Boolean = False

        Try
            Dim sSQL As String

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_ArchiveTableGroup(typArchiveTableGroup, typConnection)
            bInsertArchiveTableGroup = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bInsertArchiveTableGroup Then
                ' The new identity is copied onto the object before SaveArchiveTables runs, so the
                ' group handed to it carries its database ID.
                typArchiveTableGroup.ID = typConnection.dbcConnector.Identity
            End If

            If bInsertArchiveTableGroup Then bInsertArchiveTableGroup = clsArchiveTable.SaveArchiveTables(typArchiveTableGroup, typConnection)

            ' Each step runs only if the step before it succeeded, so one False skips the rest and
            ' falls through to the rollback.
            If bInsertArchiveTableGroup Then bInsertArchiveTableGroup = typConnection.dbcConnector.CommitTransaction()
            If Not bInsertArchiveTableGroup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been reported, so a later
                ' caller does not pick it up again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInsertArchiveTableGroup
    End Function

    ''' <summary>
    ''' Chooses insert or update by fetching the stored row with the object's ID. A fetched ID of 0
    ''' is taken to mean no row exists, so an object whose ID is still 0 is inserted.
    ''' </summary>
    Public Shared Function SaveArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup,
                                     ByVal typConnection As IConnectionVars) As Boolean
        Dim typExisting As cls_ArchiveTableGroup = clsArchiveTableGroup.GetArchiveTableGroup(typArchiveTableGroup.ID, typConnection)
        ' Nothing comes back only when the lookup threw, and that case is reported as a failed
        ' save.
        If typExisting Is Nothing Then Return False
        If typExisting.ID = 0 Then
            Return clsArchiveTableGroup.InsertArchiveTableGroup(typArchiveTableGroup, typConnection)
        Else
            Return clsArchiveTableGroup.UpdateArchiveTableGroup(typArchiveTableGroup, typConnection)
        End If
    End Function

    ''' <summary>
    ''' EnteredByID is taken from the handler's current UserID, not from the object. Both timestamps
    ''' come from the server's GetDate(), so the object's date properties are not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typArchiveTableGroup
                sSQL = " INSERT INTO [ArchiveTableGroup] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [EnteredByID] "
                sSQL += ", [EnteredDate] "
                sSQL += ", [LastUserID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [ModuleID] "
                sSQL += ", [Active] "
                sSQL += ", [AlwaysPurgeOnlyFlag] "
                sSQL += ", [PurgeOnlyDefaultFlag] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", GetDate() "
                sSQL += ", " & .LastUserID
                sSQL += ", getdate() "
                sSQL += ", " & .ModuleID
                ' CInt writes each YesNoType flag as its underlying number, matching how
                ' Populate_ArchiveTableGroupList casts it back.
                sSQL += ", " & CInt(.Active)
                sSQL += ", " & CInt(.AlwaysPurgeOnlyFlag)
                sSQL += ", " & CInt(.PurgeOnlyDefaultFlag)
                sSQL += " ) "
            End With
        Catch Er As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Er, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "UPDATE"
    ''' <summary>
    ''' Follows the same transaction pattern as InsertArchiveTableGroup. The ID is already known, so
    ''' no identity is read back before the child tables are saved.
    ''' </summary>
    Public Shared Function UpdateArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup,
                                          ByVal typConnection As IConnectionVars) As Boolean
        Dim bUpdateArchiveTableGroup As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            sSQL = GetSQL_Update_ArchiveTableGroup(typArchiveTableGroup, typConnection)
            bUpdateArchiveTableGroup = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bUpdateArchiveTableGroup Then bUpdateArchiveTableGroup = clsArchiveTable.SaveArchiveTables(typArchiveTableGroup, typConnection)

            If bUpdateArchiveTableGroup Then bUpdateArchiveTableGroup = typConnection.dbcConnector.CommitTransaction()
            If Not bUpdateArchiveTableGroup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdateArchiveTableGroup
    End Function

    ''' <summary>
    ''' EnteredByID and EnteredDate are left out of the SET list, so the original creation details
    ''' survive an update. LastUpdated is reset by the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_ArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typArchiveTableGroup
                sSQL = " UPDATE [ArchiveTableGroup] "
                sSQL += " SET "
                sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [LastUserID] = " & .LastUserID
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [ModuleID] = " & .ModuleID
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += ", [AlwaysPurgeOnlyFlag] = " & CInt(.AlwaysPurgeOnlyFlag)
                sSQL += ", [PurgeOnlyDefaultFlag] = " & CInt(.PurgeOnlyDefaultFlag)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' A group with ID 42 ends in " WHERE  [ID]  = 42", which touches only that row.
                sSQL &= .ID
            End With
        Catch Er As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Er, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "DELETE"

    ''' <summary>
    ''' Only builds the DELETE text for the group's ID. Nothing is executed here, and no transaction
    ''' is opened.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ArchiveTableGroup(ByVal typArchiveTableGroup As cls_ArchiveTableGroup,
                                                     ByVal typConnection As IConnectionVars) As String
        Try
            Dim sSQL As String
            sSQL = " DELETE [ArchiveTableGroup] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typArchiveTableGroup.ID
            Return sSQL

        Catch Er As Exception
            Dim sSQL As String = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Er, MsgBoxStyle.Critical)
            Return sSQL
        End Try
    End Function

#End Region

#Region "iGetDetails"

    ''' <summary>
    ''' Passes the lookup to clsCommonFunctions.GetDetail against the ArchiveTableGroup table, using
    ''' Code as the code column and Description as the description column. The ByRef ID, code and
    ''' description are filled through that call.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "ArchiveTableGroup", "Code", "Description", False, "", chlHandler, "")
    End Function

#End Region
End Class
