' Maps rows of the POSEmployeeGroupEmployee table, each pairing a POS employee group ID with an
' employee ID, to and from cls_POSEmployeeGroupEmployee objects. To read,
' GetPOSEmployeeGroupEmployee builds a SELECT with GetSQL_POSEmployeeGroupEmployee, runs it
' through the connection's dbcConnector and passes the resulting dataset to
' Populate_POSEmployeeGroupEmployee. Insert, update and both deletes each open a transaction on
' that same connector, take their SQL text from a matching GetSQL_ builder, execute it, and then
' commit or roll back. Every member is Shared, and all state comes in through the IConnectionVars
' argument. Errors are reported to its chlHandler and are not rethrown, so callers get an empty or
' partial list, or False, instead of an exception.
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

Public Class clsPOSEmployeeGroupEmployee

#Region "populate"
    ''' <summary>
    ''' Turns the first table of the dataset into entity objects, one per row, in row order. If
    ''' DatasetIsEmpty reports Is_True, no Case matches and an empty list is returned. Is_Error
    ''' reports the connector's stored exception and also returns an empty list.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroupEmployee(dtsDataset As System.Data.DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)

        Dim lstPOSEmployeeGroupEmployee As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)
        lstPOSEmployeeGroupEmployee = New List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Is_False
                    ' Only Tables(0) is read; any further tables in the dataset are ignored.
                    For Each dtrDataRow As System.Data.DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSEmployeeGroupEmployee As LANTAVIA.Entities.cls_POSEmployeeGroupEmployee = New LANTAVIA.Entities.cls_POSEmployeeGroupEmployee
                        typPOSEmployeeGroupEmployee.ID = CLng(dtrDataRow.Item("ID"))
                        ' The group and employee columns go through ToString before CLng, so a
                        ' DBNull becomes an empty string and CLng throws. The Catch below then
                        ' reports it, and the rows already added are still returned.
                        typPOSEmployeeGroupEmployee.POSEmployeeGroupID = CLng(dtrDataRow.Item("POSEmployeeGroupID").ToString())
                        typPOSEmployeeGroupEmployee.EmployeeID = CLng(dtrDataRow.Item("EmployeeID").ToString())

                        lstPOSEmployeeGroupEmployee.Add(typPOSEmployeeGroupEmployee)
                    Next
                Case TrueFalseErrorType.Is_Error
                    ' The exception reported here is the connector's stored error, because no
                    ' exception was thrown in this method.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSEmployeeGroupEmployee

    End Function
#End Region

#Region "update"
    ''' <summary>
    ''' Rewrites both link columns of the row whose ID matches the entity. The method returns True
    ''' only if ExecTransaction and CommitTransaction both report success, because the commit result
    ''' overwrites the execution result.
    ''' </summary>
    Public Shared Function UpdatePOSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As Boolean
        UpdatePOSEmployeeGroupEmployee = False
        Try
            Dim sSQL As String = ""

            ' Als Transaction starten
            typConnection.dbcConnector.BeginTransaction()

            ' SQL Statement holen
            sSQL = GetSQL_Update_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

            ' SQL Statement ausfuehren
            UpdatePOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Transaktion abhaengig vom Ergebnis abschliessen
            If UpdatePOSEmployeeGroupEmployee = True Then
                ' A failed commit sets the result back to False, so the block below then rolls
                ' back and reports the error.
                UpdatePOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This block runs when either the execution or the commit failed. Unlike insert and
            ' delete, it does not call ClearErrorException afterwards.
            If UpdatePOSEmployeeGroupEmployee = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception thrown at any point after BeginTransaction ends up here, so the
            ' transaction is rolled back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "insert"
    ''' <summary>
    ''' Adds one link row with the entity's group and employee IDs and returns True only after a
    ''' successful commit. The entity's ID is not used.
    ''' </summary>
    Public Shared Function InsertPOSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As Boolean
        InsertPOSEmployeeGroupEmployee = False
        Try
            Dim sSQL As String = ""

            ' Als Transaction starten
            typConnection.dbcConnector.BeginTransaction()

            ' SQL Statement holen
            sSQL = GetSQL_Insert_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

            ' SQL Statement ausfuehren
            InsertPOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Transaktion abhaengig vom Ergebnis abschliessen
            If InsertPOSEmployeeGroupEmployee = True Then
                ' The commit result replaces the execution result, so a statement that ran but
                ' failed to commit still returns False.
                InsertPOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction
            End If

            If InsertPOSEmployeeGroupEmployee = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it is reported, so a later failure
                ' check on the same connection does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "delete"
    ''' <summary>
    ''' Removes every link row for one employee, which takes that employee out of all POS employee
    ''' groups in a single transaction. Zero matching rows is still a normal execution.
    ''' </summary>
    Public Shared Function DeletePOSEmployeeGroupsEmployee(lEmployeeID As Integer, typConnection As IConnectionVars) As Boolean
        DeletePOSEmployeeGroupsEmployee = False
        Try
            Dim sSQL As String = ""

            ' Als Transaction starten
            typConnection.dbcConnector.BeginTransaction()

            ' SQL Statement holen
            sSQL = GetSQL_Delete_POSEmployeeGroupsForEmployee(lEmployeeID, typConnection)

            ' SQL Statement ausfuehren
            DeletePOSEmployeeGroupsEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Transaktion abhaengig vom Ergebnis abschliessen
            If DeletePOSEmployeeGroupsEmployee = True Then
                DeletePOSEmployeeGroupsEmployee = typConnection.dbcConnector.CommitTransaction()
            End If

            If DeletePOSEmployeeGroupsEmployee = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If


        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Removes the single link row whose ID matches the entity. Only ID is read, so the entity's
    ''' group and employee values do not affect which row is deleted.
    ''' </summary>
    Public Shared Function DeletePOSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As Boolean
        DeletePOSEmployeeGroupEmployee = False
        Try
            Dim sSQL As String = ""

            ' Als Transaction starten
            typConnection.dbcConnector.BeginTransaction()

            ' SQL Statement holen
            sSQL = GetSQL_Delete_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

            ' SQL Statement ausfuehren
            DeletePOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Transaktion abhaengig vom Ergebnis abschliessen
            If DeletePOSEmployeeGroupEmployee = True Then
                DeletePOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction()
            End If

            If DeletePOSEmployeeGroupEmployee = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If


        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "getSQL"
    ''' <summary>
    ''' Builds the INSERT text by concatenating the two ID values as numbers. For example, group 3
    ''' and employee 17 give " INSERT INTO [POSEmployeeGroupEmployee]  (   [POSEmployeeGroupID] ,
    ''' [EmployeeID]  )  VALUES  (   3, 17 ) ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As String
        GetSQL_Insert_POSEmployeeGroupEmployee = ""
        Try
            With typPOSEmployeeGroupEmployee

                GetSQL_Insert_POSEmployeeGroupEmployee = " INSERT INTO [POSEmployeeGroupEmployee] "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ( "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & "  [POSEmployeeGroupID] "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & ", [EmployeeID] "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ) "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " VALUES "
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ( "

                ' The values are appended without quotes, so this only works while both properties
                ' are numeric.
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & "  " & .POSEmployeeGroupID
                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & ", " & .EmployeeID

                GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ) "

            End With
        Catch ex As Exception
            ' On failure, the caller receives a statement that runs LogCriticalError with this
            ' method's name instead of an empty string. The transaction still executes that
            ' statement.
            GetSQL_Insert_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' For ID 8, group 3 and employee 17, this produces " UPDATE [POSEmployeeGroupEmployee]  SET
    ''' [POSEmployeeGroupID] = 3, [EmployeeID] = 17 WHERE  [ID]  = 8". An ID that matches no row
    ''' changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As String
        GetSQL_Update_POSEmployeeGroupEmployee = ""
        Try
            With typPOSEmployeeGroupEmployee

                GetSQL_Update_POSEmployeeGroupEmployee = " UPDATE [POSEmployeeGroupEmployee] "
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " SET "
                ' Both columns are always written, so the caller must fill in both values on the
                ' entity, even if only one of them changed.
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & "  [POSEmployeeGroupID] = " & .POSEmployeeGroupID
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & ", [EmployeeID] = " & .EmployeeID
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " WHERE "
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " [ID] "
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " = "
                GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & .ID

            End With
        Catch ex As Exception
            GetSQL_Update_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Keyed only on ID. For example, ID 8 gives " DELETE [POSEmployeeGroupEmployee]  WHERE  [ID] =
    ''' 8".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, typConnection As IConnectionVars) As String
        GetSQL_Delete_POSEmployeeGroupEmployee = ""
        Try
            GetSQL_Delete_POSEmployeeGroupEmployee = " DELETE [POSEmployeeGroupEmployee] "
            GetSQL_Delete_POSEmployeeGroupEmployee = GetSQL_Delete_POSEmployeeGroupEmployee & " WHERE "
            GetSQL_Delete_POSEmployeeGroupEmployee = GetSQL_Delete_POSEmployeeGroupEmployee & " [ID] = " & typPOSEmployeeGroupEmployee.ID
        Catch ex As Exception
            GetSQL_Delete_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Keyed on EmployeeID instead of ID, so it matches every group membership of that employee.
    ''' For example, 17 gives " DELETE [POSEmployeeGroupEmployee]  WHERE  [EmployeeID] = 17".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroupsForEmployee(lEmployeeID As Integer, typConnection As IConnectionVars) As String
        GetSQL_Delete_POSEmployeeGroupsForEmployee = ""
        Try
            GetSQL_Delete_POSEmployeeGroupsForEmployee = " DELETE [POSEmployeeGroupEmployee] "
            GetSQL_Delete_POSEmployeeGroupsForEmployee = GetSQL_Delete_POSEmployeeGroupsForEmployee & " WHERE "
            GetSQL_Delete_POSEmployeeGroupsForEmployee = GetSQL_Delete_POSEmployeeGroupsForEmployee & " [EmployeeID] = " & lEmployeeID
        Catch ex As Exception
            GetSQL_Delete_POSEmployeeGroupsForEmployee = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The result always selects ID, POSEmployeeGroupID and EmployeeID in that order, which are the
    ''' column names Populate_POSEmployeeGroupEmployee reads.
    ''' </summary>
    Public Shared Function GetSQL_POSEmployeeGroupEmployee(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_POSEmployeeGroupEmployee = ""
        Try
            GetSQL_POSEmployeeGroupEmployee = " SELECT "
            GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & "  [ID] "
            GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & ", [POSEmployeeGroupID] "
            GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & ", [EmployeeID] "
            GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & " FROM [POSEmployeeGroupEmployee] "
            ' The condition is appended as it is, so it must carry its own leading space and
            ' keyword, such as " WHERE [ID] = 5". With the default empty string, the query returns
            ' all rows.
            GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & sCondition
        Catch ex As Exception
            ' On failure, this text is sent to GetDataSet, and Populate_POSEmployeeGroupEmployee
            ' then treats whatever comes back like any other result.
            GetSQL_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a link row by its ID through the string overload. The list holds one entry when the
    ''' ID exists and none when it does not.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroupEmployee(lPOSEmployeeGroupEmployeeID As Long, typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)

        Dim lstPOSEmployeeGroupEmployee As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)
        lstPOSEmployeeGroupEmployee = New List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)
        Try
            ' For ID 42 this passes " WHERE [ID] = 42", with the leading space that
            ' GetSQL_POSEmployeeGroupEmployee needs.
            lstPOSEmployeeGroupEmployee = GetPOSEmployeeGroupEmployee(" WHERE [ID] = " & lPOSEmployeeGroupEmployeeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSEmployeeGroupEmployee
    End Function

    ''' <summary>
    ''' Runs a SELECT built from the caller's clause and maps the rows to entities. The clause is
    ''' passed straight to the SQL builder, so it must start with a space, for example " WHERE
    ''' [EmployeeID] = 17".
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroupEmployee(sSearchClause As String, typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)

        Dim lstPOSEmployeeGroupEmployee As List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)
        lstPOSEmployeeGroupEmployee = New List(Of LANTAVIA.Entities.cls_POSEmployeeGroupEmployee)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSEmployeeGroupEmployee(typConnection, sSearchClause)

            ' GetDataSet runs inside the Try, so if it throws, the Catch reports the error and the
            ' empty list created above is returned.
            lstPOSEmployeeGroupEmployee = Populate_POSEmployeeGroupEmployee(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSEmployeeGroupEmployee
    End Function


#End Region

End Class
