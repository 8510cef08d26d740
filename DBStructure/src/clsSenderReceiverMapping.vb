' Converts rows of the TMS_SenderReceiverMapping table into mapping entities and builds the SQL
' text that reads, inserts, updates and deletes those rows. The ID lookup builds a WHERE clause
' and passes it to the search overload. That overload asks GetSQL_TMS_SenderReceiverMapping for a
' TOP 1 select, runs it through the connector held by typConnection, and turns the result into
' entities with Populate_TMS_SenderReceiverMappingList. Insert and update run the SQL text from
' their GetSQL_ builders inside a transaction on that same connector. Each method catches
' exceptions, passes them to chlHandler.Err_Handler, and then returns a fallback value: an empty
' list, False, a new entity, or a LogCriticalError statement.
Imports System.Reflection
Imports LANTAVIA.Enums

Imports AdvancedTextBox

''' <summary>
''' Every member except GetDetails is Shared, so an instance is needed only to serve as an
''' iGetDetails implementation.
''' </summary>
Public Class clsSenderReceiverMapping
    Implements iGetDetails

    ''' <summary>
    ''' Reads only the first table of the dataset and expects the column names used below. When the
    ''' dataset is empty or the connector reports an error, the returned list is empty. Only
    ''' EnteredDate and LastUpdated are checked for DBNull; a null entity keeps its default for
    ''' those two fields. A DBNull in any other column makes CLng or CType throw, which ends the
    ''' loop.
    ''' </summary>
    Public Shared Function Populate_TMS_SenderReceiverMappingList(ByVal dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_SenderReceiverMapping)
        Dim lstMappings As List(Of LANTAVIA.Entities.cls_TMS_SenderReceiverMapping) = New List(Of LANTAVIA.Entities.cls_TMS_SenderReceiverMapping)
        Dim enmIsEmpty As TrueFalseErrorType
        Dim typMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Dim dtr As DataRow
        Try
            ' DatasetIsEmpty returns a three-way result, so an error is kept apart from a dataset
            ' that holds no rows.
            enmIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmIsEmpty
                Case TrueFalseErrorType.Is_True
                    'no records
                Case TrueFalseErrorType.Is_False
                    'process the dataset...
                    For Each dtr In dtsDataset.Tables(0).Rows
                        typMapping = New LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
                        typMapping.ID = CLng(dtr.Item("ID"))
                        typMapping.AddressCode = dtr.Item("AddressCode").ToString()
                        typMapping.SenderReceiverID = CLng(dtr.Item("SenderReceiverID"))
                        typMapping.Description = dtr.Item("Description").ToString()
                        ' The stored Active value is cast straight to YesNoType, so it must hold
                        ' one of that enum's underlying integers.
                        typMapping.Active = CType(dtr.Item("Active"), YesNoType)
                        typMapping.EnteredByID = CLng(dtr.Item("EnteredByID"))
                        If Not IsDBNull(dtr.Item("EnteredDate")) Then typMapping.EnteredDate = CDate(dtr.Item("EnteredDate"))
                        If Not IsDBNull(dtr.Item("LastUpdated")) Then typMapping.Lastupdated = CDate(dtr.Item("LastUpdated"))
                        typMapping.LastUserID = CLng(dtr.Item("LastUserID"))
                        lstMappings.Add(typMapping)
                        dtr = Nothing
                    Next dtr
                ' The connector keeps its own last exception; it is reported here, and the list
                ' stays empty.
                Case TrueFalseErrorType.ErrorHasOccured
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch objException As Exception
            ' If a row fails to convert partway through, the rows already added stay in the
            ' returned list.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return lstMappings
    End Function

    ''' <summary>
    ''' Runs begin, execute and commit in that order. It returns True only when both the execute and
    ''' the commit succeed; any False result rolls back and reports the connector's stored error.
    ''' </summary>
    Public Shared Function UpdateTMS_SenderReceiverMapping(ByVal typTMS_SenderReceiverMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim boolReturnType As Boolean = False
        Dim sSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TMS_SenderReceiverMapping(typTMS_SenderReceiverMapping, typConnection)
            boolReturnType = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is attempted only after a successful execute. A failed commit then falls into
            ' the rollback branch below.
            If boolReturnType Then boolReturnType = typConnection.dbcConnector.CommitTransaction()
            If Not boolReturnType Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch objException As Exception
            ' Rolls back on an exception as well, so the transaction opened above is not left
            ' open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return boolReturnType
    End Function

    Public Shared Function InsertTMS_SenderReceiverMapping(ByVal typTMS_SenderReceiverMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim boolReturnType As Boolean = False
        Dim sSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TMS_SenderReceiverMapping(typTMS_SenderReceiverMapping, typConnection)
            boolReturnType = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The new ID is read from Identity() after the insert runs but before the commit. If
            ' the commit then fails, the entity keeps that ID even though the row is rolled back.
            If boolReturnType Then typTMS_SenderReceiverMapping.ID = typConnection.dbcConnector.Identity()
            If boolReturnType Then boolReturnType = typConnection.dbcConnector.CommitTransaction()
            If Not boolReturnType Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update path, this clears the connector's stored error after reporting
                ' it, so a later GetErrorException call does not report this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch objException As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return boolReturnType
    End Function

    ''' <summary>
    ''' Leaves out [ID] because Insert reads it back from Identity(). Text fields go through Str2SQL
    ''' and EnteredDate through Date2SQL. Numbers are concatenated as they stand, and Active is
    ''' written as its integer value through CInt.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_SenderReceiverMapping(ByVal typTMS_SenderReceiverMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnType As String = ""
        Dim typDBVals As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Try
            typDBVals = typTMS_SenderReceiverMapping
            sReturnType = " INSERT INTO [TMS_SenderReceiverMapping] "
            sReturnType &= " ( "
            sReturnType &= "  [AddressCode] "
            sReturnType &= ", [SenderReceiverID] "
            sReturnType &= ", [Description] "
            sReturnType &= ", [Active] "
            sReturnType &= ", [EnteredByID] "
            sReturnType &= ", [EnteredDate] "
            sReturnType &= ", [LastUpdated] "
            sReturnType &= ", [LastUserID] "
            sReturnType &= " ) "
            sReturnType &= " VALUES "
            sReturnType &= " ( "
            sReturnType &= "  " & typConnection.dbcConnector.Str2SQL(typDBVals.AddressCode)
            sReturnType &= ", " & typDBVals.SenderReceiverID
            sReturnType &= ", " & typConnection.dbcConnector.Str2SQL(typDBVals.Description)
            sReturnType &= ", " & CInt(typDBVals.Active)
            sReturnType &= ", " & typDBVals.EnteredByID
            sReturnType &= ", " & typConnection.dbcConnector.Date2SQL(typDBVals.EnteredDate)
            ' LastUpdated takes the server time from GetDate(); the entity's Lastupdated value is
            ' ignored.
            sReturnType &= ", GetDate() "
            sReturnType &= ", " & typDBVals.LastUserID
            sReturnType &= " ) "

            typDBVals = Nothing
        Catch objException As Exception
            ' On failure the caller receives an EXEC LogCriticalError statement naming this
            ' method. Running that string calls the procedure instead of changing data.
            sReturnType = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sReturnType
    End Function

    ''' <summary>
    ''' Overwrites every column from the entity, EnteredByID and EnteredDate included, and matches
    ''' the row by ID. For an entity with ID 42, the text ends with " WHERE  [ID] = 42". LastUpdated
    ''' is again set by the server.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_SenderReceiverMapping(ByVal typTMS_SenderReceiverMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnType As String = ""
        Dim typDBVals As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Try
            typDBVals = typTMS_SenderReceiverMapping
            sReturnType = " UPDATE [TMS_SenderReceiverMapping] "
            sReturnType &= " SET "
            sReturnType &= " [AddressCode] = " & typConnection.dbcConnector.Str2SQL(typDBVals.AddressCode)
            sReturnType &= ", [SenderReceiverID] = " & typDBVals.SenderReceiverID
            sReturnType &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typDBVals.Description)
            sReturnType &= ", [Active] = " & CInt(typDBVals.Active)
            sReturnType &= ", [EnteredByID] = " & typDBVals.EnteredByID
            sReturnType &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(typDBVals.EnteredDate)
            sReturnType &= ", [LastUpdated] = GetDate() "
            sReturnType &= ", [LastUserID] = " & typDBVals.LastUserID

            sReturnType &= " WHERE "
            sReturnType &= " [ID] = " & typDBVals.ID

            typDBVals = Nothing
        Catch objException As Exception
            sReturnType = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sReturnType
    End Function

    ''' <summary>
    ''' Only builds the DELETE text. Unlike insert and update, this class runs no transaction for
    ''' it, so the caller must execute the string.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SenderReceiverMapping(ByVal typTMS_SenderReceiverMapping As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnType As String
        Try
            sReturnType = " DELETE [TMS_SenderReceiverMapping] "
            sReturnType &= " WHERE "
            sReturnType &= " [ID] = " & typTMS_SenderReceiverMapping.ID
        Catch objException As Exception
            sReturnType = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sReturnType
    End Function

    ''' <summary>
    ''' sCondition is appended as given after the FROM clause, so it must begin with a space and a
    ''' keyword such as WHERE. When it is empty, every row is selected. bTop1RowOnly places TOP 1
    ''' before the column list; for example, " WHERE [ID] = 7" with True gives "SELECT TOP 1 [ID],
    ''' ... FROM [TMS_SenderReceiverMapping] WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_TMS_SenderReceiverMapping(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional bTop1RowOnly As Boolean = False) As String
        Dim sReturnType As String
        Try
            sReturnType = " SELECT "
            If bTop1RowOnly Then
                sReturnType &= " TOP 1 "
            End If
            sReturnType &= "  [ID] "
            sReturnType &= ", [AddressCode] "
            sReturnType &= ", [SenderReceiverID] "
            sReturnType &= ", [Description] "
            sReturnType &= ", [Active] "
            sReturnType &= ", [EnteredByID] "
            sReturnType &= ", [EnteredDate] "
            sReturnType &= ", [LastUpdated] "
            sReturnType &= ", [LastUserID] "
            sReturnType &= " FROM [TMS_SenderReceiverMapping] "
            sReturnType &= sCondition
        Catch objException As Exception
            sReturnType = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sReturnType
    End Function

    ''' <summary>
    ''' A Long argument selects this overload, and a String selects the search overload. An ID of 7
    ''' becomes the clause " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetTMS_SenderReceiverMapping(lTMS_SenderReceiverMappingID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Dim typReturnType As New LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Try
            typReturnType = GetTMS_SenderReceiverMapping(" WHERE [ID] = " & lTMS_SenderReceiverMappingID, typConnection)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typReturnType
    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new entity when nothing matches. Populate returns an
    ''' empty list on a database error, so an error also gives a new entity here. If an exception
    ''' reaches the Catch, the function's return value is never assigned, and the caller receives
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetTMS_SenderReceiverMapping(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
        Try
            Dim sSQL As String = GetSQL_TMS_SenderReceiverMapping(typConnection, sSearchClause, True)
            Dim lstTMS_SenderReceiverMappings As List(Of LANTAVIA.Entities.cls_TMS_SenderReceiverMapping) = Populate_TMS_SenderReceiverMappingList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstTMS_SenderReceiverMappings.Count > 0 Then
                GetTMS_SenderReceiverMapping = lstTMS_SenderReceiverMappings(0)
            Else
                GetTMS_SenderReceiverMapping = New LANTAVIA.Entities.cls_TMS_SenderReceiverMapping
            End If
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether another row already uses this AddressCode. lExceptID excludes the record
    ''' being edited; with the default of 0, every row is checked. For example, when ID 5 is edited,
    ''' the query adds " AND [ID] &lt;&gt; 5", so the record's own code does not count as a
    ''' duplicate.
    ''' </summary>
    Public Shared Function IsExist_TMS_SenderReceiverMapping(ByVal sCode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim boolReturnType As Boolean = False
        Dim sSQL As String
        Dim dtsDataSet As DataSet
        Try
            sSQL = GetSQL_TMS_SenderReceiverMapping(typConnection, " WHERE [AddressCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.ErrorHasOccured
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' A database error returns False, the same result as "not found", so the
                    ' caller cannot tell the two apart from the return value.
                    Return False
                Case TrueFalseErrorType.Is_False
                    Return True
                Case TrueFalseErrorType.Is_True
                    Return False
            End Select
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return boolReturnType
    End Function


    ''' <summary>
    ''' Implements the iGetDetails lookup by passing the table name, AddressCode as the code column
    ''' and Description as the description column to clsCommonFunctions.GetDetail. lID, sCode and
    ''' sDescription are ByRef, so that call can fill them in.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "TMS_SenderReceiverMapping", "AddressCode", "Description", False, "", chlHandler, "")

    End Function

End Class
