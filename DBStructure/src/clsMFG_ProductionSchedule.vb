' Builds and maintains production schedule rows in the MFG_ProductionSchedule table. Shared
' helpers build the SELECT, INSERT, UPDATE and DELETE text, and map result DataSets into lists of
' cls_MFG_ProductionSchedule. Generate_ProductionSchedule walks the active production lines and
' loads each line's calendar days and ordered cycle variants. It fills every available day's free
' capacity with units and inserts each row inside one transaction, which it rolls back if any
' variant is left unscheduled. Update_ProductionSchedule re-sequences the rows of an edited
' DataView onto one line's calendar and runs a single batch of cancellations, inserts and updates.
' Both share the per-line fields and the date, VIN and run-number helpers, and report progress by
' raising NumRecordsAffected once and then RecordProcessed.
Imports System.ComponentModel
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters
Imports Multilingual

Public Class clsMFG_ProductionSchedule
#Region " Events "
    ''' <summary>
    ''' Raised once near the start of Generate_ProductionSchedule and Update_ProductionSchedule,
    ''' carrying the total number of progress units; listeners size a progress display from it and
    ''' then count RecordProcessed events against it. Every raise in this class passes Nothing as
    ''' sender.
    ''' </summary>
    Public Event NumRecordsAffected(sender As Object, e As ProductionScheduleProgress)
    ''' <summary>
    ''' Event payload holding only the progress total; the value is set in the constructor and
    ''' exposed read-only.
    ''' </summary>
    Public Class ProductionScheduleProgress
        Inherits EventArgs

        Private _iNumRecords As Integer

        Public ReadOnly Property NumRecords() As Integer
            Get
                Return _iNumRecords
            End Get
        End Property

        Public Sub New(iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class
    ''' <summary>
    ''' Generate_ProductionSchedule raises this once for each production line it finishes and once
    ''' more at the end, while Update_ProductionSchedule raises it only once, after its batch has
    ''' run.
    ''' </summary>
    Public Event RecordProcessed(sender As Object, e As System.EventArgs)
#End Region

#Region " Member Constants "
    ''' <summary>
    ''' Progress total last announced through NumRecordsAffected; each scheduling call recomputes
    ''' it, so it only describes the current run.
    ''' </summary>
    Private _iProgressTotal As Integer = 0
    ''' <summary>
    ''' Date from which the current line's calendar is loaded. Generate sets it per line with the
    ''' time of day stripped; Update takes it from the first view row's OnLineDate as stored.
    ''' </summary>
    Private _dteProductionLineStartDate As Date
    ''' <summary>
    ''' Default daily stages of the current line. It is copied onto calendar days whose own
    ''' DefaultDailyStages is zero or less, through CInt, which rounds halves to even (7.5 becomes
    ''' 8, 6.5 becomes 6). Generate refuses to schedule a line while this is zero or less.
    ''' </summary>
    Private _dProductionLineDefaultDailyStages As Decimal
#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Production line currently being scheduled: overwritten for each line row in Generate, and
    ''' taken from the first sorted view row in Update.
    ''' </summary>
    Private _lProductionLineID As Long = 0
#End Region

#Region "Properties"

#End Region


#Region " Public Methods "

#Region " DB Calls "

    ''' <summary>
    ''' Maps every row of the first table into a new schedule object, in the row order the query
    ''' returned. An empty dataset, a connector error or an exception all yield the list built so
    ''' far, which is empty in the first two cases; errors are only logged.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionScheduleList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_MFG_ProductionSchedule)
        Dim lstSchedule As New List(Of cls_MFG_ProductionSchedule)
        Try
            ' DatasetIsEmpty is three-valued: False means rows exist, Err means the connector
            ' stored an exception, and True (no rows) falls through to return the empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typSchedule As New cls_MFG_ProductionSchedule
                        typSchedule.ID = drwRow("ID")
                        ' Nullable date columns are copied only when present, so a NULL leaves the
                        ' property at whatever value a new cls_MFG_ProductionSchedule holds.
                        If IsDBNull(drwRow("ScheduleDate")) = False Then typSchedule.ScheduleDate = drwRow("ScheduleDate")
                        typSchedule.VIN = drwRow("VIN").ToString
                        typSchedule.ProductID = drwRow("ProductID")
                        typSchedule.BOMID = drwRow("BOMID")
                        typSchedule.RunNumber = drwRow("RunNumber").ToString
                        If IsDBNull(drwRow("OnLineDate")) = False Then typSchedule.OnLineDate = drwRow("OnLineDate")

                        If IsDBNull(drwRow("OffLineDate")) = False Then typSchedule.OffLineDate = drwRow("OffLineDate")
                        typSchedule.OnLineSequence = drwRow("OnLineSequence")
                        typSchedule.AssemblyOrder = drwRow("AssemblyOrder")
                        typSchedule.ProductionLineID = drwRow("ProductionLineID")
                        typSchedule.StatusID = drwRow("StatusID")
                        typSchedule.SalesOrderID = drwRow("SalesOrderID")
                        typSchedule.IsRecalculateDates = drwRow("IsRecalculateDates")
                        typSchedule.IsCancelled = drwRow("IsCancelled")
                        typSchedule.ProductionLineCycleVariantID = drwRow("ProductionLineCycleVariantID")
                        lstSchedule.Add(typSchedule)
                    Next
                Case TrueFalseErrorType.Err
                    ' On Err, the exception kept by the connector is logged, because no exception
                    ' was thrown here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstSchedule
    End Function


    ''' <summary>
    ''' Saves one existing row in its own transaction: begin, execute the UPDATE built by
    ''' GetSQL_Update_MFG_ProductionSchedule, then commit. Returns True only when both execute and
    ''' commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionSchedule(typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As Boolean
        UpdateMFG_ProductionSchedule = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            'Update Code
            Dim sSQL As String = GetSQL_Update_MFG_ProductionSchedule(typMFG_ProductionSchedule, typConnection)
            ' The function's return variable doubles as the step status, so the commit only runs
            ' after a successful execute, and the commit's own result becomes the final answer.
            UpdateMFG_ProductionSchedule = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateMFG_ProductionSchedule = True Then
                UpdateMFG_ProductionSchedule = typConnection.dbcConnector.CommitTransaction()
            End If
            ' One check covers both a failed execute and a failed commit: either way the
            ' transaction is rolled back and the connector's stored error is logged.
            If UpdateMFG_ProductionSchedule = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            ' An exception thrown anywhere after BeginTransaction also rolls back, and the
            ' function keeps returning False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row in its own transaction using the same begin, execute, commit pattern as the
    ''' update.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionSchedule(typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As Boolean
        InsertMFG_ProductionSchedule = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionSchedule(typMFG_ProductionSchedule, typConnection)
            InsertMFG_ProductionSchedule = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertMFG_ProductionSchedule = True Then
                InsertMFG_ProductionSchedule = typConnection.dbcConnector.CommitTransaction()
            End If
            If InsertMFG_ProductionSchedule = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' After logging, the connector's stored error is cleared so that later checks of
                ' GetErrorException on the same connection do not pick up this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT text. The column list and the VALUES list must stay in the same order,
    ''' because values are matched by position. Dates and strings pass through Date2SQL and Str2SQL,
    ''' while numeric and flag properties are concatenated as they are. ID is not in the column
    ''' list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionSchedule(typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As String
        GetSQL_Insert_MFG_ProductionSchedule = ""
        Try
            With typMFG_ProductionSchedule
                GetSQL_Insert_MFG_ProductionSchedule = " INSERT INTO [MFG_ProductionSchedule] "
                GetSQL_Insert_MFG_ProductionSchedule &= " ( "
                GetSQL_Insert_MFG_ProductionSchedule &= "  [ScheduleDate] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [VIN] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [ProductID] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [BOMID] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [RunNumber] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [OnLineDate] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [OffLineDate] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [OnLineSequence] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [AssemblyOrder] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [ProductionLineID] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [StatusID] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [SalesOrderID] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [IsRecalculateDates] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [IsCancelled] "
                GetSQL_Insert_MFG_ProductionSchedule &= ", [ProductionLineCycleVariantID] "
                GetSQL_Insert_MFG_ProductionSchedule &= " ) "
                GetSQL_Insert_MFG_ProductionSchedule &= " VALUES "
                GetSQL_Insert_MFG_ProductionSchedule &= " ( "
                ' The values follow the column order above one for one: ScheduleDate first,
                ' ProductionLineCycleVariantID last.
                GetSQL_Insert_MFG_ProductionSchedule &= "  " & typConnection.dbcConnector.Date2SQL(.ScheduleDate)
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & typConnection.dbcConnector.Str2SQL(.VIN)
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .ProductID
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .BOMID
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & typConnection.dbcConnector.Str2SQL(.RunNumber)
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & typConnection.dbcConnector.Date2SQL(.OnLineDate)
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & typConnection.dbcConnector.Date2SQL(.OffLineDate)
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .OnLineSequence
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .AssemblyOrder
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .ProductionLineID
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .StatusID
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .SalesOrderID
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .IsRecalculateDates
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .IsCancelled
                GetSQL_Insert_MFG_ProductionSchedule &= ", " & .ProductionLineCycleVariantID
                GetSQL_Insert_MFG_ProductionSchedule &= " ) "
            End With
        Catch ex As Exception
            ' If building the text throws, the result becomes a call to a LogCriticalError
            ' procedure naming this method, so a caller that executes it runs that call instead of
            ' a half-built INSERT.
            GetSQL_Insert_MFG_ProductionSchedule = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every mapped column from the object and targets a single row
    ''' by its ID; the object's ID itself is never changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionSchedule(typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As String
        GetSQL_Update_MFG_ProductionSchedule = ""
        Try
            With typMFG_ProductionSchedule
                GetSQL_Update_MFG_ProductionSchedule = " UPDATE [MFG_ProductionSchedule] "
                GetSQL_Update_MFG_ProductionSchedule &= " SET "
                GetSQL_Update_MFG_ProductionSchedule &= "  [ScheduleDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleDate)
                GetSQL_Update_MFG_ProductionSchedule &= ", [VIN] = " & typConnection.dbcConnector.Str2SQL(.VIN)
                GetSQL_Update_MFG_ProductionSchedule &= ", [ProductID] = " & .ProductID
                GetSQL_Update_MFG_ProductionSchedule &= ", [BOMID] = " & .BOMID
                GetSQL_Update_MFG_ProductionSchedule &= ", [RunNumber] = " & typConnection.dbcConnector.Str2SQL(.RunNumber)
                GetSQL_Update_MFG_ProductionSchedule &= ", [OnLineDate] = " & typConnection.dbcConnector.Date2SQL(.OnLineDate)
                GetSQL_Update_MFG_ProductionSchedule &= ", [OffLineDate] = " & typConnection.dbcConnector.Date2SQL(.OffLineDate)
                GetSQL_Update_MFG_ProductionSchedule &= ", [OnLineSequence] = " & .OnLineSequence
                GetSQL_Update_MFG_ProductionSchedule &= ", [AssemblyOrder] = " & .AssemblyOrder
                GetSQL_Update_MFG_ProductionSchedule &= ", [ProductionLineID] = " & .ProductionLineID
                GetSQL_Update_MFG_ProductionSchedule &= ", [StatusID] = " & .StatusID
                GetSQL_Update_MFG_ProductionSchedule &= ", [SalesOrderID] = " & .SalesOrderID
                GetSQL_Update_MFG_ProductionSchedule &= ", [IsRecalculateDates] = " & .IsRecalculateDates
                GetSQL_Update_MFG_ProductionSchedule &= ", [IsCancelled] = " & .IsCancelled
                GetSQL_Update_MFG_ProductionSchedule &= ", [ProductionLineCycleVariantID] = " & .ProductionLineCycleVariantID
                GetSQL_Update_MFG_ProductionSchedule &= " WHERE "
                GetSQL_Update_MFG_ProductionSchedule &= " [ID] "
                GetSQL_Update_MFG_ProductionSchedule &= " = "
                GetSQL_Update_MFG_ProductionSchedule &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_MFG_ProductionSchedule = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only by the object's ID; no other property is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionSchedule(typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As String
        GetSQL_Delete_MFG_ProductionSchedule = ""
        Try
            GetSQL_Delete_MFG_ProductionSchedule = " DELETE [MFG_ProductionSchedule] "
            GetSQL_Delete_MFG_ProductionSchedule &= " WHERE "
            GetSQL_Delete_MFG_ProductionSchedule &= " [ID] = " & typMFG_ProductionSchedule.ID
        Catch ex As Exception
            GetSQL_Delete_MFG_ProductionSchedule = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT behind every read in this class. sCondition is appended verbatim after the
    ''' FROM clause, so it must begin with its own space and keyword (for example " WHERE [ID] =
    ''' 5"); an empty condition selects every row. The column names must match those read by
    ''' Populate_MFG_ProductionScheduleList.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionSchedule(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_ProductionSchedule = ""
        Try
            GetSQL_MFG_ProductionSchedule = " SELECT "
            GetSQL_MFG_ProductionSchedule &= "  [ID] "
            GetSQL_MFG_ProductionSchedule &= ", [ScheduleDate] "
            GetSQL_MFG_ProductionSchedule &= ", [VIN] "
            GetSQL_MFG_ProductionSchedule &= ", [ProductID] "
            GetSQL_MFG_ProductionSchedule &= ", [BOMID] "
            GetSQL_MFG_ProductionSchedule &= ", [RunNumber] "
            GetSQL_MFG_ProductionSchedule &= ", [OnLineDate] "
            GetSQL_MFG_ProductionSchedule &= ", [OffLineDate] "
            GetSQL_MFG_ProductionSchedule &= ", [OnLineSequence] "
            GetSQL_MFG_ProductionSchedule &= ", [AssemblyOrder] "
            GetSQL_MFG_ProductionSchedule &= ", [ProductionLineID] "
            GetSQL_MFG_ProductionSchedule &= ", [StatusID] "
            GetSQL_MFG_ProductionSchedule &= ", [SalesOrderID] "
            GetSQL_MFG_ProductionSchedule &= ", [IsRecalculateDates] "
            GetSQL_MFG_ProductionSchedule &= ", [IsCancelled] "
            GetSQL_MFG_ProductionSchedule &= ", [ProductionLineCycleVariantID] "
            GetSQL_MFG_ProductionSchedule &= " FROM [MFG_ProductionSchedule] "
            GetSQL_MFG_ProductionSchedule &= sCondition

        Catch ex As Exception
            GetSQL_MFG_ProductionSchedule = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by ID by delegating to the search-clause overload with " WHERE [ID] = n".
    ''' </summary>
    Public Shared Function GetMFG_ProductionSchedule(lMFG_ProductionScheduleID As Long, typConnection As IConnectionVars) As cls_MFG_ProductionSchedule
        GetMFG_ProductionSchedule = New cls_MFG_ProductionSchedule
        Try
            GetMFG_ProductionSchedule = GetMFG_ProductionSchedule(" WHERE [ID] = " & lMFG_ProductionScheduleID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new empty object when nothing matches. Without an ORDER
    ''' BY in sSearchClause, which row comes first is whatever order the database returns.
    ''' </summary>
    Public Shared Function GetMFG_ProductionSchedule(sSearchClause As String, typConnection As IConnectionVars) As cls_MFG_ProductionSchedule
        Dim lstSchedule As New List(Of cls_MFG_ProductionSchedule)
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection, sSearchClause)
            lstSchedule = Populate_MFG_ProductionScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstSchedule.Count > 0 Then
                Return lstSchedule(0)
            Else
                Return New cls_MFG_ProductionSchedule
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Same query path as the single-row lookup but returns every match. Failures return the empty
    ''' list created at the start.
    ''' </summary>
    Public Shared Function GetMFG_ProductionScheduleList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_MFG_ProductionSchedule)
        Dim lstSchedule As New List(Of cls_MFG_ProductionSchedule)
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection, sSearchClause)
            lstSchedule = Populate_MFG_ProductionScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstSchedule
    End Function


    ''' <summary>
    ''' Reports whether a non-cancelled row already uses the VIN given in sCode. lExceptID lets an
    ''' edit exclude its own row ID so it does not count itself.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionSchedule(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        IsExist_MFG_ProductionSchedule = False
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection,
            " WHERE [VIN] = " & typConnection.dbcConnector.Str2SQL(sCode) &
            " AND [ID] <> " & lExceptID &
            " AND IsCancelled = 0 "
            )
            Dim dtsProcess As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The mapping is inverted: a non-empty result (False from DatasetIsEmpty) means the
            ' VIN exists. A connector error reports False after logging.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProcess)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function


    ''' <summary>
    ''' Creates new schedule rows for one production line, or for all active lines when
    ''' lProductionLineID is 0. The optional start date overrides the per-line continuation date.
    ''' All inserts and the per-line processed-date updates share one transaction, which is
    ''' committed only if every line succeeds and no cycle variant is left unscheduled.
    ''' </summary>
    Public Function Generate_ProductionSchedule(typConnection As IConnectionVars, lProductionLineID As Long, Optional ByVal dteSchedulingStartDate As Date = Nothing) As Boolean
        Generate_ProductionSchedule = False
        Try

            Dim sSQL As String
            Dim dtsStartDate As DataSet
            Dim dtbCycleVariant As DataTable = Nothing
            Dim dtvCycleVariant As New DataView
            Dim dtsProductionLine As DataSet
            Dim typCalendar As New cls_MFG_ProductionLineCalendar
            Dim typSchedule As cls_MFG_ProductionSchedule
            Dim iRowIndex As Integer = 0
            Dim iDayRow As Integer = -1
            Dim sVariantName As String = ""
            Dim iOnLineSequence As Integer = 0
            Dim iAssemblyOrder As Integer = 0
            Dim lVariantLine As Long = 0
            Dim lVariantLineThis As Long
            Dim dteRunNumberDate As Date = Date.Now
            Dim sProcessed As String = ""
            Dim lVariantStatus As Long = 0
            ' Status given to every generated row: the ID of the MFG_PRODUCTION_STAGE parameter
            ' flagged with FlagField1 = 1.
            lVariantStatus = ManageParameters.clsParam.GetParam(" WHERE Param.Param = 'MFG_PRODUCTION_STAGE' And FlagField1 = 1", typConnection.chlHandler).ID

            ' Active production lines come from the Param table and are processed in CODE order. A
            ' positive lProductionLineID narrows the query to that one line.
            sSQL = "select * from Param where Param.Param = 'MFG_PRODUCTION_LINE' and Active = 1 "
            If lProductionLineID > 0 Then
                sSQL = sSQL & " AND ID = " & lProductionLineID
            End If
            sSQL &= " Order By CODE "
            dtsProductionLine = typConnection.dbcConnector.GetDataSet(sSQL)


            ' One progress unit per production line, plus one at the end.
            _iProgressTotal = dtsProductionLine.Tables(0).Rows.Count + 1
            ' Example: three active lines give a total of 4, one unit per line plus the final
            ' RecordProcessed raised after commit or rollback.
            RaiseEvent NumRecordsAffected(Nothing, New ProductionScheduleProgress(_iProgressTotal))

            ' The transaction opens after the read-only queries and before any write, so every
            ' ExecTransaction below joins it and a rollback undoes all of them together.
            If typConnection.dbcConnector.BeginTransaction = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Return False
            End If
            ' Preset to True so that a run with no lines to process reaches the commit with a
            ' success result.
            Generate_ProductionSchedule = True

            'Load Cycle and Variant Data from the View into a Table
            'This allows us to add a column to reflect the previous Quantity of scheduled variants and also update this qty column
            For Each drwProductionLine As DataRow In dtsProductionLine.Tables(0).Rows
                ' Per-line state lives in instance fields, so they always describe the line
                ' currently in the loop.
                _lProductionLineID = drwProductionLine("ID")

                'Get this production line Last Schedule date 
                If dteSchedulingStartDate.Year > 1 Then
                    _dteProductionLineStartDate = dteSchedulingStartDate.Date
                Else
                    ' Otherwise scheduling resumes from the latest OnLineDate of the line's
                    ' non-cancelled rows; isnull falls back to the current date when the line has
                    ' none. That last date is itself included in the calendar, and only capacity
                    ' still free on each day is used below.
                    sSQL = " select isnull(MAX(OnLineDate), GETDATE()) as StartDate from MFG_ProductionSchedule where ProductionLineID = " & _lProductionLineID & " AND IsCancelled = 0 "
                    dtsStartDate = typConnection.dbcConnector.GetDataSet(sSQL)
                    _dteProductionLineStartDate = dtsStartDate.Tables(0).Rows(0).Item("StartDate")
                    _dteProductionLineStartDate = _dteProductionLineStartDate.Date
                End If

                ' Looked up for each line before the calendar and variants are loaded; it is
                ' validated only after both of those succeed.
                _dProductionLineDefaultDailyStages = clsMFGProductionLineCalendar.Get_DefaultDailyStages(_lProductionLineID, typConnection)


                'Get the calendar days for this production line starting from the last production schedule date
                typCalendar = New cls_MFG_ProductionLineCalendar
                typCalendar.PeriodStartDate = _dteProductionLineStartDate
                ' The calendar is requested with bWithScheduledQty True, and the day loop below
                ' then fills only the capacity beyond each day's _ScheduledQty.
                Generate_ProductionSchedule = GetCalendarDays(typCalendar, _lProductionLineID, True, typConnection)
                If Generate_ProductionSchedule = False Then
                    ' The same rule holds for each of the three checks in this loop. When a single
                    ' line was requested, a message is shown and the whole run fails. When all
                    ' lines are being processed, the line is skipped, and the result is reset to
                    ' True so the skip does not fail the run.
                    If lProductionLineID <> 0 Then
                        typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_1", vbExclamation, drwProductionLine("Code"), Format(_dteProductionLineStartDate, "dd/MM/yy"))
                        Generate_ProductionSchedule = False
                        Exit For
                    End If
                    Generate_ProductionSchedule = True
                    Continue For
                End If

                'get the cycle variants for the line
                sSQL = GetSQL_CycleVariantsForProductionSchedule(typConnection, _lProductionLineID)
                dtbCycleVariant = typConnection.dbcConnector.GetDataTable(sSQL)
                If dtbCycleVariant.Rows.Count <= 0 Then
                    If lProductionLineID <> 0 Then
                        typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_2", vbExclamation, drwProductionLine("Code"))
                        Generate_ProductionSchedule = False
                        Exit For
                    End If
                    Continue For
                End If


                'Check that the Default Daily Stages are set for the line 
                'These are set in the New Param ProductionLineCalendarYears screen
                If _dProductionLineDefaultDailyStages <= 0 Then
                    If lProductionLineID <> 0 Then
                        typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_3", vbExclamation, drwProductionLine("Code"))
                        Generate_ProductionSchedule = False
                        Exit For
                    End If
                    Continue For
                End If


                'reset
                iDayRow = -1
                iRowIndex = 0
                sVariantName = ""

                lVariantLine = 0
                iOnLineSequence = -1
                iAssemblyOrder = 0

                Dim typDay As cls_MFG_ProductionLineDay
                ' Days are visited in list order, and iDayRow tracks the index of the current day
                ' so GetSchedule_OffLineDate can look ahead from it.
                For Each typDay In typCalendar._Day 'Loop Through all the calendar days
                    iDayRow += 1
                    ' A day takes new units only when it has capacity left (DefaultDailyQty above
                    ' _ScheduledQty) and its UnAvailableStatusID is zero or less.
                    If typDay.DefaultDailyQty > typDay._ScheduledQty AndAlso typDay.UnAvailableStatusID <= 0 Then

                        ' Once every variant row has been consumed, the remaining calendar days
                        ' are not needed.
                        If iRowIndex >= dtbCycleVariant.Rows.Count Then   'reached end of variant list
                            Exit For
                        End If

                        'DefaultDailyStages is 0 so there should be a change so should set it to the default once adjustment done


                        If typDay.DefaultDailyStages <= 0 Then
                            typDay.DefaultDailyStages = CInt(_dProductionLineDefaultDailyStages)
                        End If


                        ' Each pass either places one unit in the day's next free slot or moves on
                        ' to the next variant row.
                        Do While typDay._ScheduledQty < typDay.DefaultDailyQty
                            'if we get here then there is an available slot


                            With dtbCycleVariant.Rows(iRowIndex) 'Read the new variant from the Table

                                ' A variant row whose in-memory _ScheduledQty has reached its
                                ' VariantQty is finished. Moving to the next row uses no slot, and
                                ' when no rows remain the loop exits, after which the next
                                ' eligible day stops the day loop at the check above.
                                If .Item("_ScheduledQty") >= .Item("VariantQty") Then
                                    iRowIndex = iRowIndex + 1
                                    If iRowIndex >= dtbCycleVariant.Rows.Count Then
                                        Exit Do
                                    End If
                                Else
                                    ' Each new unit starts with ID 0. ScheduleDate is the single
                                    ' timestamp taken when the run began, so every row inserted by
                                    ' one run shares it.
                                    typSchedule = New cls_MFG_ProductionSchedule
                                    With typSchedule
                                        .ID = 0
                                        .OnLineDate = typDay.DayDate
                                        .ProductionLineID = _lProductionLineID
                                        .ProductID = dtbCycleVariant.Rows(iRowIndex)("ProductID")
                                        .BOMID = dtbCycleVariant.Rows(iRowIndex)("BOMID")
                                        .ScheduleDate = dteRunNumberDate
                                        .StatusID = lVariantStatus
                                        .ProductionLineCycleVariantID = dtbCycleVariant.Rows(iRowIndex)("ProductionLineCycleVariantID")

                                        ' The unit takes the next slot on its day: with 2 units
                                        ' already on the day, this unit's OnLineSequence is 3.
                                        iOnLineSequence = typDay._ScheduledQty + 1
                                        .OnLineSequence = iOnLineSequence

                                        ' Exit For inside this Do loop leaves the day loop, and
                                        ' the check after that loop then leaves the production
                                        ' line loop, so any failure here ends the run with a
                                        ' rollback.
                                        Generate_ProductionSchedule = GetSchedule_OffLineDate(typSchedule, typCalendar._Day, iDayRow, iOnLineSequence, typConnection)
                                        If Generate_ProductionSchedule = False Then Exit For

                                        ' The VIN counter update is issued through the open
                                        ' transaction (bWithinTxn True), so a rollback also undoes
                                        ' it.
                                        Generate_ProductionSchedule = GetSchedule_VIN(typSchedule, typConnection, True)
                                        If Generate_ProductionSchedule = False Then Exit For

                                        .RunNumber = sVariantName
                                        lVariantLineThis = Val(dtbCycleVariant.Rows(iRowIndex)("ProductLineCycleLineID"))
                                        If lVariantLine <> lVariantLineThis Or sVariantName.Trim = "" Then
                                            GetSchedule_RunNumber(typSchedule, typConnection)
                                            sVariantName = typSchedule.RunNumber
                                            iAssemblyOrder = 0
                                            lVariantLine = lVariantLineThis
                                        End If
                                        iAssemblyOrder = iAssemblyOrder + 1
                                        .AssemblyOrder = iAssemblyOrder

                                        ' Each row is inserted immediately within the transaction,
                                        ' and the day and variant counters advance only after that
                                        ' insert succeeds.
                                        sProcessed = GetSQL_Insert_MFG_ProductionSchedule(typSchedule, typConnection) & vbNewLine
                                        Generate_ProductionSchedule = typConnection.dbcConnector.ExecTransaction(sProcessed)
                                        If Generate_ProductionSchedule = False Then Exit For

                                        typDay._ScheduledQty += 1
                                        ' _ScheduledQty is a column added by the variants query
                                        ' and starts at 0 for every row; it exists only in this
                                        ' in-memory table and counts the units placed for that
                                        ' variant.
                                        dtbCycleVariant.Rows(iRowIndex)("_ScheduledQty") += 1
                                    End With
                                End If

                            End With
                        Loop

                        If Generate_ProductionSchedule = False Then
                            Exit For
                        End If

                    End If

                Next

                If Generate_ProductionSchedule = False Then Exit For

                'Update the Processed Date for this Production Line
                sProcessed = GetSQL_ProductionLineProcessed(_lProductionLineID, dteRunNumberDate, typConnection) & vbNewLine
                Generate_ProductionSchedule = typConnection.dbcConnector.ExecTransaction(sProcessed)
                If Generate_ProductionSchedule = False Then Exit For
                ' One progress unit per finished line; skipped lines raise none.
                RaiseEvent RecordProcessed(Nothing, New EventArgs) 'Get the progress to add 1 to the value 

            Next

            ' Checks the variants table and index left by the last line loaded. Example: with 3
            ' variant rows, stopping at index 1 means rows 1 and 2 were never reached; stopping at
            ' index 2 with _ScheduledQty 4 against a VariantQty of 5 means that row was only
            ' partly placed. Either case shows a message and rolls everything back. An index of 3
            ' passes the check.
            If Generate_ProductionSchedule = True AndAlso dtbCycleVariant IsNot Nothing AndAlso (iRowIndex < dtbCycleVariant.Rows.Count - 1 OrElse (iRowIndex = dtbCycleVariant.Rows.Count - 1 AndAlso dtbCycleVariant.Rows(iRowIndex)("_ScheduledQty") < dtbCycleVariant.Rows(iRowIndex)("VariantQty"))) Then
                'We have Cycles-Variants available that were not all scheduled in the available period
                'Abort Changes and rollback
                typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_4", vbExclamation)
                Generate_ProductionSchedule = False
            End If

            ' Commit runs only when every step succeeded, and its own result becomes the return
            ' value.
            If Generate_ProductionSchedule = True Then
                Generate_ProductionSchedule = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Every failure path reaches this rollback. The connector error is logged only when
            ' one was stored, because the user-facing failures above have already shown their own
            ' messages.
            If Generate_ProductionSchedule = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                End If
            End If
            ' This final tick is raised after commit or rollback alike. It is skipped only when an
            ' exception jumps to the Catch.
            RaiseEvent RecordProcessed(Nothing, New EventArgs)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Re-sequences the rows of an edited DataView, sorted by RowNumber, onto one production line's
    ''' calendar. Rows with ID 0 become inserts, other rows become updates, and lDeletedIDs are
    ''' cancelled. All the SQL is collected into one string and run with a single ExecSQL at the
    ''' end. The computed dates, VINs, run numbers and sequences are also written back into the
    ''' view, which is why it is passed ByRef.
    ''' </summary>
    Public Function Update_ProductionSchedule(typConnection As IConnectionVars, ByRef dtvDataView As DataView, Optional lDeletedIDs() As Long = Nothing) As Boolean
        Try
            Dim iRowIndex As Integer = -1
            Dim iVariantSQ As Integer = 0
            Dim sVariantName As String = ""
            Dim typSchedule As New cls_MFG_ProductionSchedule
            Dim typCalendar As New cls_MFG_ProductionLineCalendar
            Dim iDayRow As Integer = -1
            Dim sRunNumProdGroup As String = ""
            Dim lProductGroupLast As Long = 0
            Dim lProductGroupThis As Long = 0
            Dim dteScheduDate As Date = Date.Now
            Dim sSQL As String = ""
            Dim sDeletedIDs As String = ""
            Dim iOnLineSequence As Integer
            Dim dteOnlineDate As Date
            Dim iDaySequence As Integer

            ' Only positive IDs are kept. Example: {5, 0, 9} builds "5, 9", and the rows are
            ' cancelled by setting IsCancelled rather than deleted. The cancellation is placed
            ' first in the batch.
            If IsNothing(lDeletedIDs) = False AndAlso lDeletedIDs.Length > 0 Then
                sDeletedIDs = ""
                For Each lDeletedID As Long In lDeletedIDs
                    If lDeletedID > 0 Then
                        If sDeletedIDs <> "" Then sDeletedIDs &= ", "
                        sDeletedIDs &= lDeletedID
                    End If
                Next
                If sDeletedIDs.Trim <> "" Then
                    sSQL &= "UPDATE MFG_ProductionSchedule SET IsCancelled = 1 WHERE ID IN (" & sDeletedIDs & ") " & vbNewLine
                End If
            End If

            ' Count times 1.2 is a Double that is rounded when stored in the Integer field.
            ' Example: 10 rows give 12, while 3 rows give 3.6, which rounds to 4.
            _iProgressTotal = dtvDataView.Count * 1.2
            RaiseEvent NumRecordsAffected(Nothing, New ProductionScheduleProgress(_iProgressTotal))

            Update_ProductionSchedule = True
            ' The sort fixes the processing order, and with it the on-line dates, run numbers and
            ' assembly orders assigned below.
            dtvDataView.Sort = "RowNumber ASC"
            For Each drwView As DataRowView In dtvDataView
                iRowIndex = iRowIndex + 1
                ' The first sorted row decides the production line, the start date and the
                ' calendar for the whole view, so the view is expected to hold one line's rows.
                If iRowIndex = 0 Then  'get line and staffing values
                    _lProductionLineID = drwView("ProductionLineID")
                    _dProductionLineDefaultDailyStages = clsMFGProductionLineCalendar.Get_DefaultDailyStages(_lProductionLineID, typConnection)
                    _dteProductionLineStartDate = drwView("OnLineDate")
                    typCalendar.PeriodStartDate = _dteProductionLineStartDate
                    ' Unlike Generate, the calendar is requested with bWithScheduledQty False, and
                    ' the rows in the view are then counted onto the days one by one as they are
                    ' placed.
                    Update_ProductionSchedule = GetCalendarDays(typCalendar, _lProductionLineID, False, typConnection)
                    If Update_ProductionSchedule = False Then Continue For
                    For Each typDay As cls_MFG_ProductionLineDay In typCalendar._Day
                        If typDay.DefaultDailyStages <= 0 Then typDay.DefaultDailyStages = CInt(_dProductionLineDefaultDailyStages)
                    Next

                    iDayRow = 0
                    sVariantName = ""
                    ' The line's processed-date update is added to the batch once, ahead of the
                    ' first insert or update.
                    sSQL &= GetSQL_ProductionLineProcessed(_lProductionLineID, dteScheduDate, typConnection) & vbNewLine
                End If

                ' A single schedule object is reused for every row. IsCancelled and
                ' IsRecalculateDates are never assigned here, so every row is written with the
                ' values the object had when it was created.
                With typSchedule
                    .ID = drwView("ID")
                    .AssemblyOrder = drwView("AssemblyOrder")
                    .BOMID = drwView("BOMID")
                    .ProductID = drwView("ProductID")
                    .ProductionLineID = drwView("ProductionLineID")
                    .RunNumber = drwView("RunNumber")
                    .SalesOrderID = drwView("SalesOrderID")
                    .StatusID = drwView("StatusID")
                    .VIN = drwView("VIN")
                    .ProductionLineCycleVariantID = drwView("ProductionLineCycleVariantID")
                    .OnLineSequence = iRowIndex
                    ' New rows get SalesOrderID 0, a blank VIN, so a VIN is generated below, and
                    ' the current time as ScheduleDate. Existing rows keep their stored
                    ' ScheduleDate.
                    If .ID = 0 Then
                        .ID = 0
                        .SalesOrderID = 0
                        .VIN = ""
                        .ScheduleDate = dteScheduDate
                    Else
                        .ScheduleDate = drwView("ScheduleDate")
                    End If

                    ' iDayRow is passed ByRef and only moves forward, so each row lands on the
                    ' first day at or after the previous row's day that still has capacity, and
                    ' that day's counter is increased by one.
                    GetSchedule_OnLineDate(typSchedule, typCalendar._Day, iDayRow, typConnection)
                    ' iDaySequence counts units per on-line date within this view. Example: rows
                    ' dated the 3rd, 3rd and 4th get 1, 2 and 1, and those numbers drive the
                    ' off-line date calculation.
                    If typSchedule.OnLineDate <> dteOnlineDate Then
                        dteOnlineDate = typSchedule.OnLineDate
                        iDaySequence = 1
                    Else
                        iDaySequence = iDaySequence + 1
                    End If
                    Update_ProductionSchedule = GetSchedule_OffLineDate(typSchedule, typCalendar._Day, iDayRow, iDaySequence, typConnection)
                    If Update_ProductionSchedule = False Then Exit For

                    ' VINs are generated only for rows that still lack one. No transaction is open
                    ' here, so each counter update runs on its own, ahead of the batch.
                    If typSchedule.VIN.Trim = "" Then
                        Update_ProductionSchedule = GetSchedule_VIN(typSchedule, typConnection)
                        If Update_ProductionSchedule = False Then
                            Update_ProductionSchedule = False
                            Exit For
                        End If
                    End If

                    'Generate Run Number based on Product Group: the run number is kept while the product group stays the same
                    lProductGroupThis = drwView("ProductGroupID")
                    If lProductGroupThis = 0 Then
                        lProductGroupThis = clsProduct.GetProduct(typConnection, typSchedule.ProductID, False, True).ProductGroupID
                    End If
                    ' A row without a run number reuses the last generated one while the product
                    ' group stays the same as the previous row's. Otherwise a new run number is
                    ' drawn and remembered.
                    If typSchedule.RunNumber = "" And sVariantName > "" And lProductGroupLast = lProductGroupThis Then
                        typSchedule.RunNumber = sVariantName
                    End If
                    If typSchedule.RunNumber = "" Then
                        GetSchedule_RunNumber(typSchedule, typConnection)
                        sVariantName = typSchedule.RunNumber
                    End If

                    ' AssemblyOrder restarts whenever the run number differs from the previous
                    ' row's. Example: run numbers A, A, B, B give 1, 2, 1, 2.
                    If sRunNumProdGroup <> typSchedule.RunNumber Then
                        iVariantSQ = 0
                        sRunNumProdGroup = typSchedule.RunNumber
                    End If
                    lProductGroupLast = lProductGroupThis
                    iVariantSQ = iVariantSQ + 1
                    typSchedule.AssemblyOrder = iVariantSQ

                    ' OnLineSequence is the day's counter after GetSchedule_OnLineDate increased
                    ' it. This replaces the row index assigned earlier, so the first unit on an
                    ' empty day gets 1.
                    iOnLineSequence = typCalendar._Day(iDayRow)._ScheduledQty
                    typSchedule.OnLineSequence = iOnLineSequence

                    ' ID decides between insert and update. Both statements are only appended to
                    ' the batch here and are not executed yet.
                    If typSchedule.ID = 0 Then
                        sSQL &= GetSQL_Insert_MFG_ProductionSchedule(typSchedule, typConnection) & vbNewLine
                    Else
                        sSQL &= GetSQL_Update_MFG_ProductionSchedule(typSchedule, typConnection) & vbNewLine
                    End If

                    ' Writing the computed values back lets the caller's view show the new
                    ' schedule without reloading it.
                    drwView("VIN") = typSchedule.VIN
                    drwView("RunNumber") = typSchedule.RunNumber
                    drwView("AssemblyOrder") = typSchedule.AssemblyOrder
                    drwView("OnLineDate") = typSchedule.OnLineDate
                    drwView("OffLineDate") = typSchedule.OffLineDate
                    drwView("OnLineSequence") = typSchedule.OnLineSequence
                End With

            Next

            ' AcceptChanges marks the written-back values as unchanged in the view's table.
            dtvDataView.Table.AcceptChanges()
            If Update_ProductionSchedule = True Then
                ' An empty batch is reported as a failure, and the batch is not executed at all if
                ' any row failed.
                If sSQL = "" Then
                    Update_ProductionSchedule = False
                Else
                    ' The whole batch, including cancellations, inserts and updates, goes to the
                    ' database in a single ExecSQL call.
                    Update_ProductionSchedule = typConnection.dbcConnector.ExecSQL(sSQL)
                    If Update_ProductionSchedule = False Then
                        If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                        End If
                    End If
                End If

            End If
            ' Single progress tick, raised whether or not the batch succeeded.
            RaiseEvent RecordProcessed(Nothing, New EventArgs) 'Get the progress to add 1 to the value 

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Moves iDayRow, passed ByRef, forward to the first day with UnAvailableStatusID 0 and spare
    ''' capacity. It assigns that day's date as the unit's OnLineDate and takes one slot by
    ''' increasing the day's _ScheduledQty, so successive calls fill days in order.
    ''' </summary>
    Private Function GetSchedule_OnLineDate(ByRef typSchedule As cls_MFG_ProductionSchedule, ByRef typDayList() As cls_MFG_ProductionLineDay, ByRef iDayRow As Integer, typConnection As IConnectionVars) As Boolean
        GetSchedule_OnLineDate = False
        Try

            Do While iDayRow < typDayList.Length
                If typDayList(iDayRow).UnAvailableStatusID = 0 And typDayList(iDayRow)._ScheduledQty < typDayList(iDayRow).DefaultDailyQty Then
                    GetSchedule_OnLineDate = True
                    Exit Do
                End If
                iDayRow = iDayRow + 1
            Loop

            ' The date and the increment are applied to whatever day the scan stopped on, after
            ' the loop has finished.
            typSchedule.OnLineDate = typDayList(iDayRow).DayDate

            typDayList(iDayRow)._ScheduledQty += 1
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the update that marks a production line's Param row as processed: DateField1 gets the
    ''' schedule date and Numfield3 gets the current user's ID.
    ''' </summary>
    Public Shared Function GetSQL_ProductionLineProcessed(lProductionLineID As Long, dtScheduleDate As Date, typConnection As IConnectionVars) As String
        GetSQL_ProductionLineProcessed = ""
        Try
            GetSQL_ProductionLineProcessed = "UPDATE Param Set DateField1 = " & typConnection.dbcConnector.Date2SQL(dtScheduleDate)
            GetSQL_ProductionLineProcessed &= ", Numfield3 = " & typConnection.chlHandler.UserID
            GetSQL_ProductionLineProcessed &= " WHERE ID = " & lProductionLineID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Works out the off-line date from the stages still needed after the unit's on-line day, then
    ''' spends the capacity of later available days until none remain. Returns False with a message
    ''' when the calendar ends first. iDayRow is passed by value, so the caller's day index is not
    ''' moved.
    ''' </summary>
    Public Shared Function GetSchedule_OffLineDate(ByRef typSchedule As cls_MFG_ProductionSchedule, typDay_List() As cls_MFG_ProductionLineDay, iDayRow As Integer, iOnLineSequence As Integer, typConnection As IConnectionVars) As Boolean
        Try
            ' A unit whose stages end on its on-line day goes off line that day.
            Dim typCalendarDay As cls_MFG_ProductionLineDay = typDay_List(iDayRow)
            Dim iRemainingStagesToSchedule As Integer
            With typDay_List(iDayRow)
                iRemainingStagesToSchedule = .DefaultDailyStages - (.DefaultDailyQty - iOnLineSequence) '52 - (8 - 2)
            End With

            typSchedule.OffLineDate = typSchedule.OnLineDate

            ' Example: with 20 stages, a daily quantity of 8 and sequence 3, 15 stages remain; the
            ' next available 8-unit day leaves 7 and the one after leaves -1, so the unit goes off
            ' line on that second day.
            Do While iRemainingStagesToSchedule > 0
                'Check the Next Calendar Days
                iDayRow = iDayRow + 1
                ' Running past the last loaded day means the calendar is too short for this unit.
                ' The message shows the last day reached.
                If iDayRow >= typDay_List.Length Then
                    typConnection.chlHandler.MLMsg_Handler("clsMFG_PRoductionSchedule_1", vbExclamation, typCalendarDay.DayDate.ToString("dd/MM/yyyy"))
                    Return False
                End If
                typCalendarDay = typDay_List(iDayRow)
                ' Unavailable days are stepped over without reducing the remaining stages, so they
                ' push the off-line date later.
                If typCalendarDay.UnAvailableStatusID = 0 Then
                    iRemainingStagesToSchedule -= typCalendarDay.DefaultDailyQty
                End If
            Loop

            typSchedule.OffLineDate = typCalendarDay.DayDate

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Assigns the next VIN. It reads the VIN_PREFIX parameter whose DateField1 is on or before the
    ''' unit's on-line date, newest first, and advances that parameter's counter in the database. It
    ''' then formats the VIN from the prefix and the new counter value.
    ''' </summary>
    Public Shared Function GetSchedule_VIN(ByRef typSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try

            Dim sSQL As String
            Dim bResult As Boolean

            Dim sVINPrefix As String = ""
            Dim ctlVIN As cls_Param = ManageParameters.clsParam.GetParam(" WHERE Param.Param = 'VIN_PREFIX' AND Param.DateField1 <= " & typConnection.dbcConnector.Date2SQL(typSchedule.OnLineDate) &
                                                                         " Order by Param.DateField1 DESC ", typConnection.chlHandler)

            ' Without a prefix parameter in effect on the on-line date, no VIN can be made. A
            ' message shows the date and the call returns False.
            If ctlVIN.ID <= 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_5", vbExclamation, typConnection.mlpProcessor.FormatDate(typSchedule.OnLineDate, "DATE_Short"))
                Return False
            Else
                'get the parameter record and increment the next number
                sVINPrefix = ctlVIN.Code.Trim
                With ctlVIN
                    ' The counter never drops below the parameter's starting number. Example:
                    ' NumField1 1000 and NumField2 0 give 1 and then 1000; a later NumField2 of
                    ' 1000 becomes 1001.
                    .NumField2 += 1
                    If .NumField2 < .NumField1 Then .NumField2 = .NumField1
                End With
                sSQL = "UPDATE Param SET NumField2 = " & ctlVIN.NumField2
                sSQL &= ", LastUpdated = GetDate() "
                sSQL &= ", UserID = " & typConnection.chlHandler.UserID
                sSQL &= " WHERE ID = " & ctlVIN.ID
                ' With bWithinTxn the counter update runs through ExecTransaction, inside the
                ' caller's open transaction; otherwise it runs on its own with ExecSQL.
                If bWithinTxn Then
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    bResult = typConnection.dbcConnector.ExecSQL(sSQL)
                End If
                ' If the counter could not be saved, no VIN is assigned and the call returns
                ' False.
                If bResult = False Then Return False


                typSchedule.VIN = clsCommonFunctions.GenerateNumber_InAdvance("VIN_NUMBER", typConnection, sVINPrefix, "", False, "", ctlVIN.NumField2)
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Draws the next MFG_RUN_NUMBER value and stores it on the schedule object. It reports False
    ''' only when that call throws.
    ''' </summary>
    Public Shared Function GetSchedule_RunNumber(ByRef typSchedule As cls_MFG_ProductionSchedule, typConnection As IConnectionVars) As Boolean
        Try
            typSchedule.RunNumber = clsCommonFunctions.GenerateNumber_InAdvance("MFG_RUN_NUMBER", typConnection, "", "", False, "", 0)
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the line's working days starting at the calendar's PeriodStartDate. It uses the first
    ''' active production year ending on or after that date, plus the following year when one
    ''' exists, so a period near a year's end can still run into the next year. Returns True only
    ''' when at least one day is loaded.
    ''' </summary>
    Public Shared Function GetCalendarDays(ByRef typCalendar As cls_MFG_ProductionLineCalendar, lProductionLineID As Long, bWithScheduledQty As Boolean, typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String

            Dim typProductionYear As New cls_MFG_ProductionLineYear
            Dim dteRequestStartDate As Date = typCalendar.PeriodStartDate
            Dim dteActualEndDate As Date
            Dim lCurrentYearID As Long
            Dim lNextYearID As Long
            ' TOP 2 ordered by StartDate returns the current year first and the next year second.
            sSQL = " SELECT Top 2 * From MFG_ProductionLineYear "
            sSQL &= " WHERE Active = 1 and ProductionLineID = " & lProductionLineID
            sSQL &= " And (EndDate >= " & typConnection.dbcConnector.Date2SQL(dteRequestStartDate) & ")"
            sSQL &= " Order By StartDate "

            Dim dtsCalendarYear As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCalendarYear)
                Case TrueFalseErrorType.True
                    'empty dataset - no years found
                    Return False
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    ' The period ends at the first year's end date, or at the second year's when
                    ' two rows are found.
                    dteActualEndDate = dtsCalendarYear.Tables(0).Rows(0).Item("EndDate")
                    lCurrentYearID = dtsCalendarYear.Tables(0).Rows(0).Item("ID")
                    lNextYearID = 0
                    If dtsCalendarYear.Tables(0).Rows.Count > 1 Then
                        dteActualEndDate = dtsCalendarYear.Tables(0).Rows(1).Item("EndDate")
                        lNextYearID = dtsCalendarYear.Tables(0).Rows(1).Item("ID")
                    End If

                    typProductionYear.ProductionLineID = lProductionLineID

            End Select

            typCalendar.PeriodStartDate = dteRequestStartDate
            typCalendar.PeriodEndDate = dteActualEndDate
            ' With only one year found, the same year ID is passed as both the current and the
            ' next year.
            If lNextYearID = 0 Then lNextYearID = lCurrentYearID
            typCalendar._Day = clsMFGProductionLineDay.GetMFG_ProductionLineDayList(typCalendar, typProductionYear, typConnection, lCurrentYearID, lNextYearID, bWithScheduledQty)
            ' Both a missing day list and an empty one end as False, the empty case through the
            ' final return below.
            If typCalendar._Day Is Nothing Then
                Return False
            ElseIf typCalendar._Day.Length > 0 Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Lists the cycle variants of active cycles for one production line, with each variant's
    ''' required quantity and the cycle line it belongs to. ProductionLineCycleVariantID is copied
    ''' into each generated schedule row.
    ''' </summary>
    Public Shared Function GetSQL_CycleVariantsForProductionSchedule(typConnection As IConnectionVars, lProductionLineID As Long) As String
        GetSQL_CycleVariantsForProductionSchedule = ""
        Try
            GetSQL_CycleVariantsForProductionSchedule = "SELECT "
            GetSQL_CycleVariantsForProductionSchedule &= " CYV.ProductID "
            GetSQL_CycleVariantsForProductionSchedule &= ", CYV.BOMID "
            GetSQL_CycleVariantsForProductionSchedule &= ", CYL.ProductionLineID "
            GetSQL_CycleVariantsForProductionSchedule &= ", PRDL.Code "
            GetSQL_CycleVariantsForProductionSchedule &= ", CYL.Position as LineSeq"
            GetSQL_CycleVariantsForProductionSchedule &= ", CYV.Position as VariantSeq "
            GetSQL_CycleVariantsForProductionSchedule &= ", CYL.Qty   as LineQty"
            GetSQL_CycleVariantsForProductionSchedule &= ", CYV.Qty   as VariantQty" & vbNewLine
            GetSQL_CycleVariantsForProductionSchedule &= ", CYL.ProductGroupID"
            ' A constant 0 column is added so the in-memory table can count how many units of each
            ' variant have been placed.
            GetSQL_CycleVariantsForProductionSchedule &= ", 0 as _ScheduledQty " & vbNewLine
            GetSQL_CycleVariantsForProductionSchedule &= ", CYV.ProductLineCycleLineID " & vbNewLine
            GetSQL_CycleVariantsForProductionSchedule &= ", CYV.ID AS ProductionLineCycleVariantID"
            GetSQL_CycleVariantsForProductionSchedule &= " from MFG_ProductionLineCycleVariant  CYV" & vbNewLine
            GetSQL_CycleVariantsForProductionSchedule &= " Join MFG_ProductionLineCycleLines CYL on CYL.ID = CYV.ProductLineCycleLineID "
            GetSQL_CycleVariantsForProductionSchedule &= " Join MFG_ProductionLineCycle CYC on CYC.ID = CYL.ProductLineCycleID "
            GetSQL_CycleVariantsForProductionSchedule &= " Join Param as PRDL on PRDL.ID = CYC.ProductLineID "
            GetSQL_CycleVariantsForProductionSchedule &= " WHERE CYC.Active = 1"
            GetSQL_CycleVariantsForProductionSchedule &= " AND CYL.ProductionLineID = " & lProductionLineID
            ' This ordering fixes the sequence in which Generate_ProductionSchedule places
            ' variants on the calendar.
            GetSQL_CycleVariantsForProductionSchedule &= " Order by PRDL.Code, CYL.Position, CYV.Position, CYV.ID "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any non-cancelled unit, on any production line, has an on-line to off-line
    ''' span that covers the given date. Query errors and exceptions also return True, so a failed
    ''' check is treated the same as a scheduled day.
    ''' </summary>
    Public Shared Function IsDayScheduled(dteDate As Date, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = "SELECT TOP 1 ID FROM MFG_ProductionSchedule WHERE OnlineDate <= " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL &= " AND OffLineDate >= " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL &= " AND IsCancelled = 0 "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' An empty result falls through to the end of the function and returns False.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return True
        End Try
    End Function

#End Region

#End Region


End Class
