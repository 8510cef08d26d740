' Posts a manufacturing job's completion to stock and, once the job is fully done, rolls its costs
' up into per-unit product costs. UpdateStockLevels first builds a list of stock transactions: one
' positive movement for each new completion line, and a negative movement from the WIP bin for
' each inventory part used. It saves that list, updates stock levels, and only then calls
' UpdateProductCosts. That call writes the per-unit costs to Product, MFG_JOB and MFG_TimeCard.
' _dteLastDate carries the last completion date from the completion loop into the part
' transactions, and _iNumDigitsRounding caches the cost rounding precision between calls.
' GetSQL_RollbackCommitments returns a SQL batch that reduces on-order quantities, with
' GetSQL_RollbackLinesCommit's committed-quantity rollback appended to it.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' CompleteDate of the last new completion line handled by UpdateStockLevels; it becomes the
    ''' DocumentDate of every part-consumption transaction written after that loop.
    ''' </summary>
    Private _dteLastDate As Date
    ''' <summary>
    ''' Decimal places used to round per-unit costs. When it holds -1, it is loaded from the
    ''' PRODUCT_COST setting COST_PRECISION_RESULT and then kept for later calls.
    ''' </summary>
    Private _iNumDigitsRounding As Integer

#Region "Procedures and Functions"

#Region "Private Procedures"

#Region "Update Stock Levels"

    ''' <summary>
    ''' Returns False if a product-warehouse record or bin is missing, if saving or stock updating
    ''' fails, if costing fails, or if an exception occurs. dtvCompleteJob is passed on to
    ''' UpdateProductCosts as its parts view.
    ''' </summary>
    Private Function UpdateStockLevels(ByVal typMFGJob As cls_MFG_Job, ByVal bAllowNegativeStock As Boolean, ByVal dtsVarAllocate As DataSet, ByVal dtvParts As DataView, ByVal dtvCompleteJob As DataView, ByVal bIsComplete As Boolean) As Boolean
        'This function updates the stock levels for products and all transactions need 
        'to be captured into STK_Transaction.
        Const mstrMethodName As String = "UpdateStockLevels"

        Dim intCount As Integer
        Dim bolDone As Boolean = True

        Try
            '************
            'STOCK TRANSACTION FROM COMPLETING THE JOB
            '************
            Dim mTrans As New List(Of cls_WMS_StockTransaction)
            Dim decTotalQty As Decimal

            ' Caches the product-warehouse record per warehouse ID, so several completion lines
            ' into one warehouse need only one lookup.
            Dim hshProdWH As New Hashtable
            Dim hshBin As New Hashtable

            Dim clsProdWH As cls_WMS_ProdWH
            Dim strProdWH As String = ""
            Dim strSQL As String = ""

            Dim typOtherProdAltUOM As New LANTAVIA.Entities.cls_ProdAltUOM

            Dim lngPrincipalID As Long
            Dim lngWIPBinID As Long
            Dim lngBinID As Long
            Dim intMoveno As Integer

            ' Caches warehouses by ID. The job's own warehouse is loaded first because its WIP bin
            ' is needed for the part transactions.
            Dim dicWarehouse As New Dictionary(Of Long, cls_WMS_Warehouse)
            'Get finished goods from the workcentre
            Dim typWorkCentre As New cls_MFG_WorkCentre
            typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(typMFGJob.WorkCentreID, _typConnection)

            ' Every transaction uses principal -1, the same principal the rollback SQL below
            ' filters on.
            lngPrincipalID = -1
            dicWarehouse.Add(typMFGJob.WarehouseID, clsWarehouse.GetWarehouse(_typConnection, typMFGJob.WarehouseID, True, False))

            lngWIPBinID = dicWarehouse(typMFGJob.WarehouseID).WIPBinLocationID

            ' The transaction UOM comes from the first process's UOM. When there are no completion
            ' lines or no processes, the UOM object stays a freshly created instance.
            If typMFGJob.CompletionLines.Length > 0 And typMFGJob.Processes.Length > 0 Then
                typOtherProdAltUOM = clsProdAltUOM.GetProdAltUOM(_typConnection, lngPrincipalID, typMFGJob.ProductID, typMFGJob.Processes(0).UOMID)
            End If

            For intCount = 0 To typMFGJob.CompletionLines.Length - 1
                ' Only completion lines whose ID is 0 produce a transaction, and only their
                ' quantities are added to decTotalQty.
                If typMFGJob.CompletionLines(intCount).ID = 0 Then
                    'write a transaction for every completion line

                    'Quantity completed so far
                    decTotalQty = decTotalQty + typMFGJob.CompletionLines(intCount).Quantity

                    ' Taking Count before Add gives the index of the element about to be added.
                    ' For example, with 2 transactions already listed, intMoveno is 2.
                    intMoveno = mTrans.Count

                    mTrans.Add(New cls_WMS_StockTransaction)

                    With typMFGJob.CompletionLines(intCount)
                        'Allow completing product into a bin
                        If Not dicWarehouse.ContainsKey(.WarehouseID) Then
                            dicWarehouse.Add(.WarehouseID, clsWarehouse.GetWarehouse(_typConnection, .WarehouseID, True, False))
                        End If

                        ' In single-bin-product warehouses, the bin comes from the product's
                        ' warehouse record. Otherwise it is the warehouse's finished-goods bin. In
                        ' both cases the work centre's finished-goods bin overrides it when set
                        ' and in the same warehouse.
                        If dicWarehouse(.WarehouseID).SingleBinProduct = YesNoType.tYES Then
                            If hshProdWH.Item(.WarehouseID) Is Nothing Then

                                strProdWH = " WHERE WarehouseID = " & .WarehouseID
                                strProdWH = strProdWH & " AND ProductID = " & typMFGJob.ProductID
                                clsProdWH = clsProductWarehouse.GetWMS_ProdWH(_typConnection, strProdWH, True)

                                'GET ProdWh
                                If clsProdWH.ID = 0 Then
                                    clsCommonFunctions.DebugWriteline("clsMFGJOb(1475) **********PROD WH MISSING******stock not updated")
                                    RaiseError("clsMFGJob_3", .WarehouseID, typMFGJob.ProductID)
                                    Return False
                                End If

                                hshProdWH.Item(.WarehouseID) = clsProdWH
                            Else
                                clsProdWH = hshProdWH.Item(.WarehouseID)
                            End If
                            lngBinID = clsProdWH.BinLocationID

                            If typWorkCentre.FinGoodsBinID > 0 And typWorkCentre.FinGoodsWhsID = .WarehouseID Then
                                lngBinID = typWorkCentre.FinGoodsBinID
                            End If

                            'Get Bin Location ID
                            'Not possible to ship a transaction without a BIN
                            If lngBinID = 0 Then
                                _chlHandler.MLMsg_Handler("clsMFGJob_6", MsgBoxStyle.Exclamation)
                                clsCommonFunctions.DebugWriteline("clsMFGJOb(1491) **********BIN MISSING**********stock not updated" & .WarehouseID)
                                Return False
                            End If

                        Else
                            lngBinID = dicWarehouse(.WarehouseID).FGBinLocationID

                            If typWorkCentre.FinGoodsBinID > 0 And typWorkCentre.FinGoodsWhsID = .WarehouseID Then
                                lngBinID = typWorkCentre.FinGoodsBinID
                            End If

                            'Get Bin Location ID
                            'Not possible to ship a transaction without a BIN
                            If lngBinID = 0 Then
                                _chlHandler.MLMsg_Handler("clsMFGJob_7", MsgBoxStyle.Exclamation, dicWarehouse(.WarehouseID).Code)
                                clsCommonFunctions.DebugWriteline("clsMFGJOb(1504) **********BIN MISSING**********stock not updated")
                                Return False
                            End If
                        End If

                        mTrans(intMoveno).PrincipalID = lngPrincipalID
                        mTrans(intMoveno).ProductID = typMFGJob.ProductID
                        mTrans(intMoveno).WarehouseID = .WarehouseID
                        mTrans(intMoveno).BinLocationID = lngBinID
                        mTrans(intMoveno).Serial_Batch = .SerialBatch
                        mTrans(intMoveno).UseByDate = .UseByDate
                        mTrans(intMoveno).Qty = .Quantity
                        ' TransactionDate records when the posting happened, while DocumentDate
                        ' keeps the completion line's own date.
                        mTrans(intMoveno).TransactionDate = Now
                        mTrans(intMoveno).DocumentDate = .CompleteDate
                        mTrans(intMoveno).TransactionType = StockTransType.tSTKJOBCOMPLETE
                        mTrans(intMoveno).ReferenceID = typMFGJob.ID
                        mTrans(intMoveno).UserID = _chlHandler.UserID
                        ' The UOM ID is set, but TransactionQty is the completion quantity
                        ' unchanged, with no conversion applied.
                        mTrans(intMoveno).UOMID = typOtherProdAltUOM.ID
                        mTrans(intMoveno).TransactionQty = .Quantity

                        'Record the last transaction date to be used in all transactions in this job 
                        _dteLastDate = .CompleteDate

                    End With
                End If
            Next

            'Write Stock Transactions if bin is not wip bin
            If typMFGJob._bSkipWIPBin = False Then
                For intCount = 0 To typMFGJob.CompletionPartsUsed.Count - 1

                    With typMFGJob.CompletionPartsUsed.Item(intCount)
                        'Get non-inventory item on job to write the bin line as 0
                        If ._NonInventoryItem = LANTAVIA.Enums.YesNoType.tNo Then
                            intMoveno = mTrans.Count
                            mTrans.Add(New cls_WMS_StockTransaction)

                            mTrans(intMoveno).PrincipalID = lngPrincipalID
                            mTrans(intMoveno).ProductID = .ProductID
                            mTrans(intMoveno).WarehouseID = typMFGJob.WarehouseID
                            mTrans(intMoveno).BinLocationID = lngWIPBinID
                            mTrans(intMoveno).Serial_Batch = .SerialBatch
                            mTrans(intMoveno).GradeID = .GradeID
                            ' Consumption is written as a negative quantity. For example, UsedQty
                            ' 4 gives Qty -4 and TransactionQty -4.
                            mTrans(intMoveno).Qty = .UsedQty * -1
                            mTrans(intMoveno).TransactionDate = Now
                            mTrans(intMoveno).DocumentDate = _dteLastDate
                            mTrans(intMoveno).TransactionType = StockTransType.tSTKJOBCOMPLETE
                            mTrans(intMoveno).ReferenceID = typMFGJob.ID
                            mTrans(intMoveno).ReasonID = ._ReasonID
                            mTrans(intMoveno).UserID = _chlHandler.UserID
                            mTrans(intMoveno).UOMID = .UOMID
                            mTrans(intMoveno).MfgDate = .MfgDate
                            mTrans(intMoveno).UseByDate = .UseByDate

                            mTrans(intMoveno).TransactionQty = .UsedQty * -1
                            mTrans(intMoveno)._IsWIPLocation = True

                        End If
                    End With
                Next
            End If


            'Write Stock Transactions


            '*if the bin or warehouse is not setup then you need to contact the administrator 

            If mTrans.Count > 0 Then

                ' The insert SQL is built first and run as one transaction. Stock levels are
                ' updated only if that insert succeeded, and bAllowNegativeStock is passed through
                ' to the level update.
                strSQL = clsStockTransaction.SaveStocktransactions(mTrans, _typConnection)
                bolDone = _dbcConnector.ExecTransaction(strSQL)

                'Update Stocklevels
                If bolDone = True Then bolDone = clsProductWarehouseBatchBin.UpdateStockLevels(mTrans, _typConnection, bAllowNegativeStock, False, False)
            End If

            'Update product costs when full and completed
            If typMFGJob.CompletedQuantity = typMFGJob.Quantity And (bIsComplete = True) And bolDone = True Then
                bolDone = UpdateProductCosts(Convert.ToDecimal(typMFGJob.CompletedQuantity), dtvCompleteJob, typMFGJob)
                If Not bolDone Then Return bolDone
            End If

        Catch excError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            bolDone = False
        End Try

        Return bolDone
    End Function

    ''' <summary>
    ''' Looks up the warehouse code and product code to fill the placeholders of the named message.
    ''' A failure during the lookup is reported rather than raised, so the caller still returns
    ''' False afterwards.
    ''' </summary>
    Private Sub RaiseError(ByVal sErrorName As String, ByVal lWarehouseID As Long, ByVal lProductID As Long)

        Const mstrMethodName As String = "RaiseError"

        Try
            Dim strWarehouseCode As String = ""
            Dim strProduct As String = ""
            Dim cWarehouse As New clsWarehouse
            Dim cProduct As New clsProduct

            cWarehouse.GetDetails(lWarehouseID, strWarehouseCode, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)
            cProduct.GetDetails(lProductID, strProduct, "", "", "", AdvancedTextBox.eSearchField.Code, _typConnection.chlHandler)

            _chlHandler.MLMsg_Handler(sErrorName, MsgBoxStyle.Exclamation, strProduct, strWarehouseCode)


        Catch excError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Each row of dtvParts is matched by index with the cost entry at the same index returned by
    ''' GetBatchProductCosts, so the two must stay in the same order.
    ''' </summary>
    Private Function UpdateProductCosts(ByVal decTotalCompleted As Decimal, ByVal dtvParts As DataView, ByVal typMFGJob As cls_MFG_Job) As Boolean
        Const mstrMethodName As String = "UpdateProductCosts"

        Try
            Dim typCosts() As cls_ProductCost
            Dim intCount As Integer
            Dim decMTotalCost As Decimal
            Dim decLTotalCost As Decimal
            Dim decETotalCost As Decimal
            Dim decOTotalCost As Decimal
            Dim decPartsUsedQty As Decimal
            Dim decProcessTotAmount As Decimal
            Dim decPartsQty As Decimal
            Dim dteLastProdDate As Date
            Dim strSQL As String = ""

            ' A zero completed quantity returns True without writing anything. The caller passes
            ' CompletedQuantity, so this also keeps the later divisions by CompletedQuantity from
            ' dividing by zero.
            If decTotalCompleted = 0 Then Return True

            ' The precision setting is read only while the field holds -1. A value of 0 from the
            ' setting becomes 2 decimal places.
            If _iNumDigitsRounding = -1 Then
                Dim clsDefValue As New clsDefaultValueVar(_typConnection, "PRODUCT_COST")
                _iNumDigitsRounding = CInt(Val(clsDefValue.GetValue("COST_PRECISION_RESULT", EnumReturnValue.tString)))
                If _iNumDigitsRounding = 0 Then _iNumDigitsRounding = 2
            End If
            With typMFGJob
                ' The cost date is the CompleteDate of the last element of CompletionLines. It is
                ' used both for the cost lookup and for LastProductionDate.
                dteLastProdDate = .CompletionLines(.CompletionLines.Length - 1).CompleteDate
            End With

            ' Fraction of the job quantity that is complete, used to scale process costs. For
            ' example, 50 completed of 100 gives 0.5, and a job quantity of 0 gives 1.
            If typMFGJob.Quantity = 0 Then
                decPartsQty = 1
            Else
                decPartsQty = decTotalCompleted / typMFGJob.Quantity
            End If

            typCosts = clsProductCost.GetBatchProductCosts(_typConnection, dtvParts, dteLastProdDate)

            ' decOTotalCost starts from the job's ActualAmount, gathers labour costs, and is
            ' written to the labour columns. decLTotalCost gathers overhead costs and is written
            ' to the overhead columns.
            decOTotalCost = typMFGJob.ActualAmount 'The variations etc

            For intCount = 0 To typCosts.Length - 1

                With typCosts(intCount)
                    ' Made parts spread their four cost parts across the totals. Bought parts add
                    ' their full cost price to material. For example, CostPrice 2.5 × Quantity 4
                    ' adds 10, rounded to 6 places.
                    If dtvParts.Item(intCount).Item("MakeProduct") = LANTAVIA.Enums.YesNoType.tYES Then
                        decMTotalCost += gcmlFunction.RoundNumber(.MaterialCost * dtvParts.Item(intCount).Item("Quantity"), 6)
                        decOTotalCost += gcmlFunction.RoundNumber(.LabourCost * dtvParts.Item(intCount).Item("Quantity"), 6)
                        decETotalCost += gcmlFunction.RoundNumber(.ExternalProcCost * dtvParts.Item(intCount).Item("Quantity"), 6)
                        decLTotalCost += gcmlFunction.RoundNumber(.OverheadCost * dtvParts.Item(intCount).Item("Quantity"), 6)

                    Else
                        decMTotalCost += gcmlFunction.RoundNumber(.CostPrice * dtvParts.Item(intCount).Item("Quantity"), 6)

                    End If
                End With

            Next
            'update costs for timecards
            If clsTimeCard.SetTotalLabourCost(_typConnection, typMFGJob.ID, 0, decOTotalCost, decLTotalCost) = False Then Return False
            'update the prod make cost for the update of actual cost

            For intCount = 0 To typMFGJob.OperationLines.Length - 1
                With typMFGJob.OperationLines(intCount)
                    ' Only operations with a positive unit cost add to external processing, scaled
                    ' by the completed fraction. For example, 0.5 × ProcessTotalCost 200 adds 100.
                    If .ProcessUnitCost > 0 Then
                        decETotalCost += gcmlFunction.RoundNumber(decPartsQty * .ProcessTotalCost, 6)

                    End If

                End With
            Next

            ' Totals become per-unit costs. For example, a material total of 1234.5678 over 100
            ' completed gives 12.345678, which rounds to 12.35 at 2 digits.
            decETotalCost = gcmlFunction.RoundNumber(decETotalCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
            decMTotalCost = gcmlFunction.RoundNumber(decMTotalCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
            decLTotalCost = gcmlFunction.RoundNumber(decLTotalCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
            decOTotalCost = gcmlFunction.RoundNumber(decOTotalCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)


            ' The product, job and time-card updates go into one batch and run together in a
            ' single ExecTransaction call.
            strSQL = " UPDATE Product SET LastLabourCost = " & decOTotalCost
            strSQL = strSQL & ", LastOverheadCost = " & decLTotalCost
            strSQL = strSQL & ", LastMaterialCost = " & decMTotalCost
            strSQL = strSQL & ", LastExternalProcCost = " & decETotalCost
            strSQL = strSQL & ", LastProductionDate = " & _dbcConnector.Date2SQL(dteLastProdDate)
            strSQL = strSQL & " WHERE ID = " & typMFGJob.ProductID & ControlChars.NewLine

            strSQL = strSQL & " UPDATE MFG_JOB "
            strSQL = strSQL & " SET TotalLabourCost = " & decOTotalCost
            strSQL = strSQL & ", TotalOverheadCost = " & decLTotalCost
            strSQL = strSQL & ", TotalMaterialCost = " & decMTotalCost
            strSQL = strSQL & ", TotalExternalProcCost = " & decETotalCost
            strSQL = strSQL & " WHERE ID = " & typMFGJob.ID & ControlChars.NewLine

            strSQL = strSQL & " UPDATE MFG_TimeCard "
            ' Marks every time card of the job as updated once its costs are rolled up.
            strSQL = strSQL & " SET UpdatedFlag = " & YesNoType.tYES
            strSQL = strSQL & " WHERE JobID = " & typMFGJob.ID & ControlChars.NewLine

            Return _dbcConnector.ExecTransaction(strSQL)

        Catch excError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds SQL that removes the job's previous outstanding quantity from the forecast or firm
    ''' on-order quantity. It targets the product in the previous finished-goods warehouse, then
    ''' appends the component committed-quantity rollback. After an exception, the string built so
    ''' far is returned.
    ''' </summary>
    Private Function GetSQL_RollbackCommitments(ByVal typMFG_Job As cls_MFG_Job, ByVal bWasForecast As Boolean) As String
        Const mstrMethodName As String = "GetSQL_RollbackCommitments"

        Dim strSQL As String = ""

        Try

            strSQL = "UPDATE WMS_ProdWH "

            If bWasForecast Then
                strSQL &= "   SET FcstMfgOnOrderQty = FcstMfgOnOrderQty - " & typMFG_Job._PreviousOutstanding
            Else
                strSQL &= "   SET MFGOnOrderQty = MFGOnOrderQty - " & typMFG_Job._PreviousOutstanding
            End If
            strSQL &= " FROM WMS_ProdWH "
            strSQL &= " WHERE WMS_ProdWH.WarehouseID = " & typMFG_Job._PreviousFGWarehouseID
            strSQL &= " AND WMS_ProdWH.ProductID = " & typMFG_Job.ProductID
            ' Principal -1 matches the principal used for the job's stock transactions.
            strSQL &= " AND WMS_ProdWH.PrincipalID = " & -1
            strSQL &= ControlChars.NewLine & ControlChars.NewLine

            strSQL &= GetSQL_RollbackLinesCommit(typMFG_Job, bWasForecast)

        Catch excError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a batch that subtracts, per product, the job's remaining component demand from
    ''' MFGCommittedQty, or from FcstMFGCommittedQty for forecast jobs, in the job's previous
    ''' warehouse.
    ''' </summary>
    Public Function GetSQL_RollbackLinesCommit(ByVal typMFG_Job As cls_MFG_Job, ByVal bWasForecast As Boolean) As String
        Const mstrMethodName As String = "GetSQL_RollbackLinesCommit"
        Dim strSQL As String = ""

        Try
            'Generate SQL Batch to roll back committed quantities
            strSQL &= " DECLARE @MfgJobID AS Bigint" & ControlChars.NewLine
            strSQL &= " DECLARE @WarehouseID AS Bigint" & ControlChars.NewLine
            strSQL &= " SET @MfgJobID = " & typMFG_Job.ID & ControlChars.NewLine
            strSQL &= " SET @WarehouseID = " & typMFG_Job._PreviousWarehouseID & ControlChars.NewLine

            strSQL = strSQL & "UPDATE WMS_ProdWH " & ControlChars.NewLine
            If bWasForecast Then
                strSQL = strSQL & "SET FcstMFGCommittedQty  = FcstMFGCommittedQty - JobLines.SOHQuantity " & ControlChars.NewLine
            Else
                strSQL = strSQL & "SET MFGCommittedQty  = MFGCommittedQty - JobLines.SOHQuantity " & ControlChars.NewLine
            End If

            strSQL = strSQL & "FROM " & ControlChars.NewLine
            strSQL = strSQL & "WMS_ProdWH " & ControlChars.NewLine
            strSQL = strSQL & "INNER JOIN ( " & ControlChars.NewLine
            strSQL = strSQL & "		SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID " & ControlChars.NewLine
            strSQL = strSQL & "		FROM " & ControlChars.NewLine
            strSQL = strSQL & "		( " & ControlChars.NewLine
            ' Non-top-level process lines count their SOH quantity times the previous outstanding
            ' quantity. For example, 2 per unit with 30 outstanding removes 60 from committed.
            strSQL = strSQL & "			SELECT SOHQuantity * " & typMFG_Job._PreviousOutstanding & " as SOHQuantity , MFG_JobProcess.ProductID " & ControlChars.NewLine
            strSQL = strSQL & "			FROM MFG_JobProcess " & ControlChars.NewLine
            strSQL = strSQL & "			INNER JOIN MFG_Job ON MFG_Job.ID = MFG_JobProcess.JobID  " & ControlChars.NewLine
            strSQL = strSQL & "			WHERE TopLevel = 0 AND MFG_Job.ID = @MfgJobID " & ControlChars.NewLine
            strSQL = strSQL & "			UNION ALL" & ControlChars.NewLine
            ' Variances of type 2 release their unallocated remainder, and other types add it
            ' back. For example, Quantity 10 with 4 allocated gives +6 for type 2 and -6
            ' otherwise, so committed falls or rises by 6.
            strSQL = strSQL & "			SELECT CASE WHEN VariationType = 2 THEN " & ControlChars.NewLine
            strSQL = strSQL & "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) " & ControlChars.NewLine
            strSQL = strSQL & "			ELSE " & ControlChars.NewLine
            strSQL = strSQL & "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) * -1 " & ControlChars.NewLine
            strSQL = strSQL & "			END AS SOHQuantity, MFG_JobVariance.ProductID " & ControlChars.NewLine
            strSQL = strSQL & "			FROM MFG_JobVariance " & ControlChars.NewLine
            strSQL = strSQL & "			INNER JOIN MFG_Job on MFG_Job.ID = MFG_JobVariance.JobID " & ControlChars.NewLine
            strSQL = strSQL & "			WHERE MFG_Job.ID = @MfgJobID " & ControlChars.NewLine
            strSQL = strSQL & "			UNION ALL " & ControlChars.NewLine
            strSQL = strSQL & "			SELECT " & ControlChars.NewLine
            ' Type 1 variances also release the unallocated remainder against the replacement
            ' product NewProductID.
            strSQL = strSQL & "				(MFG_JobVariance.Quantity - MFG_JobVariance.AmountAllocated) " & ControlChars.NewLine
            strSQL = strSQL & "				, MFG_JobVariance.NewProductID AS ProductID " & ControlChars.NewLine
            strSQL = strSQL & "			FROM MFG_JobVariance " & ControlChars.NewLine
            strSQL = strSQL & "			INNER JOIN MFG_Job on MFG_Job.ID = MFG_JobVariance.JobID " & ControlChars.NewLine
            strSQL = strSQL & "			WHERE MFG_Job.ID = @MfgJobID AND MFG_JobVariance.VariationType = 1 " & ControlChars.NewLine
            strSQL = strSQL & "			UNION ALL " & ControlChars.NewLine
            ' Parts picked but not used count negatively. For example, 10 picked and 7 used gives
            ' -3, which raises committed by 3 when subtracted.
            strSQL = strSQL & "			SELECT (PickedQty - UsedQty) * -1 AS SOHQuantity, ProductID " & ControlChars.NewLine
            strSQL = strSQL & "			FROM MFG_JobPartsUsed " & ControlChars.NewLine
            strSQL = strSQL & "			WHERE JobID = @MfgJobID " & ControlChars.NewLine
            strSQL = strSQL & "		) AS JobLines " & ControlChars.NewLine
            ' Summing per product means each WMS_ProdWH row is updated once with its net amount.
            ' The join limits the update to rows in @WarehouseID.
            strSQL = strSQL & "		GROUP BY ProductID " & ControlChars.NewLine
            strSQL = strSQL & ") AS JobLines ON JobLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = @WarehouseID" & ControlChars.NewLine
        Catch excError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        ' After an exception, the partly built batch is returned, and GetSQL_RollbackCommitments
        ' appends it as it stands.
        Return strSQL
    End Function


#End Region '-- Update Stock Levels


#End Region '-- Private Procedures

#End Region '-- Procedures and Functions

End Class
