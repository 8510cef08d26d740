' Maps rows of the SupportActivityHistory table to cls_SupportActivityHistory objects and builds
' the SQL that writes them back. Reads go from GetSupportActivityHistory through
' GetSQL_SupportActivityHistory, which appends a caller-supplied clause, then the connector's
' GetDataSet, then Populate_SupportActivityHistory, which copies one row into a new object.
' Inserts and updates each run one generated statement inside a begin, execute, commit sequence on
' the shared typConnection.dbcConnector, and roll back if any step fails. Every method catches
' exceptions and passes them to typConnection.chlHandler.Err_Handler, then returns a default
' object, False or a fallback SQL string.
Option Strict On
Imports LANTAVIA.Entities, LANTAVIA.Interfaces, System.Reflection, LANTAVIA.Enums
Public Class clsSupportActivityHistory
#Region "Fill"
    ''' <summary>
    ''' Starts from a new object, so an empty dataset or a failure returns one holding only its
    ''' default values. iRow picks the row, and the default of 0 means the first row.
    ''' </summary>
    Public Shared Function Populate_SupportActivityHistory(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            ' The connector answers with a three-state value. ErrorReturned sends the connector's
            ' stored error to the handler, FALSE means there are rows to read, and TRUE means the
            ' dataset is empty and the object stays blank.
            Dim eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult <> TrueFalseErrorType.ErrorReturned Then
                If eResult = TrueFalseErrorType.FALSE Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        'Get all values
                        typSupportActivityHistory.ID = CType(.Item("ID"), Long)
                        typSupportActivityHistory.SupportNoteID = CType(.Item("SupportNoteID"), Long)
                        ' A NULL date is skipped, leaving the property at whatever value the new
                        ' object started with.
                        If Not IsDBNull(.Item("StartDate")) Then typSupportActivityHistory.StartDate = CType(.Item("StartDate"), Date)
                        If Not IsDBNull(.Item("EndDate")) Then typSupportActivityHistory.EndDate = CType(.Item("EndDate"), Date)
                        typSupportActivityHistory.StatusChangedByID = CType(.Item("StatusChangedByID"), Long)
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The object is returned on every path, so callers cannot tell a missing row from a failed
        ' read by the return value alone.
        Return typSupportActivityHistory
    End Function
#End Region
#Region "Save"
    ''' <summary>
    ''' The return value follows each step in turn. A failed execute skips the commit, a failed
    ''' commit also yields False, and either case leads to the rollback below.
    ''' </summary>
    Public Shared Function UpdateSupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As IConnectionVars) As Boolean
        UpdateSupportActivityHistory = False
        Try
            Dim sSQL As String = ""
            'Start transaction
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_SupportActivityHistory(typSupportActivityHistory, typConnection)
            UpdateSupportActivityHistory = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateSupportActivityHistory = True Then
                UpdateSupportActivityHistory = typConnection.dbcConnector.CommitTransaction
            End If
            'Error ? Exit!
            If UpdateSupportActivityHistory = False Then
                ' Rolls back before reporting, so the connector's error is read after the
                ' transaction is closed.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception at any point after BeginTransaction also ends in a rollback.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same begin, execute, commit and rollback order as UpdateSupportActivityHistory.
    ''' </summary>
    Public Shared Function InsertSupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As IConnectionVars) As Boolean
        InsertSupportActivityHistory = False
        Try
            Dim sSQL As String = ""
            'Start transaction
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_SupportActivityHistory(typSupportActivityHistory, typConnection)
            InsertSupportActivityHistory = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertSupportActivityHistory = True Then
                InsertSupportActivityHistory = typConnection.dbcConnector.CommitTransaction
            End If
            'Error ? Exit!
            If InsertSupportActivityHistory = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported, so a later
                ' GetErrorException does not return this one again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Delete"
#End Region
#Region "SQL"
    ''' <summary>
    ''' ID is left out of the column list. Values are joined straight into the text, with the IDs in
    ''' their string form and the dates formatted by Date2SQL. For example, SupportNoteID 12 and
    ''' StatusChangedByID 3 give a VALUES list of 12, the two formatted dates, and 3.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_SupportActivityHistory = ""
        Try
            With typSupportActivityHistory
                GetSQL_Insert_SupportActivityHistory = " INSERT INTO [SupportActivityHistory] "
                GetSQL_Insert_SupportActivityHistory += " ( "
                GetSQL_Insert_SupportActivityHistory += "  [SupportNoteID] "
                GetSQL_Insert_SupportActivityHistory += ", [StartDate] "
                GetSQL_Insert_SupportActivityHistory += ", [EndDate] "
                GetSQL_Insert_SupportActivityHistory += ", [StatusChangedByID] "
                GetSQL_Insert_SupportActivityHistory += " ) "
                GetSQL_Insert_SupportActivityHistory += " VALUES "
                GetSQL_Insert_SupportActivityHistory += " ( "
                GetSQL_Insert_SupportActivityHistory += "  " & .SupportNoteID
                GetSQL_Insert_SupportActivityHistory += ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Insert_SupportActivityHistory += ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Insert_SupportActivityHistory += ", " & .StatusChangedByID
                GetSQL_Insert_SupportActivityHistory += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller still gets an executable statement, which calls
            ' LogCriticalError with this method's name.
            GetSQL_Insert_SupportActivityHistory = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every column except ID for the single row whose ID matches. For example, ID 42 ends
    ''' the text with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_SupportActivityHistory = ""
        Try
            With typSupportActivityHistory
                GetSQL_Update_SupportActivityHistory = " UPDATE [SupportActivityHistory] "
                GetSQL_Update_SupportActivityHistory += " SET "
                GetSQL_Update_SupportActivityHistory += "  [SupportNoteID] = " & .SupportNoteID
                GetSQL_Update_SupportActivityHistory += ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Update_SupportActivityHistory += ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Update_SupportActivityHistory += ", [StatusChangedByID] = " & .StatusChangedByID
                GetSQL_Update_SupportActivityHistory += " WHERE "
                GetSQL_Update_SupportActivityHistory += " [ID] "
                GetSQL_Update_SupportActivityHistory += " = "
                ' A new object whose ID was never filled would match only a row with that default
                ' ID.
                GetSQL_Update_SupportActivityHistory += CStr(.ID)
            End With
        Catch ex As Exception
            GetSQL_Update_SupportActivityHistory = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetSQL_Delete_SupportActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_SupportActivityHistory = ""
        Try
            ' The statement targets a single row by its ID, and T-SQL allows DELETE without FROM.
            GetSQL_Delete_SupportActivityHistory = " DELETE [SupportActivityHistory] "
            GetSQL_Delete_SupportActivityHistory += " WHERE "
            GetSQL_Delete_SupportActivityHistory += " [ID] = " & typSupportActivityHistory.ID
        Catch ex As Exception
            GetSQL_Delete_SupportActivityHistory = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' sCondition is appended exactly as given, so it must carry its own keyword and leading space,
    ''' such as " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SupportActivityHistory(ByVal typConnection As IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_SupportActivityHistory = ""
        Try
            GetSQL_SupportActivityHistory += " SELECT "
            GetSQL_SupportActivityHistory += "  [ID] "
            GetSQL_SupportActivityHistory += ", [SupportNoteID] "
            GetSQL_SupportActivityHistory += ", [StartDate] "
            GetSQL_SupportActivityHistory += ", [EndDate] "
            GetSQL_SupportActivityHistory += ", [StatusChangedByID] "
            GetSQL_SupportActivityHistory += " FROM [SupportActivityHistory] "
            ' The caller's text goes straight into the SQL and is not checked here.
            GetSQL_SupportActivityHistory += sCondition
        Catch ex As Exception
            GetSQL_SupportActivityHistory = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Array"
#End Region
    ''' <summary>
    ''' Turns the ID into a WHERE clause, so ID 5 becomes " WHERE [ID] = 5", and hands it to the
    ''' string overload.
    ''' </summary>
    Public Shared Function GetSupportActivityHistory(ByVal lSupportActivityHistoryID As Long, ByVal typConnection As IConnectionVars) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            typSupportActivityHistory = GetSupportActivityHistory(" WHERE [ID] = " & lSupportActivityHistoryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportActivityHistory
    End Function
    ''' <summary>
    ''' Only row 0 of the result is read. Further matches are ignored, and no match returns a blank
    ''' object through Populate_SupportActivityHistory's empty check.
    ''' </summary>
    Public Shared Function GetSupportActivityHistory(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SupportActivityHistory
        Dim typSupportActivityHistory As New cls_SupportActivityHistory
        Try
            Dim sSQL As String = ""
            'execute statement
            sSQL = GetSQL_SupportActivityHistory(typConnection, sSearchClause)
            'Get data
            typSupportActivityHistory = Populate_SupportActivityHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportActivityHistory
    End Function
End Class
