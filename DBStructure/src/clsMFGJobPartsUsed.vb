' Records the parts a manufacturing job consumes and keeps warehouse stock in step with them. SQL
' text is built for the MFG_JobPartsUsed table. SaveJobPartsUsed upserts each completion line,
' then calls AutoPickExtraNeeded to issue any shortfall between used and picked quantities from
' bins chosen by fncGetBin. For a fully completed job it then calls PutBackExcess to move surplus
' from the work-in-progress bin back to each product's default bin. fncGetBin keeps its bin lists,
' running totals and cursor in instance fields across calls, so the pick loop resets the cursor to
' -1 before each product line and then calls it repeatedly for that line only. Stock movements are
' gathered in a list and written in one transaction before stock levels and picked quantities are
' updated.
Imports LANTAVIA.Entities

Public Class clsMFGJobPartsUsed

    ''' <summary>
    ''' Quantity the current pick step takes. AutoPickExtraNeeded sets it to the remaining shortfall
    ''' before each fncGetBin call, and fncGetBin or fncCandidateBin may lower it to what the chosen
    ''' bin holds.
    ''' </summary>
    Private _dPickQty As Decimal = 0
    ''' <summary>
    ''' Bin chosen for the current pick step: what fncGetBin returned, or the product's default bin
    ''' when none was found or the loop ran too long.
    ''' </summary>
    Private _lBinLocationID As Int64 = 0
    ''' <summary>
    ''' Ranked bin code ranges (BinFr, BinTo, Ranking, SRC) for the current product, filled in order
    ''' of preference from work-centre ranges, product ranges, the product's default bin or a
    ''' catch-all range.
    ''' </summary>
    Private _dtsBinsPriority As DataSet
    ''' <summary>
    ''' Batch-bin rows (ID, BinLocationID, AvailQty, BinFr) found inside the ranges of
    ''' _dtsBinsPriority, kept in range order; the cursor walks through these rows.
    ''' </summary>
    Private _dtsBinsQty As DataSet
    ''' <summary>
    ''' Cursor into _dtsBinsQty. Less than zero means the lists must be rebuilt.
    ''' </summary>
    Private _iBinCount As Integer = 0
    ''' <summary>
    ''' Sum of AvailQty over every row of _dtsBinsQty. The walk swaps a row's stored quantity for
    ''' its live one, and a bin whose stock equals this total is not used to cap the pick.
    ''' </summary>
    Private _dTotQtyInBins As Decimal = 0
    ''' <summary>
    ''' Running sum of AvailQty over rows that came from work-centre ranges; it is used while the
    ''' lists are built to choose the work-centre candidate.
    ''' </summary>
    Private _dTotQtyInWCBins As Decimal = 0
    ''' <summary>
    ''' Services taken from the connection in the constructor: the error and message handler,
    ''' database access, parameters and language processor. The connection itself is kept so it can
    ''' be passed on to the product lookup.
    ''' </summary>
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Copies the services out of the connection. The prmParameters value replaces the instance
    ''' created by the field initialiser.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor

    End Sub

    ''' <summary>
    ''' Maps row lRow of the view to a new entity. When the view or its table is missing, the
    ''' connector's last error is reported. When lRow is past the end, or a conversion throws, the
    ''' object comes back holding only the values set so far, so callers always receive an instance.
    ''' </summary>
    Public Function Populate_MFG_JobPartsUsed(ByVal dtvView As DataView, _
                            Optional ByVal lRow As Int64 = 0) As cls_MFG_JobPartsUsed

        Dim typMFG_JobPartsUsed As New cls_MFG_JobPartsUsed
        Dim typProduct As New cls_Product
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvView.Count > lRow Then
                    With dtvView.Item(lRow)

                        typMFG_JobPartsUsed.ID = .Item("ID")
                        typMFG_JobPartsUsed.JobID = .Item("JobID")
                        typMFG_JobPartsUsed.ProductID = .Item("ProductID")
                        typMFG_JobPartsUsed.UOMID = .Item("UOMID")
                        typMFG_JobPartsUsed.SerialBatch = .Item("SerialBatch").ToString
                        typMFG_JobPartsUsed.GradeID = .Item("GradeID")
                        ' Null dates are left at their default, whose year is 1. The update and
                        ' save queries turn that year into IS NULL, so a row read with a null date
                        ' matches itself again.
                        If Not IsDBNull(.Item("UseByDate")) Then typMFG_JobPartsUsed.UseByDate = .Item("UseByDate")
                        If Not IsDBNull(.Item("MfgDate")) Then typMFG_JobPartsUsed.MfgDate = .Item("MfgDate")
                        typMFG_JobPartsUsed.PickedQty = .Item("PickedQty")
                        typMFG_JobPartsUsed.UsedQty = .Item("UsedQty")
                        ' WorkCentreID is optional in the source, so views built from other column
                        ' lists still load; when the column is absent the property keeps its
                        ' default.
                        If dtvView.ToTable.Columns.Contains("WorkCentreID") Then
                            typMFG_JobPartsUsed.WorkCentreID = .Item("WorkCentreID")
                        End If
                        ' When the view has no _NonInventoryItem column, the product is looked up
                        ' for each row to get the flag, costing one read per row; a view that
                        ' carries the column avoids that read.
                        If Not dtvView.ToTable.Columns.Contains("_NonInventoryItem") Then
                            typProduct = clsProduct.GetProduct(_typConnectionVars, typMFG_JobPartsUsed.ProductID, False, True)
                            typMFG_JobPartsUsed._NonInventoryItem = typProduct.NonInventoryItem
                        Else
                            typMFG_JobPartsUsed._NonInventoryItem = .Item("_NonInventoryItem")
                        End If


                    End With ' With dtvView.Item(lRow)
                End If 'If dtvView.Count > lRow Then
            End If ' If dtvView Is Nothing Or dtvView.Table Is Nothing Then

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobPartsUsed

    End Function

    ''' <summary>
    ''' Builds an INSERT that writes every key field and both quantities exactly as the entity holds
    ''' them. Numbers are concatenated as text, while strings and dates go through the connector's
    ''' Str2SQL and Date2SQL. ID is not in the column list.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""
        Dim ts As cls_MFG_JobPartsUsed
        Try

            ts = typMFG_JobPartsUsed
            strSQL = " INSERT INTO [MFG_JobPartsUsed] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [JobID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [UOMID] "
            strSQL = strSQL & ", [SerialBatch] "
            strSQL = strSQL & ", [GradeID] "
            strSQL = strSQL & ", [UseByDate] "
            strSQL = strSQL & ", [MfgDate] "
            strSQL = strSQL & ", [PickedQty] "
            strSQL = strSQL & ", [UsedQty] "
            strSQL = strSQL & ", [WorkCentreID] "

            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  " & ts.JobID
            strSQL = strSQL & ", " & ts.ProductID
            strSQL = strSQL & ", " & ts.UOMID
            strSQL = strSQL & ", " & _dbcConnector.Str2SQL(ts.SerialBatch)
            strSQL = strSQL & ", " & ts.GradeID
            strSQL = strSQL & ", " & _dbcConnector.Date2SQL(ts.UseByDate)
            strSQL = strSQL & ", " & _dbcConnector.Date2SQL(ts.MfgDate)
            strSQL = strSQL & ", " & ts.PickedQty
            strSQL = strSQL & ", " & ts.UsedQty
            ' WorkCentreID is written as it stands, so zero is stored when the line has no work
            ' centre.
            strSQL = strSQL & ", " & ts.WorkCentreID

            strSQL = strSQL & " ) "
            ts = Nothing

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Adds the entity's PickedQty and UsedQty to the stored values rather than replacing them, on
    ''' the row whose product, batch, grade, job and dates match. Example: a stored row with 10
    ''' picked and 4 used, plus an entity with 0 and 3, ends at 10 picked and 7 used.
    ''' </summary>
    Public Function GetSQL_Update_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""
        Dim ts As cls_MFG_JobPartsUsed
        Try
            ts = typMFG_JobPartsUsed
            strSQL = " UPDATE [MFG_JobPartsUsed] "
            strSQL = strSQL & " SET "
            strSQL = strSQL & "  [PickedQty] = [PickedQty] + " & ts.PickedQty
            strSQL = strSQL & ", [UsedQty] = [UsedQty] + " & ts.UsedQty


            strSQL = strSQL & " WHERE "
            strSQL = strSQL & "   ProductID = " & ts.ProductID
            strSQL = strSQL & "   AND SerialBatch = " & _dbcConnector.Str2SQL(ts.SerialBatch)
            strSQL = strSQL & "   AND GradeID = " & ts.GradeID
            strSQL = strSQL & "   AND JobID =" & ts.JobID
            ' A date with year 1 is the unset default left by Populate_MFG_JobPartsUsed, so it
            ' must match a null column; any other date must match exactly.
            If ts.UseByDate.Year > 1 Then
                strSQL = strSQL & "   AND UseByDate = " & _dbcConnector.Date2SQL(ts.UseByDate)
            Else
                strSQL = strSQL & "   AND UseByDate IS NULL "
            End If
            If ts.MfgDate.Year > 1 Then
                strSQL = strSQL & "   AND MfgDate = " & _dbcConnector.Date2SQL(ts.MfgDate)
            Else
                strSQL = strSQL & "   AND MfgDate IS NULL "
            End If
            ts = Nothing

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Produces one SQL batch that updates the matching row when the key exists and inserts a new
    ''' row otherwise. The EXISTS condition repeats the update's WHERE key field for field. If one
    ''' is changed without the other, the update can miss the row the check found, or an insert can
    ''' duplicate it.
    ''' </summary>
    Public Function GetSQL_SavePartsUsed(typPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""

        Try
            With typPartsUsed
                strSQL = "IF EXISTS(SELECT ID FROM MFG_JobPartsUsed WHERE "
                strSQL = strSQL & " ProductID = " & .ProductID
                strSQL = strSQL & " AND SerialBatch = " & _dbcConnector.Str2SQL(.SerialBatch)
                strSQL = strSQL & " AND GradeID = " & .GradeID
                strSQL = strSQL & "  AND JobID =" & .JobID
                If .UseByDate.Year > 1 Then
                    strSQL = strSQL & "   AND UseByDate = " & _dbcConnector.Date2SQL(.UseByDate)
                Else
                    strSQL = strSQL & "   AND UseByDate IS NULL "
                End If
                If .MfgDate.Year > 1 Then
                    strSQL = strSQL & "   AND MfgDate = " & _dbcConnector.Date2SQL(.MfgDate)
                Else
                    strSQL = strSQL & "   AND MfgDate IS NULL "
                End If

                strSQL = strSQL & ")"

            End With
            ' Update and insert sit in separate branches, so an existing row gets the quantities
            ' added, while a new row stores them as they are.
            strSQL = strSQL & " BEGIN " & vbNewLine
            strSQL = strSQL & GetSQL_Update_MFG_JobPartsUsed(typPartsUsed) & vbNewLine & " END " & vbNewLine
            strSQL = strSQL & " ELSE " & vbNewLine & " BEGIN " & vbNewLine
            strSQL = strSQL & GetSQL_Insert_MFG_JobPartsUsed(typPartsUsed) & vbNewLine & " END " & vbNewLine

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes by row ID alone; no other field of the entity is looked at.
    ''' </summary>
    Public Function GetSQL_Delete_MFG_JobPartsUsed(ByVal typMFG_JobPartsUsed As cls_MFG_JobPartsUsed) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [MFG_JobPartsUsed] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typMFG_JobPartsUsed.ID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the column list that Populate_MFG_JobPartsUsed reads. sCondition is appended as it
    ''' stands, so it must begin with a space and carry its own WHERE, ORDER BY or both.
    ''' </summary>
    Public Function GetSQL_MFG_JobPartsUsed(Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [JobID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [UOMID] "
            strSQL = strSQL & ", [SerialBatch] "
            strSQL = strSQL & ", [GradeID] "
            strSQL = strSQL & ", [UseByDate] "
            strSQL = strSQL & ", [MfgDate] "
            strSQL = strSQL & ", [PickedQty] "
            strSQL = strSQL & ", [UsedQty] "
            strSQL = strSQL & ", [WorkCentreID] "
            strSQL = strSQL & " FROM [MFG_JobPartsUsed] "
            strSQL = strSQL & sCondition

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL


    End Function

    ''' <summary>
    ''' Loads all part lines of one job. A read error is reported and then cleared on the connector;
    ''' an empty result is returned without comment.
    ''' </summary>
    Public Function GetJobPartsUsed(ByVal lJobID As Int64) As DataSet

        Dim dts As New DataSet
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & lJobID)

            dts = _dbcConnector.GetDataSet(sSQL)
            If _dbcConnector.DatasetIsEmpty(dts) = LANTAVIA.Enums.TrueFalseErrorType.Err Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dts
    End Function


    ''' <summary>
    ''' Saves the job's completion lines and then settles stock. Each line is given the job's ID and
    ''' runs its own upsert transaction. The first failure returns False and leaves earlier lines
    ''' saved. With no lines, bOK starts True so the auto-pick still runs. typConnection is passed
    ''' on to the stock helpers, while the SQL here goes through the connector taken in the
    ''' constructor.
    ''' </summary>
    Public Function SaveJobPartsUsed(ByVal typMFGJob As cls_MFG_Job, bIsComplete As Boolean, bAllowNegative As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer
            ' The skip flag is reset here and set again by AutoPickExtraNeeded, so a value left
            ' from an earlier save does not carry over.
            typMFGJob._bSkipWIPBin = False
            If typMFGJob.CompletionPartsUsed.Count = 0 Then
                bOK = True
            End If

            With typMFGJob
                For i = 0 To .CompletionPartsUsed.Count - 1
                    typMFGJob.CompletionPartsUsed(i).JobID = typMFGJob.ID
                    sSQL = GetSQL_SavePartsUsed(typMFGJob.CompletionPartsUsed(i))
                    bOK = _dbcConnector.ExecTransaction(sSQL)
                    If Not bOK Then Return False
                Next
            End With ' With typMFGJob
            'need to check if there are any other parts under the used qty
            If bOK Then bOK = AutoPickExtraNeeded(typMFGJob, bAllowNegative, typConnection, bIsComplete)

            ' Surplus goes back only when the job is complete and the completed quantity equals
            ' the job quantity. By then the auto-pick has set shortfall and negative lines to
            ' fully picked, so only surplus lines remain for PutBackExcess.
            If bOK And bIsComplete And typMFGJob.CompletedQuantity = typMFGJob.Quantity Then
                bOK = PutBackExcess(typMFGJob, typConnection)
            End If

            Return bOK

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Issues stock for every inventory line whose used quantity differs from its picked quantity,
    ''' from bins chosen by fncGetBin. Unless the job is marked to skip it, each issue is mirrored
    ''' into the warehouse's work-in-progress bin. All movements are collected first and written
    ''' together, so a failure before the save writes none of them. Returns True when there is
    ''' nothing to do; returns False on a read error, a missing WIP bin, a failed save or a failed
    ''' update, or an exception.
    ''' </summary>
    Private Function AutoPickExtraNeeded(ByVal typMfgJob As cls_MFG_Job, bAllowNegative As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, bIsComplete As Boolean) As Boolean
        Dim flgOK As Boolean
        Try

            Dim sSQL As String = ""
            Dim i As Integer
            Dim lPrincipalID As Int64 = -1
            Dim typWMS_Trans As cls_WMS_StockTransaction
            Dim lstTrans As New List(Of cls_WMS_StockTransaction)()
            Dim dtsObj As DataSet
            Dim typMFGJobParts As cls_MFG_JobPartsUsed
            Dim dtvJobParts As DataView
            Dim typWH As cls_WMS_Warehouse
            Dim dAdjQty As Decimal = 0
            Dim lWorkCentreID As Int64 = 0
            Dim bNegativeTrans As Boolean = False
            Dim iSave As Integer = 0
            Dim dtDefVar As New clsDefaultValueVar(typConnection, "MFG_JOB")
            Dim bSkipWIPBinTrans As Boolean = False
            ' The MFG_JOB default SKIP_WIP_BIN_TRANSACTION is read through Val and compared with
            ' what clsYesNoVar gives for Yes, so a non-numeric setting reads as 0.
            If Val(dtDefVar.GetValue("SKIP_WIP_BIN_TRANSACTION")) = clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.Yes) Then bSkipWIPBinTrans = True
            typMfgJob._bSkipWIPBin = False
            If bSkipWIPBinTrans Then
                If bIsComplete Then 'only for completed Jobs possible because on placed or progress are jobs which dont have picked parts yet and there could be the wip bin missing i the objects. 
                    'check in entire Job if there are no parts picked at all
                    sSQL = "SELECT isnull(COUNT(ID),0) FROM MFG_JobPartsUsed WHERE JobID = " & typMfgJob.ID & " AND  PickedQty <> 0"
                    ' When no line of the job has been picked at all, the WIP bin is skipped for
                    ' the whole job, and issues are booked only against the picking bins.
                    dtsObj = _dbcConnector.GetDataSet(sSQL)
                    If _dbcConnector.DatasetIsEmpty(dtsObj) = TrueFalseErrorType.False Then
                        If dtsObj.Tables(0).Rows(0)(0) = 0 Then
                            typMfgJob._bSkipWIPBin = True
                        End If
                    End If
                End If
            End If

            ' Lines with any difference between picked and used are loaded, both shortfalls and
            ' surplus. Surplus lines with a used quantity of zero or more pass through the loop
            ' below without a movement.
            sSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & typMfgJob.ID & " AND  PickedQty - UsedQty <> 0")

            dtsObj = _dbcConnector.GetDataSet(sSQL)

            ' None means rows were found and processing continues. Err is reported and fails the
            ' save. Any other result, such as an empty set, means nothing to pick and counts as
            ' success.
            Select Case _dbcConnector.DatasetIsEmpty(dtsObj)
                Case LANTAVIA.Enums.TrueFalseErrorType.None
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    Return True

            End Select


            dtvJobParts = New DataView(dtsObj.Tables(0))
            ' The warehouse is read once; every line below uses its WIP bin and code.
            typWH = clsWarehouse.GetWarehouse(typConnection, typMfgJob.WarehouseID, True, False)
            For i = 0 To dtvJobParts.Count - 1

                'get data
                typMFGJobParts = Populate_MFG_JobPartsUsed(dtvJobParts, i)
                ' Non-inventory lines get no stock movement, but the final PickedQty update still
                ' covers them when they meet its condition.
                If typMFGJobParts._NonInventoryItem = LANTAVIA.Enums.YesNoType.Yes Then

                Else
                    ' The product warehouse record supplies the default bin used as a fallback,
                    ' and whether only the default bin may be used.
                    Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typMfgJob.WarehouseID, lPrincipalID, typMFGJobParts.ProductID, typConnection)
                        ' Setting the cursor to -1 makes the next fncGetBin call rebuild its bin
                        ' lists and totals for this product.
                        _iBinCount = -1
                        ' Example: used 10 and picked 6 leaves 4 to issue. Used 6 and picked 10
                        ' gives -4, which skips the loop unless the used quantity is itself
                        ' negative.
                        dAdjQty = typMFGJobParts.UsedQty() - typMFGJobParts.PickedQty()
                        'since all the detail records are in the job parts used we can assume that there is nothing if we loop here again if there's not enough in the first location
                        bNegativeTrans = False
                        ' A negative used quantity makes exactly one pass with a negative pick, so
                        ' the movement adds stock back to the chosen bin instead of taking it out.
                        If typMFGJobParts.UsedQty < 0 Then
                            bNegativeTrans = True
                        End If
                    iSave = 0
                    ' Each pass takes what one bin can give. fncGetBin leaves its cursor on the
                    ' bin just used, so the next pass moves on to the following row.
                    While dAdjQty > 0 Or bNegativeTrans
                        _dPickQty = dAdjQty
                        lWorkCentreID = typMfgJob.WorkCentreID
                        ' A work centre set on the line overrides the job's; the work centre
                        ' decides whether work-centre bin ranges are searched.
                        If typMFGJobParts.WorkCentreID > 0 Then
                            lWorkCentreID = typMFGJobParts.WorkCentreID
                        End If
                        _lBinLocationID = fncGetBin(typMFGJobParts.ProductID, typMfgJob.WarehouseID, lWorkCentreID, typProdWH.UseDefaultBinOnly = LANTAVIA.Enums.YesNoType.Yes)
                        iSave += 1
                        ' With no bin, or after 25 passes, the rest of the quantity goes to the
                        ' product's default bin. That sets dAdjQty to zero below and ends the
                        ' loop, even if the bin does not hold enough.
                        If _lBinLocationID <= 0 Or iSave > 25 Then
                            _lBinLocationID = typProdWH.BinLocationID
                            _dPickQty = dAdjQty
                            clsCommonFunctions.DebugWriteline("clsMFGJobPartsUsed(274) force end loop at:" & _iBinCount)
                        End If
                        typWMS_Trans = New cls_WMS_StockTransaction()

                        typWMS_Trans.PrincipalID = lPrincipalID
                        typWMS_Trans.ProductID = typMFGJobParts.ProductID
                        typWMS_Trans.WarehouseID = typMfgJob.WarehouseID
                        typWMS_Trans.BinLocationID = _lBinLocationID
                        typWMS_Trans.Serial_Batch = typMFGJobParts.SerialBatch
                        typWMS_Trans.GradeID = typMFGJobParts.GradeID
                        ' The issue row carries the pick as a negative quantity taken from the
                        ' picking bin; a negative pick turns it into a receipt.
                        typWMS_Trans.Qty = (_dPickQty * -1)

                        typWMS_Trans.TransactionDate = Now
                        typWMS_Trans.TransactionType = StockTransType.MFG
                        typWMS_Trans.ReferenceID = typMfgJob.ID
                        typWMS_Trans.Reference = ""
                        typWMS_Trans.UserID = _chlHandler.UserID
                        typWMS_Trans.UOMID = typMFGJobParts.UOMID
                        typWMS_Trans.TransactionQty = (_dPickQty * -1)
                        ' The document date is the job's completion date, while the transaction
                        ' date is the current time.
                        typWMS_Trans.DocumentDate = typMfgJob.DateCompleted
                        typWMS_Trans.UseByDate = typMFGJobParts.UseByDate
                        typWMS_Trans.MfgDate = typMFGJobParts.MfgDate
                        typWMS_Trans._IsWIPLocation = False
                        lstTrans.Add(typWMS_Trans)

                        ' The clone posts the same quantity with the opposite sign into the WIP
                        ' bin, so each issue from a picking bin is matched by stock entering WIP.
                        If Not typMfgJob._bSkipWIPBin Then

                            typWMS_Trans = typWMS_Trans.Clone
                            typWMS_Trans.Qty *= -1
                            typWMS_Trans.TransactionQty *= -1
                            'add a record in the MfgWarehouse as well because the used part is out of the WIP
                            typWMS_Trans.BinLocationID = typWH.WIPBinLocationID
                            ' A warehouse without a WIP bin stops the whole save before anything
                            ' is written, after showing a message that names the warehouse code.
                            If typWH.WIPBinLocationID = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("clsMFGJobPartsUsed_1", MsgBoxStyle.Exclamation, New String() {typWH.Code})
                                Return False
                            End If
                            typWMS_Trans._IsWIPLocation = True
                            lstTrans.Add(typWMS_Trans)
                        End If
                        'reduce the total to be picked
                        dAdjQty -= _dPickQty
                        ' A negative line is handled in a single pass, whatever bin fncGetBin
                        ' returned.
                        If bNegativeTrans Then Exit While
                    End While
                End If

            Next

            ' When every line was non-inventory or surplus only, nothing is written and the result
            ' is success.
            If lstTrans.Count = 0 Then Return True


            ' All movements go into one SQL transaction. Stock levels are then updated from the
            ' same list, honouring bAllowNegative.
            sSQL = clsStockTransaction.SaveStocktransactions(lstTrans, typConnection)

            flgOK = _dbcConnector.ExecTransaction(sSQL)

            If flgOK Then flgOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, bAllowNegative, False, False)

            ' Lines are marked only after both stock steps succeed, so a failure leaves their
            ' picked quantities unchanged in the table.
            If flgOK Then
                ' Lines whose shortfall was just picked, and lines with a negative used quantity,
                ' are marked as fully picked. Other surplus lines keep their PickedQty for
                ' PutBackExcess.
                sSQL = "UPDATE MFG_JobPartsUsed SET PickedQty = UsedQty WHERE JobID = " & typMfgJob.ID
                sSQL &= " AND (PickedQty - UsedQty < 0 OR UsedQty < 0) "
                flgOK = _dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return flgOK

    End Function

    ''' <summary>
    ''' Returns the bin for the next pick step of one product and may lower _dPickQty to what that
    ''' bin can give. When the cursor is below zero, it rebuilds the ranked ranges, the batch-bin
    ''' rows and their totals, and returns a candidate row. On later calls, or when the rebuild
    ''' found no candidate, it walks the rows from the one after the cursor, rechecking live stock.
    ''' A result of 0 means no bin.
    ''' </summary>
    Private Function fncGetBin(ByVal lProductID As Int64, ByVal lWarehouseID As Int64, lWorkCentreID As Int64, bDefaultBinOnly As Boolean) As Int64


        '1. Check in the work centre if there a bin1-bin2 range for that  warehouse
        '2. Get the default from the product warehouse table
        '3. If none found then fill location from
        '   - any other bin location for the product with existing qty, start with the lowest one
        '   -Else any bin which is closest to the product
        Dim lBinLocationID As Int64 = 0
        '4. Any Bin
        '    -Else simply pick the first bin in the warehouse alfabetically             
        Dim lprodWHID As Int64 = 0
        Dim sql As String = ""
        Dim sqlf As String = ""
        Dim sqlt As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim iRanking As Integer = 0
        Dim dtsPart As DataSet
        Dim dBinQty As Decimal
        Dim drFrom As DataRow
        Dim dr As DataRow
        Dim sSource As String = ""
        Dim lAvlBinStockID As Int64 = 0
        Dim lAvlWCBinStockID As Int64 = 0

        Dim lNewBinStockID As Int64 = 0
        Dim iNewBinRow, iAvlBinRow, iAvlWCBinRow As Integer

        Try
            ' The bin lists and totals are rebuilt whenever _iBinCount is less than zero.
            ' AutoPickExtraNeeded sets it to -1 before each product line, so the lists always
            ' belong to the current product.
            If _iBinCount < 0 Then

                Try
                    ' Clearing keeps the tables and their columns so rows can be added again;
                    ' errors raised here are ignored.
                    If Not _dtsBinsPriority Is Nothing Then _dtsBinsPriority.Clear()
                    If Not _dtsBinsQty Is Nothing Then _dtsBinsQty.Clear()
                Catch mye As Exception
                End Try

                _iBinCount = -1
                _dTotQtyInBins = 0
                _dTotQtyInWCBins = 0

                ' Work-centre ranges apply to this warehouse or to all warehouses (warehouse 0),
                ' and are ordered by ranking and then code.
                If lWorkCentreID > 0 Then

                    sSource = "WC"
                    sql = "SELECT BIN1.Code BinFr, BIN2.Code BinTo, Ranking, '" & sSource & "' as SRC"
                    sql = sql & " FROM MFG_WorkCentreBins  WCB "
                    sql = sql & " left join WMS_BinLocation BIN1 on Bin1.ID = WCB.BinLocationFromID"
                    sql = sql & " left join WMS_BinLocation BIN2 on Bin2.ID = WCB.BinLocationToID "
                    sql = sql & " Where (WCB.WarehouseID = 0 "
                    If lWarehouseID > 0 Then
                        sql &= "or WCB.warehouseID = " & lWarehouseID
                    End If
                    sql &= ")"
                    sql = sql & " AND WCB.WorkCentreID = " & lWorkCentreID
                    sql = sql & " Order By WCB.Ranking, BIN1.Code, BIN2.CODE "

                    _dtsBinsPriority = _dbcConnector.GetDataSet(sql)


                    ' iRanking starts from the last, highest, work-centre ranking, so any rows
                    ' added later rank after the work-centre ranges.
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                        i = _dtsBinsPriority.Tables(0).Rows.Count - 1
                        iRanking = _dtsBinsPriority.Tables(0).Rows(i).Item("Ranking")
                    End If

                End If


                ' Product ranges are read only when the work centre gave no ranges or there is no
                ' work centre.
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.True Or lWorkCentreID <= 0 Then
                    'get bins defined linked to the product warehouse/bin
                    sSource = "GEN"
                    sql = "SELECT BIN1.Code BinFr, BIN2.Code BinTo, WHB.Ranking, '" & sSource & "' as SRC"
                    sql = sql & " FROM WMS_ProdWHBinRange  WHB "
                    sql = sql & " left join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationFromID"
                    sql = sql & " left join WMS_BinLocation BIN2 on Bin2.ID = WHB.BinLocationToID "
                    sql = sql & " left join WMS_ProdWH PWH on WHB.ProductWarehouseID = PWH.ID "
                    sql = sql & " Where PWH.WarehouseID = " & lWarehouseID
                    sql = sql & " AND PWH.ProductID = " & lProductID
                    sql = sql & " Order By WHB.Ranking, BIN1.Code, BIN2.CODE  "
                    dtsPart = _dbcConnector.GetDataSet(sql)

                    ' These rows are appended only when the priority list already holds rows;
                    ' otherwise the check below makes the product ranges the list.
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                        If _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                            'Add bins defined in the product warehouse
                            For i = 0 To dtsPart.Tables(0).Rows.Count - 1
                                sqlf = dtsPart.Tables(0).Rows(i).Item("BinFr")
                                sqlt = dtsPart.Tables(0).Rows(i).Item("BinTo")
                                iRanking += 1
                                dr = _dtsBinsPriority.Tables(0).NewRow()
                                dr.Item("BinFr") = sqlf
                                dr.Item("BinTo") = sqlt
                                dr.Item("Ranking") = iRanking
                                dr.Item("SRC") = sSource
                                _dtsBinsPriority.Tables(0).Rows.Add(dr)
                            Next
                        End If
                    End If
                    ' The product-range result becomes the priority list when no list exists yet
                    ' or the list is empty.
                    If _dtsBinsPriority Is Nothing OrElse _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) <> LANTAVIA.Enums.TrueFalseErrorType.None Then
                        _dtsBinsPriority = dtsPart
                        clsCommonFunctions.DebugWriteline("clsMFGJobParts(400)" & sql)
                    End If
                End If

                Try
                    ' When the product may use its default bin only, every range is dropped, so
                    ' the default-bin step below becomes the whole list.
                    If bDefaultBinOnly And _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then _dtsBinsPriority.Tables(0).Rows.Clear()
                Catch myex As Exception

                End Try


                i = 0
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then i = _dtsBinsPriority.Tables(0).Rows.Count
                ' Without ranges, the product's default bin becomes a one-code range, with BinFr
                ' equal to BinTo, ranked after anything read so far.
                If i = 0 Then
                    'Add the product default bin
                    sSource = "DFT"
                    sql = "SELECT BIN1.Code as BinFr, BIN1.Code as BinTo, '1' as Ranking , '" & sSource & "' as SRC"
                    sql = sql & " FROM WMS_ProdWH  WHB "
                    sql = sql & " join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationID"
                    sql = sql & " Where WHB.warehouseID = " & lWarehouseID & " AND WHB.BinLOcationID > 0"
                    sql = sql & " AND WHB.ProductID = " & lProductID
                    sql = sql & " Order By BIN1.Code "
                    dtsPart = _dbcConnector.GetDataSet(sql)
                    If _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                        'Add bins defined in the product warehouse
                        For i = 0 To dtsPart.Tables(0).Rows.Count - 1
                            sqlf = dtsPart.Tables(0).Rows(i).Item("BinFr")
                            sqlt = sqlf
                            iRanking += 1
                            dr = _dtsBinsPriority.Tables(0).NewRow()
                            dr.Item("BinFr") = sqlf
                            dr.Item("BinTo") = sqlt
                            dr.Item("Ranking") = iRanking
                            dr.Item("SRC") = sSource
                            _dtsBinsPriority.Tables(0).Rows.Add(dr)
                        Next
                    Else
                        clsCommonFunctions.DebugWriteline("clsMFGJobParts(419)" & sql)
                    End If
                End If
                i = 0
                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then i = _dtsBinsPriority.Tables(0).Rows.Count
                Try
                    If i = 0 Then
                        'there are no bins at all, so add a fictional one
                        sqlf = " "
                        sqlt = "ZZZZZZZZZZZZZ"

                        ' The catch-all row spans from a blank code to a long code, so the
                        ' quantity query below searches every bin code that sorts between the two.
                        iRanking += 1

                        sSource = "ZZZ"
                        Dim dt As New DataTable
                        _dtsBinsPriority.Tables.Add(dt)
                        dr = _dtsBinsPriority.Tables(0).NewRow()
                        dr.Item("BinFr") = sqlf
                        dr.Item("BinTo") = sqlt
                        dr.Item("Ranking") = iRanking
                        dr.Item("SRC") = sSource
                        _dtsBinsPriority.Tables(0).Rows.Add(dr)

                    End If '  If i = 0 
                Catch myexp As Exception
                    clsCommonFunctions.DebugWriteline("clsMFGJobParts(433) err:" & myexp.Message)
                    clsCommonFunctions.DebugWriteline("clsMFGJobParts(433) Bins empty?:" & _dbcConnector.DatasetIsEmpty(_dtsBinsPriority).ToString)
                End Try
                clsCommonFunctions.DebugWriteline("clsMFGJobParts(435) Bins empty?:" & _dbcConnector.DatasetIsEmpty(_dtsBinsPriority).ToString)

                Try
                    ' The quantity list and totals restart here, so a rebuild never mixes in rows
                    ' of another product.
                    If Not _dtsBinsQty Is Nothing Then _dtsBinsQty.Clear()
                Catch myex As Exception

                End Try
                _dTotQtyInBins = 0
                _dTotQtyInWCBins = 0
                lAvlBinStockID = 0
                lAvlWCBinStockID = 0
                lBinLocationID = 0
                lNewBinStockID = 0
                'fill the qty's
                'first for the defined ones, then for the other ones

                If _dbcConnector.DatasetIsEmpty(_dtsBinsPriority) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                    For i = 0 To _dtsBinsPriority.Tables(0).Rows.Count - 1

                        sqlf = _dtsBinsPriority.Tables(0).Rows(i).Item("BinFr")
                        sqlt = _dtsBinsPriority.Tables(0).Rows(i).Item("BinTo")
                        sSource = _dtsBinsPriority.Tables(0).Rows(i).Item("SRC")

                        ' For each range in ranking order, the query lists this product's batch
                        ' bins whose code lies inside the range and whose stock is not past its
                        ' use-by date. On-hand minus reserved is taken as the available quantity.
                        sql = "SELECT WHB.ID, WHB.BinLocationID, SohQty - ReservedQty AS AvailQty, BIN1.Code AS BinFr "
                        sql &= " FROM WMS_ProdWHBatchBin  WHB "
                        sql &= " left join WMS_BinLocation BIN1 on Bin1.ID = WHB.BinLocationID"
                        sql &= " Where WHB.warehouseID = " & lWarehouseID
                        sql &= " AND WHB.ProductID = " & lProductID
                        sql &= " AND Bin1.CODE >= '" & Replace(sqlf, "'", "''") & "'"
                        sql &= " AND Bin1.CODE <= '" & Replace(sqlt, "'", "''") & "'"

                        ' Today's date is written as yyyy/MM/dd text, so rows whose use-by date is
                        ' before today are left out.
                        sql &= " AND (UseByDate is NULL or UseByDate >= '" & Format(Date.Today, "yyyy/MM/dd") & "')"

                        ' Within a range, bins come in code order, then batch, use-by date and row
                        ' ID; the walk later follows this same order.
                        sql &= " Order By BIN1.Code, Serial_Batch, useByDate, WHB.ID   "

                        dtsPart = _dbcConnector.GetDataSet(sql)
                        ' While _dtsBinsQty is empty, it takes this range's columns, so the rows of
                        ' every range are appended and feed the totals and candidate bins.
                        If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) <> LANTAVIA.Enums.TrueFalseErrorType.None And _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then _dtsBinsQty = dtsPart.Clone()
                        If _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                            'Add a new Row to the From Dataset
                            For j = 0 To dtsPart.Tables(0).Rows.Count - 1
                                lprodWHID = dtsPart.Tables(0).Rows(j).Item("ID")
                                lBinLocationID = dtsPart.Tables(0).Rows(j).Item("BinLocationID")
                                dBinQty = dtsPart.Tables(0).Rows(j).Item("AvailQty")
                                sqlf = dtsPart.Tables(0).Rows(j).Item("BinFr")
                                drFrom = _dtsBinsQty.Tables(0).NewRow()
                                drFrom.Item("ID") = lprodWHID
                                drFrom.Item("BinLocationID") = lBinLocationID
                                drFrom.Item("AvailQty") = dBinQty
                                drFrom.Item("BinFr") = sqlf
                                _dtsBinsQty.Tables(0).Rows.Add(drFrom)

                                ' The first row with positive stock over all ranges, in priority
                                ' order, becomes the general candidate.
                                _dTotQtyInBins += dBinQty
                                If dBinQty > 0 And lNewBinStockID = 0 Then
                                    lNewBinStockID = lBinLocationID
                                    iNewBinRow = _dtsBinsQty.Tables(0).Rows.Count - 1
                                End If
                                If sSource = "WC" Then

                                    _dTotQtyInWCBins += dBinQty
                                    ' The running work-centre total already includes this row, so
                                    ' the test holds when the earlier work-centre rows sum to zero
                                    ' or less. Example: rows of 0 and 4 make the second row the
                                    ' candidate. Rows of 5 and 3 keep the first, because 3 is
                                    ' below the total of 8.
                                    If dBinQty >= _dTotQtyInWCBins Then
                                        lAvlBinStockID = lBinLocationID
                                        iAvlBinRow = _dtsBinsQty.Tables(0).Rows.Count - 1
                                    End If
                                    ' The first work-centre row is kept as a second choice,
                                    ' whatever its quantity.
                                    If lAvlWCBinStockID = 0 Then
                                        lAvlWCBinStockID = lBinLocationID
                                        iAvlWCBinRow = _dtsBinsQty.Tables(0).Rows.Count - 1
                                    End If
                                End If

                            Next


                        ElseIf _dbcConnector.DatasetIsEmpty(_dtsBinsQty) <> LANTAVIA.Enums.TrueFalseErrorType.None Then
                            ' While no range has yielded rows, the empty or failed result of this
                            ' range is kept as the list.
                            _dtsBinsQty = dtsPart
                        End If

                    Next 'For i = 0 To dtsbins.Count - 1


                End If 'If dts.count >0 
            End If

        Catch ex As Exception
            clsCommonFunctions.DebugWriteline("clsMFGJobPartsUsed(478)" & ex.Message)
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' A work-centre row wins over the general candidate, and fncCandidateBin places the cursor
        ' on it, so the next call walks on from the row after it. A work-centre row is returned
        ' even when its available quantity is zero or less; in that case _dPickQty is not lowered.
        If lAvlWCBinStockID > 0 Then
            If lAvlBinStockID > 0 Then
                Return fncCandidateBin(iAvlBinRow)
            Else
                Return fncCandidateBin(iAvlWCBinRow)
            End If
        Else
            If lNewBinStockID > 0 Then
                Return fncCandidateBin(iNewBinRow)
            Else

                ' This branch covers two cases. Either the lists were just built without stock,
                ' leaving the cursor at -1 so the walk starts at row 0, or this is a later call
                ' for the same product and the walk moves past the row used last.
                lBinLocationID = 0
                _iBinCount += 1
                Try

                    Try
                        ' With no quantity rows, the first bin in the warehouse whose code is at
                        ' or after the start of the first range is used.
                        If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) = LANTAVIA.Enums.TrueFalseErrorType.True Then
                            'get the default Bin for the Warehouse
                            'get last Bin
                            sqlf = _dtsBinsPriority.Tables(0).Rows(0).Item("BinFr")
                            sql = "SELECT TOP 1 ID FROM WMS_BinLocation "
                            sql = sql & " WHERE CODE >= " & _dbcConnector.Str2SQL(sqlf) & " AND WarehouseID = " & lWarehouseID
                            sql = sql & " Order BY CODE"
                            dtsPart = _dbcConnector.GetDataSet(sql)
                            Select Case _dbcConnector.DatasetIsEmpty(dtsPart)
                                Case LANTAVIA.Enums.TrueFalseErrorType.None

                                    lBinLocationID = dtsPart.Tables(0).Rows(0).Item("ID")

                                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End Select
                            Return lBinLocationID
                        End If
                    Catch ex As Exception
                        clsCommonFunctions.DebugWriteline("clsMFGJobPartsUsed(496) no Bin/Qty info found:" & ex.Message)
                        Return lBinLocationID
                    End Try


                    ' The walk returns without moving the cursor, so each call resumes at the row
                    ' after the one it returned last.
                    While _iBinCount <= _dtsBinsQty.Tables(0).Rows.Count - 1

                        lprodWHID = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("ID")
                        lBinLocationID = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("BinLocationID")
                        dBinQty = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("AvailQty")
                        sqlf = _dtsBinsQty.Tables(0).Rows(_iBinCount).Item("BinFr")
                        ' The stored quantity is swapped for the live one read by row ID, so the
                        ' total reflects this row's current stock.
                        _dTotQtyInBins -= dBinQty

                        'Now check which qty is still available
                        sql = "Select SohQty - ReservedQty AvlQ "
                        sql = sql & " FROM WMS_ProdWHBatchBin  WHERE ID = " & lprodWHID
                        dtsPart = _dbcConnector.GetDataSet(sql)
                        If _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                            dBinQty = dtsPart.Tables(0).Rows(0)(0)
                        Else
                            dBinQty = 0
                        End If
                        _dTotQtyInBins += dBinQty

                        clsCommonFunctions.DebugWriteline("  *OK* clsMFGJobPartsUsed(517) OK Qty/Bin found:" & dBinQty & " " & sqlf)
                        'now the Bin Is prioritized
                        If dBinQty > 0 Then

                            'this is clear now, the qty is in the product warehouse bin
                            If dBinQty <> _dTotQtyInBins Then
                                If dBinQty < _dPickQty Then
                                    _dPickQty = dBinQty
                                End If
                            End If
                            Return lBinLocationID
                        End If

                        'the qty in the first Bin is less than the qty to take from there.
                        'so now Bin the extra qty from the other Bins
                        _iBinCount += 1
                    End While
                    ' Past the last row, the first quantity row takes the rest, whatever it holds.
                    ' Without rows, the first bin at or after the first range's start code is
                    ' used.
                    lBinLocationID = 0
                    If _dbcConnector.DatasetIsEmpty(_dtsBinsQty) = LANTAVIA.Enums.TrueFalseErrorType.None Then


                        lBinLocationID = _dtsBinsQty.Tables(0).Rows(0).Item("BinLocationID")

                    Else

                        sqlf = _dtsBinsPriority.Tables(0).Rows(0).Item("BinFr")
                        sql = "SELECT TOP 1 ID FROM WMS_BinLocation "
                        sql = sql & " WHERE CODE >= " & _dbcConnector.Str2SQL(sqlf) & " AND WarehouseID = " & lWarehouseID
                        sql = sql & " Order BY CODE"
                        dtsPart = _dbcConnector.GetDataSet(sql)
                        If _dbcConnector.DatasetIsEmpty(dtsPart) = LANTAVIA.Enums.TrueFalseErrorType.None Then
                            lBinLocationID = dtsPart.Tables(0).Rows(0).Item("ID")
                        End If

                    End If
                    Return lBinLocationID

                Catch ex As Exception
                    clsCommonFunctions.DebugWriteline("clsMFGJobPartsUsed(512)" & ex.Message)
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                    Return lBinLocationID
                End Try

            End If

        End If

        'Using the default warehouse Bin 
        'Find another available bin for the product with sufficient qty and the lowest ATP
        'if none found find another available bin with less qty and lowest ATP
        'If none found then a Bin which is closest the default warehouse Bin

    End Function

    ''' <summary>
    ''' Returns the bin of the given quantity row, lowers _dPickQty to that row's available
    ''' quantity as the row walk does, and leaves the cursor on that row.
    ''' </summary>
    Private Function fncCandidateBin(ByVal iRow As Integer) As Int64
        ' The quantity stored at build time is used here, not a live read. Example: rows of 4 and
        ' 8 with a pick of 10 lower the pick to 4. A row of 3 that is the only stock leaves the
        ' pick at 10.
        Dim dQty As Decimal = _dtsBinsQty.Tables(0).Rows(iRow).Item("AvailQty")
        If dQty > 0 And dQty <> _dTotQtyInBins And dQty < _dPickQty Then _dPickQty = dQty
        ' Leaving the cursor on this row makes the next call for the same product start its walk
        ' at the following row.
        _iBinCount = iRow
        Return _dtsBinsQty.Tables(0).Rows(iRow).Item("BinLocationID")
    End Function

    ''' <summary>
    ''' Moves surplus stock of a completed job. For each inventory line with more picked than used
    ''' and a used quantity of zero or more, the difference leaves the warehouse WIP bin and enters
    ''' the product's default bin. Movements are saved together, stock levels are updated, and then
    ''' every line of the job gets PickedQty equal to UsedQty. Returns True when no line qualifies,
    ''' and False on a read error or a failed step.
    ''' </summary>
    Private Function PutBackExcess(typMfgJob As cls_MFG_Job, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim flgOK As Boolean
        Try

            Dim sSQL As String = ""
            Dim i As Integer
            Dim lPrincipalID As Int64 = -1
            Dim typWMS_Trans As cls_WMS_StockTransaction
            Dim lstTrans As New List(Of cls_WMS_StockTransaction)()
            Dim dtsObj As DataSet
            Dim typMFGJobParts As cls_MFG_JobPartsUsed
            Dim dtvJobParts As DataView
            Dim typWH As cls_WMS_Warehouse

            ' Lines with a negative used quantity are left out because AutoPickExtraNeeded handles
            ' them.
            sSQL = GetSQL_MFG_JobPartsUsed(" WHERE JobID = " & typMfgJob.ID & " AND  PickedQty - UsedQty > 0 AND UsedQty >= 0")

            dtsObj = _dbcConnector.GetDataSet(sSQL)

            Select Case _dbcConnector.DatasetIsEmpty(dtsObj)
                Case LANTAVIA.Enums.TrueFalseErrorType.None
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    Return True

            End Select


            dtvJobParts = New DataView(dtsObj.Tables(0))
            typWH = clsWarehouse.GetWarehouse(typConnection, typMfgJob.WarehouseID, True, False)
            For i = 0 To dtvJobParts.Count - 1

                'get data
                typMFGJobParts = Populate_MFG_JobPartsUsed(dtvJobParts, i)

                If typMFGJobParts._NonInventoryItem = LANTAVIA.Enums.YesNoType.Yes Then Continue For
                Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typMfgJob.WarehouseID, lPrincipalID, typMFGJobParts.ProductID, typConnection)


                typWMS_Trans = New cls_WMS_StockTransaction()

                typWMS_Trans.PrincipalID = lPrincipalID
                typWMS_Trans.ProductID = typMFGJobParts.ProductID
                ' Both rows use WarehouseID, the warehouse in which the WIP bin and the default bin
                ' are looked up.
                typWMS_Trans.WarehouseID = typMfgJob.WarehouseID   'from the wip location
                typWMS_Trans.BinLocationID = typWH.WIPBinLocationID
                typWMS_Trans.Serial_Batch = typMFGJobParts.SerialBatch
                typWMS_Trans.GradeID = typMFGJobParts.GradeID
                ' Example: picked 10 and used 7 gives -3 in the WIP bin here and, in the clone
                ' below, +3 in the default bin.
                typWMS_Trans.Qty = ((typMFGJobParts.PickedQty - typMFGJobParts.UsedQty) * -1)
                typWMS_Trans.TransactionDate = Now
                typWMS_Trans.TransactionType = StockTransType.MFG
                typWMS_Trans.ReferenceID = typMfgJob.ID
                typWMS_Trans.Reference = ""
                typWMS_Trans.UserID = _chlHandler.UserID
                typWMS_Trans.UOMID = typMFGJobParts.UOMID
                typWMS_Trans.TransactionQty = ((typMFGJobParts.PickedQty - typMFGJobParts.UsedQty) * -1)
                typWMS_Trans.DocumentDate = typMfgJob.DateCompleted
                typWMS_Trans.UseByDate = typMFGJobParts.UseByDate
                typWMS_Trans.MfgDate = typMFGJobParts.MfgDate
                typWMS_Trans._IsWIPLocation = True
                lstTrans.Add(typWMS_Trans)
                typWMS_Trans = typWMS_Trans.Clone
                'add a record in the MfgWarehouse as well because the used part is out of the WIP
                typWMS_Trans.BinLocationID = typProdWH.BinLocationID
                ' Flipping both quantities on the clone makes the default bin receive exactly what
                ' WIP gave up.
                typWMS_Trans.Qty *= -1
                typWMS_Trans.TransactionQty *= -1
                typWMS_Trans._IsWIPLocation = False
                lstTrans.Add(typWMS_Trans)

            Next

            If lstTrans.Count = 0 Then Return True

            sSQL = clsStockTransaction.SaveStocktransactions(lstTrans, typConnection)

            flgOK = _dbcConnector.ExecTransaction(sSQL)

            ' False is passed where AutoPickExtraNeeded passes bAllowNegative.
            If flgOK Then flgOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, False, False, False)

            If flgOK Then
                ' This resets every line of the job, including the non-inventory lines skipped
                ' above, so all lines end fully picked.
                sSQL = "UPDATE MFG_JobPartsUsed SET PickedQty = UsedQty WHERE JobID = " & typMfgJob.ID
                flgOK = _dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return flgOK

    End Function

End Class
