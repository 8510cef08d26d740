' Converts rows of the POSActivityLog table into cls_POSActivityLog objects, and builds and runs
' the SQL that reads, inserts and updates them. Reads build a SELECT in GetSQL_POSActivityLog with
' a caller-supplied clause appended, fetch a DataSet through typConnection.dbcConnector, and map
' its first table with Populate_POSActivityLogList. Inserts run their statement directly, while
' updates run inside a transaction on the same connector. Each method catches exceptions and
' passes them to typConnection.chlHandler.Err_Handler, then returns a default value. Field values
' are concatenated into the SQL text, with dates and strings formatted by the connector's Date2SQL
' and Str2SQL.
Option Explicit On
Option Strict On

Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Has only Shared members and keeps no state of its own; all connection and error-handling state
''' arrives through the IConnectionVars argument.
''' </summary>
Public Class clsPOSActivityLog

#Region "Populate class object"
    ''' <summary>
    ''' Populates a POSActivityLog list.
    ''' </summary>
    Public Shared Function Populate_POSActivityLogList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_POSActivityLog)
        ' Created before the Try so that every exit returns a list rather than Nothing. When a row
        ' fails partway through, the rows already converted are still returned.
        Dim loPOSActivityLogs As New List(Of cls_POSActivityLog)
        Dim eRes As TrueFalseErrorType
        Try
            ' DatasetIsEmpty gives a three-way result. Err_Occured reports the connector's stored
            ' exception. Any other value except Is_False means there is nothing to read, and an
            ' empty list is returned without a report.
            eRes = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRes = TrueFalseErrorType.Err_Occured Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return loPOSActivityLogs
            ElseIf eRes <> TrueFalseErrorType.Is_False Then
                Return loPOSActivityLogs
            End If

            ' Only the first table of the DataSet is read.
            For Each drwDatarow As DataRow In dtsDataset.Tables(0).Rows
                Dim cPOSActivityLogItem As New cls_POSActivityLog
                ' CLng and CDate throw on a DBNull column, and the Catch below handles it. For
                ' example, if the third row has a null SalesOrderID, the list comes back holding
                ' the first two items.
                cPOSActivityLogItem.ID = CLng(drwDatarow.Item("ID"))
                cPOSActivityLogItem.EmployeeID = CLng(drwDatarow.Item("EmployeeID"))
                ' CType to an enum does not check that the integer is a defined member, so an
                ' undefined POSActivityID value passes through unchanged.
                cPOSActivityLogItem.POSActivityID = CType(drwDatarow.Item("POSActivityID"), EnumPOSActivityLog)
                cPOSActivityLogItem.TillRegisterID = CLng(drwDatarow.Item("TillRegisterID"))
                cPOSActivityLogItem.ActivityTime = CDate(drwDatarow.Item("ActivityTime"))
                cPOSActivityLogItem.SalesOrderID = CLng(drwDatarow.Item("SalesOrderID"))
                cPOSActivityLogItem.ReferenceTypeID = CLng(drwDatarow.Item("ReferenceTypeID"))
                cPOSActivityLogItem.ReferenceID = CLng(drwDatarow.Item("ReferenceID"))
                ' ToString turns a DBNull Notes value into an empty string instead of throwing,
                ' unlike the numeric columns above.
                cPOSActivityLogItem.Notes = drwDatarow.Item("Notes").ToString
                loPOSActivityLogs.Add(cPOSActivityLogItem)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return loPOSActivityLogs
    End Function

#End Region

#Region "Edit Functions"

    ''' <summary>Updates the data of a single POSActivityLog</summary>
    Public Shared Function UpdatePOSActivityLog(typPOSActivityLog As cls_POSActivityLog, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The sequence is begin, execute, then commit.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSActivityLog(typPOSActivityLog, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then
                ' The commit result overwrites bResult, so a failed commit takes the same
                ' rollback-and-report path as a failed execute.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bResult Then
                ' Rolls back before reporting, using the error the connector recorded for the
                ' failed execute or commit.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception anywhere after BeginTransaction also rolls back, so no transaction is
            ' left open on the shared connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region "Insert/Update Entities"

    ''' <summary>Inserts a single POSActivityLog</summary>
    Public Shared Function InsertPOSActivityLog(typPOSActivityLog As cls_POSActivityLog, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_POSActivityLog(typPOSActivityLog, typConnection)
            ' An empty statement is counted as a failure and is never sent to the database.
            If sSQL = "" Then
                bResult = False
            Else
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            End If
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it is reported, so a later caller
                ' reading GetErrorException does not see this failure. The update path does not
                ' clear it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region "SQL Statements"

    ''' <summary>Return the Insert statement</summary>
    Public Shared Function GetSQL_Insert_POSActivityLog(typPOSActivityLog As cls_POSActivityLog, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSActivityLog
                ' The column list and the VALUES list are built in the same order, and each value
                ' is matched to its column by position. [ID] is left out, so its value comes from
                ' the database.
                sSQL = " INSERT INTO [POSActivityLog] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [EmployeeID] "
                sSQL = sSQL & ", [POSActivityID] "
                sSQL = sSQL & ", [TillRegisterID] "
                sSQL = sSQL & ", [ActivityTime] "
                sSQL = sSQL & ", [SalesOrderID] "
                sSQL = sSQL & ", [ReferenceTypeID] "
                sSQL = sSQL & ", [ReferenceID] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .EmployeeID
                ' CInt stores the enum as its underlying integer, which
                ' Populate_POSActivityLogList converts back with CType.
                sSQL = sSQL & ", " & CInt(.POSActivityID)
                sSQL = sSQL & ", " & .TillRegisterID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActivityTime)
                sSQL = sSQL & ", " & .SalesOrderID
                sSQL = sSQL & ", " & .ReferenceTypeID
                sSQL = sSQL & ", " & .ReferenceID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure, a LogCriticalError command naming this method is returned instead of a
            ' partial statement. A caller that executes the result runs that command, and the
            ' insert's success then depends on it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>Return the Update statement</summary>
    Public Shared Function GetSQL_Update_POSActivityLog(typPOSActivityLog As cls_POSActivityLog, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSActivityLog
                ' Updates require non-empty Notes, a rule the insert path does not apply. The
                ' empty string returned here is handed by UpdatePOSActivityLog to ExecTransaction.
                If .Notes = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Notes] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [POSActivityLog] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [EmployeeID] = " & .EmployeeID
                sSQL = sSQL & ", [POSActivityID] = " & CInt(.POSActivityID)
                sSQL = sSQL & ", [TillRegisterID] = " & .TillRegisterID
                sSQL = sSQL & ", [ActivityTime] = " & typConnection.dbcConnector.Date2SQL(.ActivityTime)
                sSQL = sSQL & ", [SalesOrderID] = " & .SalesOrderID
                sSQL = sSQL & ", [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL = sSQL & ", [ReferenceID] = " & .ReferenceID
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' The row is chosen by [ID], and [ID] itself is never changed. For example, an
                ' object with ID 42 rewrites every other column of row 42 only.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE that uses only the object's ID and ignores its other fields.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSActivityLog(typPOSActivityLog As cls_POSActivityLog, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSActivityLog] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typPOSActivityLog.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>Return the SQL script for getting the POSActivityLog</summary>
    Public Shared Function GetSQL_POSActivityLog(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        ' The column order here differs from the insert (ReferenceID comes before
        ' ReferenceTypeID). This does not matter, because Populate_POSActivityLogList reads
        ' columns by name.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [EmployeeID] "
            sSQL = sSQL & ", [POSActivityID] "
            sSQL = sSQL & ", [TillRegisterID] "
            sSQL = sSQL & ", [ActivityTime] "
            sSQL = sSQL & ", [SalesOrderID] "
            sSQL = sSQL & ", [ReferenceID] "
            sSQL = sSQL & ", [ReferenceTypeID] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & " FROM [POSActivityLog] "
            ' sCondition is appended as-is, so it must start with a space and its own keyword, for
            ' example " WHERE [EmployeeID] = 5". An empty condition selects every row.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "GetPOSActivityLog Functions"

    ''' <summary>Returns a single POSActivityLog object</summary>
    Public Shared Function GetPOSActivityLog(lPOSActivityLogID As Long, typConnection As IConnectionVars) As cls_POSActivityLog
        Dim cPOSActivityLogItem As New cls_POSActivityLog
        Try
            ' Delegates to the clause overload. For example, ID 7 becomes " WHERE [ID] = 7".
            cPOSActivityLogItem = GetPOSActivityLog(" WHERE [ID] = " & lPOSActivityLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cPOSActivityLogItem
    End Function

    ''' <summary>
    ''' Returns the first matching row only. Without an ORDER BY in sSearchClause, which row comes
    ''' first is up to the database. When nothing matches, a new default cls_POSActivityLog is
    ''' returned.
    ''' </summary>
    Public Shared Function GetPOSActivityLog(sSearchClause As String, typConnection As IConnectionVars) As cls_POSActivityLog
        Dim lsttypPOSActivityLog As New List(Of cls_POSActivityLog)
        ' Left unassigned if an exception occurs before the If below, in which case the function
        ' returns Nothing rather than a new object.
        Dim typPOSActivityLog As cls_POSActivityLog
        Dim sSQLCmd As String
        Try
            sSQLCmd = ""
            sSQLCmd = GetSQL_POSActivityLog(typConnection, sSearchClause)
            lsttypPOSActivityLog = Populate_POSActivityLogList(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection)
            If lsttypPOSActivityLog.Count > 0 Then
                typPOSActivityLog = lsttypPOSActivityLog.Item(0)
            Else
                typPOSActivityLog = New cls_POSActivityLog
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSActivityLog
    End Function

    ''' <summary>
    ''' Returns every matching row in the order the database gives them. When nothing matches, or
    ''' the lookup fails, the result is an empty list.
    ''' </summary>
    Public Shared Function GetPOSActivityLogList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_POSActivityLog)
        Dim lsttypPOSActivityLog As New List(Of cls_POSActivityLog)
        Dim sSQLCmd As String
        Try
            sSQLCmd = ""
            sSQLCmd = GetSQL_POSActivityLog(typConnection, sSearchClause)
            lsttypPOSActivityLog = Populate_POSActivityLogList(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lsttypPOSActivityLog
    End Function

#End Region

End Class
