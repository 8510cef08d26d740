' Reads, maps and writes rows of the SupportFollowUpHistory table through the connection's
' dbcConnector, building every SQL statement as concatenated text. GetSupportFollowUpHistory runs
' the SELECT from GetSQL_SupportFollowUpHistory filtered by one support note, and
' Populate_SupportFollowUpHistory copies a single row of that DataSet into a
' cls_SupportFollowUpHistory. Update and Insert build their statement from an entity and run it
' with ExecSQL. SaveSupportFollowUpHistorys replaces a note's whole history by deleting its rows
' and then inserting each array item with ExecTransaction. Errors go to chlHandler.Err_Handler
' instead of being thrown, so callers see failure only as False, a default or partly filled
' entity, or the dataset they get back.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsSupportFollowUpHistory
    ''' <summary>
    ''' Because the note ID is a Long concatenated into the condition, only a number can reach the
    ''' WHERE clause, for example 42 gives "WHERE SupportNoteID = 42".
    ''' </summary>
    Public Shared Function GetSupportFollowUpHistory(ByVal lSupportNoteID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet

        Dim dtsDataSet As DataSet = Nothing

        Try
            Dim sSQL As String = ""

            ' Get SQL
            sSQL = GetSQL_SupportFollowUpHistory(typConnection, "WHERE SupportNoteID = " & lSupportNoteID)

            ' Execute
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three outcomes, and only ErrorOccured is reported. An empty
            ' result is not treated as an error and is returned to the caller unchanged.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet) = TrueFalseErrorType.ErrorOccured Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Return dataset
            gcmlFunction.SetDefault(dtsDataSet, "")

        Catch ex As Exception
            ' If GetDataSet itself threw, dtsDataSet is still Nothing when it is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return dtsDataSet
    End Function
    ''' <summary>
    ''' lRow picks which row of the first table to map, and 0 means the first row. A new entity is
    ''' always returned, never Nothing. An lRow past the last row throws inside the Try, is
    ''' reported, and leaves the entity at its defaults.
    ''' </summary>
    Public Shared Function Populate_SupportFollowUpHistory(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportFollowUpHistory
        Dim typSupportFollowUpHistory As New cls_SupportFollowUpHistory
        Try
            Dim enmIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmIsEmpty <> TrueFalseErrorType.ErrorOccured Then
                ' An empty dataset (True) leaves the entity at its defaults and reports nothing.
                If enmIsEmpty = TrueFalseErrorType.False Then
                    Dim daRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Only FollowUpDate and LastUpdated are checked for DBNull. The other columns
                    ' are assigned as they come, and if one fails the fields after it keep their
                    ' defaults.
                    typSupportFollowUpHistory.ID = daRow("ID")
                    typSupportFollowUpHistory.SupportNoteID = daRow("SupportNoteID")
                    If Not IsDBNull(daRow("FollowUpDate")) Then typSupportFollowUpHistory.FollowUpDate = daRow("FollowUpDate")
                    ' ToString turns a DBNull description into an empty string instead of failing.
                    typSupportFollowUpHistory.FollowUpDescription = daRow("FollowUpDescription").ToString
                    typSupportFollowUpHistory.FollowUpAllocateToID = daRow("FollowUpAllocateToID")
                    typSupportFollowUpHistory.FollowUpPriorityID = daRow("FollowUpPriorityID")
                    typSupportFollowUpHistory.FollowUpStatusID = daRow("FollowUpStatusID")
                    typSupportFollowUpHistory.FollowUpEnteredByID = daRow("FollowUpEnteredByID")
                    If Not IsDBNull(daRow("LastUpdated")) Then typSupportFollowUpHistory.LastUpdated = daRow("LastUpdated")

                    daRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typSupportFollowUpHistory
    End Function

    ''' <summary>
    ''' Rewrites every column of the row with a matching ID and returns ExecSQL's result.
    ''' LastUpdated is taken from the server's getdate(), so the entity's own LastUpdated is not
    ''' written.
    ''' </summary>
    Public Shared Function UpdateSupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_SupportFollowUpHistory(typSupportFollowUpHistory, typConnection)

            boSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not boSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return boSuccess
    End Function
    ''' <summary>
    ''' The ID column is not part of the INSERT, so the entity's ID has no effect here. LastUpdated
    ''' comes from the server clock.
    ''' </summary>
    Public Shared Function InsertSupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_SupportFollowUpHistory(typSupportFollowUpHistory, typConnection)

            boSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not boSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return boSuccess
    End Function
    Public Shared Function GetSQL_Insert_SupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSupportFollowUpHistory

                sSQL = " INSERT INTO [SupportFollowUpHistory] "
                sSQL &= " ( "
                sSQL &= "  [SupportNoteID] "
                sSQL &= ", [FollowUpDate] "
                sSQL &= ", [FollowUpDescription] "
                sSQL &= ", [FollowUpAllocateToID] "
                sSQL &= ", [FollowUpPriorityID] "
                sSQL &= ", [FollowUpStatusID] "
                sSQL &= ", [FollowUpEnteredByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric IDs are concatenated as they are, while the date and the description go
                ' through Date2SQL and Str2SQL to become SQL literals.
                sSQL &= "  " & .SupportNoteID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
                sSQL &= ", " & .FollowUpAllocateToID
                sSQL &= ", " & .FollowUpPriorityID
                sSQL &= ", " & .FollowUpStatusID
                sSQL &= ", " & .FollowUpEnteredByID
                sSQL &= ", getdate() "
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError carrying this
            ' method's name. A caller that executes the result therefore runs that logging call
            ' instead of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function
    Public Shared Function GetSQL_Update_SupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typSupportFollowUpHistory

                sSQL = " UPDATE [SupportFollowUpHistory] "
                sSQL &= " SET "
                sSQL &= "  [SupportNoteID] = " & .SupportNoteID
                sSQL &= ", [FollowUpDate] = " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
                sSQL &= ", [FollowUpDescription] = " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
                sSQL &= ", [FollowUpAllocateToID] = " & .FollowUpAllocateToID
                sSQL &= ", [FollowUpPriorityID] = " & .FollowUpPriorityID
                sSQL &= ", [FollowUpStatusID] = " & .FollowUpStatusID
                sSQL &= ", [FollowUpEnteredByID] = " & .FollowUpEnteredByID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Only the row whose ID equals the entity's ID is changed. SupportNoteID is also
                ' rewritten, so an entity can be moved to another note.
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function
    ''' <summary>
    ''' Removes every history row of the given note, not a single row. SaveSupportFollowUpHistorys
    ''' relies on this before it re-inserts the list.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportFollowUpHistory(ByVal lSupportNoteID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [SupportFollowUpHistory] "
            sSQL &= " WHERE "
            sSQL &= " [SupportNoteID] = " & lSupportNoteID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the last JOIN with nothing added, so it must carry its
    ''' own WHERE keyword. GetSupportFollowUpHistory passes "WHERE SupportNoteID = n". ID and
    ''' LastUpdated are qualified with the table name because the joined tables also have columns by
    ''' those names.
    ''' </summary>
    Public Shared Function GetSQL_SupportFollowUpHistory(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [SupportFollowUpHistory].[ID] "
            sSQL &= ", [SupportNoteID] "
            sSQL &= ", [FollowUpDate] "
            sSQL &= ", [FollowUpDescription] "
            sSQL &= ", [FollowUpAllocateToID] "
            sSQL &= ", [FollowUpPriorityID] "
            ' ML Fields
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Priority", "P_Priority_ML", "PriorityCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Priority", "P_Priority_ML", "PriorityDesc")
            sSQL &= ", [FollowUpStatusID] "
            ' ML Fields
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Status", "P_Status_ML", "StatusCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Status", "P_Status_ML", "StatusDesc")
            sSQL &= ", [FollowUpEnteredByID] "
            sSQL &= ", [SupportFollowUpHistory].[LastUpdated] "
            ' User is joined twice: under its own name for the person who entered the row, and as
            ' AT for the person it is allocated to. Because these are LEFT JOINs, a history row
            ' with no matching user or parameter is still returned, with NULL in those columns.
            sSQL &= ", [User].[Username] as EnteredByName"
            sSQL &= ", [AT].[Username] as AllocatedToName"
            sSQL &= " FROM [SupportFollowUpHistory] "
            sSQL &= " LEFT JOIN [Param] as [P_Priority] on [P_Priority].[ID] = [SupportFollowUpHistory].[FollowUpPriorityID]"
            sSQL &= " LEFT JOIN [Param_ML] as [P_Priority_ML] on [P_Priority_ML].ID = [P_Priority].[ID]"
            sSQL &= " LEFT JOIN [Param] as [P_Status] on [P_Status].[ID] = [SupportFollowUpHistory].[FollowUpStatusID]"
            sSQL &= " LEFT JOIN [Param_ML] as [P_Status_ML] on [P_Status_ML].ID = [P_Status].[ID]"
            sSQL &= " LEFT JOIN [User] on [User].[ID] = [SupportFollowUpHistory].[FollowUpEnteredByID]"
            sSQL &= " LEFT JOIN [User]as [AT] on [AT].[ID] = [SupportFollowUpHistory].[FollowUpAllocateToID]"
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function
    ''' <summary>
    ''' Saving is delete-then-insert: every stored row of the note is removed, then each array item
    ''' is inserted again. An empty array leaves the note with no history. Each item's SupportNoteID
    ''' is overwritten with the note's ID, which changes the caller's objects. A Nothing array
    ''' throws after the delete has already run, and the method then returns False.
    ''' </summary>
    Public Shared Function SaveSupportFollowUpHistorys(ByVal typSupportNote As cls_Support_Notes, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lPos As Integer
            Dim sSQL As String = ""
            Dim boSuccess As Boolean

            sSQL = GetSQL_Delete_SupportFollowUpHistory(typSupportNote.ID, typConnection)
            boSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A failed delete returns False without calling Err_Handler here, and no insert is
            ' attempted.
            If Not boSuccess Then Return False

            For lPos = 0 To typSupportNote.SupportFollowUpHistory.Length - 1
                typSupportNote.SupportFollowUpHistory(lPos).SupportNoteID = typSupportNote.ID

                sSQL = GetSQL_Insert_SupportFollowUpHistory(typSupportNote.SupportFollowUpHistory(lPos), typConnection)

                boSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The loop stops at the first failed insert and returns False. The delete and any
                ' earlier inserts are not undone by this method.
                If Not boSuccess Then Exit For
            Next

            Return boSuccess

        Catch ex As Exception
            ' Any exception is reported and turned into False, so the caller cannot tell from the
            ' result how far the save got.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
End Class
