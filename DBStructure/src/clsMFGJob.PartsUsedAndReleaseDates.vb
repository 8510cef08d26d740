' Works out which picked components a manufacturing job consumes when a completion is recorded,
' and recalculates the earliest release date for run-released jobs. PopulatePartsUsed loads the
' job's picked rows, asks GetPartsNeeded for each product's net need from processes, new scrap
' lines and allocations, then matches each need against rows with quantity left (totalled by
' GetTotalQtyAvail), adding lines to CompletionPartsUsed directly or through AddExtraUsed.
' GetProdUsedDataset builds an empty two-table prompt set that PopulatePromptLines fills.
' CalcMinScheduledFinishReleased runs the query from CalcIsRunReleasedDateSQL and writes the
' derived dates to a PARAM row. All methods share the class members _dbcConnector, _typConnection
' and _chlHandler, and report errors through a handler instead of throwing.
Imports System.Security.Cryptography
Imports Twilio.Jwt.AccessToken
Imports LANTAVIA.Entities.Grids
Imports System.Web
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

Partial Public Class clsMFGJob

#Region "Variables"
    Implements AdvancedTextBox.iGetDetails


#End Region

#Region "Parts Used"

    ''' <summary>
    ''' Rebuilds typMFGJob.CompletionPartsUsed from scratch for a completion of decThisCompleted
    ''' units and returns False only when the error handler catches an exception. The job's
    ''' CompletionPartsUsed list is the output; nothing is written to the database here.
    ''' </summary>
    Public Function PopulatePartsUsed(ByVal decThisCompleted As Decimal, ByVal typMFGJob As cls_MFG_Job, ByVal dtsVarAllocate As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim intPartsUsedCount As Integer
            Dim dtvPartsUsed As DataView
            Dim dicPartsNeeded As New Dictionary(Of Long, cls_MFG_JobPartsUsed)

            Dim lProduct As Long
            Dim decQty As Decimal
            Dim intIndexOfRows As Integer
            Dim typPartsUsedItem As cls_MFG_JobPartsUsed
            Dim lRemoveProduct As New List(Of Long)
            Dim decTotalQtyAvail As Decimal
            Dim lWorkCentreID As Long = 0
            Dim strSQL As String = ""
            Dim dtsResults As DataSet
            Dim clsPartsUsed As New clsMFGJobPartsUsed(_typConnection)
            Dim lWarehouseID As Integer = 0
            Dim clsDefaultVar As clsDefaultValueVar = Nothing
            ' One row per picked line of this job. The LEFT JOIN keeps picked lines whose product
            ' row is gone, with Code and NonInventoryItem null.
            strSQL = "SELECT  MFG_JobPartsUsed.ID"
            strSQL &= ", MFG_JobPartsUsed.JobID  "
            strSQL &= ", MFG_JobPartsUsed.ProductID "
            strSQL &= ", MFG_JobPartsUsed.UOMID "
            strSQL &= ", MFG_JobPartsUsed.SerialBatch "
            strSQL &= ", MFG_JobPartsUsed.GradeID "
            strSQL &= ", MFG_JobPartsUsed.UseByDate "
            strSQL &= ", MFG_JobPartsUsed.MfgDate "
            strSQL &= ", MFG_JobPartsUsed.PickedQty  "
            strSQL &= ", MFG_JobPartsUsed.UsedQty "
            strSQL &= ",  Product.Code "
            strSQL &= " , Product.NonInventoryItem "
            strSQL &= " FROM "
            strSQL &= " MFG_JobPartsUsed "
            strSQL &= " LEFT JOIN Product ON Product.ID = MFG_JobPartsUsed.ProductID"
            strSQL &= " WHERE MFG_JobPartsUsed.JobID =" & typMFGJob.ID

            dtsResults = _dbcConnector.GetDataSet(strSQL)
            dtvPartsUsed = New DataView(dtsResults.Tables(0))

            If dtvPartsUsed Is Nothing Then Return False

            ' Cleared first so that calling this again for the same job replaces the earlier
            ' result instead of appending to it.
            typMFGJob.CompletionPartsUsed.Clear()
            lWorkCentreID = typMFGJob.WorkCentreID

            dicPartsNeeded = GetPartsNeeded(typMFGJob, dtsVarAllocate, decThisCompleted, lWorkCentreID)

            GetProdUsedDataset()

            For intPartsUsedCount = 0 To (dicPartsNeeded.Count - 1)

                ' The dictionary is walked by position, so products are handled in the order
                ' GetPartsNeeded first added them.
                lProduct = dicPartsNeeded.Keys(intPartsUsedCount)
                decQty = dicPartsNeeded(lProduct).UsedQty
                ' Keeps only this product's rows that still have quantity left. For positive picks
                ' that means Picked above Used; for negative picks, Picked above Used as well
                ' (e.g. Picked -2, Used -5). The filter is reassigned for each product, so the
                ' same view is reused across iterations.
                dtvPartsUsed.RowFilter = "ProductID = " & lProduct & " AND ((PickedQty > UsedQty AND PickedQty > 0) OR (PickedQty < 0 AND PickedQty > UsedQty))"
                decTotalQtyAvail = GetTotalQtyAvail(dtvPartsUsed)


                ' A negative net need comes from allocations that move stock to a new product. It
                ' is recorded only when the MFG_JOB default ALLOW_NEG_DOWNGRADE is Yes; otherwise
                ' no line is added for that product. The default reader is created once, on the
                ' first negative product.
                If decQty < 0 Then
                    If clsDefaultVar Is Nothing Then clsDefaultVar = New clsDefaultValueVar(_typConnection, "MFG_JOB")
                    If clsDefaultVar.GetValue_DefaultValue("ALLOW_NEG_DOWNGRADE") = clsYesNoVar.Yes(typConnection) Then
                        lRemoveProduct.Add(lProduct)
                        AddExtraUsed(typMFGJob, dtvPartsUsed, lProduct, decQty, dicPartsNeeded(lProduct)._ReasonID)
                    End If

                ElseIf decQty > 0 AndAlso (dtvPartsUsed.Count = 0 OrElse decQty > decTotalQtyAvail) Then
                    'record as being used even if not available so that has to be picked on a purchase order
                    lRemoveProduct.Add(lProduct)
                    AddExtraUsed(typMFGJob, dtvPartsUsed, lProduct, decQty, dicPartsNeeded(lProduct)._ReasonID)
                Else

                    ' Fills the need row by row in view order, each row giving at most what it has
                    ' left. Example: need 7, rows with 5 and 4 remaining. Row one gives 5, leaving
                    ' 2; row two gives 2, leaving 0, and the loop stops. A need of exactly 0 with
                    ' a matching row adds a single line of 0.
                    For intIndexOfRows = 0 To (dtvPartsUsed.Count - 1)
                        typPartsUsedItem = clsPartsUsed.Populate_MFG_JobPartsUsed(dtvPartsUsed, intIndexOfRows)

                        If typPartsUsedItem.PickedQty < 0 Then

                            ' For a negative pick the line takes Picked minus Used, whatever the
                            ' need. For Picked -2 and Used -5 that gives 3, and the need drops by
                            ' 3.
                            typPartsUsedItem.UsedQty = typPartsUsedItem.PickedQty - typPartsUsedItem.UsedQty
                        ElseIf (typPartsUsedItem.PickedQty - typPartsUsedItem.UsedQty) >= decQty Then
                            typPartsUsedItem.UsedQty = decQty
                        Else
                            typPartsUsedItem.UsedQty = typPartsUsedItem.PickedQty - typPartsUsedItem.UsedQty
                        End If
                        If typPartsUsedItem.PickedQty < 0 Then
                            clsCommonFunctions.DebugWriteline("clsMFGJob(4109) parts used:" & typPartsUsedItem.UsedQty & " Picked:" & typPartsUsedItem.PickedQty)
                        End If
                        typPartsUsedItem._NonInventoryItem = dicPartsNeeded(lProduct)._NonInventoryItem
                        typPartsUsedItem._ReasonID = dicPartsNeeded(lProduct)._ReasonID

                        ' The completion line carries only consumption. Its PickedQty is zeroed so
                        ' the picked amount is not counted a second time.
                        typPartsUsedItem.PickedQty = 0
                        typMFGJob.CompletionPartsUsed.Add(typPartsUsedItem)
                        decQty -= typPartsUsedItem.UsedQty
                        If decQty <= 0 Then Exit For
                    Next
                End If
            Next

            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sums Quantity times _ParentMultiplier over added-BOM processes for this product that debit
    ''' the parent assembly only, and compares that sum with a negative decQty. Example: decQty -10.
    ''' A sum of 12 returns True. A sum of 4 changes decQty to -4 through ByRef and returns False. A
    ''' sum of 0 returns False.
    ''' </summary>
    Public Function IsProductQtyUsedInSubJobs(ByVal lProductID As Long, ByRef decQty As Decimal, ByVal typMFGJob As cls_MFG_Job, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim decUsed As Decimal
            For Each typProcess In typMFGJob.Processes
                If typProcess.ProductID = lProductID And typProcess._IsAddedBOM = YesNoType.Yes And typProcess._ParentDebitAssemblyOnly Then
                    decUsed += (typProcess.Quantity * typProcess._ParentMultiplier)
                End If
            Next
            ' decQty is expected to be negative, so its negation is the quantity to cover. The
            ' branch that shrinks decQty has no Return, so the function falls through to the
            ' default False, as it does after a caught exception.
            If decUsed >= (decQty * (-1)) Then
                Return True
            ElseIf decUsed = 0 Then
                Return False
            Else
                decQty = decUsed * (-1)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends one completion line carrying the whole need, used when stock is short or for a
    ''' permitted negative need. The line is copied from the first row of the already-filtered view,
    ''' so it inherits that row's batch, grade and dates.
    ''' </summary>
    Private Sub AddExtraUsed(ByVal typMFGJob As cls_MFG_Job, ByVal dtvPartsUsed As DataView, ByVal lProductID As Long, ByVal decQtyNeeded As Decimal, ByVal lReasonID As Long)
        Try
            Dim clsPartsUsed As New clsMFGJobPartsUsed(_typConnection)
            Dim typPartsUsedItem As New cls_MFG_JobPartsUsed
            ' With no picked row, a bare line is built from the job ID, the product and the
            ' product's stock-on-hand UOM, so it has no batch or grade.
            If dtvPartsUsed.Count > 0 Then
                typPartsUsedItem = clsPartsUsed.Populate_MFG_JobPartsUsed(dtvPartsUsed, 0)
            Else
                typPartsUsedItem.JobID = typMFGJob.ID
                typPartsUsedItem.ProductID = lProductID
                typPartsUsedItem.UOMID = clsProdAltUOM.GetProductSOH_UOMID(_typConnection, lProductID)
            End If
            typPartsUsedItem.PickedQty = 0
            ' This replaces the UsedQty copied from the first row with the need. For example, a row
            ' already at Used 4 with 10 needed becomes 10.
            typPartsUsedItem.UsedQty = decQtyNeeded
            typPartsUsedItem._ReasonID = lReasonID
            typMFGJob.CompletionPartsUsed.Add(typPartsUsedItem)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub




    ''' <summary>
    ''' Returns a new, empty DataSet whose layout PopulatePromptLines expects. Table 0 holds one
    ''' summary row per product and table 1, "Batches", holds one row per candidate batch.
    ''' </summary>
    Public Function GetProdUsedDataset() As DataSet
        Dim dtsPromptLines As New DataSet
        Dim dtbPromptIssue As DataTable
        Dim dtbBatches As DataTable

        Try

            ' Table order matters. PopulatePromptLines addresses these tables by index 0 and 1,
            ' not by name.
            dtsPromptLines.Tables.Add(New DataTable("Table"))
            dtbPromptIssue = dtsPromptLines.Tables(0)

            dtbPromptIssue.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtbPromptIssue.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtbPromptIssue.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtbPromptIssue.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtbPromptIssue.Columns.Add(New DataColumn("QtyNeeded", GetType(Decimal)))
            dtbPromptIssue.Columns.Add(New DataColumn("UsedQty", GetType(Decimal)))
            dtbPromptIssue.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))

            dtsPromptLines.Tables.Add(New DataTable("Batches"))
            dtbBatches = dtsPromptLines.Tables(1)

            dtbBatches.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtbBatches.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dtbBatches.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtbBatches.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtbBatches.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtbBatches.Columns.Add(New DataColumn("SerialBatch", GetType(String)))
            dtbBatches.Columns.Add(New DataColumn("GradeID", GetType(Long)))
            dtbBatches.Columns.Add(New DataColumn("GradeCode", GetType(String)))
            dtbBatches.Columns.Add(New DataColumn("QtyAvail", GetType(Decimal)))
            dtbBatches.Columns.Add(New DataColumn("UsedQty", GetType(Decimal)))
            dtbBatches.Columns.Add(New DataColumn("UseByDate", GetType(Date)))
            dtbBatches.Columns.Add(New DataColumn("MfgDate", GetType(Date)))
            dtbBatches.Columns.Add(New DataColumn("ReasonID", GetType(Long)))
            dtbBatches.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))

            gcmlFunction.SetDefault(dtsPromptLines, "")
            gcmlFunction.SetDefault(dtsPromptLines, "Batches")

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Returned even after an error, so the caller may receive a set with only some tables or
        ' columns.
        Return dtsPromptLines
    End Function


    ''' <summary>
    ''' Adds one summary row built from the view's first row, with QtyNeeded set to decQty, then one
    ''' Batches row per view row. The view must expose ProductCode, ProductDesc, UOMCode and
    ''' GradeCode. An empty view throws at the first row access, the outer handler reports it, and
    ''' nothing is added.
    ''' </summary>
    Public Sub PopulatePromptLines(ByVal dtvPartsUsed As DataView, ByVal dtsPromptLines As DataSet, ByVal decQty As Decimal, ByVal lReasonID As Long)
        Try

            Dim dtrPromptLines As DataRow

            dtrPromptLines = dtsPromptLines.Tables(0).NewRow

            dtrPromptLines("ProductID") = dtvPartsUsed(0)("ProductID")
            dtrPromptLines("ProductCode") = dtvPartsUsed(0)("ProductCode")
            dtrPromptLines("ProductDesc") = dtvPartsUsed(0)("ProductDesc")
            dtrPromptLines("UOMCode") = dtvPartsUsed(0)("UOMCode")
            dtrPromptLines("QtyNeeded") = decQty
            ' WorkCentreID is guarded on its own, so a view without that column still yields a
            ' summary row with the field left at its default.
            Try
                dtrPromptLines("WorkCentreID") = dtvPartsUsed(0)("WorkCentreID")
            Catch ex As Exception
                clsCommonFunctions.DebugWriteline("frmMFGJOb(7027)" & ex.Message)
            End Try
            dtsPromptLines.Tables(0).Rows.Add(dtrPromptLines)

            For intRow = 0 To dtvPartsUsed.Count - 1
                dtrPromptLines = dtsPromptLines.Tables(1).NewRow

                dtrPromptLines("ProductID") = dtvPartsUsed(intRow)("ProductID")
                dtrPromptLines("ProductCode") = dtvPartsUsed(intRow)("ProductCode")
                dtrPromptLines("ProductDesc") = dtvPartsUsed(intRow)("ProductDesc")
                dtrPromptLines("UOMID") = dtvPartsUsed(intRow)("UOMID")
                dtrPromptLines("UOMCode") = dtvPartsUsed(intRow)("UOMCode")
                dtrPromptLines("SerialBatch") = dtvPartsUsed(intRow)("SerialBatch")
                dtrPromptLines("GradeID") = dtvPartsUsed(intRow)("GradeID")
                dtrPromptLines("GradeCode") = dtvPartsUsed(intRow)("GradeCode")
                dtrPromptLines("UseByDate") = dtvPartsUsed(intRow)("UseByDate")
                dtrPromptLines("MfgDate") = dtvPartsUsed(intRow)("MfgDate")
                dtrPromptLines("ReasonID") = lReasonID
                ' QtyAvail is what remains on the batch. For example, Picked 10 and Used 4 gives
                ' 6.
                dtrPromptLines("QtyAvail") = dtvPartsUsed(intRow)("PickedQty") - dtvPartsUsed(intRow)("UsedQty")
                dtrPromptLines("WorkCentreID") = dtvPartsUsed(intRow)("WorkCentreID")
                dtsPromptLines.Tables(1).Rows.Add(dtrPromptLines)
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    '---------------------------------------------------------------------------
    ' Procedure	: GetPartsNeeded
    ' DateTime	: 10/01/2008 11:26
    ' Purpose	: Calculates the parts needed
    '---------------------------------------------------------------------------
    Public Function GetPartsNeeded(ByVal typMFGJob As cls_MFG_Job, ByVal dtsVarAllocate As DataSet, ByVal decThisCompleted As Decimal, ByVal lWorkCentreID As Long) As Dictionary(Of Long, cls_MFG_JobPartsUsed)
        ' Builds a map from product ID to net quantity needed, summed from three sources in turn:
        ' process lines, new scrap lines and allocation rows. Only UsedQty, the non-inventory flag
        ' and, for some entries, WorkCentreID or ReasonID are filled. On error the partial map
        ' built so far is returned.
        Dim dicPartsNeeded As New Dictionary(Of Long, cls_MFG_JobPartsUsed)
        Try
            Dim intIndexOfProcess As Integer
            Dim typPartsNeeded As cls_MFG_JobPartsUsed
            Dim intAllocationCount As Integer

            If decThisCompleted <> 0 Then

                ' Skipped when no quantity was completed. The loop starts at index 1, so the first
                ' process is never counted.
                For intIndexOfProcess = 1 To typMFGJob.Processes.Count - 1
                    With typMFGJob.Processes(intIndexOfProcess)
                        ' And binds tighter than Or, so a line qualifies when it is not
                        ' parent-debit-only, either has no other BOM or has one with
                        ' DebitAssemblyOnly set, and is not applied to a sub-job. Need is
                        ' SOHQuantity times completed. For example, 2.5 per unit and 4 completed
                        ' gives 10, added to any earlier line for the same product.
                        If Not ._ParentDebitAssemblyOnly AndAlso (.OtherBOMID > 0 And .DebitAssemblyOnly = YesNoType.Yes Or .OtherBOMID = 0) AndAlso .AppliedToSubJobID = 0 Then

                            If dicPartsNeeded.ContainsKey(.ProductID) Then
                                dicPartsNeeded(.ProductID).UsedQty += (.SOHQuantity * decThisCompleted)
                            Else
                                typPartsNeeded = New cls_MFG_JobPartsUsed
                                typPartsNeeded.UsedQty = .SOHQuantity * decThisCompleted
                                typPartsNeeded._NonInventoryItem = ._ProductNonInventory
                                typPartsNeeded.WorkCentreID = lWorkCentreID
                                dicPartsNeeded.Add(.ProductID, typPartsNeeded)
                            End If
                        End If
                    End With
                Next intIndexOfProcess
            End If

            ' Only scrap lines with ID 0 are counted, and their Quantity is added as it is,
            ' without scaling by the completed quantity.
            For intIndexOfProcess = 0 To typMFGJob.ScrapLines.Count - 1
                If typMFGJob.ScrapLines(intIndexOfProcess).ID = 0 Then
                    With typMFGJob.ScrapLines(intIndexOfProcess)

                        If dicPartsNeeded.ContainsKey(.ProductID) Then
                            dicPartsNeeded(.ProductID).UsedQty += .Quantity
                        Else
                            typPartsNeeded = New cls_MFG_JobPartsUsed
                            typPartsNeeded.UsedQty = CDec(.Quantity)
                            typPartsNeeded._NonInventoryItem = ._NonInventoryItem
                            ' The scrap reason is stored only when the scrap line creates the
                            ' entry. If a process line already added the product, the existing
                            ' entry keeps no reason.
                            typPartsNeeded._ReasonID = .ReasonID
                            dicPartsNeeded.Add(.ProductID, typPartsNeeded)
                        End If
                    End With
                End If
            Next

            ' Val of the text reads blank or DBNull cells as 0, so such rows are skipped. When a
            ' row has a NewProductID, stock moves between products. Example: ThisAllocation 3 from
            ' product A to product B gives A -3 and B +3. Totals can therefore go negative, which
            ' PopulatePartsUsed handles through ALLOW_NEG_DOWNGRADE.
            For intAllocationCount = 0 To dtsVarAllocate.Tables(0).Rows.Count - 1

                With dtsVarAllocate.Tables(0).Rows(intAllocationCount)
                    If Val(.Item("ThisAllocation").ToString) <> 0 Then
                        Dim decUsed As Decimal = .Item("ThisAllocation")
                        If Val(.Item("NewProductID").ToString) > 0 Then decUsed = (decUsed * -1)
                        If dicPartsNeeded.ContainsKey(.Item("ProductID")) Then
                            dicPartsNeeded(.Item("ProductID")).UsedQty += decUsed
                        Else
                            typPartsNeeded = New cls_MFG_JobPartsUsed
                            typPartsNeeded.UsedQty = decUsed
                            typPartsNeeded._NonInventoryItem = .Item("NonInventoryItem")
                            dicPartsNeeded.Add(.Item("ProductID"), typPartsNeeded)
                        End If
                        If Val(.Item("NewProductID").ToString) > 0 Then
                            If dicPartsNeeded.ContainsKey(.Item("NewProductID")) Then
                                dicPartsNeeded(.Item("NewProductID")).UsedQty += .Item("ThisAllocation")
                            Else
                                typPartsNeeded = New cls_MFG_JobPartsUsed
                                typPartsNeeded.UsedQty = .Item("ThisAllocation")
                                typPartsNeeded._NonInventoryItem = .Item("NewNonInventoryItem")
                                dicPartsNeeded.Add(.Item("NewProductID"), typPartsNeeded)
                            End If
                        End If
                    End If

                End With

            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Keys are product IDs, so a product appearing in several sources ends with one combined
        ' entry.
        Return dicPartsNeeded
    End Function

    ''' <summary>
    ''' Returns the sum of PickedQty minus UsedQty over the rows the view's current filter shows.
    ''' Rows (10, 4) and (5, 1) give 10. An empty view gives 0, and an error returns the partial sum
    ''' reached so far.
    ''' </summary>
    Public Function GetTotalQtyAvail(ByVal dtvPartsUsed As DataView) As Decimal
        Try

            Dim intPartsUsedCount As Integer

            For intPartsUsedCount = 0 To dtvPartsUsed.Count - 1
                GetTotalQtyAvail += dtvPartsUsed(intPartsUsedCount)("PickedQty") - dtvPartsUsed(intPartsUsedCount)("UsedQty")
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
#Region "WarehouseID"
    ''' <summary>
    ''' Finds the earliest of the latest scheduled finish dates across product lines with released
    ''' runs and clamps it to today. It derives four related dates from the offsets in the
    ''' FORECASTING_MFG/MIN_JOB_RELEASE_DATE PARAM row, writes all five dates back to that row, and
    ''' returns the clamped date.
    ''' </summary>
    Public Function CalcMinScheduledFinishReleased(ByVal bValidationMessage As Boolean, Optional ByVal lWarehouseID As Long = 0) As DateTime
        Dim typParam As New cls_Param
        Dim strSQL As String = ""
        Dim dtsMinJobReleaseDate As DataSet
        Dim dtmMinScheduledFinishReleased As Date = Nothing
        Dim decRelOffset As Decimal = 0
        Dim decRelProcessUp As Decimal = 0
        Dim dtmRequiredForProduction As Date = Nothing
        Dim dtmUpdateFinishDate As Date = Nothing
        Dim dtmUpdateStartDate As Date = Nothing
        Dim dtmUpdateReleaseDate As Date = Nothing

        Try

            strSQL = CalcIsRunReleasedDateSQL(True, lWarehouseID)

            dtsMinJobReleaseDate = _dbcConnector.GetDataSet(strSQL)
            ' With no released runs, or a non-date result, the date stays at its empty default.
            ' The clamp below then turns it into today.
            If _dbcConnector.DatasetIsEmpty(dtsMinJobReleaseDate) = TrueFalseErrorType.False AndAlso IsDate(dtsMinJobReleaseDate.Tables(0).Rows(0)("MinScheduledFinishDate")) Then
                dtmMinScheduledFinishReleased = dtsMinJobReleaseDate.Tables(0).Rows(0)("MinScheduledFinishDate")
            End If

            strSQL = "SELECT * FROM PARAM "
            strSQL &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "
            dtsMinJobReleaseDate = _dbcConnector.GetDataSet(strSQL)
            If _dbcConnector.DatasetIsEmpty(dtsMinJobReleaseDate) = TrueFalseErrorType.False Then

                ' NumField3 holds the offset back from the minimum finish date. NumField4 holds
                ' the offset back from today for the required-for-production date.
                decRelOffset = dtsMinJobReleaseDate.Tables(0).Rows(0)("NumField3")
                decRelProcessUp = dtsMinJobReleaseDate.Tables(0).Rows(0)("NumField4")
            End If
            If dtmMinScheduledFinishReleased < Date.Today Then
                dtmMinScheduledFinishReleased = Date.Today
            End If
            ' Offsets below 1, including a missing PARAM row, fall back to 60. Each offset is
            ' negated before being passed to fncAddOperatingDays, so the result dates lie before
            ' their base dates.
            If decRelOffset < 1 Then
                decRelOffset = 60
            End If
            If decRelProcessUp < 1 Then
                decRelProcessUp = 60
            End If

            dtmUpdateStartDate = dtmMinScheduledFinishReleased
            dtmUpdateFinishDate = fncAddOperatingDays(lWarehouseID, 0, dtmUpdateStartDate, (decRelOffset * (-1)), 8)
            dtmUpdateReleaseDate = Date.Today
            ' The required-for-production date is based on today, not on the run's finish date.
            dtmRequiredForProduction = fncAddOperatingDays(lWarehouseID, 0, dtmUpdateReleaseDate, (decRelProcessUp * (-1)), 8)

            If dtmMinScheduledFinishReleased < Date.Today Then
                dtmMinScheduledFinishReleased = Date.Today
            End If
            If dtmMinScheduledFinishReleased.Year > 1 Then
                strSQL = "UPDATE PARAM set DateField1 = " & _dbcConnector.Date2SQL(dtmMinScheduledFinishReleased)
                strSQL &= " , DateField2 = " & _dbcConnector.Date2SQL(dtmUpdateFinishDate)
                strSQL &= " , DateField3 = " & _dbcConnector.Date2SQL(dtmUpdateStartDate)
                strSQL &= " , DateField4 = " & _dbcConnector.Date2SQL(dtmRequiredForProduction)
                strSQL &= " , DateField5 = " & _dbcConnector.Date2SQL(dtmUpdateReleaseDate)
                strSQL &= " , LastUpdated = getDate() "
                strSQL &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "
                _dbcConnector.ExecSQL(strSQL)
                ' ExecSQL does not throw here, so the connector's recorded exception is checked
                ' and reported through the handler.
                If Not _dbcConnector.GetErrorException Is Nothing Then
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException.ToString, MsgBoxStyle.Critical)
                End If
            End If
            ' With bValidationMessage set, the return value is replaced by
            ' GetMinReleasedStartDate's result, although the PARAM row has already been updated
            ' from the clamped finish date.
            If bValidationMessage Then
                dtmMinScheduledFinishReleased = GetMinReleasedStartDate(True, lWarehouseID)
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtmMinScheduledFinishReleased
    End Function
    ''' <summary>
    ''' Builds the SQL for released runs. With bJustDateNoDetails it returns one MIN date, otherwise
    ''' every per-product-line column. lWarehouseID 0 means all warehouses.
    ''' </summary>
    Public Function CalcIsRunReleasedDateSQL(ByVal bJustDateNoDetails As Boolean, Optional ByVal lWarehouseID As Long = 0) As String
        Dim strSQL As String = ""
        Dim lITodoStatus As Long
        Dim lInProdStatus As Long
        Dim lPlanStatus As Long
        ' The three status IDs are looked up before the Try, so a failing lookup propagates to the
        ' caller instead of reaching this method's handler.
        lITodoStatus = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.Entered, ReturnTypes.NumField1, False)
        lInProdStatus = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.InProgress, ReturnTypes.NumField1, False)
        lPlanStatus = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", eMFGJobStatus.Scheduled, ReturnTypes.NumField1, False)

        Try

            strSQL = "SELECT "
            If bJustDateNoDetails Then
                strSQL &= " MIN(ScheduledFinishDate) as MinScheduledFinishDate "
            Else
                strSQL &= " * "
            End If

            strSQL &= " FROM "
            ' The inner query keeps one row per product line with that line's latest finish date.
            ' Example: line A finishing on days 10 and 14 gives 14, line B gives 12, and the outer
            ' MIN returns 12.
            strSQL &= "(select "
            strSQL &= " max(PRM.Code) as ProductLine,"
            strSQL &= " max(PRD.CODE) ProductCode "
            strSQL &= ", max(ScheduledFinishDate) ScheduledFinishDate, max(runReference) runReference "
            strSQL &= " , count(MFG.ID) CountJobs "
            strSQL &= "from MFG_Job MFG "
            strSQL &= "join Product PRD on PRD.ID = MFG.ProductID "
            strSQL &= "   join [Param] PRM on PRM.ID = PRD.ProductLineID "
            strSQL &= "where MFG.scheduledstartdate is not null "
            If lWarehouseID > 0 Then
                strSQL &= "and MFG.WarehouseID = " & lWarehouseID
            End If

            ' Only top-level jobs count: those with no parent, or whose ParentJobID points to
            ' themselves.
            strSQL &= "and (MFG.parentJobID = 0 or MFG.ID = MFG.ParentJobID) "
            strSQL &= "and MFG.StatusID in (" & lPlanStatus & ", " & lITodoStatus & ", " & lInProdStatus & ")"
            ' Only jobs that are entered, scheduled or in progress, start after now, and are
            ' flagged as run released are included.
            strSQL &= "and MFG.ScheduledStartdate > getdate() "
            strSQL &= "and MFG.isRunReleased = 1 "
            strSQL &= " group by PRD.ProductLineID"
            strSQL &= ") as ListOfRuns "

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

#End Region

End Class
