' Reads and writes rows of the SalesForecastOffset table by building SQL text through string
' concatenation and running it through the connector held in typConnection. For reads, the
' GetSalesForecastOffset overloads and GetSalesForecastOffsetList build a SELECT with
' GetSQL_SalesForecastOffset, fetch a DataSet and map it with Populate_SalesForecastOffsetList.
' For writes, Insert and Update build their statement and then run it inside a begin, execute,
' then commit-or-rollback sequence on the shared connector. Errors are not rethrown: each method
' reports to chlHandler.Err_Handler and returns a fallback value. All members are Shared, so the
' only state they share is the connector's transaction and stored error.
Option Explicit On
Option Strict On

Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsSalesForecastOffset
    ''' <summary>
    ''' Maps only Tables(0), converting every column with CLng, so a DBNull or non-numeric value
    ''' throws; the catch then returns the rows added before the failing one.
    ''' </summary>
    Public Shared Function Populate_SalesForecastOffsetList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_SalesForecastOffset)
        Dim lstSalesForecastOffset As New List(Of cls_SalesForecastOffset)
        Try
            ' DatasetIsEmpty gives a three-way result; in the IsError branch the detail comes from
            ' the connector's stored exception, since no exception reached this code.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case Enums.TrueFalseErrorType.IsEmpty
                    'Do nothing the list is always new.
                Case Enums.TrueFalseErrorType.IsNotEmpty
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typSalesForecastOffset As New cls_SalesForecastOffset
                        ' These column names must match those selected by
                        ' GetSQL_SalesForecastOffset, or the lookup throws.
                        typSalesForecastOffset.ID = CLng(drwDataRow("ID"))
                        typSalesForecastOffset.PeriodID = CLng(drwDataRow("PeriodID"))
                        typSalesForecastOffset.ProductID = CLng(drwDataRow("ProductID"))
                        typSalesForecastOffset.WarehouseID = CLng(drwDataRow("WarehouseID"))
                        typSalesForecastOffset.ForecastOffsetQty = CLng(drwDataRow("ForecastOffsetQty"))
                        lstSalesForecastOffset.Add(typSalesForecastOffset)
                    Next
                Case Enums.TrueFalseErrorType.IsError
                    'There has been an error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lstSalesForecastOffset
    End Function
    ''' <summary>
    ''' The function's own result doubles as the status flag: it becomes True only if both execution
    ''' and commit succeed, and stays False on any exception.
    ''' </summary>
    Public Shared Function UpdateSalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As IConnectionVars) As Boolean
        UpdateSalesForecastOffset = False
        Dim strSQL As String = ""

        Try
            ' The transaction is opened before the SQL is built, so a build failure still executes
            ' the LogCriticalError statement inside this transaction.
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_SalesForecastOffset(typSalesForecastOffset, typConnection)

            UpdateSalesForecastOffset = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Commit is attempted only after a successful execution, and its result replaces the
            ' flag, so a failed commit also leads to rollback below.
            If UpdateSalesForecastOffset Then
                UpdateSalesForecastOffset = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached when either execution or commit failed; the connector's stored error is
            ' reported and, unlike in InsertSalesForecastOffset, is not cleared afterwards.
            If Not UpdateSalesForecastOffset Then
                'If we are not successful rollback the transaction.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            ' Any exception, including one from BeginTransaction, rolls back and leaves the result
            ' False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same transaction sequence as UpdateSalesForecastOffset; the object's ID is not
    ''' part of the inserted columns.
    ''' </summary>
    Public Shared Function InsertSalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As IConnectionVars) As Boolean
        InsertSalesForecastOffset = False
        Dim strSQL As String = ""
        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_SalesForecastOffset(typSalesForecastOffset, typConnection)
            InsertSalesForecastOffset = typConnection.dbcConnector.ExecTransaction(strSQL)
            If InsertSalesForecastOffset Then
                InsertSalesForecastOffset = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertSalesForecastOffset Then
                'If we are not successful rollback the transaction.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored exception after it has been reported, so a later
                ' GetErrorException call does not return it again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Values are appended as bare numbers with no quoting or parameters. For example, PeriodID 3,
    ''' ProductID 17, WarehouseID 2 and quantity -5 give a VALUES list of (  3, 17, 2, -5 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_SalesForecastOffset = ""
        Try
            With typSalesForecastOffset
                GetSQL_Insert_SalesForecastOffset = " INSERT INTO [SalesForecastOffset] "
                GetSQL_Insert_SalesForecastOffset &= " ( "
                GetSQL_Insert_SalesForecastOffset &= "  [PeriodID] "
                GetSQL_Insert_SalesForecastOffset &= ", [ProductID] "
                GetSQL_Insert_SalesForecastOffset &= ", [WarehouseID] "
                GetSQL_Insert_SalesForecastOffset &= ", [ForecastOffsetQty] "
                GetSQL_Insert_SalesForecastOffset &= " ) "
                GetSQL_Insert_SalesForecastOffset &= " VALUES "
                GetSQL_Insert_SalesForecastOffset &= " ( "
                GetSQL_Insert_SalesForecastOffset &= "  " & .PeriodID
                GetSQL_Insert_SalesForecastOffset &= ", " & .ProductID
                GetSQL_Insert_SalesForecastOffset &= ", " & .WarehouseID
                GetSQL_Insert_SalesForecastOffset &= ", " & .ForecastOffsetQty
                GetSQL_Insert_SalesForecastOffset &= " ) "
            End With
        Catch excError As Exception
            ' On failure the caller gets an EXEC LogCriticalError statement naming this method
            ' instead of an empty string, so executing it calls that procedure rather than sending
            ' blank SQL.
            GetSQL_Insert_SalesForecastOffset = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites all four non-key columns from the object and matches on ID; for example, ID 42
    ''' ends the statement with WHERE  [ID]  =  42.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_SalesForecastOffset = ""

        Try
            With typSalesForecastOffset
                GetSQL_Update_SalesForecastOffset = " UPDATE [SalesForecastOffset] "
                GetSQL_Update_SalesForecastOffset &= " SET "
                GetSQL_Update_SalesForecastOffset &= " [PeriodID] = " & .PeriodID
                GetSQL_Update_SalesForecastOffset &= ", [ProductID] = " & .ProductID
                GetSQL_Update_SalesForecastOffset &= ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_SalesForecastOffset &= ", [ForecastOffsetQty] = " & .ForecastOffsetQty

                GetSQL_Update_SalesForecastOffset &= " WHERE "
                GetSQL_Update_SalesForecastOffset &= " [ID] "
                GetSQL_Update_SalesForecastOffset &= " = "
                GetSQL_Update_SalesForecastOffset &= .ID

            End With
        Catch excError As Exception
            ' Same fallback as the insert builder: a LogCriticalError call replaces the UPDATE
            ' text.
            GetSQL_Update_SalesForecastOffset = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Only returns the DELETE text; no method in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_SalesForecastOffset = " DELETE [SalesForecastOffset] "
            GetSQL_Delete_SalesForecastOffset &= " WHERE "
            GetSQL_Delete_SalesForecastOffset &= " [ID] = " & typSalesForecastOffset.ID
        Catch excError As Exception
            GetSQL_Delete_SalesForecastOffset = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own WHERE or
    ''' ORDER BY keyword; the empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SalesForecastOffset(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_SalesForecastOffset = " SELECT "
            GetSQL_SalesForecastOffset &= "  [ID] "
            GetSQL_SalesForecastOffset &= ", [PeriodID] "
            GetSQL_SalesForecastOffset &= ", [ProductID] "
            GetSQL_SalesForecastOffset &= ", [WarehouseID] "
            GetSQL_SalesForecastOffset &= ", [ForecastOffsetQty] "
            GetSQL_SalesForecastOffset &= " FROM [SalesForecastOffset] "
            GetSQL_SalesForecastOffset &= sCondition
        Catch excError As Exception
            GetSQL_SalesForecastOffset = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds a WHERE clause on ID and hands it to the String overload; overload resolution picks
    ''' that one because the first argument is a String.
    ''' </summary>
    Public Shared Function GetSalesForecastOffset(ByVal lSalesForecastOffsetID As Long, ByVal typConnection As IConnectionVars) As cls_SalesForecastOffset
        GetSalesForecastOffset = New cls_SalesForecastOffset
        Try
            GetSalesForecastOffset = GetSalesForecastOffset(" WHERE [ID] = " & lSalesForecastOffsetID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first mapped row, or a fresh object when nothing matches; the result is not
    ''' preassigned, so an exception here leaves it Nothing.
    ''' </summary>
    Public Shared Function GetSalesForecastOffset(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SalesForecastOffset
        Try
            Dim strSQL As String = GetSQL_SalesForecastOffset(typConnection, sSearchClause)
            ' A DataSet that the connector reports as empty or in error yields an empty list,
            ' which falls through to the Else branch.
            Dim lstSalesForecastOffset As List(Of cls_SalesForecastOffset) = Populate_SalesForecastOffsetList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If lstSalesForecastOffset.Count > 0 Then
                GetSalesForecastOffset = lstSalesForecastOffset(0)
            Else
                GetSalesForecastOffset = New cls_SalesForecastOffset
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' The result is preassigned a new list, so callers get an empty list rather than Nothing if
    ''' building or fetching throws.
    ''' </summary>
    Public Shared Function GetSalesForecastOffsetList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_SalesForecastOffset)
        GetSalesForecastOffsetList = New List(Of cls_SalesForecastOffset)
        Try
            Dim strSQL As String = GetSQL_SalesForecastOffset(typConnection, sSearchClause)
            ' sSearchClause is passed unchanged into the SELECT, with the same rule as
            ' GetSQL_SalesForecastOffset: it must start with its own keyword.
            GetSalesForecastOffsetList = Populate_SalesForecastOffsetList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
