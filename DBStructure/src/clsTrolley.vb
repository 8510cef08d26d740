' Maps rows of the WMS_Trolley table to and from cls_WMS_Trolley objects, and decides when a
' trolley must be replaced. Reads go through GetSQL_WMS_Trolley, which builds the SELECT, then the
' connector's GetDataSet, then Populate_WMS_TrolleyList, which turns the rows into objects. The
' single-object getters return the first row, or a new empty object that callers treat as not
' found because its ID is zero. Writes build INSERT or UPDATE text and run it either in their own
' transaction or, in the _InTxn variants, with ExecSQL inside a transaction the caller has already
' begun. The replacement path works out a minimum level and, when the trolley is below it, inserts
' a two-line sales order, creates a return consignment and stores that consignment on the trolley,
' all in one transaction.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


''' <summary>
''' Has only Shared functions and keeps no state of its own. Each call gets the connection whose
''' dbcConnector runs the SQL and whose chlHandler reports errors and messages.
''' </summary>
Public Class clsTrolley

#Region "WMS_TrolleyList Function"

    '--------------------------------------------------------------------------
    ' Function: Populate_WMS_TrolleyList
    ' Summary: Converts a dataset to a WMS_TrolleyList list
    '--------------------------------------------------------------------------
    Public Shared Function Populate_WMS_TrolleyList(ByVal dtsDataset As DataSet, _
            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_WMS_Trolley)
        '--------------------------------------------------------------------------
        Dim typWMS_Trolley_Return As New List(Of cls_WMS_Trolley)
        Dim typWMS_TrolleyNode As cls_WMS_Trolley
        Dim typDataRow As DataRow
        Dim tfDatasetState As TrueFalseErrorType

        Try

            ' Asks the connector to classify the dataset as Error, True or False before any table
            ' is touched, so a failed query never reaches the row loop.
            tfDatasetState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' An Error state skips the loop and goes to the Else branch, which reports the
            ' connector's stored exception. The method then returns an empty list.
            If (tfDatasetState <> TrueFalseErrorType.Error) Then
                ' Only the False state reads rows. A True state leaves the list empty without
                ' reporting anything.
                If (tfDatasetState = TrueFalseErrorType.False) Then

                    ' Reads only the first table of the dataset. The column names read below must
                    ' match the SELECT list built by GetSQL_WMS_Trolley.
                    For Each typDataRow In dtsDataset.Tables(0).Rows
                        typWMS_TrolleyNode = New cls_WMS_Trolley

                        ' Every column except LastChecked is converted directly. A DBNull in any
                        ' of them makes the conversion throw, and the row is not added.
                        typWMS_TrolleyNode.ID = CLng(typDataRow.Item("ID"))
                        typWMS_TrolleyNode.SerialNo = typDataRow.Item("SerialNo").ToString
                        typWMS_TrolleyNode.WarehouseID = CLng(typDataRow.Item("WarehouseID"))
                        typWMS_TrolleyNode.DebtorID = CLng(typDataRow.Item("DebtorID"))
                        typWMS_TrolleyNode.ReceiverID = CLng(typDataRow.Item("ReceiverID"))
                        typWMS_TrolleyNode.AddressID = CLng(typDataRow.Item("AddressID"))
                        typWMS_TrolleyNode.ProductID = CLng(typDataRow.Item("ProductID"))
                        typWMS_TrolleyNode.Capacity = CDec(typDataRow.Item("Capacity"))
                        typWMS_TrolleyNode.CurrentLevel = CDec(typDataRow.Item("CurrentLevel"))
                        ' The database holds Active as an integer, so it is converted to Integer
                        ' first and then cast to the YesNoType enum.
                        typWMS_TrolleyNode.Active = CType(CInt(typDataRow.Item("Active")), YesNoType)
                        typWMS_TrolleyNode.SalesOrderID = CInt(typDataRow.Item("SalesOrderID"))
                        ' LastChecked is the only nullable column handled here. On NULL the
                        ' property keeps whatever value a new cls_WMS_Trolley gives it.
                        If Not (IsDBNull(typDataRow.Item("LastChecked"))) Then
                            typWMS_TrolleyNode.LastChecked = CDate(typDataRow.Item("LastChecked"))
                        End If
                        typWMS_TrolleyNode.RequiresCreditNote = CInt(typDataRow.Item("RequiresCreditNote"))
                        typWMS_TrolleyNode.RequiresLastRead = CInt(typDataRow.Item("RequiresLastRead"))
                        typWMS_TrolleyNode.ReturnConsignmentID = CLng(typDataRow.Item("ReturnConsignmentID"))
                        typWMS_TrolleyNode.TrolleyProductID = CLng(typDataRow.Item("TrolleyProductID"))

                        ' A fresh object is created for each row, so the list entries never share
                        ' state.
                        typWMS_Trolley_Return.Add(typWMS_TrolleyNode)
                    Next

                End If
            Else
                ' Reports the failure the connector recorded while building or checking the
                ' dataset.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            ' If a row fails to convert, the rows already added stay in the list and are still
            ' returned. For example, a bad third row returns a list of two.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' Never returns Nothing: callers get a list that may be empty or partly filled.
        Return typWMS_Trolley_Return

    End Function

#End Region


#Region "WMS_Trolley Update, Insert & Save Functions"

    '--------------------------------------------------------------------------
    ' Function: UpdateWMS_Trolley
    ' Summary: Update method to write a WMS_Trolley object to the database.
    '--------------------------------------------------------------------------
    Public Shared Function UpdateWMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Stays False unless both the execution and the commit succeed, so the caller gets True
        ' only when the update was committed.
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            ' Looks for another row with the same serial number, leaving out this trolley's own
            ' ID. For example, saving ID 7 with serial X finds a clash only if some row other than
            ' 7 already holds X. An ID above zero means such a row exists.
            If GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(typWMS_Trolley.SerialNo) & " AND ID <> " & typWMS_Trolley.ID, typConnection).ID > 0 Then
                ' Shows the duplicate message and returns before any transaction starts, so there
                ' is nothing to roll back.
                typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.ApplicationModal, typWMS_Trolley.SerialNo + " already exists.")
                Return False
            End If

            ' Opens the transaction that ExecTransaction, CommitTransaction and
            ' RollbackTransaction below all work on.
            typConnection.dbcConnector.BeginTransaction

            ' If the SerialNo is empty, this returns an empty string after reporting the problem.
            ' ExecTransaction is then given that empty text.
            sSQL = GetSQL_Update_WMS_Trolley(typWMS_Trolley, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If (bReturn = True) Then
                ' A failed commit also sets bReturn to False, which sends it into the rollback
                ' branch below.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If (bReturn = False) Then
                'Roll back the transaction if it failed
                typConnection.dbcConnector.RollbackTransaction()
                ' Reports the connector's recorded exception, not a new one, so the message shows
                ' why the database call failed.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            ' An exception after BeginTransaction leaves the transaction open, so it is rolled
            ' back here before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    '--------------------------------------------------------------------------
    ' Function: UpdateWMS_Trolley_InTxn
    ' Summary: Update method to write a WMS_Trolley object to the database.
    '--------------------------------------------------------------------------
    Public Shared Function UpdateWMS_Trolley_InTxn(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Same checks and SQL as UpdateWMS_Trolley, but it never begins or commits a transaction.
        ' The caller must own one, as ReplaceTrolley does.
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            ' The duplicate serial check runs inside the caller's transaction, so it sees rows the
            ' caller has written but not yet committed, on the same connector.
            If GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(typWMS_Trolley.SerialNo) & " AND ID <> " & typWMS_Trolley.ID, typConnection).ID > 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.ApplicationModal, typWMS_Trolley.SerialNo + " already exists.")
                Return False
            End If

            sSQL = GetSQL_Update_WMS_Trolley(typWMS_Trolley, typConnection)

            ' ExecSQL runs the statement in whatever transaction is open. Committing or rolling
            ' back is left to the caller.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch Excep As Exception
            ' On an exception this rolls back the open transaction, which undoes all the caller's
            ' work in it, not only this update.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Despite its name, it writes every column through GetSQL_Update_WMS_Trolley and skips the
    ''' duplicate serial check the other update paths make.
    ''' </summary>
    Public Shared Function Update_CurrentLevels(ByVal typWMS_Trolley As cls_WMS_Trolley, _
           ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            ' Runs in its own transaction, with the same begin, execute, commit and rollback order
            ' as UpdateWMS_Trolley.
            typConnection.dbcConnector.BeginTransaction

            sSQL = GetSQL_Update_WMS_Trolley(typWMS_Trolley, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If (bReturn = True) Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If (bReturn = False) Then
                'Roll back the transaction if it failed
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    '--------------------------------------------------------------------------
    ' Function: InsertWMS_Trolley
    ' Summary: Insert method to write a WMS_Trolley object to the database.
    '--------------------------------------------------------------------------
    Public Shared Function InsertWMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Insert counterpart of UpdateWMS_Trolley. Its duplicate check has no ID exclusion because
        ' the row does not exist yet.
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            ' Any existing row with this serial blocks the insert, whatever its ID.
            If GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(typWMS_Trolley.SerialNo), typConnection).ID > 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.ApplicationModal, typWMS_Trolley.SerialNo + " already exists.")
                Return False
            End If

            ' The transaction is opened only after the duplicate check, so a rejected serial never
            ' opens one.
            typConnection.dbcConnector.BeginTransaction

            ' The INSERT lists no ID column, so the stored ID is not set from typWMS_Trolley.ID.
            sSQL = GetSQL_Insert_WMS_Trolley(typWMS_Trolley, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If (bReturn = True) Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If (bReturn = False) Then
                'Roll back the transaction if it failed
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update paths, it clears the connector's stored exception after
                ' reporting it, so a later GetErrorException check does not see this failure
                ' again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Excep As Exception
            ' Rolls back the transaction opened above when an exception escapes before commit.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function


    '--------------------------------------------------------------------------
    ' Function: InsertWMS_Trolley_InTxn
    ' Summary: Insert method to write a WMS_Trolley object to the database.
    '--------------------------------------------------------------------------
    Public Shared Function InsertWMS_Trolley_InTxn(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Inserts inside a transaction the caller has already opened. Commit and rollback on
        ' success or failure are left to the caller, apart from the rollback in the Catch.
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            ' Same duplicate rule as InsertWMS_Trolley: any row with this serial blocks the
            ' insert.
            If GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(typWMS_Trolley.SerialNo), typConnection).ID > 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.ApplicationModal, typWMS_Trolley.SerialNo + " already exists.")
                Return False
            End If


            sSQL = GetSQL_Insert_WMS_Trolley(typWMS_Trolley, typConnection)

            ' Uses ExecSQL rather than ExecTransaction, matching UpdateWMS_Trolley_InTxn.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch Excep As Exception
            ' Rolls back the caller's open transaction when an exception occurs here.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function


    '--------------------------------------------------------------------------
    ' Function: SaveWMS_Trolley
    ' Summary: Checks if the WMS_Trolley already exists, then performs either
    '  a insert or update.
    '--------------------------------------------------------------------------
    Public Shared Function SaveWMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Decides between insert and update by looking the trolley up by ID rather than trusting
        ' the ID alone.
        Dim bReturn As Boolean
        Dim typExistingWMS_Trolley As cls_WMS_Trolley

        ' An ID of 0 produces WHERE [ID] = 0, which the ID check below treats as not found, so new
        ' objects are inserted.
        typExistingWMS_Trolley = GetWMS_Trolley(typWMS_Trolley.ID, typConnection)
        ' A non-zero ID that no longer exists in the table is also inserted, as a new row with no
        ' ID column in the INSERT.
        If (typExistingWMS_Trolley.ID = 0) Then
            bReturn = InsertWMS_Trolley(typWMS_Trolley, typConnection)
        Else
            ' Update rejects the save if another row already uses this serial number.
            bReturn = UpdateWMS_Trolley(typWMS_Trolley, typConnection)
        End If

        Return bReturn

    End Function


    '--------------------------------------------------------------------------
    ' Function: SaveWMS_Trolley_InTxn
    ' Summary: Checks if the WMS_Trolley already exists, then performs either
    '  a insert or update.
    '--------------------------------------------------------------------------
    Public Shared Function SaveWMS_Trolley_InTxn(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As Boolean
        ' Transaction-free form of SaveWMS_Trolley, for use when the caller already holds an open
        ' transaction.
        Dim bReturn As Boolean
        Dim typExistingWMS_Trolley As cls_WMS_Trolley

        ' The lookup runs on the same connector, so inside the caller's transaction it can see
        ' rows written earlier in it.
        typExistingWMS_Trolley = GetWMS_Trolley(typWMS_Trolley.ID, typConnection)
        If (typExistingWMS_Trolley.ID = 0) Then
            bReturn = InsertWMS_Trolley_InTxn(typWMS_Trolley, typConnection)
        Else
            bReturn = UpdateWMS_Trolley_InTxn(typWMS_Trolley, typConnection)
        End If

        Return bReturn

    End Function

    '--------------------------------------------------------------------------
    ' Function: GetSQL_Insert_WMS_Trolley
    ' Summary: Returns the SQL for the insert.
    '--------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_WMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As String
        '--------------------------------------------------------------------------
        Dim sReturn As String = ""

        Try
            With typWMS_Trolley

                ' An empty serial makes this return an empty string after reporting the error.
                ' Callers do not check for the empty string before running it.
                If (.SerialNo = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[SerialNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return (sReturn)
                End If

                ' The column order here must match the VALUES order below, position by position.
                sReturn = " INSERT INTO [WMS_Trolley] "
                sReturn &= " ( "
                sReturn &= "  [SerialNo] "
                sReturn &= ", [WarehouseID] "
                sReturn &= ", [DebtorID] "
                sReturn &= ", [ReceiverID] "
                sReturn &= ", [AddressID] "
                sReturn &= ", [ProductID] "
                sReturn &= ", [Capacity] "
                sReturn &= ", [CurrentLevel] "
                sReturn &= ", [Active] "
                sReturn &= ", [SalesOrderID] "
                sReturn &= ", [LastChecked] "
                sReturn &= ", [RequiresCreditNote] "
                sReturn &= ", [RequiresLastRead] "
                sReturn &= ", [ReturnConsignmentID] "
                sReturn &= ", [TrolleyProductID] "
                sReturn &= " ) "

                sReturn &= " VALUES "
                sReturn &= " ( "
                ' Only SerialNo and LastChecked go through connector helpers. The other values are
                ' appended with VB's own string conversion.
                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.SerialNo)
                sReturn &= ", " & .WarehouseID
                sReturn &= ", " & .DebtorID
                sReturn &= ", " & .ReceiverID
                sReturn &= ", " & .AddressID
                sReturn &= ", " & .ProductID
                sReturn &= ", " & .Capacity
                sReturn &= ", " & .CurrentLevel
                ' Active is a YesNoType enum, and string concatenation writes its underlying
                ' numeric value.
                sReturn &= ", " & .Active
                sReturn &= ", " & .SalesOrderID
                ' LastChecked goes through Date2SQL, including when the row's value was NULL and
                ' the property kept its default.
                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.LastChecked)
                sReturn &= ", " & .RequiresCreditNote
                sReturn &= ", " & .RequiresLastRead
                sReturn &= ", " & .ReturnConsignmentID
                sReturn &= ", " & .TrolleyProductID

                sReturn &= " ) "
            End With

        Catch Excep As Exception
            ' On failure it returns a call to the LogCriticalError procedure instead of the
            ' insert, so the caller still gets runnable SQL and the failure is logged on the
            ' database side.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (sReturn)

    End Function


    '--------------------------------------------------------------------------
    ' Function: GetSQL_Update_WMS_Trolley
    ' Summary: Returns the SQL for the update.
    '--------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_WMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As String
        '--------------------------------------------------------------------------
        Dim sReturn As String = ""

        Try
            With typWMS_Trolley

                ' Same empty-serial rule as the insert builder: it reports the error and returns
                ' an empty string.
                If (.SerialNo = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[SerialNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return (sReturn)
                End If

                sReturn = " UPDATE [WMS_Trolley] "
                sReturn &= " SET "
                ' Every column is written, so a partly filled object overwrites stored values with
                ' whatever its properties hold.
                sReturn &= " [SerialNo] = " & typConnection.dbcConnector.Str2SQL(.SerialNo)
                sReturn &= ", [WarehouseID] = " & .WarehouseID
                sReturn &= ", [DebtorID] = " & .DebtorID
                sReturn &= ", [ReceiverID] = " & .ReceiverID
                sReturn &= ", [AddressID] = " & .AddressID
                sReturn &= ", [ProductID] = " & .ProductID
                sReturn &= ", [Capacity] = " & .Capacity
                sReturn &= ", [CurrentLevel] = " & .CurrentLevel
                sReturn &= ", [Active] = " & .Active
                sReturn &= ", [SalesOrderID] = " & .SalesOrderID
                sReturn &= ", [LastChecked] = " & typConnection.dbcConnector.Date2SQL(.LastChecked)
                sReturn &= ", [RequiresCreditNote] = " & .RequiresCreditNote
                sReturn &= ", [RequiresLastRead] = " & .RequiresLastRead
                sReturn &= ", [ReturnConsignmentID] = " & .ReturnConsignmentID
                sReturn &= ", [TrolleyProductID] = " & .TrolleyProductID
                ' The WHERE clause uses only the ID. An ID of 0 matches no row, so the update
                ' changes nothing.
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With

        Catch Excep As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (sReturn)

    End Function


    '--------------------------------------------------------------------------
    ' Function: GetSQL_Delete_WMS_Trolley
    ' Summary: Returns the SQL for the delete.
    '--------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_WMS_Trolley(ByVal typWMS_Trolley As cls_WMS_Trolley, _
            ByVal typConnection As IConnectionVars) As String
        '--------------------------------------------------------------------------
        Dim sReturn As String

        Try
            ' Builds a statement that deletes by ID only, without checking any other column.
            sReturn = " DELETE [WMS_Trolley] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & typWMS_Trolley.ID
        Catch Excep As Exception
            ' Same fallback as the other builders: on failure it returns the LogCriticalError
            ' call.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (sReturn)

    End Function

#End Region


#Region "WMS_Trolley Get Functions"

    '--------------------------------------------------------------------------
    ' Function: GetSQL_WMS_Trolley
    ' Summary: Returns a SQL SELECT query.
    '--------------------------------------------------------------------------
    Public Shared Function GetSQL_WMS_Trolley(ByVal typConnection As IConnectionVars, _
            Optional ByVal sCondition As String = "") As String
        '--------------------------------------------------------------------------
        Dim sReturn As String

        Try
            ' This column list is what Populate_WMS_TrolleyList reads by name, so adding a column
            ' means changing both.
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [SerialNo] "
            sReturn &= ", [WarehouseID] "
            sReturn &= ", [DebtorID] "
            sReturn &= ", [ReceiverID] "
            sReturn &= ", [AddressID] "
            sReturn &= ", [ProductID] "
            sReturn &= ", [Capacity] "
            sReturn &= ", [CurrentLevel] "
            sReturn &= ", [Active] "
            sReturn &= ", [SalesOrderID] "
            sReturn &= ", [LastChecked] "
            sReturn &= ", [RequiresCreditNote] "
            sReturn &= ", [RequiresLastRead] "
            sReturn &= ", [ReturnConsignmentID] "
            sReturn &= ", [TrolleyProductID] "
            sReturn &= " FROM [WMS_Trolley] "
            ' The condition is appended as given, right after the table name. It must start with
            ' WHERE (or another valid clause) and carry its own leading space when needed.
            sReturn &= sCondition

        Catch Excep As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (sReturn)

    End Function

    '--------------------------------------------------------------------------
    ' Function: GetWMS_Trolley(ID)
    ' Summary: Fetch a WMS_Trolley object by ID from the database.
    '--------------------------------------------------------------------------
    Public Shared Function GetWMS_Trolley(ByVal lWMS_TrolleyID As Long, _
           ByVal typConnection As IConnectionVars) As cls_WMS_Trolley
        '--------------------------------------------------------------------------
        Dim typWMS_TrolleyReturn As New cls_WMS_Trolley

        Try
            ' Builds the condition from the number. For example, ID 42 gives " WHERE [ID] = 42",
            ' which the string overload finishes loading.
            typWMS_TrolleyReturn = GetWMS_Trolley(" WHERE [ID] = " & lWMS_TrolleyID, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (typWMS_TrolleyReturn)

    End Function

    '--------------------------------------------------------------------------
    ' Function: GetWMS_Trolley(WHERE)
    ' Summary: Fetch a WMS_Trolley object using a WHERE clause to the database.
    '--------------------------------------------------------------------------
    Public Shared Function GetWMS_Trolley(ByVal sSearchClause As String, _
            ByVal typConnection As IConnectionVars) As cls_WMS_Trolley
        '--------------------------------------------------------------------------
        Dim typWMS_Trolleys As List(Of cls_WMS_Trolley)
        Dim sSQL As String

        Try
            ' The clause goes straight into the SELECT, so callers build it as SQL text, with
            ' strings passed through Str2SQL as shown elsewhere here.
            sSQL = GetSQL_WMS_Trolley(typConnection, sSearchClause)
            typWMS_Trolleys = Populate_WMS_TrolleyList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Relies on Populate_WMS_TrolleyList never returning Nothing, so the Count test cannot
            ' fail on a null list.
            If (typWMS_Trolleys.Count > 0) Then
                Return (typWMS_Trolleys(0))
            End If

            ' Returns a new empty object rather than Nothing, so callers can read .ID directly and
            ' test it for zero.
            Return (New cls_WMS_Trolley())

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, and gives the same not-found result as an empty query.
        Return (New cls_WMS_Trolley())

    End Function

    '--------------------------------------------------------------------------
    ' Function: GetWMS_TrolleyList
    ' Summary: Returns a list of WMS_Trolley objects given a SQL Query.
    '--------------------------------------------------------------------------
    Public Shared Function GetWMS_TrolleyList(ByVal sSearchClause As String, _
            ByVal typConnection As IConnectionVars) As List(Of cls_WMS_Trolley)
        '--------------------------------------------------------------------------
        Dim sSQL As String
        ' Starts as an empty list so an exception before the assignment still returns a list, not
        ' Nothing.
        Dim typWMS_Trolleys As New List(Of cls_WMS_Trolley)

        Try
            sSQL = GetSQL_WMS_Trolley(typConnection, sSearchClause)

            ' Gets every row the clause selects. An empty or failed query gives an empty list.
            typWMS_Trolleys = Populate_WMS_TrolleyList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return (typWMS_Trolleys)

    End Function

    '--------------------------------------------------------------------------
    ' Sub: IsExist_WMS_Trolley
    ' Summary: Given a code, it checks and returns if the code is already used.
    '--------------------------------------------------------------------------
    Public Shared Function IsExist_WMS_Trolley(ByVal sCode As String,
                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                Optional ByVal lExceptID As Long = 0) As Boolean
        ' Returned only when an exception skips the Select Case, so failures read as "does not
        ' exist".
        Dim bRecordExist As Boolean = False
        Dim dtsExistingDataSet As DataSet
        Dim tfDatasetState As TrueFalseErrorType
        Dim sSQL As String

        Try
            ' lExceptID leaves one row out of the check. When editing trolley 7, passing 7 stops
            ' its own serial from counting as a clash. The default 0 excludes only a row with ID
            ' 0.
            sSQL = GetSQL_WMS_Trolley(typConnection, " WHERE [SerialNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsExistingDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            tfDatasetState = typConnection.dbcConnector.DatasetIsEmpty(dtsExistingDataSet)
            ' Maps the three dataset states: Error is reported and returns False, a non-empty
            ' dataset (False) returns True, and an empty one (True) returns False.
            Select Case tfDatasetState
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return (True)
                Case TrueFalseErrorType.True
                    Return (False)
            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bRecordExist

    End Function

#End Region


#Region "Replacement Trolley Requirement Functions"
    ''' <summary>
    ''' Loads the trolley by ID and hands it to the object overload. A missing ID gives the empty
    ''' object, which that overload rejects.
    ''' </summary>
    Public Shared Function ReplaceTrolleyIfLowLevel(lTrolleyID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    bCreateSalesOrder As Boolean) As cls_TrolleySwapCheckResult
        Return ReplaceTrolleyIfLowLevel(GetWMS_Trolley(lTrolleyID, typConnection), typConnection, bCreateSalesOrder)
    End Function

    ''' <summary>
    ''' Loads the trolley by serial number. If several rows share the serial, the first one returned
    ''' is used.
    ''' </summary>
    Public Shared Function ReplaceTrolleyIfLowLevel(sTrolleySerialNumber As String, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    bCreateSalesOrder As Boolean) As cls_TrolleySwapCheckResult
        Return ReplaceTrolleyIfLowLevel(GetWMS_Trolley("WHERE SerialNo = " & typConnection.dbcConnector.Str2SQL(sTrolleySerialNumber), typConnection), typConnection, bCreateSalesOrder)
    End Function

    Public Shared Function ReplaceTrolleyIfLowLevel(typTrolley As cls_WMS_Trolley, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    bCreateSalesOrder As Boolean) As cls_TrolleySwapCheckResult
        ' When no replacement is made, this object is returned with only its default values set.
        Dim typReturn As New cls_TrolleySwapCheckResult
        Dim dwMinLevel As Long
        ' The getters return an object with ID 0 for a missing trolley, so this is the not-found
        ' test.
        If typTrolley.ID = 0 Then
            typReturn.Success = False
            typReturn.Message = "Trolley not found on LANTAVIA database, unable to check minimum level."
            Return typReturn
        End If

        ' The minimum level is resolved in order: customer-product setting, then debtor setting,
        ' then the general default, each tried only while the value is still 0.
        dwMinLevel = clsCustomerProduct.GetWMS_CustomerProduct(typTrolley.DebtorID, typTrolley.ProductID, typConnection, True).MinTrolleyLevel
        If dwMinLevel = 0 Then
            ' For example, if the customer-product minimum is 0 and the debtor's is 20, the
            ' threshold becomes 20.
            dwMinLevel = clsDebtor.GetDebtor(typTrolley.DebtorID, typConnection, True, False).MinTrolleyLevel
        End If
        If dwMinLevel = 0 Then
            Dim dvvDefaults As New DBStructure.clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' Val reads the leading numeric part of the default's text and gives 0 if there is
            ' none. A 0 threshold can never be above a level, so no replacement is made.
            dwMinLevel = Val(dvvDefaults.GetValue("MIN_TROLLEY_LEVEL", EnumReturnValue.Value))
        End If

        ' Replaces only when the caller allows it, the level is strictly below the threshold and
        ' no return consignment is recorded yet. For example, level 15 against 20 with
        ' ReturnConsignmentID 0 triggers it, but level 20 does not.
        If bCreateSalesOrder And typTrolley.CurrentLevel < dwMinLevel And typTrolley.ReturnConsignmentID = 0 Then
            ' ReplaceTrolley opens, commits or rolls back its own transaction and fills in the
            ' result returned here.
            Return ReplaceTrolley(typTrolley, typConnection)
        End If

        Return typReturn
    End Function

    ''' <summary>
    ''' Creates the replacement order and return consignment and links the consignment to the
    ''' trolley. It either commits all three steps together or rolls them all back.
    ''' </summary>
    Public Shared Function ReplaceTrolley(typTrolley As cls_WMS_Trolley, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TrolleySwapCheckResult
        Dim typReturn As New cls_TrolleySwapCheckResult
        Try
            ' Builds the order in memory first, so the checks below can reject it before anything
            ' is written.
            Dim typSO As LANTAVIA.Entities.cls_SalesOrder = SetupSalesOrder(typTrolley, typConnection)

            ' These checks run before BeginTransaction, so returning here leaves no transaction
            ' open.
            If typSO.DeliveryRunID <= 0 Then
                typReturn.Success = False
                typReturn.Message = String.Format("The delivery run of the sender/receiver for trolley {0} was not found on the LANTAVIA database.", typTrolley.SerialNo)
                Return typReturn
            ElseIf typSO.WarehouseID <= 0 Then
                typReturn.Success = False
                typReturn.Message = String.Format("The warehouse of the sender/receiver for trolley {0} was not found on the LANTAVIA database.", typTrolley.SerialNo)
                Return typReturn
            End If

            ' Start transaction, allowing roll back
            typConnection.dbcConnector.BeginTransaction()

            ' InsertSalesOrder's result is passed through Val, so non-numeric text gives "0",
            ' which is then read as no order created.
            typSO.OrderNo = CStr(Val(clsSalesOrder.InsertSalesOrder(typSO, False, False, False, False, typConnection, True)))
            typReturn.CreatedSalesOrder = typSO.OrderNo <> "0"
            ' Reads the ID from typSO after the insert call. The ID must be above zero for the
            ' steps below to run.
            typReturn.SalesOrderID = typSO.ID
            Dim bOK As Boolean = typSO.ID > 0
            If bOK Then
                ' SetupSalesOrder puts the trolley line at index 1. Only that line is kept, so the
                ' return consignment covers the trolley itself and not the contents line.
                Dim typSOL As cls_SalesOrderLine = typSO.SalesOrderLines(1)
                ReDim typSO.SalesOrderLines(0)
                typSO.SalesOrderLines(0) = typSOL
                ' Creates the return consignment inside the same open transaction. A result above
                ' zero is taken as its new ID.
                Dim dwReturnID As Long = clsSalesOrder.CreateReturnConsignment(typSO, False, True, typConnection, 0)
                typReturn.CreatedReturnConsignment = dwReturnID > 0
                typReturn.ReturnConsignmentID = dwReturnID
                bOK = dwReturnID > 0
            End If

            If bOK And typReturn.CreatedReturnConsignment Then
                ' Recording the consignment on the trolley is what stops ReplaceTrolleyIfLowLevel
                ' from replacing the same trolley again.
                typTrolley.ReturnConsignmentID = typReturn.ReturnConsignmentID
                ' Uses the _InTxn update so the trolley change joins this transaction instead of
                ' starting and committing its own.
                bOK = UpdateWMS_Trolley_InTxn(typTrolley, typConnection)
            End If

            If bOK Then
                ' Commits only after the order, consignment and trolley update have all succeeded.
                bOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bOK Then
                ' One rollback undoes the sales order, consignment and trolley update together.
                typConnection.dbcConnector.RollbackTransaction()

                ' Reports the connector's error only when one was recorded. A failure that comes
                ' only from a zero ID or return value is rolled back without a report.
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    ' Report the real reason for failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            ' The Created flags and IDs set above are kept even when Success is False after a
            ' rollback.
            typReturn.Success = bOK
        Catch Excep As Exception
            ' Also covers exceptions thrown inside SetupSalesOrder, which has no handler of its
            ' own.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
            ' Puts the exception text in the result, so callers can show why the replacement
            ' failed.
            typReturn.Message = Excep.Message
            typReturn.Success = False
        End Try

        Return typReturn
    End Function

    Public Shared Function SetupSalesOrder(typTrolley As cls_WMS_Trolley, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_SalesOrder
        Dim typSalesOrder As New cls_SalesOrder
        Dim typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver
        Dim typDebtor As LANTAVIA.Entities.cls_Debtor
        ' Debtor and sender/receiver are both loaded up front, because the destination, warehouse
        ' and delivery run come from them.
        typDebtor = clsDebtor.GetDebtor(typTrolley.DebtorID, typConnection, True, False)
        typSenderReceiver = clsSenderReceiver.GetSenderReceiver(typTrolley.ReceiverID, typConnection)

        ' The warehouse comes from the receiver's sales warehouse. ReplaceTrolley rejects the
        ' order when it is not above zero.
        typSalesOrder.WarehouseID = typSenderReceiver.SalesWarehouseID
        typSalesOrder.CustomerID = typDebtor.ID
        typSalesOrder.OrderDate = Today
        typSalesOrder.DestinationID = typSenderReceiver.ID
        typSalesOrder.DestinationManAddress = 0

        typSalesOrder.DestinationName = typSenderReceiver.Name
        typSalesOrder.DestinationAddress = typSenderReceiver.Address

        typSalesOrder.DestinationAddressID = typSenderReceiver.Address.ID
        typSalesOrder.DestinationContactName = typSenderReceiver.ContactPerson
        typSalesOrder.DestinationAreaID = typSenderReceiver.PickupDeliveryAreaID
        ' Picks the first telephone marked IsDefault = 1. If none is marked, or the array is
        ' Nothing, the destination number stays unset.
        If Not IsNothing(typSenderReceiver.Telephone) Then
            For i As Integer = 0 To UBound(typSenderReceiver.Telephone)
                If (typSenderReceiver.Telephone(i).IsDefault = 1) Then
                    typSalesOrder.DestinationTelephoneNo = typSenderReceiver.Telephone(i).TelephoneNo
                    Exit For
                End If
            Next
        End If

        typSalesOrder.DeliveryRequired = YesNoType.Yes
        ' The receiver's delivery run is used only when the trolley has a receiver. When that run
        ' is 0 or not set, the debtor's run is used instead.
        If typTrolley.ReceiverID > 0 Then
            typSalesOrder.DeliveryRunID = typSenderReceiver.DeliveryRunID
        End If
        If typSalesOrder.DeliveryRunID = 0 Then
            typSalesOrder.DeliveryRunID = typDebtor.DeliveryRunID
        End If
        ' Asks for the next scheduled date on that run from today. If none is returned, delivery
        ' falls back to today.
        typSalesOrder.DeliveryDate = clsDeliveryRun.GetNextAvailScheduleDate(typSalesOrder.DeliveryRunID, Today, typConnection, 0, False)
        If typSalesOrder.DeliveryDate = Nothing Then
            typSalesOrder.DeliveryDate = Today
        End If

        ' Sets the order as a new order operationally and completed financially, using status IDs
        ' looked up on the connection.
        typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.NEW_ORDER, typConnection)
        typSalesOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.COMPLETED, typConnection)

        Dim typProduct As LANTAVIA.Entities.cls_Product = clsProduct.GetProduct(typConnection, typTrolley.ProductID, False, True)
        ' Looks up two units for the contents product: the sales unit becomes the line's unit, and
        ' the stock-on-hand unit supplies the conversion quantity.
        Dim caProdAltUOM As LANTAVIA.Entities.cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typProduct.ID, typProduct.Sales_UOMID)

        Dim caAltUOM As LANTAVIA.Entities.cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typProduct.ID, typProduct.SOH_UOMID)

        ' The bounds (1) give two elements, indexes 0 and 1, one for each line set below.
        ReDim Preserve typSalesOrder.SalesOrderLines(1)

        Dim typSOL As cls_SalesOrderLine = New cls_SalesOrderLine
        typSOL.LineNumber = "1"
        typSOL.ProductID = typProduct.ID
        typSOL._ProductCode = typProduct.Code
        typSOL._ProductDesc = typProduct.LongDescription
        ' A capacity of 0 makes the quantity come from the same product's line on the trolley's
        ' original sales order. If no such line exists, QtyOrdered keeps its default.
        If typTrolley.Capacity = 0 Then
            Dim typOrigSOL = clsSalesOrderLine.GetSalesOrderLines(typTrolley.SalesOrderID, typConnection, False).ToList.Where(Function(x) x.ProductID = typProduct.ID).FirstOrDefault()
            If typOrigSOL IsNot Nothing Then
                typSOL.QtyOrdered = typOrigSOL.QtyOrdered
            End If
        Else
            typSOL.QtyOrdered = CDbl(typTrolley.Capacity)
        End If
        ' Converts the ordered quantity to stock units. For example, capacity 40 with a conversion
        ' quantity of 12 gives 480, and with a conversion of 1 gives 40.
        typSOL.SOHQtyOrdered = caAltUOM.ConversionQty * typSOL.QtyOrdered
        typSOL.SOHQuantity = typSOL.SOHQtyOrdered
        typSOL.ProductUOMID = caProdAltUOM.ID
        ' Every line takes the order's delivery date as its despatch date and the order's
        ' warehouse, so the lines stay consistent with the header.
        typSOL.DespatchDate = typSalesOrder.DeliveryDate
        typSOL.WarehouseID = typSalesOrder.WarehouseID
        typSOL.ProductDesc = typProduct.LongDescription
        typSalesOrder.SalesOrderLines(0) = typSOL

        ' Add a single trolley
        typProduct = clsProduct.GetProduct(typConnection, typTrolley.TrolleyProductID, False, True)
        ' The trolley line uses the trolley product's own sales unit, looked up the same way as
        ' the contents line.
        caProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typProduct.ID, typProduct.Sales_UOMID)

        typSOL = New cls_SalesOrderLine
        typSOL.LineNumber = "2"
        typSOL.ProductID = typProduct.ID
        typSOL._ProductCode = typProduct.Code
        typSOL._ProductDesc = typProduct.LongDescription
        ' Always exactly one trolley in stock units, with no conversion applied, unlike the
        ' contents line.
        typSOL.QtyOrdered = 1
        typSOL.SOHQuantity = 1
        typSOL.SOHQtyOrdered = 1
        typSOL.ProductUOMID = caProdAltUOM.ID
        typSOL.DespatchDate = typSalesOrder.DeliveryDate
        typSOL.WarehouseID = typSalesOrder.WarehouseID
        typSOL.ProductDesc = typProduct.LongDescription
        ' ReplaceTrolley later keeps only this element when it creates the return consignment.
        typSalesOrder.SalesOrderLines(1) = typSOL

        Return typSalesOrder
    End Function
#End Region

End Class
