' Loads, saves, cancels and reverses manufacturing pick-job headers in MFG_PickJob. It builds SQL
' text by concatenation and runs it through the database connector taken from the connection
' variables. Insert and update open a transaction and chain their steps through one Boolean:
' header SQL, saving the pick lines, issuing stock when requested, updating the job and refreshing
' the job process bin. The first False rolls everything back. Reversal first validates the pick
' job outside any transaction. It then undoes job commitments, stock movements, reservations and
' parts-used records in a single transaction and reapplies the commitments at the end. Failures go
' to the central handler and come back as False or as an unfilled pick-job object rather than as
' exceptions.
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

Imports CentralHandlerLibrary.Handler
Imports CommonLibrary
Imports ManageParameters
Imports DBConnector
Imports AdvancedTextBox
Imports System.Data.SqlClient
Imports Multilingual

Public Class clsPickJob
    Implements iGetDetails

#Region "Declarations"

    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As IDatabaseInterface
    ''' <summary>
    ''' Starts as a fresh parameter manager, but the constructor replaces it with the one carried by
    ''' the connection variables, so the New here is always overwritten.
    ''' </summary>
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    ''' <summary>
    ''' Kept so that helper classes such as clsMFGJobProcess and clsMFGJob can be built on the same
    ''' connection variables this class received.
    ''' </summary>
    Private _typConnectionVars As IConnectionVars

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Copies the handler, connector, parameter manager and language processor out of the
    ''' connection variables. Every method here therefore uses that one connector, including its
    ''' open transaction and its stored error exception.
    ''' </summary>
    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Me._typConnectionVars = typConnection
        Me._chlHandler = typConnection.chlHandler
        Me._dbcConnector = typConnection.dbcConnector
        Me._prmParam = typConnection.prmParameters
        Me._mlpProcessor = typConnection.mlpProcessor
    End Sub

#End Region

#Region "Populate Functions"

    ''' <summary>
    ''' Maps row lRow of the first table into a new pick-job object. An empty dataset returns the
    ''' object with default values (ID 0), which is how CancelPickJob and ValidateReversePick detect
    ''' a missing record. An Error result is reported and also returns the unfilled object.
    ''' </summary>
    Public Function Populate_MFG_PickJob(dtsDataset As DataSet, Optional lRow As Long = 0) As cls_MFG_PickJob

        Dim typMFG_PickJob As New cls_MFG_PickJob
        Dim tfeEmpty As TrueFalseErrorType
        Dim drwRow As DataRow

        Try

            tfeEmpty = _dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case tfeEmpty

                Case TrueFalseErrorType.False

                    ' lRow is converted with CInt. A row index past the end throws, and the Catch
                    ' below then returns the still-empty object.
                    drwRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    ' Non-date columns are cast directly. A DBNull in any of them throws, so the
                    ' object comes back filled only up to that column.
                    typMFG_PickJob.ID = CType(drwRow("ID"), Long)
                    typMFG_PickJob.PickNumber = drwRow("PickNumber").ToString
                    typMFG_PickJob.JobID = CType(drwRow("JobID"), Long)
                    typMFG_PickJob.Notes = drwRow("Notes").ToString
                    ' The three date columns are skipped when null, so they keep the entity's
                    ' default date instead of failing the cast.
                    If IsDBNull(drwRow("PickDate")) = False Then typMFG_PickJob.PickDate = CType(drwRow("PickDate"), Date)
                    typMFG_PickJob.EnteredByID = CType(drwRow("EnteredByID"), Long)
                    If IsDBNull(drwRow("EnteredDate")) = False Then typMFG_PickJob.EnteredDate = CType(drwRow("EnteredDate"), Date)
                    If IsDBNull(drwRow("LastUpdated")) = False Then typMFG_PickJob.LastUpdated = CType(drwRow("LastUpdated"), Date)
                    typMFG_PickJob.LastUserID = CType(drwRow("LastUserID"), Long)
                    typMFG_PickJob.WarehouseID = CType(drwRow("WarehouseID"), Long)
                    typMFG_PickJob.StatusID = CType(drwRow("StatusID"), Long)
                    typMFG_PickJob.PickQty = CType(drwRow("PickQty"), Double)
                    ' The stored integer is cast straight to YesNoType. This mirrors the integer
                    ' written by the insert and update SQL.
                    typMFG_PickJob.OutstandingFlag = CType(drwRow("OutstandingFlag"), YesNoType)

                    drwRow = Nothing

                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Populate_MFG_PickJob = typMFG_PickJob

    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Saves changes to an existing pick job. The header update, line save, optional stock issue
    ''' and job update, and bin refresh all run in one connector transaction. Each step runs only
    ''' while every earlier step returned True.
    ''' </summary>
    Public Function UpdateMFG_PickJob(typMFG_PickJob As cls_MFG_PickJob, bIsIssue As Boolean, bAllowNegative As Boolean, typConnection As IConnectionVars) As Boolean


        Dim sSQL As String = ""
        Dim bResult As Boolean = False
        Dim clsJobProcess As New clsMFGJobProcess(_typConnectionVars)

        Try

            ' The SQL is built before the transaction opens, so a failure while building it is
            ' reported without a transaction having been started.
            sSQL = GetSQL_Update_MFG_PickJob(typMFG_PickJob)
            bResult = _dbcConnector.BeginTransaction

            If bResult Then bResult = _dbcConnector.ExecTransaction(sSQL)
            If bResult Then bResult = clsPickJobLine.SavePickJobLines(typMFG_PickJob, typConnection, bIsIssue)
            ' Stock is issued and the job updated only when the save is also an issue. A plain
            ' save leaves stock and MFG_Job untouched here, unlike the insert path, which always
            ' updates the job.
            If bResult And bIsIssue Then bResult = IssueStock(typMFG_PickJob, bAllowNegative, typConnection)
            If bResult And bIsIssue Then bResult = UpdateJob(typMFG_PickJob, bIsIssue, False, typConnection)
            If bResult Then bResult = clsJobProcess.UpdateMFG_JobProcessBinID(typMFG_PickJob.JobID, typConnection, 0, 0, 0, 0)

            ' Commit is attempted only when every step succeeded. A failed commit also falls into
            ' the rollback branch below.
            If bResult Then bResult = _dbcConnector.CommitTransaction()

            ' Any False, from any step or from the commit, rolls back the whole transaction and
            ' reports the error stored on the connector.
            If bResult = False Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            _dbcConnector.RollbackTransaction()
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        UpdateMFG_PickJob = bResult

    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' Creates a new pick job. It generates the pick number, inserts the header, records the new
    ''' identity and saves the lines. When issuing, it also moves the stock. It then updates the job
    ''' and the job process bin, all inside one transaction.
    ''' </summary>
    Public Function InsertMFG_PickJob(typMFG_PickJob As cls_MFG_PickJob, bIsIssue As Boolean, bAllowNegative As Boolean, typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bResult As Boolean = False
        Dim clsJobProcess As New clsMFGJobProcess(_typConnectionVars)

        Try

            ' The insert SQL references the T-SQL variable @PickNumber, so this declaration must
            ' come first in the same batch; the insert text run on its own would fail on an
            ' undeclared variable.
            sSQL = "DECLARE @PickNumber AS NVarchar(20) " & vbCrLf
            ' GenerateNumber returns SQL for the next number in the MFG_PICK_JOB sequence, using
            ' the job number plus "-" as the prefix. It is evaluated inside the batch, so the
            ' number is taken within this transaction.
            sSQL &= "SET @PickNumber = (" & clsCommonFunctions.GenerateNumber(typConnection, "MFG_PICK_JOB", typMFG_PickJob._JobNumber & "-", "", False, "", 0, False) & " )" & vbCrLf
            sSQL &= GetSQL_Insert_MFG_PickJob(typMFG_PickJob)

            bResult = _dbcConnector.BeginTransaction

            If bResult Then bResult = _dbcConnector.ExecTransaction(sSQL)
            ' The identity is read straight after the insert batch so the object carries the new
            ' row's ID. UpdateJob then writes that ID into MFG_Job.ActivePickJobID.
            If bResult Then typMFG_PickJob.ID = _dbcConnector.Identity
            If bResult Then bResult = clsPickJobLine.SavePickJobLines(typMFG_PickJob, typConnection, bIsIssue)
            If bResult And bIsIssue Then bResult = IssueStock(typMFG_PickJob, bAllowNegative, typConnection)
            ' Unlike the update path, this always runs. With bIsIssue False it only sets the job's
            ' ActivePickJobID to the new pick job. With bIsIssue True it clears that field, adds
            ' PickQty to PickedQty and writes parts-used records.
            If bResult Then bResult = UpdateJob(typMFG_PickJob, bIsIssue, False, typConnection)
            If bResult Then bResult = clsJobProcess.UpdateMFG_JobProcessBinID(typMFG_PickJob.JobID, typConnection, 0, 0, 0, 0)

            If bResult Then bResult = _dbcConnector.CommitTransaction()

            If bResult = False Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            _dbcConnector.RollbackTransaction()
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        InsertMFG_PickJob = bResult

    End Function

#End Region

#Region "GetSQL Functions"

    ''' <summary>
    ''' Builds the INSERT text from the object's fields. Strings and dates go through the
    ''' connector's Str2SQL and Date2SQL, while numbers are concatenated directly.
    ''' </summary>
    Friend Function GetSQL_Insert_MFG_PickJob(typMFG_PickJob As cls_MFG_PickJob) As String

        Dim sInsertSQL As String = ""

        Try

            With typMFG_PickJob

                sInsertSQL = " INSERT INTO [MFG_PickJob] "
                sInsertSQL += " ( "
                sInsertSQL += "  [PickNumber] "
                sInsertSQL += ", [JobID] "
                sInsertSQL += ", [Notes] "
                sInsertSQL += ", [PickDate] "
                sInsertSQL += ", [EnteredByID] "
                sInsertSQL += ", [EnteredDate] "
                sInsertSQL += ", [LastUpdated] "
                sInsertSQL += ", [LastUserID] "
                sInsertSQL += ", [WarehouseID] "
                sInsertSQL += ", [StatusID] "
                sInsertSQL += ", [PickQty] "
                sInsertSQL += ", [OutstandingFlag] "
                sInsertSQL += " ) "
                sInsertSQL += " VALUES "
                sInsertSQL += " ( "
                ' The pick number is not taken from the object; it comes from the @PickNumber
                ' variable that InsertMFG_PickJob declares ahead of this text.
                sInsertSQL += "  @PickNumber"
                sInsertSQL += ", " & .JobID
                sInsertSQL += ", " & _dbcConnector.Str2SQL(.Notes)
                sInsertSQL += ", " & _dbcConnector.Date2SQL(.PickDate)
                sInsertSQL += ", " & .EnteredByID
                sInsertSQL += ", " & _dbcConnector.Date2SQL(.EnteredDate)
                ' LastUpdated is set from the database server clock, not from the object.
                sInsertSQL += ", getdate() "
                sInsertSQL += ", " & .LastUserID
                sInsertSQL += ", " & .WarehouseID
                sInsertSQL += ", " & .StatusID
                ' Invariant culture keeps the decimal point a period. For example, 2.5 is written
                ' as "2.5" rather than "2,5", which SQL would read as two separate values and so
                ' break the column count.
                sInsertSQL += ", " & .PickQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' The enum is written as its underlying integer, which Populate_MFG_PickJob casts
                ' back to YesNoType.
                sInsertSQL += ", " & CType(.OutstandingFlag, Integer)
                sInsertSQL += " ) "

            End With


        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Insert_MFG_PickJob = sInsertSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE for the row whose ID equals the object's ID. EnteredByID and EnteredDate
    ''' are left out, so the creation details recorded at insert are never changed here.
    ''' </summary>
    Friend Function GetSQL_Update_MFG_PickJob(typMFG_PickJob As cls_MFG_PickJob) As String

        Dim sUpdateSQL As String = ""

        Try

            With typMFG_PickJob

                sUpdateSQL = " UPDATE [MFG_PickJob] "
                sUpdateSQL += " SET "
                sUpdateSQL += "  [PickNumber] = " & _dbcConnector.Str2SQL(.PickNumber)
                sUpdateSQL += ", [JobID] = " & .JobID
                sUpdateSQL += ", [Notes] = " & _dbcConnector.Str2SQL(.Notes)
                sUpdateSQL += ", [PickDate] = " & _dbcConnector.Date2SQL(.PickDate)
                sUpdateSQL += ", [LastUpdated] = getdate() "
                sUpdateSQL += ", [LastUserID] = " & .LastUserID
                sUpdateSQL += ", [WarehouseID] = " & .WarehouseID
                sUpdateSQL += ", [StatusID] = " & .StatusID
                sUpdateSQL += ", [PickQty] = " & .PickQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sUpdateSQL += ", [OutstandingFlag] = " & CType(.OutstandingFlag, Integer)

                sUpdateSQL += " WHERE "
                sUpdateSQL += " [ID] "
                sUpdateSQL += " = "
                ' CStr of a Long gives plain digits. For example, ID 42 yields "WHERE [ID] = 42".
                sUpdateSQL += CStr(.ID)

            End With

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Update_MFG_PickJob = sUpdateSQL

    End Function

    ''' <summary>
    ''' Returns the SELECT for every column that Populate_MFG_PickJob reads. The column list and
    ''' that mapping must stay in step, or Populate fails on a missing column.
    ''' </summary>
    Friend Function GetSQL_MFG_PickJob(Optional sCondition As String = "") As String

        Dim sSelectSQL As String = ""

        Try

            sSelectSQL = " SELECT "
            sSelectSQL += "  [ID] "
            sSelectSQL += ", [PickNumber] "
            sSelectSQL += ", [JobID] "
            sSelectSQL += ", [Notes] "
            sSelectSQL += ", [PickDate] "
            sSelectSQL += ", [EnteredByID] "
            sSelectSQL += ", [EnteredDate] "
            sSelectSQL += ", [LastUpdated] "
            sSelectSQL += ", [LastUserID] "
            sSelectSQL += ", [WarehouseID] "
            sSelectSQL += ", [StatusID] "
            sSelectSQL += ", [PickQty] "
            sSelectSQL += ", [OutstandingFlag] "
            sSelectSQL += " FROM [MFG_PickJob] "
            ' The condition is appended verbatim, so callers must supply their own leading space
            ' and WHERE keyword, as GetMFG_PickJob does. An empty condition selects every pick
            ' job.
            sSelectSQL += sCondition

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_MFG_PickJob = sSelectSQL

    End Function

    ''' <summary>
    ''' Returns, without running it, a batch that deletes the header and then rolls back the
    ''' commitments held by this pick job's lines. The caller decides when and in which transaction
    ''' to run it.
    ''' </summary>
    Friend Function GetSQL_Delete_MFG_PickJob(lPickJobID As Long, typConnection As IConnectionVars) As String

        Dim sDeleteSQL As String = ""

        Try

            sDeleteSQL = " DELETE [MFG_PickJob] "
            sDeleteSQL += " WHERE "
            ' The CRLF separates the DELETE from the commitment rollback SQL appended next.
            sDeleteSQL += " [ID] = " & lPickJobID & vbCrLf
            sDeleteSQL += clsPickJobLine.GetSQL_RollbackCommitments(lPickJobID, typConnection, False)

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetSQL_Delete_MFG_PickJob = sDeleteSQL

    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Looks up one pick job by ID through the string overload. When no row matches, the result is
    ''' an object with ID 0.
    ''' </summary>
    Public Function GetMFG_PickJob(lMFG_PickJobID As Long) As cls_MFG_PickJob

        Dim typMFG_PickJob As New cls_MFG_PickJob

        Try

            typMFG_PickJob = GetMFG_PickJob(" WHERE [ID] = " & lMFG_PickJobID)

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetMFG_PickJob = typMFG_PickJob

    End Function

    ''' <summary>
    ''' Selects with the given clause and maps only the first row, because Populate_MFG_PickJob is
    ''' called with its default row 0. Any further matches are ignored.
    ''' </summary>
    Public Function GetMFG_PickJob(sSearchClause As String) As cls_MFG_PickJob

        Dim dtsDataSet As DataSet
        Dim sSQL As String = ""
        Dim typMFG_PickJob As New cls_MFG_PickJob

        Try

            sSQL = GetSQL_MFG_PickJob(sSearchClause)
            dtsDataSet = _dbcConnector.GetDataSet(sSQL)
            typMFG_PickJob = Populate_MFG_PickJob(dtsDataSet)

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        GetMFG_PickJob = typMFG_PickJob

    End Function

#End Region

#Region "Issue Stock Functions"

    ''' <summary>
    ''' Moves the picked stock into the warehouse's WIP bin. It builds stock transactions from the
    ''' pick job's lines, applies them to stock levels and then saves the transaction records. It
    ''' opens no transaction itself and relies on the caller's open one.
    ''' </summary>
    Public Function IssueStock(typPickJob As cls_MFG_PickJob, bAllowNegative As Boolean, typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bResult As Boolean
        Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)
        Dim typWarehouse As cls_WMS_Warehouse

        Try

            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typPickJob.WarehouseID, True, False)

            typStockTransactions = clsPickJobLine.PopulateStockTransactions(typPickJob, typWarehouse.WIPBinLocationID, typConnection)

            ' Stock levels are updated before the transaction records are saved. bAllowNegative is
            ' passed through to UpdateStockLevels unchanged.
            bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, bAllowNegative, False, False)

            If bResult Then
                ' sSQL is still empty here, so this append simply takes the SQL returned by
                ' SaveStocktransactions.
                sSQL &= clsStockTransaction.SaveStocktransactions(typStockTransactions, typConnection)
                bResult = _dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' bResult is False by default, so an exception anywhere above reports failure to the
        ' caller's transaction chain.
        IssueStock = bResult

    End Function

#End Region

#Region "Job Part Used Functions"

    ''' <summary>
    ''' Updates MFG_Job for a pick job in three modes. Plain (neither flag) sets ActivePickJobID.
    ''' Reverse also subtracts PickQty. Issue clears ActivePickJobID and adds PickQty. For issue and
    ''' reverse it then writes one parts-used record per batch/bin line and one per non-inventory
    ''' line, with quantities negated on reverse.
    ''' </summary>
    Private Function UpdateJob(ByVal typPickJob As cls_MFG_PickJob, ByVal bIsIssue As Boolean, ByVal bIsReverse As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            Dim bResult As Boolean
            Dim iLine, iBin As Integer
            Dim typJobPartUsed As cls_MFG_JobPartsUsed
            Dim lTransactionID As Long = -1
            Dim clsJobProcess As New clsMFGJobProcess(_typConnectionVars)
            Dim clsMfgJobPartsUsed As New clsMFGJobPartsUsed(_typConnectionVars)

            'Generate Update Job SQL
            If bIsIssue = False Then

                '1. Assign Picked Job ID to PickedJobID field and add PickedQty 
                sSQL = "UPDATE MFG_Job SET ActivePickJobID = " & typPickJob.ID
                If bIsReverse Then
                    ' On reverse, the quantity is negated before formatting. For example, PickQty
                    ' 5 produces "PickedQty = PickedQty + -5", which lowers the job's picked
                    ' quantity by 5.
                    sSQL &= ", PickedQty = PickedQty + " & (typPickJob.PickQty * -1).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
                sSQL &= " WHERE ID = " & typPickJob.JobID

            Else

                '2. Reset PickedJobID field and update PickedQty and UsedQty
                sSQL = "UPDATE MFG_Job SET ActivePickJobID = 0, PickedQty = PickedQty + " & typPickJob.PickQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE ID = " & typPickJob.JobID

            End If

            ' The MFG_Job update runs first; parts-used records are only written if it succeeded.
            bResult = _dbcConnector.ExecTransaction(sSQL)

            'Issue Stock. Generate JobPartUsed records
            If bResult And (bIsIssue Or bIsReverse) Then

                ' Both loops stop at the first failed insert. The inner Exit For leaves only the
                ' bin loop, so the check after it is what also leaves the line loop.
                For iLine = 0 To typPickJob.PickJobLines.Count - 1
                    'Go through the PickJobBatchBin lines for this pick job and add them to the PartsUsed
                    Dim typPickJobLine As cls_MFG_PickJobLine
                    For iBin = 0 To typPickJob.PickJobLines(iLine).BatchBinLines.Count - 1
                        typPickJobLine = typPickJob.PickJobLines(iLine)
                        typJobPartUsed = PopulateJobPartUsed(typPickJob.JobID, typPickJobLine.BatchBinLines(iBin), typConnection)
                        If bIsReverse Then
                            ' Reversal writes the same parts-used record with a negative picked
                            ' quantity instead of deleting the original, so the job's totals net
                            ' back down.
                            typJobPartUsed.PickedQty *= -1
                        End If
                        sSQL = clsMfgJobPartsUsed.GetSQL_SavePartsUsed(typJobPartUsed)
                        bResult = _dbcConnector.ExecTransaction(sSQL)

                        If bResult = False Then Exit For
                    Next
                    If bResult = False Then Exit For

                    'If part is memo or service, create JobPartUsed directly
                    If typPickJob.PickJobLines(iLine)._ProductNonInv = YesNoType.Yes Then
                        typPickJobLine = typPickJob.PickJobLines(iLine)
                        typJobPartUsed = New cls_MFG_JobPartsUsed
                        typJobPartUsed.JobID = typPickJob.JobID
                        typJobPartUsed.ProductID = typPickJobLine.ProductID
                        ' SOHQuantity is converted to Decimal. The record is therefore in the
                        ' stock-on-hand unit, which the UOM lookup below matches.
                        typJobPartUsed.PickedQty = CType(typPickJobLine.SOHQuantity, Decimal)
                        If bIsReverse Then
                            typJobPartUsed.PickedQty *= -1
                        End If
                        ' The UOM is the product's alternate-UOM entry for its stock-on-hand UOM
                        ' ID. A transaction ID of -1 is passed to the lookup.
                        typJobPartUsed.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lTransactionID, typPickJobLine.ProductID, clsProduct.GetProductSOH_UOMID(typPickJobLine.ProductID, typConnection)).ID
                        sSQL = clsMfgJobPartsUsed.GetSQL_SavePartsUsed(typJobPartUsed)
                        bResult = _dbcConnector.ExecTransaction(sSQL)
                        If bResult = False Then Exit For
                    End If
                Next
            End If

            ' The insert and update paths call UpdateMFG_JobProcessBinID again after this returns,
            ' so on those paths the bin refresh runs twice.
            If bResult Then bResult = clsJobProcess.UpdateMFG_JobProcessBinID(typPickJob.JobID, typConnection, 0, 0, 0, 0)

            UpdateJob = bResult

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateJob = False

        End Try

    End Function

    ''' <summary>
    ''' Copies one batch/bin pick line into a parts-used record for the job. This keeps its
    ''' serial/batch, grade, use-by and manufacture dates, and sets the quantity in the product's
    ''' stock-on-hand UOM. After an exception, the fields set so far are returned.
    ''' </summary>
    Private Function PopulateJobPartUsed(lJobID As Long, typPickJobBin As cls_MFG_PickJobBatchBin, typConnection As IConnectionVars) As cls_MFG_JobPartsUsed

        Dim typReturn As New cls_MFG_JobPartsUsed

        Try

            Dim lTransactionID As Long = -1
            With typReturn
                .JobID = lJobID
                .ProductID = typPickJobBin.ProductID
                .SerialBatch = typPickJobBin.SerialBatch
                .GradeID = typPickJobBin.GradeID
                .UseByDate = typPickJobBin.UseByDate
                .MfgDate = typPickJobBin.MfgDate
                .PickedQty = CType(typPickJobBin.SOHQuantity, Decimal)
                .UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, lTransactionID, .ProductID, clsProduct.GetProductSOH_UOMID(.ProductID, typConnection)).ID
            End With

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        PopulateJobPartUsed = typReturn

    End Function

#End Region

#Region "Cancel Picking Job Functions"

    ''' <summary>
    ''' Cancels a pick job that is still in WIP. It checks that the record exists, is in WIP and
    ''' that the job is not locked. It then rolls back the line commitments, clears the job's active
    ''' pick job and deletes the header, all in one batch.
    ''' </summary>
    Public Function CancelPickJob(lPickJobID As Long, typConnection As IConnectionVars) As Boolean

        Try

            Dim lRecordLockType As Long
            Dim typPickJob As cls_MFG_PickJob
            Dim sSQL As String = ""
            Dim bResult As Boolean
            Dim clsJobProcess As New clsMFGJobProcess(_typConnectionVars)

            ' The lock type is read from parameters keyed by the manufacture-job sub-module. The
            ' lock is therefore checked against the job ID rather than the pick job ID.
            lRecordLockType = CType(_prmParam.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.eSubModule, CStr(eRecordLockType.ManufactureJob), SearchParam_SortByTypes.eSubModule), Long)
            typPickJob = GetMFG_PickJob(lPickJobID)

            'Pick Job ID must be greater than 0 
            If typPickJob.ID = 0 Then
                _chlHandler.MLMsg_Handler("clsPickJob_1", MsgBoxStyle.Exclamation)
                CancelPickJob = False
                Exit Function
            End If

            'Check that pick status is WIP
            If typPickJob.StatusID <> clsPickJobStatusVar.GetValue(ePickJobStatus.WIP, typConnection) Then
                _chlHandler.MLMsg_Handler("clsPickJob_2", MsgBoxStyle.Exclamation)
                CancelPickJob = False
                Exit Function
            End If

            'Check that record is not locked
            Dim sUsername As String = ""
            Dim sComputerName As String = ""
            ' Any result other than False blocks the cancel, including an Error from the lock
            ' check. sUsername is passed to the message as its argument.
            If clsRecordLock.CheckLock(lRecordLockType, typPickJob.JobID, False, typConnection, sUsername, sComputerName, 0) <> TrueFalseErrorType.False Then
                _chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sUsername)
                CancelPickJob = False
                Exit Function
            End If

            sSQL = ""
            sSQL &= clsPickJobLine.GetSQL_RollbackCommitments(lPickJobID, typConnection, False) & vbCrLf
            sSQL &= "UPDATE MFG_Job SET ActivePickJobID = 0 " & "WHERE ID = " & typPickJob.JobID
            ' The leading space matters. For example, job 12 yields "...WHERE ID = 12 DELETE FROM
            ' Mfg_PickJob...", which SQL Server reads as two statements; without the space it
            ' would read "12DELETE".
            sSQL &= " DELETE FROM Mfg_PickJob WHERE ID = " & lPickJobID

            ' The whole batch is handed to CompleteTransaction, so the three statements succeed or
            ' fail together. The bin refresh runs afterwards, outside that batch.
            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            If bResult Then bResult = clsJobProcess.UpdateMFG_JobProcessBinID(typPickJob.JobID, typConnection, 0, 0, 0, 0)

            CancelPickJob = bResult

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

#End Region

#Region "Reverse Pick Job Functions"

    ''' <summary>
    ''' Undoes an issued pick job. It first loads the job and pick lines and validates outside any
    ''' transaction. Inside one transaction it then rolls back the job's commitments, sets the pick
    ''' job back to WIP and moves stock back out of the WIP bin. Next it updates reservations,
    ''' negates the parts-used records and reapplies the commitments. Any failure rolls everything
    ''' back.
    ''' </summary>
    Public Function ReversePick(lPickJobID As Long, typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bResult As Boolean
        Dim typPickJob As cls_MFG_PickJob
        Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)
        Dim typWarehouse As cls_WMS_Warehouse
        Dim iTrans As Integer
        Dim clsJob As New clsMFGJob(_typConnectionVars)

        Try

            typPickJob = GetMFG_PickJob(lPickJobID)
            ' The job is loaded before the transaction because it is needed both to roll back the
            ' commitments first and to reapply them last.
            Dim typJob As cls_MFG_Job = clsJob.GetMFG_Job(typPickJob.JobID, False, True)

            'Validate that the pick can be reversed
            If ValidateReversePick(typPickJob, typConnection) = False Then Return False

            'Populate pick job lines including serial batch and bins
            If clsPickJobLine.PopulatePickJobLines(typPickJob, typConnection) = False Then Return False

            bResult = _dbcConnector.BeginTransaction

            'Reverse Committments and mark stock as free in sales and reservations
            If bResult Then
                ' Commitments for the whole job are removed before stock is moved and are
                ' reapplied only at the end. They are therefore recalculated against the reversed
                ' stock.
                sSQL = clsJob.GetSQL_RollbackLinesCommit(typJob, False)
                bResult = _dbcConnector.ExecTransaction(sSQL)
            End If

            'Update pick job status
            If bResult Then
                ' Returning the status to WIP puts the pick job back in the state CancelPickJob
                ' requires, so after a reversal it can be cancelled.
                sSQL = "UPDATE MFG_PickJob SET StatusID = " & clsPickJobStatusVar.GetValue(ePickJobStatus.WIP, typConnection) & vbCrLf
                sSQL &= " WHERE ID = " & typPickJob.ID & vbCrLf
                bResult = _dbcConnector.ExecTransaction(sSQL)
            End If

            'Update stock levels
            If bResult Then
                typWarehouse = clsWarehouse.GetWarehouse(typConnection, typPickJob.WarehouseID, True, False)
                typStockTransactions = clsPickJobLine.PopulateStockTransactions(typPickJob, typWarehouse.WIPBinLocationID, typConnection)
                ' Negating Qty and TransactionQty turns each issue into its opposite. For example,
                ' a line that moved 3 into the WIP bin now records -3, which takes it back out.
                For iTrans = 0 To typStockTransactions.Count - 1
                    typStockTransactions(iTrans).Qty *= -1
                    typStockTransactions(iTrans).TransactionQty *= -1
                Next
                sSQL = clsStockTransaction.SaveStocktransactions(typStockTransactions, typConnection)
                bResult = _dbcConnector.ExecTransaction(sSQL)
                ' Here the transaction records are saved before stock levels change, the reverse
                ' of IssueStock's order. The third argument, which IssueStock passes as
                ' bAllowNegative, is False.
                If bResult Then bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, False, False, False)
            End If

            'Update reservations 
            If bResult Then bResult = clsPickJobLine.UpdateReservations(typPickJob.PickJobLines, typConnection)

            'Reverse job parts used records and update job
            If bResult Then bResult = UpdateJob(typPickJob, False, True, typConnection)

            'ReApply commitments and free stock in reservations and sales
            If bResult Then bResult = clsJob.ReApplyCommittments(typJob, False)

            If bResult Then bResult = _dbcConnector.CommitTransaction()

            If bResult = False Then
                _dbcConnector.RollbackTransaction()
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored error is cleared after it has been reported, so a later
                ' GetErrorException does not return this one again.
                _dbcConnector.ClearErrorException()
                Return False
            End If

            Return True

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _dbcConnector.RollbackTransaction()
            _dbcConnector.ClearErrorException()

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs the reversal preconditions in order and returns False at the first failure, showing its
    ''' own multilingual message. The checks are: record exists, status is Issued, job not locked,
    ''' job not in putaway, no active pick job on the job and picked stock not yet consumed.
    ''' </summary>
    Private Function ValidateReversePick(typPickJob As cls_MFG_PickJob, typConnection As IConnectionVars) As Boolean

        Try

            Dim sUserLock As String = ""
            Dim sComputerLock As String = ""
            Dim sSQL As String = ""
            Dim dsDataset As DataSet
            Dim clsJob As New clsMFGJob(_typConnectionVars)

            'Pick Job ID must be greater than 0 
            If typPickJob.ID = 0 Then
                _chlHandler.MLMsg_Handler("clsPickJob_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Check that pick status is Issued
            If typPickJob.StatusID <> clsPickJobStatusVar.GetValue(ePickJobStatus.Issued, typConnection) Then
                _chlHandler.MLMsg_Handler("clsPickJob_4", MsgBoxStyle.Exclamation)
                Return False
            End If


            'Check that job is not locked
            Dim lRecordLockType As Long = CType(_prmParam.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.eSubModule, CStr(eRecordLockType.ManufactureJob), SearchParam_SortByTypes.eSubModule), Long)
            If clsRecordLock.CheckLock(lRecordLockType, typPickJob.JobID, False, typConnection, sUserLock, sComputerLock, 0) <> TrueFalseErrorType.False Then
                _chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sUserLock)
                Return False
            End If

            'Reverse Pick must not be purchasing putaway
            If clsJob.IsJobInPutaway(typPickJob.JobID) Then
                _chlHandler.MLMsg_Handler("clsPickJob_7", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Check whether the job has an Active Pick Job set on it
            sSQL = "SELECT ActivePickJobID FROM MFG_Job WHERE ID = " & typPickJob.JobID & " AND ActivePickJobID <> 0 "
            dsDataset = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    _chlHandler.MLMsg_Handler("clsPickJob_5", MsgBoxStyle.Exclamation)
                    Return False
                ' An Error from the check is reported but does not return. Validation goes on to
                ' the stock-usage check.
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            'Check if stock has been moved on from pick job 
            If IsPickedStockUsed(typPickJob) Then
                _chlHandler.MLMsg_Handler("clsPickJob_6", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True when some of this pick job's stock is no longer sitting in the job's WIP. For
    ''' each product it compares the job's picked-minus-used quantity with the quantity this pick
    ''' job's lines picked for that product. Any product where WIP is smaller yields a row.
    ''' </summary>
    Private Function IsPickedStockUsed(typPickJob As cls_MFG_PickJob) As Boolean

        Dim dsDataSet As DataSet
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT TOP 1 * FROM "
            sSQL &= " ("
            sSQL &= " SELECT "
            ' Worked case, with one pick line for the product: the job picked 10 and used 4, so
            ' WIP is 6. The pick line quantity is 10, so 6 < 10 returns a row and the method
            ' answers True.
            sSQL &= " SUM(MFG_JobPartsUsed.PickedQty) - SUM(MFG_JobPartsUsed.UsedQty) AS JobWIPQty"
            sSQL &= " ,(SELECT SUM(MFG_PJL.SOHQuantity) FROM MFG_PickJobLine MFG_PJL "
            sSQL &= "   where MFG_PJL.ProductID = MFG_JobPartsUsed.ProductID AND MFG_PJL.PickJobID = " & typPickJob.ID & ") AS PickJobLineQty"
            sSQL &= " FROM MFG_JobPartsUsed"
            sSQL &= " INNER JOIN MFG_PickJobLine ON MFG_PickJobLine.PickJobID = " & typPickJob.ID
            sSQL &= " AND MFG_PickJobLine.ProductID = MFG_JobPartsUsed.ProductID "
            sSQL &= " AND MFG_JobPartsUsed.JobID = " & typPickJob.JobID
            sSQL &= " GROUP BY MFG_JobPartsUsed.ProductID, MFG_PickJobLine.SOHQuantity"
            sSQL &= " )"
            sSQL &= " AS ResultSet"
            sSQL &= " WHERE JobWIPQty < PickJobLineQty"

            dsDataSet = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dsDataSet)
                ' A query error or an exception also answers True. Reversal is therefore blocked
                ' whenever usage cannot be confirmed.
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return True

    End Function

#End Region

#Region "Other Functions"

    ''' <summary>
    ''' Answers whether the job already has a pick job in WIP status, judged from MFG_PickJob status
    ''' rather than from MFG_Job.ActivePickJobID. Errors answer True, so picking is refused when the
    ''' check fails.
    ''' </summary>
    Public Function JobHasActivePickJob(lJobID As Long, typConnection As IConnectionVars) As Boolean

        Try

            'Job is not able to be picked if it has an Active pick job set on it
            Dim sSQL As String = ""
            Dim dtsDataSet As DataSet

            sSQL = "SELECT TOP 1 ID FROM MFG_PickJob WHERE JobID = " & lJobID
            ' The WIP status ID here comes from clsParamVar under MFG_PICK_JOB_STATUS, while the
            ' other methods use clsPickJobStatusVar for the same status.
            sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "MFG_PICK_JOB_STATUS", ePickJobStatus.WIP)
            dtsDataSet = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Lookup for the iGetDetails interface. It finds a pick job by ID or by pick number and, on a
    ''' single match, writes back the ID and pick number through the ByRef arguments. The
    ''' description is always returned empty.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""
            Dim dsDataSet As DataSet

            sSQL &= " SELECT "
            sSQL &= "  [MFG_PickJob].[ID] "
            sSQL &= ", MFG_PickJob.PickNumber "
            sSQL &= " FROM [MFG_PickJob] "

            ' An ID search uses lID directly. For other search fields, only eSearchField.Code adds
            ' a condition, matching sCode against PickNumber.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [MFG_PickJob].[ID] = " & lID
            Else

                sSQL &= " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " PickNumber = " & _dbcConnector.Str2SQL(sCode)
                End Select

            End If

            dsDataSet = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dsDataSet)
                Case TrueFalseErrorType.Error
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    'record not found
                    Return False
                Case TrueFalseErrorType.False

                    ' More than one match counts as not found, so the ByRef values are set only
                    ' when the search identifies exactly one pick job.
                    If dsDataSet.Tables(0).Rows.Count > 1 Then Return False

                    sCode = dsDataSet.Tables(0).Rows(0)("PickNumber").ToString
                    sDescription = ""
                    lID = CType(dsDataSet.Tables(0).Rows(0)("ID"), Long)

                    Return True

            End Select

        Catch ex As Exception

            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function


#End Region

End Class
