' Maps rows of the EventFieldSetup table to cls_EventFieldSetup objects and back, by building SQL
' text and running it through the connection's dbcConnector. The write methods turn an object into
' INSERT, UPDATE or DELETE text and run it under a transaction, while the read methods build one
' SELECT, fill a DataSet and convert its first table into objects. SaveEventFieldSetup ties the
' two halves together by reading the record by ID first and then choosing insert or update. Every
' failure is reported through typConnection.chlHandler.Err_Handler rather than thrown to the
' caller.
Imports CentralHandlerLibrary.clsStatics
Imports CentralHandlerLibrary.NameLists
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEventFieldSetup

#Region "WRITE"
    ''' <summary>
    ''' With bInTransaction False this method opens, commits or rolls back its own transaction. With
    ''' True the caller owns the transaction, so a False result only signals failure: nothing is
    ''' rolled back and the connector's stored error is neither reported nor cleared here.
    ''' </summary>
    Public Shared Function UpdateEventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars, bInTransaction As Boolean) As Boolean
        UpdateEventFieldSetup = False

        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_EventFieldSetup(typEventFieldSetup, typConnection)
            UpdateEventFieldSetup = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit runs only after a successful execute, and its own result replaces the return
            ' value, so a failed commit also leads to the rollback below.
            If UpdateEventFieldSetup AndAlso Not bInTransaction Then UpdateEventFieldSetup = typConnection.dbcConnector.CommitTransaction()

            If Not UpdateEventFieldSetup AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The connector keeps its last error internally; it is reported here and then
                ' cleared so a later call does not report it again.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' An exception can come from BeginTransaction, ExecTransaction or CommitTransaction;
            ' the rollback is attempted only when this method owns the transaction.
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same transaction rules as UpdateEventFieldSetup. The statement sets no ID
    ''' column, so the new row's ID is not written back to typEventFieldSetup by this method.
    ''' </summary>
    Public Shared Function InsertEventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars, bInTransaction As Boolean) As Boolean
        InsertEventFieldSetup = False

        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_EventFieldSetup(typEventFieldSetup, typConnection)
            ' The builder's fallback statement writes no row, so it counts as a failed insert.
            InsertEventFieldSetup = Not sSQL.StartsWith("EXEC LogCriticalError ", StringComparison.Ordinal) AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertEventFieldSetup AndAlso Not bInTransaction Then InsertEventFieldSetup = typConnection.dbcConnector.CommitTransaction()

            If Not InsertEventFieldSetup AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes the row matching typEventFieldSetup.ID under the same transaction rules as
    ''' UpdateEventFieldSetup; only the ID of the passed object is used.
    ''' </summary>
    Public Shared Function DeleteEventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars, bInTransaction As Boolean) As Boolean
        DeleteEventFieldSetup = False

        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Delete_EventFieldSetup(typEventFieldSetup, typConnection)
            DeleteEventFieldSetup = typConnection.dbcConnector.ExecTransaction(sSQL)

            If DeleteEventFieldSetup AndAlso Not bInTransaction Then DeleteEventFieldSetup = typConnection.dbcConnector.CommitTransaction()

            If Not DeleteEventFieldSetup AndAlso Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Picks insert or update by looking the ID up in the database rather than trusting the
    ''' object's ID. An object with ID 42 whose row was deleted is therefore inserted again, under a
    ''' new ID, instead of being updated.
    ''' </summary>
    Public Shared Function SaveEventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars, bInTransaction As Boolean) As Boolean
        SaveEventFieldSetup = False

        Try
            ' If it is a new record, then we need to get a new record ID.
            If GetEventFieldSetup(typEventFieldSetup.ID, typConnection).ID = 0 Then
                SaveEventFieldSetup = InsertEventFieldSetup(typEventFieldSetup, typConnection, bInTransaction)
            Else
                SaveEventFieldSetup = UpdateEventFieldSetup(typEventFieldSetup, typConnection, bInTransaction)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The VALUES list must stay in the same order as the column list, because the pairing is by
    ''' position: EventFieldID first, Attributes last. Numeric properties are concatenated as they
    ''' are, while the three text properties go through Str2SQL for SQL quoting.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars) As String
        GetSQL_Insert_EventFieldSetup = ""

        Try
            With typEventFieldSetup
                GetSQL_Insert_EventFieldSetup = " INSERT INTO [EventFieldSetup] "
                GetSQL_Insert_EventFieldSetup &= " ( "
                GetSQL_Insert_EventFieldSetup &= "  [EventFieldID] "
                GetSQL_Insert_EventFieldSetup &= ", [EventSetupID] "
                GetSQL_Insert_EventFieldSetup &= ", [EventTypeID] "
                GetSQL_Insert_EventFieldSetup &= ", [SenderReceiverID] "
                GetSQL_Insert_EventFieldSetup &= ", [DebtorID] "
                GetSQL_Insert_EventFieldSetup &= ", [OrderPosition] "
                GetSQL_Insert_EventFieldSetup &= ", [IndentLevel] "
                GetSQL_Insert_EventFieldSetup &= ", [Alias] "
                GetSQL_Insert_EventFieldSetup &= ", [ExportFormat] "
                GetSQL_Insert_EventFieldSetup &= ", [Attributes] "
                GetSQL_Insert_EventFieldSetup &= " ) "
                GetSQL_Insert_EventFieldSetup &= " VALUES "
                GetSQL_Insert_EventFieldSetup &= " ( "
                GetSQL_Insert_EventFieldSetup &= "  " & .EventFieldID
                GetSQL_Insert_EventFieldSetup &= ", " & .EventSetupID
                GetSQL_Insert_EventFieldSetup &= ", " & .EventTypeID
                GetSQL_Insert_EventFieldSetup &= ", " & .SenderReceiverID
                GetSQL_Insert_EventFieldSetup &= ", " & .DebtorID
                GetSQL_Insert_EventFieldSetup &= ", " & .OrderPosition
                GetSQL_Insert_EventFieldSetup &= ", " & .IndentLevel
                GetSQL_Insert_EventFieldSetup &= ", " & typConnection.dbcConnector.Str2SQL(.Alias)
                GetSQL_Insert_EventFieldSetup &= ", " & typConnection.dbcConnector.Str2SQL(.ExportFormat)
                GetSQL_Insert_EventFieldSetup &= ", " & typConnection.dbcConnector.Str2SQL(.Attributes)
                GetSQL_Insert_EventFieldSetup &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text becomes a call to LogCriticalError naming this
            ' method instead of an INSERT, which InsertEventFieldSetup detects by its prefix.
            GetSQL_Insert_EventFieldSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' SET pairs columns with values by name, so their order may differ from the INSERT column
    ''' list. The WHERE on [ID] limits the change to one row; an ID matching no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_EventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars) As String
        GetSQL_Update_EventFieldSetup = ""

        Try
            With typEventFieldSetup
                GetSQL_Update_EventFieldSetup = " UPDATE [EventFieldSetup] "
                GetSQL_Update_EventFieldSetup &= " SET "
                GetSQL_Update_EventFieldSetup &= " [EventFieldID] = " & .EventFieldID
                GetSQL_Update_EventFieldSetup &= ", [EventTypeID] = " & .EventTypeID
                GetSQL_Update_EventFieldSetup &= ", [EventSetupID] = " & .EventSetupID
                GetSQL_Update_EventFieldSetup &= ", [SenderReceiverID] = " & .SenderReceiverID
                GetSQL_Update_EventFieldSetup &= ", [DebtorID] = " & .DebtorID
                GetSQL_Update_EventFieldSetup &= ", [OrderPosition] = " & .OrderPosition
                GetSQL_Update_EventFieldSetup &= ", [IndentLevel] = " & .IndentLevel
                GetSQL_Update_EventFieldSetup &= ", [Alias] = " & typConnection.dbcConnector.Str2SQL(.Alias)
                GetSQL_Update_EventFieldSetup &= ", [ExportFormat] = " & typConnection.dbcConnector.Str2SQL(.ExportFormat)
                GetSQL_Update_EventFieldSetup &= ", [Attributes] = " & typConnection.dbcConnector.Str2SQL(.Attributes)
                GetSQL_Update_EventFieldSetup &= " WHERE "
                GetSQL_Update_EventFieldSetup &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the statement logs the failing method instead
            ' of updating.
            GetSQL_Update_EventFieldSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' No empty default is set before the Try, so the function's value comes from either the DELETE
    ''' text or the fallback in the Catch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_EventFieldSetup(typEventFieldSetup As cls_EventFieldSetup, typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_EventFieldSetup = " DELETE [EventFieldSetup] "
            GetSQL_Delete_EventFieldSetup &= " WHERE "
            GetSQL_Delete_EventFieldSetup &= " [ID] = " & typEventFieldSetup.ID
        Catch ex As Exception
            GetSQL_Delete_EventFieldSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "READ"
    ''' <summary>
    ''' Reads only Tables(0). DatasetIsEmpty returns a three-way result: Fehler reports the
    ''' connector's stored error, Ausgabe converts the rows, and any other result leaves the list
    ''' empty. If a row fails to convert, the Catch reports it and the rows added before it are
    ''' still returned.
    ''' </summary>
    Public Shared Function Populate_EventFieldSetupList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_EventFieldSetup)
        Populate_EventFieldSetupList = New List(Of cls_EventFieldSetup)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Fehler : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.Ausgabe
                    For Each drdDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typEventFieldSetup As New cls_EventFieldSetup

                        ' CLng and CInt throw on DBNull, so these columns, and Alias below, are
                        ' assumed non-null; a null in any of them ends the loop through the Catch.
                        typEventFieldSetup.ID = CLng(drdDataRow("ID"))
                        typEventFieldSetup.EventFieldID = CLng(drdDataRow("EventFieldID"))
                        typEventFieldSetup.EventTypeID = CLng(drdDataRow("EventTypeID"))
                        typEventFieldSetup.EventSetupID = CLng(drdDataRow("EventSetupID"))
                        typEventFieldSetup.SenderReceiverID = CLng(drdDataRow("SenderReceiverID"))
                        typEventFieldSetup.DebtorID = CLng(drdDataRow("DebtorID"))
                        typEventFieldSetup.OrderPosition = CInt(drdDataRow("OrderPosition"))
                        typEventFieldSetup.IndentLevel = CInt(drdDataRow("IndentLevel"))
                        typEventFieldSetup.Alias = CStr(drdDataRow("Alias"))
                        ' ExportFormat and Attributes are allowed to be NULL and are stored as an
                        ' empty string, so callers never see Nothing for them.
                        If Not IsDBNull(drdDataRow("ExportFormat")) Then typEventFieldSetup.ExportFormat = CStr(drdDataRow("ExportFormat")) Else typEventFieldSetup.ExportFormat = ""
                        If Not IsDBNull(drdDataRow("Attributes")) Then typEventFieldSetup.Attributes = CStr(drdDataRow("Attributes")) Else typEventFieldSetup.Attributes = ""
                        ' FieldName exists only when the query came from GetSQL_EventFieldSetup.
                        ' Because of its LEFT JOIN, the value can be DBNull when no
                        ' EventFieldAvailable row matches, and DBNull.ToString yields an empty
                        ' string.
                        If dtsDataset.Tables(0).Columns.Contains("FieldName") Then typEventFieldSetup._FieldName = drdDataRow("FieldName").ToString

                        Populate_EventFieldSetupList.Add(typEventFieldSetup)

                        drdDataRow = Nothing
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The join is wrapped in a derived table aliased EventFieldSetup so that sCondition can name
    ''' columns without a table prefix. Inside the join [ID] would be ambiguous with
    ''' EventFieldAvailable.ID; outside it, [ID] means only the setup row's ID, and FieldName can be
    ''' filtered or sorted on like any other column.
    ''' </summary>
    Public Shared Function GetSQL_EventFieldSetup(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Try
            GetSQL_EventFieldSetup = " SELECT * FROM ("
            GetSQL_EventFieldSetup &= " SELECT "
            GetSQL_EventFieldSetup &= "  [EventFieldSetup].[ID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[EventFieldID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[EventTypeID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[EventSetupID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[SenderReceiverID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[DebtorID] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[OrderPosition] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[IndentLevel] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[Alias] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[ExportFormat] "
            GetSQL_EventFieldSetup &= ", [EventFieldSetup].[Attributes] "
            GetSQL_EventFieldSetup &= ", [EventFieldAvailable].FieldName "
            GetSQL_EventFieldSetup &= " FROM [EventFieldSetup] "
            ' LEFT JOIN keeps setup rows whose EventFieldID has no match in EventFieldAvailable;
            ' FieldName is then NULL for those rows.
            GetSQL_EventFieldSetup &= "LEFT JOIN EventFieldAvailable ON EventFieldAvailable.ID = EventFieldSetup.EventFieldID "
            GetSQL_EventFieldSetup &= ") AS EventFieldSetup "
            ' sCondition is appended verbatim after the alias, so it must be complete SQL such as
            ' " WHERE [ID] = 5" or an ORDER BY clause; an empty string returns every row.
            GetSQL_EventFieldSetup &= sCondition
        Catch ex As Exception
            GetSQL_EventFieldSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the clause from the numeric ID, so ID 7 becomes " WHERE [ID] = 7", and hands it to
    ''' the string overload. SaveEventFieldSetup relies on this overload to tell new records from
    ''' existing ones.
    ''' </summary>
    Public Shared Function GetEventFieldSetup(lEventFieldSetupID As Long, typConnection As IConnectionVars) As cls_EventFieldSetup
        GetEventFieldSetup = New cls_EventFieldSetup

        Try
            GetEventFieldSetup = GetEventFieldSetup(" WHERE [ID] = " & lEventFieldSetupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row in whatever order the database delivers, since the clause may match
    ''' several rows; a search that matches nothing returns a fresh object. After an exception no
    ''' Return runs, so the result is Nothing.
    ''' </summary>
    Public Shared Function GetEventFieldSetup(sSearchClause As String, typConnection As IConnectionVars) As cls_EventFieldSetup
        Try
            Dim typEventFieldSetupList As List(Of cls_EventFieldSetup)

            Dim sSQL As String = GetSQL_EventFieldSetup(typConnection, sSearchClause)
            typEventFieldSetupList = Populate_EventFieldSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If typEventFieldSetupList.Count > 0 Then
                Return typEventFieldSetupList(0)
            Else
                Return New cls_EventFieldSetup
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same query as the single-row overload, but keeps all matching rows; the list is created up
    ''' front, so an exception yields an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetEventFieldSetupList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_EventFieldSetup)
        GetEventFieldSetupList = New List(Of cls_EventFieldSetup)

        Try
            Dim sSQL As String = GetSQL_EventFieldSetup(typConnection, sSearchClause)
            GetEventFieldSetupList = Populate_EventFieldSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
