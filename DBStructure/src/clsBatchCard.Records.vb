' Reads, writes, cancels and confirms batch cards in the database, and builds the list of
' materials needed to make one. A card is read by running the select from
' GetSQL_VALLATRO_BatchCard and turning its row into an object with Populate_VALLATRO_BatchCard.
' GetVALLATRO_BatchCard also keeps the loaded status, warehouse, quantity and dates in the card's
' _Orig/_Old fields, which UpdateVALLATRO_BatchCard and CheckScheduledQuantities later compare
' against. Insert, update, cancel and confirm follow one pattern: they open a transaction unless
' the caller already holds one, run a chain of steps that each run only while the previous one
' succeeded, and close through FinishTransaction. When a card's status or products change, its
' on-order commitments are first taken off with RollbackCommitments under the old forecast flag
' and then put back with ReApplyCommittments under the new one.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Multilingual

Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Has the same parameter shape as the standard EventHandler delegate.
    ''' </summary>
    Public Delegate Sub BatchCardUpdatedEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Plain data holder whose fields are all public and set directly by the caller; it has no
    ''' behaviour of its own.
    ''' </summary>
    Public Class clsCapacityBreach
        Public Sub New()
            ' Creating the work centre here means typFMWC is not Nothing right after construction,
            ' so callers can set its members at once; as a public field it can still be replaced
            ' later.
            typFMWC = New LANTAVIA.Entities.cls_VALLATRO_FMWorkCentre
        End Sub
        Public typFMWC As LANTAVIA.Entities.cls_VALLATRO_FMWorkCentre
        Public ProductID As Long
        Public ProductUOMID As Long
        Public OrigQty As Decimal
        Public ScaledQty As Decimal
        Public BatchUOMID As Long
        Public BatchScaledQty As Decimal
        Public BatchMultiplier As Integer
        Public ErrorMessage As String
    End Class

    ''' <summary>
    ''' Read by GetChildTotalBatchQty: an entry whose ProductID matches makes NewQTY the returned
    ''' quantity, and the formula is not scaled for that product.
    ''' </summary>
    Public Class clsForceBatchQty
        Public Sub New()
        End Sub
        Public ProductID As Long
        Public NewQTY As Decimal

    End Class

    ''' <summary>
    ''' Value type of the dicFinishedProds dictionary that GetPartsList accepts.
    ''' </summary>
    Public Class cls_PickProduct
        Public ProductID As Long
        Public Quantity As Decimal
        Public SOHQuantity As Decimal
        Public ProdAltUOMID As Long


        Public Sub New()
        End Sub


    End Class

    ''' <summary>
    ''' Returns True when the quantity is unchanged or the batch has no plans. When the plans' total
    ''' differs from the new quantity, the user is asked whether to clear the schedules. Yes returns
    ''' the result of ClearSchedules and No returns False. An exception is reported and the function
    ''' returns False.
    ''' </summary>
    Public Shared Function CheckScheduledQuantities(typBatchCard As cls_VALLATRO_BatchCard, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Assigning the function name sets the result for any path that ends without Return. That
        ' covers an exception, and also a changed quantity whose rounded plan total still equals
        ' the new quantity, which falls through both Ifs and returns False.
        CheckScheduledQuantities = False
        Try
            ' The old quantity is converted to Double so it can be compared with the batch
            ' quantity.
            If typBatchCard.Quantity <> Convert.ToDouble(typBatchCard._OldQuantity) Then
                ' Plans are looked up by the card's ID, so the card must already be saved for any
                ' plans to be found.
                Dim lVallatro_BatchCardPlans As List(Of cls_VALLATRO_BatchCardPlan) = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(typBatchCard.ID, typConnection)
                If lVallatro_BatchCardPlans.Count = 0 Then
                    Return True
                End If
                ' The plan quantities are added as Decimal, so plans of 2 and 3.5 total 5.5.
                Dim sum As Decimal = 0

                ' Index loop over every plan, with no filter on plan status or type.
                For i As Integer = 0 To lVallatro_BatchCardPlans.Count - 1
                    sum += lVallatro_BatchCardPlans(i).Quantity
                Next

                ' The total is passed through RoundNumber with 3 before every comparison with the
                ' batch quantity.
                If Convert.ToDouble(gcmlFunction.RoundNumber(sum, 3)) <> typBatchCard.Quantity Then
                    Dim dr As MsgBoxResult

                    ' Message 21 is for plans that total more than the batch quantity, and message
                    ' 22 for plans that total less.
                    If Convert.ToDouble(gcmlFunction.RoundNumber(sum, 3)) > typBatchCard.Quantity Then
                        ' MLMsg_Handler shows the message stored under this key and returns the
                        ' button the user pressed; Critical, YesNo and Question are added together
                        ' into one style value.
                        dr = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_21", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question)
                    ElseIf Convert.ToDouble(gcmlFunction.RoundNumber(sum, 3)) < typBatchCard.Quantity Then
                        dr = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_22", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question)
                    End If

                    ' Only an explicit Yes clears the schedules; any other answer returns False,
                    ' so the caller can keep the old quantity.
                    If dr = MsgBoxResult.Yes Then
                        ' INFO messages are turned off so that only the question above is shown to
                        ' the user.
                        Dim clsPlan As New clsBatchPlanning(eBatchSchedulingType.eClearSchedules, typConnection)
                        clsPlan.BatchCardID = typBatchCard.ID
                        clsPlan.GenerateINFOMessages = False
                        ' The top-most master batch ID is passed so the clearing applies to that
                        ' batch.
                        Dim subBMError As Boolean = clsPlan.ClearSchedules(False, typBatchCard._TopMostMasterBatchID,
                                                                        typConnection)
                        ' Whatever ClearSchedules returns is passed straight back, so the caller
                        ' reads it with ClearSchedules' meaning.
                        Return subBMError
                    Else
                        Return False
                    End If
                End If
            Else
                Return True
            End If

        Catch ex As Exception
            ' After the error is reported, the False set at the top becomes the result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any used-part row for the batch has PickedQty above zero and False when
    ''' none has. Returns Error when the query fails.
    ''' </summary>
    Public Shared Function HasBatchCardHadStockIssued(lBatchCardID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As TrueFalseErrorType
        ' Every Select branch returns, so rval is reached only after an exception, and it then
        ' holds TrueFalseErrorType's zero value.
        Dim rval As TrueFalseErrorType
        Try
            'returns True if there are any parts relating to this batch card which have actually been issued, otherwise return false
            Dim sSQL As String = ""
            ' Only existence matters, so TOP 1 is enough.
            sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCardPartsUsed WHERE BatchCardID = " & lBatchCardID & " AND PickedQty >0 "
            ' The ID is joined into the statement as a number, and GetDataSet runs it without
            ' parameters.
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty answers the opposite question, so True and False are swapped on
            ' return.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                ' The connector's last exception is reported before returning Error. This lets the
                ' caller tell a failed query apart from a card with no stock issued.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                Case TrueFalseErrorType.False
                    Return TrueFalseErrorType.True
                Case TrueFalseErrorType.True
                    Return TrueFalseErrorType.False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return rval
    End Function

#Region "Batch card record"

    ''' <summary>
    ''' The batch card select (alias BC) with its product's code and descriptions and its UOM
    ''' code; sCondition (" WHERE ...") names the card's columns through BC.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchCard(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Columns with a leading underscore are display values, not card columns;
        ' Populate_VALLATRO_BatchCard reads them only when the result has them. The LEFT JOINs
        ' keep a card whose product or UOM row is missing, and those display columns then come
        ' back NULL.
        Dim sSQL As String = " SELECT BC.*, PRD.[Code] AS [_ProductCode], PRD.[LongDescription] AS [_ProductDesc], PRD.[ShortDescription] AS [_ProductShortDesc], UOM.[Code] AS [_UOMCode] "
        sSQL &= " FROM [VALLATRO_BatchCard] BC "
        sSQL &= " LEFT JOIN [Product] PRD ON PRD.[ID] = BC.[ProductID] "
        sSQL &= " LEFT JOIN [Param] UOM ON UOM.[ID] = BC.[UOMID] "
        ' The condition is appended after a space, so the empty default returns every card.
        Return sSQL & " " & sCondition
    End Function

    ''' <summary>
    ''' A batch card (an empty one when not found) with its formula work centre when
    ''' bLoadWorkCentre, and its finished products and formula work centre when bLoadDetails. The
    ''' _Orig/_Old fields keep the loaded status, warehouse, quantity and dates for the update.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCard(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bLoadDetails As Boolean = False, Optional ByVal bLoadWorkCentre As Boolean = False) As cls_VALLATRO_BatchCard
        ' The card starts empty, so a missing row or a failed query returns a card with ID 0.
        ' CancelBatchCard and ConfirmForecast test for exactly that.
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Try
            ' The ID goes in as the @ID parameter.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_VALLATRO_BatchCard(typConnection, " WHERE BC.[ID] = @ID"), "Table", New Hashtable From {{"@ID", lBatchCardID}})
            ' Error is reported, True (no row) leaves the empty card, and False fills the card
            ' from the first row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typBatchCard = Populate_VALLATRO_BatchCard(dtsDataset, typConnection, 0)
                    ' These copies record the state as loaded. UpdateVALLATRO_BatchCard uses
                    ' _OrigStatusID and _OrigWarehouseID to take off the commitments made under
                    ' the old state, and CheckScheduledQuantities compares Quantity (a Double)
                    ' with _OldQuantity (stored as Decimal here).
                    typBatchCard._OrigStatusID = typBatchCard.StatusID
                    typBatchCard._OrigWarehouseID = typBatchCard.WarehouseID
                    typBatchCard._OldQuantity = CDec(typBatchCard.Quantity)
                    typBatchCard._OldQtyCompleted = typBatchCard.QtyCompleted
                    typBatchCard._OldScheduledDate = typBatchCard.ScheduledDate
                    typBatchCard._OrigBatchNumber = typBatchCard.BatchNumber
                    ' The work centre is loaded for either flag, but finished products only for
                    ' bLoadDetails.
                    If bLoadDetails OrElse bLoadWorkCentre Then
                        typBatchCard.FMWorkCentre = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(typBatchCard.FMWorkCentreID, typConnection, True)
                    End If
                    If bLoadDetails Then
                        ' The finished products come from clsBatchCardProduct's own select,
                        ' filtered by the card's ID. Each row of the view is turned into an object
                        ' by its index and appended in query order.
                        Dim dtvProducts As New DataView(typConnection.dbcConnector.GetDataSet(clsBatchCardProduct.GetSQL_VALLATRO_BatchCardProduct(typConnection, " WHERE [BatchCardID] = @BatchCardID"), "Table", New Hashtable From {{"@BatchCardID", typBatchCard.ID}}).Tables(0))
                        For iRow As Integer = 0 To dtvProducts.Count - 1
                            typBatchCard.FinishedProducts.Add(clsBatchCardProduct.Populate_VALLATRO_BatchCardProduct(dtvProducts, typConnection, iRow))
                        Next
                    End If
            End Select
        Catch ex As Exception
            ' An exception after the row was read returns the card as filled so far, including any
            ' _Orig values already set.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchCard
    End Function

    ''' <summary>
    ''' Row lRow of a batch card select (GetSQL_VALLATRO_BatchCard), column by column (NULLs leave
    ''' the defaults).
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCard(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_VALLATRO_BatchCard
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Try
            ' A row index outside the table throws here, and the caught exception leaves the new
            ' empty card as the result.
            Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
            If Not IsDBNull(dtrRow("ID")) Then typBatchCard.ID = CLng(dtrRow("ID"))
            ' Text columns use ToString, which turns a NULL into an empty string, so they need no
            ' DBNull test.
            typBatchCard.BatchNumber = dtrRow("BatchNumber").ToString
            If Not IsDBNull(dtrRow("FormulaID")) Then typBatchCard.FormulaID = CLng(dtrRow("FormulaID"))
            If Not IsDBNull(dtrRow("ProcedureID")) Then typBatchCard.ProcedureID = CLng(dtrRow("ProcedureID"))
            If Not IsDBNull(dtrRow("FMWorkCentreID")) Then typBatchCard.FMWorkCentreID = CLng(dtrRow("FMWorkCentreID"))
            If Not IsDBNull(dtrRow("EnteredDate")) Then typBatchCard.EnteredDate = CDate(dtrRow("EnteredDate"))
            If Not IsDBNull(dtrRow("EnteredByID")) Then typBatchCard.EnteredByID = CLng(dtrRow("EnteredByID"))
            If Not IsDBNull(dtrRow("ScheduledDate")) Then typBatchCard.ScheduledDate = CDate(dtrRow("ScheduledDate"))
            If Not IsDBNull(dtrRow("ScheduledEndDate")) Then typBatchCard.ScheduledEndDate = CDate(dtrRow("ScheduledEndDate"))
            ' Quantity is read as Double while QtyCompleted and the costs are read as Decimal; the
            ' comparisons in CheckScheduledQuantities and UpdateVALLATRO_BatchCard convert between
            ' the two.
            If Not IsDBNull(dtrRow("Quantity")) Then typBatchCard.Quantity = CDbl(dtrRow("Quantity"))
            If Not IsDBNull(dtrRow("UOMID")) Then typBatchCard.UOMID = CLng(dtrRow("UOMID"))
            typBatchCard.Labelling = dtrRow("Labelling").ToString
            typBatchCard.Packaging = dtrRow("Packaging").ToString
            typBatchCard.Notes = dtrRow("Notes").ToString
            If Not IsDBNull(dtrRow("LastUpdated")) Then typBatchCard.LastUpdated = CDate(dtrRow("LastUpdated"))
            If Not IsDBNull(dtrRow("LastUserID")) Then typBatchCard.LastUserID = CLng(dtrRow("LastUserID"))
            ' Flag columns are stored as integers and cast to YesNoType; GetSQL_BatchCardValues
            ' writes them back with CInt.
            If Not IsDBNull(dtrRow("Active")) Then typBatchCard.Active = CType(CInt(dtrRow("Active")), YesNoType)
            If Not IsDBNull(dtrRow("StartBatchTime")) Then typBatchCard.StartBatchTime = CDate(dtrRow("StartBatchTime"))
            If Not IsDBNull(dtrRow("FinishBatchTime")) Then typBatchCard.FinishBatchTime = CDate(dtrRow("FinishBatchTime"))
            If Not IsDBNull(dtrRow("Hours")) Then typBatchCard.Hours = CDbl(dtrRow("Hours"))
            If Not IsDBNull(dtrRow("OverheadHours")) Then typBatchCard.OverheadHours = CDbl(dtrRow("OverheadHours"))
            If Not IsDBNull(dtrRow("PercYield")) Then typBatchCard.PercYield = CDbl(dtrRow("PercYield"))
            If Not IsDBNull(dtrRow("ConformFlag")) Then typBatchCard.ConformFlag = CType(CInt(dtrRow("ConformFlag")), YesNoType)
            If Not IsDBNull(dtrRow("QCSpecGravity")) Then typBatchCard.QCSpecGravity = CDbl(dtrRow("QCSpecGravity"))
            If Not IsDBNull(dtrRow("QCDateTested")) Then typBatchCard.QCDateTested = CDate(dtrRow("QCDateTested"))
            If Not IsDBNull(dtrRow("StatusID")) Then typBatchCard.StatusID = CLng(dtrRow("StatusID"))
            If Not IsDBNull(dtrRow("PrintVersion")) Then typBatchCard.PrintVersion = CInt(dtrRow("PrintVersion"))
            If Not IsDBNull(dtrRow("CompletedPrintFlag")) Then typBatchCard.CompletedPrintFlag = CInt(dtrRow("CompletedPrintFlag"))
            If Not IsDBNull(dtrRow("CompletionDate")) Then typBatchCard.CompletionDate = CDate(dtrRow("CompletionDate"))
            If Not IsDBNull(dtrRow("TestedByID")) Then typBatchCard.TestedByID = CLng(dtrRow("TestedByID"))
            If Not IsDBNull(dtrRow("ReviewedByID")) Then typBatchCard.ReviewedByID = CLng(dtrRow("ReviewedByID"))
            If Not IsDBNull(dtrRow("IssuedDate")) Then typBatchCard.IssuedDate = CDate(dtrRow("IssuedDate"))
            If Not IsDBNull(dtrRow("WarehouseID")) Then typBatchCard.WarehouseID = CLng(dtrRow("WarehouseID"))
            If Not IsDBNull(dtrRow("MasterBatchID")) Then typBatchCard.MasterBatchID = CLng(dtrRow("MasterBatchID"))
            If Not IsDBNull(dtrRow("QtyCompleted")) Then typBatchCard.QtyCompleted = CDec(dtrRow("QtyCompleted"))
            If Not IsDBNull(dtrRow("ProductID")) Then typBatchCard.ProductID = CLng(dtrRow("ProductID"))
            If Not IsDBNull(dtrRow("TotalLabourCost")) Then typBatchCard.TotalLabourCost = CDec(dtrRow("TotalLabourCost"))
            If Not IsDBNull(dtrRow("TotalMaterialCost")) Then typBatchCard.TotalMaterialCost = CDec(dtrRow("TotalMaterialCost"))
            If Not IsDBNull(dtrRow("TotalOverheadCost")) Then typBatchCard.TotalOverheadCost = CDec(dtrRow("TotalOverheadCost"))
            If Not IsDBNull(dtrRow("TotalPackagingCost")) Then typBatchCard.TotalPackagingCost = CDec(dtrRow("TotalPackagingCost"))
            If Not IsDBNull(dtrRow("FormulaQty")) Then typBatchCard.FormulaQty = CDec(dtrRow("FormulaQty"))
            If Not IsDBNull(dtrRow("ParentBatchCardID")) Then typBatchCard.ParentBatchCardID = CLng(dtrRow("ParentBatchCardID"))
            If Not IsDBNull(dtrRow("TopMostBatchCardID")) Then typBatchCard.TopMostBatchCardID = CLng(dtrRow("TopMostBatchCardID"))
            If Not IsDBNull(dtrRow("ActivePickJobID")) Then typBatchCard.ActivePickJobID = CLng(dtrRow("ActivePickJobID"))
            If Not IsDBNull(dtrRow("PickedQty")) Then typBatchCard.PickedQty = CDbl(dtrRow("PickedQty"))
            If Not IsDBNull(dtrRow("TargetAmount")) Then typBatchCard.TargetAmount = CDec(dtrRow("TargetAmount"))
            If Not IsDBNull(dtrRow("TargetUOMID")) Then typBatchCard.TargetUOMID = CLng(dtrRow("TargetUOMID"))
            If Not IsDBNull(dtrRow("MultipleProdFlag")) Then typBatchCard.MultipleProdFlag = CType(CInt(dtrRow("MultipleProdFlag")), YesNoType)
            If Not IsDBNull(dtrRow("EstDueDate")) Then typBatchCard.EstDueDate = CDate(dtrRow("EstDueDate"))
            ' The master batch planning reads its cards with a select of its own, without these.
            If dtrRow.Table.Columns.Contains("_ProductCode") Then
                typBatchCard._ProductCode = dtrRow("_ProductCode").ToString
                typBatchCard._ProductDesc = dtrRow("_ProductDesc").ToString
                typBatchCard._ProductShortDesc = dtrRow("_ProductShortDesc").ToString
                typBatchCard._UOMCode = dtrRow("_UOMCode").ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchCard
    End Function

    ''' <summary>
    ''' Resets the parent and top-most batch card of cards whose parent or top-most card no longer
    ''' exists to 0.
    ''' </summary>
    Public Shared Function GetSQL_CorrectOrphanedBatchCard(ByVal typConnection As IConnectionVars) As String
        ' The two UPDATE statements are returned as one text, and the caller runs it. In each NOT
        ' EXISTS the unaliased table stands for all cards while BC is the row being updated. For
        ' example, a card whose ParentBatchCardID is 5, when card 5 no longer exists, gets 0; a
        ' parent of 0 is skipped by the > 0 test.
        Dim sSQL As String = " UPDATE VALLATRO_BatchCard SET ParentBatchCardID = 0 FROM VALLATRO_BatchCard BC " & vbCrLf
        sSQL &= " WHERE BC.ParentBatchCardID > 0 AND NOT EXISTS (SELECT ID FROM VALLATRO_BatchCard WHERE VALLATRO_BatchCard.ID = BC.ParentBatchCardID) " & vbCrLf
        sSQL &= " UPDATE VALLATRO_BatchCard SET TopMostBatchCardID = 0 FROM VALLATRO_BatchCard BC " & vbCrLf
        sSQL &= " WHERE BC.TopMostBatchCardID > 0 AND NOT EXISTS (SELECT ID FROM VALLATRO_BatchCard WHERE VALLATRO_BatchCard.ID = BC.TopMostBatchCardID) " & vbCrLf
        Return sSQL
    End Function

    ''' <summary>
    ''' Takes the card's outstanding finished products off the warehouse's (forecast) on-order
    ''' quantities, in the caller's transaction.
    ''' </summary>
    Public Shared Function RollbackCommitments(ByVal lBatchCardID As Long, ByVal lWarehouseID As Long, ByVal bWasForecast As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        ' The statement comes from clsBatchCardProduct and is built from the card ID and
        ' bWasForecast. The flag must match the status the commitments were made under, or the
        ' wrong on-order figures would be reduced.
        Return typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_RollbackOnOrderQty(lBatchCardID, bWasForecast, typConnection))
    End Function

    ''' <summary>
    ''' Puts the card's outstanding finished products on order again (after RollbackCommitments),
    ''' with the completed quantities recounted first, in the caller's transaction.
    ''' </summary>
    Public Shared Function ReApplyCommittments(ByVal lBatchCardID As Long, ByVal bIsForecast As Boolean, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As Boolean
        ' Completed quantities are recounted first so that the on-order statement sees them. If
        ' the first statement fails, the second is not run.
        If Not typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_UpdateCompletedQty(lBatchCardID, typConnection)) Then Return False
        Return typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_UpdateOnOrderQty(lBatchCardID, bIsForecast, typConnection))
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' The status ID is mapped to the enum through clsBatchCardStatusVar. Forecast and
    ''' ForecastProposed both count, and this flag decides which on-order figures the commitment
    ''' calls touch.
    ''' </summary>
    Private Shared Function IsForecastStatus(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim eStatus As eBatchCardStatus = clsBatchCardStatusVar.GetEnumValue(lStatusID, typConnection)
        Return eStatus = eBatchCardStatus.Forecast OrElse eStatus = eBatchCardStatus.ForecastProposed
    End Function

    ''' <summary>
    ''' ID is left out because the database assigns it (InsertVALLATRO_BatchCard reads it back from
    ''' Identity). The 48 columns here must stay in the same order as the values of
    ''' GetSQL_BatchCardValues and the sColumns array of the update, or values would land in the
    ''' wrong columns.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_BatchCard(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String
        With typBatchCard
            sSQL = " INSERT INTO [VALLATRO_BatchCard] ([BatchNumber], [FormulaID], [ProcedureID], [FMWorkCentreID], [EnteredDate], [EnteredByID], [ScheduledDate], [ScheduledEndDate]"
            sSQL &= ", [Quantity], [UOMID], [Labelling], [Packaging], [Notes], [LastUpdated], [LastUserID], [Active], [StartBatchTime], [FinishBatchTime], [Hours], [OverheadHours]"
            sSQL &= ", [PercYield], [ConformFlag], [QCSpecGravity], [QCDateTested], [StatusID], [PrintVersion], [CompletedPrintFlag], [CompletionDate], [TestedByID], [ReviewedByID]"
            sSQL &= ", [IssuedDate], [WarehouseID], [MasterBatchID], [QtyCompleted], [ProductID], [TotalLabourCost], [TotalMaterialCost], [TotalOverheadCost], [TotalPackagingCost]"
            sSQL &= ", [FormulaQty], [ParentBatchCardID], [TopMostBatchCardID], [ActivePickJobID], [PickedQty], [TargetAmount], [TargetUOMID], [MultipleProdFlag], [EstDueDate]) VALUES ("
            ' The values are joined with commas, and the trailing newline keeps this statement
            ' apart from any statement appended after it.
            sSQL &= String.Join(", ", GetSQL_BatchCardValues(typBatchCard, typConnection)) & ") " & vbNewLine
        End With
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns SQL text rather than parameters: strings go through Str2SQL, dates through Date2SQL,
    ''' and numbers and enums through CStr. Both the insert and the update take these 48 values by
    ''' position.
    ''' </summary>
    Private Shared Function GetSQL_BatchCardValues(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typConnection As IConnectionVars) As List(Of String)
        Dim lstValues As New List(Of String)
        With typBatchCard
            lstValues.Add(typConnection.dbcConnector.Str2SQL(.BatchNumber))
            lstValues.Add(CStr(.FormulaID))
            lstValues.Add(CStr(.ProcedureID))
            lstValues.Add(CStr(.FMWorkCentreID))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.EnteredDate))
            lstValues.Add(CStr(.EnteredByID))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.ScheduledDate))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.ScheduledEndDate))
            lstValues.Add(CStr(.Quantity))
            lstValues.Add(CStr(.UOMID))
            lstValues.Add(typConnection.dbcConnector.Str2SQL(.Labelling))
            lstValues.Add(typConnection.dbcConnector.Str2SQL(.Packaging))
            lstValues.Add(typConnection.dbcConnector.Str2SQL(.Notes))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.LastUpdated))
            lstValues.Add(CStr(.LastUserID))
            ' Enum flags are written as their integer values, matching how
            ' Populate_VALLATRO_BatchCard reads them.
            lstValues.Add(CStr(CInt(.Active)))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.StartBatchTime))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.FinishBatchTime))
            lstValues.Add(CStr(.Hours))
            lstValues.Add(CStr(.OverheadHours))
            lstValues.Add(CStr(.PercYield))
            lstValues.Add(CStr(CInt(.ConformFlag)))
            lstValues.Add(CStr(.QCSpecGravity))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.QCDateTested))
            lstValues.Add(CStr(.StatusID))
            lstValues.Add(CStr(.PrintVersion))
            lstValues.Add(CStr(.CompletedPrintFlag))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.CompletionDate))
            lstValues.Add(CStr(.TestedByID))
            lstValues.Add(CStr(.ReviewedByID))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.IssuedDate))
            lstValues.Add(CStr(.WarehouseID))
            lstValues.Add(CStr(.MasterBatchID))
            lstValues.Add(CStr(.QtyCompleted))
            lstValues.Add(CStr(.ProductID))
            lstValues.Add(CStr(.TotalLabourCost))
            lstValues.Add(CStr(.TotalMaterialCost))
            lstValues.Add(CStr(.TotalOverheadCost))
            lstValues.Add(CStr(.TotalPackagingCost))
            lstValues.Add(CStr(.FormulaQty))
            lstValues.Add(CStr(.ParentBatchCardID))
            lstValues.Add(CStr(.TopMostBatchCardID))
            lstValues.Add(CStr(.ActivePickJobID))
            lstValues.Add(CStr(.PickedQty))
            lstValues.Add(CStr(.TargetAmount))
            lstValues.Add(CStr(.TargetUOMID))
            lstValues.Add(CStr(CInt(.MultipleProdFlag)))
            lstValues.Add(typConnection.dbcConnector.Date2SQL(.EstDueDate))
        End With
        Return lstValues
    End Function

    ''' <summary>
    ''' Writes every column of the card back. sSQL_ID, when given, names the row instead of the
    ''' card's ID (an SQL variable of the same batch, for instance).
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_BatchCard(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal sSQL_ID As String, ByVal typConnection As IConnectionVars) As String
        ' After an exception the result is set back to an empty string, so the caller never gets a
        ' half-built statement.
        Dim sSQL As String = ""
        Try
            Dim sColumns() As String = {"BatchNumber", "FormulaID", "ProcedureID", "FMWorkCentreID", "EnteredDate", "EnteredByID", "ScheduledDate", "ScheduledEndDate",
                                        "Quantity", "UOMID", "Labelling", "Packaging", "Notes", "LastUpdated", "LastUserID", "Active", "StartBatchTime", "FinishBatchTime", "Hours", "OverheadHours",
                                        "PercYield", "ConformFlag", "QCSpecGravity", "QCDateTested", "StatusID", "PrintVersion", "CompletedPrintFlag", "CompletionDate", "TestedByID", "ReviewedByID",
                                        "IssuedDate", "WarehouseID", "MasterBatchID", "QtyCompleted", "ProductID", "TotalLabourCost", "TotalMaterialCost", "TotalOverheadCost", "TotalPackagingCost",
                                        "FormulaQty", "ParentBatchCardID", "TopMostBatchCardID", "ActivePickJobID", "PickedQty", "TargetAmount", "TargetUOMID", "MultipleProdFlag", "EstDueDate"}
            ' The stamp is set on the caller's object, so the card shows the new LastUpdated and
            ' LastUserID even if the update that follows fails.
            typBatchCard.LastUpdated = Now
            typBatchCard.LastUserID = typConnection.chlHandler.UserID
            ' The values come in the order of the insert, so both statements keep one column list.
            Dim sValues As List(Of String) = GetSQL_BatchCardValues(typBatchCard, typConnection)
            sSQL = " UPDATE [VALLATRO_BatchCard] SET "
            ' Pairs each column with the value at the same index. For example, index 1 with
            ' FormulaID 12 adds "[FormulaID] = 12", and every entry after the first is preceded by
            ' a comma.
            For iColumn As Integer = 0 To sColumns.Length - 1
                If iColumn > 0 Then sSQL &= ", "
                sSQL &= "[" & sColumns(iColumn) & "] = " & sValues(iColumn)
            Next
            ' An empty sSQL_ID uses the card's own ID, so card 42 gives "WHERE [ID] = 42";
            ' UpdateVALLATRO_BatchCard always passes an empty string.
            sSQL &= " WHERE [ID] = " & If(sSQL_ID = "", CStr(typBatchCard.ID), sSQL_ID) & vbNewLine
        Catch ex As Exception
            sSQL = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes one history row with the current time, the action as an integer, the user and the
    ''' card. It runs through ExecTransaction so that it belongs to the open transaction.
    ''' </summary>
    Private Shared Function ExecInsertHistory(ByVal lBatchCardID As Long, ByVal eAction As eBatchCardHistoryAction, ByVal typConnection As IConnectionVars) As Boolean
        Return typConnection.dbcConnector.ExecTransaction(" INSERT INTO [VALLATRO_BatchCardHistory] ([LogWhen], [ActionType], [UserID], [BatchCardID]) VALUES (@LogWhen, @ActionType, @UserID, @BatchCardID) " & vbNewLine,
                                                          New Hashtable From {{"@LogWhen", Now}, {"@ActionType", CInt(eAction)}, {"@UserID", typConnection.chlHandler.UserID}, {"@BatchCardID", lBatchCardID}})
    End Function

    ''' <summary>
    ''' When the caller owns the transaction, only the result is passed up and the caller commits or
    ''' rolls back. Otherwise success commits (the commit's own result is returned) and failure
    ''' rolls back and returns False. Insert, update, cancel and confirm all return through here, so
    ''' a transaction they began is closed once.
    ''' </summary>
    Private Shared Function FinishTransaction(ByVal bOK As Boolean, ByVal bInTransaction As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        If bInTransaction Then Return bOK
        If bOK Then Return typConnection.dbcConnector.CommitTransaction()
        typConnection.dbcConnector.RollbackTransaction()
        Return False
    End Function

    ''' <summary>
    ''' Adds a batch card with its materials, steps and finished products, puts its products on
    ''' (forecast) order and, when the card asks for it (_CreateSubBatches), makes the cards of the
    ''' made ingredients below it. bMakeThisTheTop makes the card the top-most card of its tree;
    ''' otherwise lTopMostBatchCardID (when set) is. bInTransaction runs in the caller's transaction.
    ''' bIsSubBatch marks a card made for another card, whose parent the caller has set.
    ''' </summary>
    Public Shared Function InsertVALLATRO_BatchCard(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), ByVal typConnection As IConnectionVars,
                                                    ByVal bInTransaction As Boolean, ByVal bIsSubBatch As Boolean, Optional ByVal lstExtraMasterBatchIDs As List(Of Long) = Nothing,
                                                    Optional ByVal lTopMostBatchCardID As Long = 0, Optional ByVal bMakeThisTheTop As Boolean = False,
                                                    Optional ByRef prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing,
                                                    Optional ByVal lstNewBCQty As List(Of clsForceBatchQty) = Nothing, Optional ByVal lTopMostMasterBatchID As Long = 0) As Boolean
        Dim bOK As Boolean = False
        Try
            ' A transaction is begun only when not nested, and FinishTransaction at the end closes
            ' it.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            With typBatchCard
                ' A card saved without a status gets the ID of the Entered status, which the
                ' lookup returns as text and Val turns into a number.
                If .StatusID = 0 Then .StatusID = CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ReturnTypes.ID)))
                .EnteredDate = Now
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                .LastUserID = typConnection.chlHandler.UserID
                ' When bMakeThisTheTop is set, the caller's top-most ID is ignored so the card can
                ' point at itself after the insert.
                If Not bMakeThisTheTop AndAlso lTopMostBatchCardID > 0 Then .TopMostBatchCardID = lTopMostBatchCardID
                ' Procedure lines are loaded from the procedure only when none were given, so
                ' SaveBatchCardProcLines has lines to write.
                If .BatchProcLines Is Nothing AndAlso .ProcedureID > 0 Then .BatchProcLines = GetBatchCardProcLines(.ProcedureID, typConnection)
            End With

            bOK = typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_VALLATRO_BatchCard(typBatchCard, typConnection))
            If bOK Then
                ' Identity is read right after the insert so the new ID can be used by the steps
                ' that follow.
                typBatchCard.ID = typConnection.dbcConnector.Identity
                ' Setting the originals here means a later UpdateVALLATRO_BatchCard on the same
                ' object takes off the commitments this insert makes.
                typBatchCard._OrigStatusID = typBatchCard.StatusID
                typBatchCard._OrigWarehouseID = typBatchCard.WarehouseID
                ' The insert wrote the old TopMostBatchCardID, so a second UPDATE is needed. For
                ' example, a new card 310 with no top-most card given gets TopMostBatchCardID 310.
                If bMakeThisTheTop OrElse typBatchCard.TopMostBatchCardID = 0 Then
                    typBatchCard.TopMostBatchCardID = typBatchCard.ID
                    bOK = typConnection.dbcConnector.ExecTransaction(" UPDATE [VALLATRO_BatchCard] SET [TopMostBatchCardID] = @ID WHERE [ID] = @ID", New Hashtable From {{"@ID", typBatchCard.ID}})
                End If
            End If
            ' Lines, procedure lines and finished products are saved before the commitments are
            ' applied, because ReApplyCommittments works from the saved products of this card ID.
            ' Each step runs only if the one before it succeeded.
            If bOK Then bOK = clsBatchCardLine.SaveBatchCardLines(typBatchCard, typConnection)
            If bOK Then bOK = clsBatchCardProcLine.SaveBatchCardProcLines(typBatchCard, typConnection)
            If bOK Then bOK = clsBatchCardProduct.SaveBatchCardProducts(typBatchCard, typConnection)
            If bOK Then bOK = ReApplyCommittments(typBatchCard.ID, IsForecastStatus(typBatchCard.StatusID, typConnection), typBatchCard.WarehouseID, typConnection)
            If bOK Then bOK = ExecInsertHistory(typBatchCard.ID, eBatchCardHistoryAction.Created, typConnection)
            ' Sub-batch cards are made last, once the card and its products exist. They are given
            ' the card's top-most ID so that the whole tree shares one top, and the card's own
            ' master batch ID is used when the caller passed 0.
            If bOK AndAlso typBatchCard._CreateSubBatches Then
                If lTopMostMasterBatchID = 0 Then lTopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
                bOK = CreateSubBatchCards(typBatchCard, typBatchCard._CreateAllLevels, lstUseFormWorkCentres, lTopMostMasterBatchID, typBatchCard.TopMostBatchCardID, typConnection,
                                          lstExtraMasterBatchIDs, prgProgress, lblProgress, lstNewBCQty)
            End If
            ' A failed step is reported with the connector's last exception.
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            ' Clearing bOK makes FinishTransaction roll back when this call began the transaction.
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return FinishTransaction(bOK, bInTransaction, typConnection)
    End Function

    ''' <summary>
    ''' Writes the card back with its materials, steps and finished products, and moves its on-order
    ''' quantities from what was loaded (_OrigWarehouseID, _OrigStatusID) to what it is now.
    ''' bCheckCompleted sets the status to Completed once the completed quantity reaches the quantity.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_BatchCard(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal lstUseFormWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), ByVal typConnection As IConnectionVars,
                                                    Optional ByRef prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar = Nothing, Optional ByRef lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing,
                                                    Optional ByVal bInTransaction As Boolean = False, Optional ByVal bCheckCompleted As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            ' The loaded warehouse and status are used when known, and the current ones otherwise
            ' (0 means the card was not loaded through GetVALLATRO_BatchCard).
            Dim lOrigWarehouseID As Long = If(typBatchCard._OrigWarehouseID > 0, typBatchCard._OrigWarehouseID, typBatchCard.WarehouseID)
            Dim lOrigStatusID As Long = If(typBatchCard._OrigStatusID > 0, typBatchCard._OrigStatusID, typBatchCard.StatusID)
            ' The old commitments are taken off before the card row changes. For example, a card
            ' loaded as Forecast and now Entered is rolled back with the forecast flag True and
            ' reapplied below with False, which moves its products from forecast on-order to
            ' on-order.
            bOK = RollbackCommitments(typBatchCard.ID, lOrigWarehouseID, IsForecastStatus(lOrigStatusID, typConnection), typConnection)
            ' Quantity > 0 keeps a zero-quantity card from being completed. With Quantity 100, a
            ' QtyCompleted of 100 sets Completed, while 99.5 leaves the status unchanged.
            If bOK AndAlso bCheckCompleted AndAlso typBatchCard.Quantity > 0 AndAlso CDbl(typBatchCard.QtyCompleted) >= typBatchCard.Quantity Then
                typBatchCard.StatusID = CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Completed, typConnection, ReturnTypes.ID)))
            End If
            If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_VALLATRO_BatchCard(typBatchCard, "", typConnection))
            If bOK Then bOK = clsBatchCardLine.SaveBatchCardLines(typBatchCard, typConnection)
            If bOK Then bOK = clsBatchCardProcLine.SaveBatchCardProcLines(typBatchCard, typConnection)
            If bOK Then bOK = clsBatchCardProduct.SaveBatchCardProducts(typBatchCard, typConnection)
            ' Commitments are reapplied with the forecast flag of the new status and after the
            ' products are saved, so changed products are counted.
            If bOK Then bOK = ReApplyCommittments(typBatchCard.ID, IsForecastStatus(typBatchCard.StatusID, typConnection), typBatchCard.WarehouseID, typConnection)
            If bOK Then bOK = ExecInsertHistory(typBatchCard.ID, eBatchCardHistoryAction.Updated, typConnection)
            ' The originals move forward only on success, so a retry after a failure still rolls
            ' back from the state as loaded.
            If bOK Then
                typBatchCard._OrigStatusID = typBatchCard.StatusID
                typBatchCard._OrigWarehouseID = typBatchCard.WarehouseID
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return FinishTransaction(bOK, bInTransaction, typConnection)
    End Function

    ''' <summary>
    ''' Cancels a batch card and, below it, the cards made for it: their products come off order and
    ''' their status becomes Cancelled. bLogCancel records the cancellation in the card's history
    ''' (archiving moves the history instead). lMasterBatchID above 0 cancels only the child cards of
    ''' that master batch. bKeepChildren leaves the cards below as they are.
    ''' </summary>
    Public Shared Function CancelBatchCard(ByVal lBatchCardID As Long, ByVal bInTransaction As Boolean, ByVal typConnection As IConnectionVars, ByVal bLogCancel As Boolean, ByVal lMasterBatchID As Long,
                                           ByRef prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar, ByRef lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal bKeepChildren As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            ' A transaction is begun only at the outermost call; the recursive calls below pass
            ' True.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            Dim typBatchCard As cls_VALLATRO_BatchCard = GetVALLATRO_BatchCard(lBatchCardID, typConnection)
            ' A card that is not found counts as cancelled, but a transaction this call began is
            ' still closed.
            If typBatchCard.ID = 0 Then Return FinishTransaction(True, bInTransaction, typConnection)
            Dim lCancelledID As Long = CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ReturnTypes.ID)))

            bOK = True
            ' Only children that are not already cancelled are selected. @MasterBatchID is always
            ' passed but is used only when lMasterBatchID is above 0.
            If Not bKeepChildren Then
                Dim sSQL As String = " SELECT [ID] FROM [VALLATRO_BatchCard] WHERE [ParentBatchCardID] = @ParentBatchCardID AND [StatusID] <> @StatusID"
                If lMasterBatchID > 0 Then sSQL &= " AND [MasterBatchID] = @MasterBatchID"
                Dim dtsChildren As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ParentBatchCardID", lBatchCardID}, {"@StatusID", lCancelledID}, {"@MasterBatchID", lMasterBatchID}})
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsChildren)
                    Case TrueFalseErrorType.Error
                        bOK = False
                    Case TrueFalseErrorType.False
                        For Each dtrChild As DataRow In dtsChildren.Tables(0).Rows
                            ' Children are cancelled before their parent, inside the same
                            ' transaction, so the whole tree commits or rolls back together.
                            ' Deeper levels pass 0 and False, so they are not filtered by master
                            ' batch and their own children are cancelled too. The first failure
                            ' stops the loop.
                            bOK = CancelBatchCard(CLng(dtrChild("ID")), True, typConnection, bLogCancel, 0, prgProgress, lblProgress, False)
                            If Not bOK Then Exit For
                        Next
                End Select
            End If

            ' A card that is already cancelled is skipped, so its commitments are not taken off
            ' twice; its children are still handled above.
            If bOK AndAlso typBatchCard.StatusID <> lCancelledID Then
                ' The forecast flag comes from the card's status before cancelling, matching how
                ' its commitments were made.
                bOK = RollbackCommitments(lBatchCardID, typBatchCard.WarehouseID, IsForecastStatus(typBatchCard.StatusID, typConnection), typConnection)
                If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(" UPDATE [VALLATRO_BatchCard] SET [StatusID] = @StatusID, [LastUpdated] = @LastUpdated, [LastUserID] = @LastUserID WHERE [ID] = @ID",
                                                                   New Hashtable From {{"@StatusID", lCancelledID}, {"@LastUpdated", Now}, {"@LastUserID", typConnection.chlHandler.UserID}, {"@ID", lBatchCardID}})
                If bOK AndAlso bLogCancel Then bOK = ExecInsertHistory(lBatchCardID, eBatchCardHistoryAction.Cancelled, typConnection)
            End If
            ' The label shows the batch number of each card as it is processed, on failure too;
            ' prgProgress is only passed on to the child calls.
            If lblProgress IsNot Nothing Then lblProgress.Text = typBatchCard.BatchNumber
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return FinishTransaction(bOK, bInTransaction, typConnection)
    End Function

    ''' <summary>
    ''' Turns a forecast batch card into a planned one (status Entered): its products move from the
    ''' forecast on-order quantities to the on-order quantities. bIncludeChildren confirms the cards
    ''' made for it too. A card that is no forecast is left as it is.
    ''' </summary>
    Public Shared Function ConfirmForecast(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean, ByVal bIncludeChildren As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()
            Dim typBatchCard As cls_VALLATRO_BatchCard = GetVALLATRO_BatchCard(lBatchCardID, typConnection)
            bOK = True
            ' Only a card in a forecast status changes. Any other card, or a missing one, leaves
            ' bOK True.
            If typBatchCard.ID > 0 AndAlso IsForecastStatus(typBatchCard.StatusID, typConnection) Then
                Dim lEnteredID As Long = CLng(Val(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ReturnTypes.ID)))
                ' Rolls back with the forecast flag True, sets the status to Entered, then
                ' reapplies with False. This moves the quantities from the forecast on-order
                ' figures to the on-order figures.
                bOK = RollbackCommitments(lBatchCardID, typBatchCard.WarehouseID, True, typConnection)
                If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(" UPDATE [VALLATRO_BatchCard] SET [StatusID] = @StatusID, [LastUpdated] = @LastUpdated, [LastUserID] = @LastUserID WHERE [ID] = @ID",
                                                                   New Hashtable From {{"@StatusID", lEnteredID}, {"@LastUpdated", Now}, {"@LastUserID", typConnection.chlHandler.UserID}, {"@ID", lBatchCardID}})
                If bOK Then bOK = ReApplyCommittments(lBatchCardID, False, typBatchCard.WarehouseID, typConnection)
            End If
            ' Children are looked up whatever this card's status was, so a confirmed parent still
            ' confirms forecast children. Passing True for bIncludeChildren reaches every level
            ' below in the same transaction.
            If bOK AndAlso bIncludeChildren AndAlso typBatchCard.ID > 0 Then
                Dim dtsChildren As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID] FROM [VALLATRO_BatchCard] WHERE [ParentBatchCardID] = @ParentBatchCardID", "Table", New Hashtable From {{"@ParentBatchCardID", lBatchCardID}})
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsChildren)
                    Case TrueFalseErrorType.Error
                        bOK = False
                    Case TrueFalseErrorType.False
                        For Each dtrChild As DataRow In dtsChildren.Tables(0).Rows
                            bOK = ConfirmForecast(CLng(dtrChild("ID")), typConnection, True, True)
                            If Not bOK Then Exit For
                        Next
                End Select
            End If
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            bOK = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return FinishTransaction(bOK, bInTransaction, typConnection)
    End Function

    ''' <summary>
    ''' How much of lProductID the parent card needs: a quantity forced for the product in
    ''' lstNewBCQty, else the product's formula lines scaled from the formula's base quantity to the
    ''' parent's formula quantity, in the UOM of the child formula lChildFormulaID.
    ''' </summary>
    Public Shared Function GetChildTotalBatchQty(ByVal typParentBatch As cls_VALLATRO_BatchCard, ByVal lProductID As Long, ByVal lChildFormulaID As Long, ByVal typConnection As IConnectionVars,
                                                 Optional ByVal lstNewBCQty As List(Of clsForceBatchQty) = Nothing) As Decimal
        Dim decTotal As Decimal = 0
        Try
            ' A forced quantity wins, and the first matching entry is returned as it is, without
            ' scaling or UOM conversion.
            If lstNewBCQty IsNot Nothing Then
                For Each typForced As clsForceBatchQty In lstNewBCQty
                    If typForced.ProductID = lProductID Then Return typForced.NewQTY
                Next
            End If
            Dim typFormula As cls_VALLATRO_Formula = typParentBatch.Formula
            ' The parent's cached formula is reloaded when it is missing, belongs to a different
            ' formula ID, or has no lines.
            If typFormula Is Nothing OrElse typFormula.ID <> typParentBatch.FormulaID OrElse typFormula.FormulaLines.Count = 0 Then
                typFormula = clsFormula.GetVALLATRO_Formula(typParentBatch.FormulaID, typConnection, True, False)
            End If
            ' A base quantity of 0 would divide by zero, so the product is taken as not needed.
            If typFormula Is Nothing OrElse typFormula.BaseQty = 0 Then Return 0
            Dim lChildUOMID As Long = 0
            ' A child formula ID of 0 leaves lChildUOMID at 0, and the lines then keep their own
            ' UOM.
            If lChildFormulaID > 0 Then lChildUOMID = clsFormula.GetVALLATRO_Formula(lChildFormulaID, typConnection, False, False).UOMID
            For Each typLine As cls_VALLATRO_FormulaLine In typFormula.FormulaLines
                If typLine.ProductID <> lProductID Then Continue For
                ' Scales the line from the formula's base quantity to the parent's formula
                ' quantity. For example, a 4 kg line with FormulaQty 250 and BaseQty 100 gives 10
                ' kg.
                Dim decLineQty As Decimal = typLine.Quantity * typParentBatch.FormulaQty / typFormula.BaseQty
                If lChildUOMID > 0 AndAlso typLine.UOMID <> lChildUOMID Then
                    decLineQty = clsUnitOfMeasure.GetUnitOfMeasureQty(typLine.UOMID, lChildUOMID, lProductID, decLineQty, typConnection)
                End If
                ' Several lines of the same product, in different mixes for instance, are added
                ' together.
                decTotal += decLineQty
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After an exception the total reached so far is returned.
        Return decTotal
    End Function

#End Region

#Region "Parts list"

    ''' <summary>
    ''' Adds the materials of the card's formula, for decBatchQty of the formula UOM, to the parts
    ''' list dtvParts (clsBatchCardLine.InitialisePartsDataview): one row a product and mix, scaled
    ''' from the formula's base quantity and raised by the wastage set for the finished product. A
    ''' product whose declared weight differs from its target weight (typProdAltUOM) is made to the
    ''' declared weight. bForPick leaves out non-inventory materials, bExcludeConsumables the
    ''' consumables. The pick's dicFinishedProds is passed along as the callers have it; the list
    ''' does not depend on it.
    ''' </summary>
    Public Shared Sub GetPartsList(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typProdAltUOM As cls_ProdAltUOM, ByVal dtvParts As DataView, ByVal decBatchQty As Decimal, ByVal dtvWastage As DataView,
                                   ByVal typConnection As IConnectionVars, ByVal bForPick As Boolean, ByVal bExcludeConsumables As Boolean, ByVal dicFinishedProds As Dictionary(Of Long, cls_PickProduct))
        Try
            ' Unlike GetChildTotalBatchQty, the cached formula is not checked against FormulaID. A
            ' reloaded formula is stored on the card so later calls reuse it.
            Dim typFormula As cls_VALLATRO_Formula = typBatchCard.Formula
            If typFormula Is Nothing OrElse typFormula.FormulaLines.Count = 0 Then
                typFormula = clsFormula.GetVALLATRO_Formula(typBatchCard.FormulaID, typConnection, True, False)
                typBatchCard.Formula = typFormula
            End If
            ' With no formula or a zero base quantity, the parts list is left as it was.
            If typFormula Is Nothing OrElse typFormula.BaseQty = 0 Then Exit Sub
            ' For example, a batch of 100 with a declared weight of 510 and a target weight of 500
            ' becomes 102.
            If typProdAltUOM IsNot Nothing AndAlso typProdAltUOM.TargetWeight > 0 AndAlso typProdAltUOM.DeclaredWeight > 0 Then
                decBatchQty = decBatchQty * CDec(typProdAltUOM.DeclaredWeight / typProdAltUOM.TargetWeight)
            End If
            ' Every formula line is multiplied by this ratio, so the lines total the batch
            ' quantity rather than the base quantity.
            Dim decRatio As Decimal = decBatchQty / typFormula.BaseQty

            For Each typLine As cls_VALLATRO_FormulaLine In typFormula.FormulaLines
                ' Mix headings and lines without a product only group other lines and are not
                ' materials.
                If typLine.MixHeading = YesNoType.Yes OrElse typLine.ProductID = 0 Then Continue For
                If bForPick AndAlso typLine._NonInventory = YesNoType.Yes Then Continue For
                If bExcludeConsumables AndAlso typLine._IsConsumable Then Continue For

                Dim decWastage As Decimal = 0
                Dim decTargetAmount As Decimal = 0
                ' The wastage row is found by finished product and material, and only one exact
                ' match is used. The filter is cleared afterwards so the caller gets the view back
                ' unfiltered.
                If dtvWastage IsNot Nothing Then
                    dtvWastage.RowFilter = " FinishedProductID = " & typBatchCard.ProductID & " AND ProductID = " & typLine.ProductID
                    If dtvWastage.Count = 1 Then
                        decWastage = CDec(dtvWastage(0)("Wastage"))
                        decTargetAmount = CDec(dtvWastage(0)("TargetAmount"))
                    End If
                    dtvWastage.RowFilter = ""
                End If
                ' For example, a 20 kg line with ratio 1.02 and 5 % wastage gives 20 × 1.02 × 1.05
                ' = 21.42.
                Dim decQty As Decimal = typLine.Quantity * decRatio * (1 + decWastage / 100)
                ' The conversion to stock-on-hand UOM comes from the product's alternative UOM for
                ' the line's UOM, and is 0 when none exists.
                Dim typLineUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typLine.ProductID, typLine.UOMID)
                Dim decSOHConvQty As Decimal = If(typLineUOM IsNot Nothing, CDec(typLineUOM.ConversionQty), 0D)

                ' Rows are keyed by product and mix name, with the mix name passed through
                ' Str2RowFilter. The same product in the same mix with 5 and 3 becomes one row of
                ' 8, while in two mixes it gives two rows. A merged row keeps the other columns of
                ' its first line.
                dtvParts.RowFilter = "ProductID = " & typLine.ProductID & " AND MixName = " & typConnection.dbcConnector.Str2RowFilter(typLine.MixName)
                If dtvParts.Count > 0 Then
                    dtvParts(0)("Quantity") = CDec(dtvParts(0)("Quantity")) + decQty
                Else
                    Dim dtrPart As DataRow = dtvParts.Table.NewRow
                    dtrPart("ProductID") = typLine.ProductID
                    dtrPart("ProductCode") = typLine._ProductCode
                    dtrPart("ProductDesc") = typLine._ProductDesc
                    dtrPart("ProductShortDesc") = typLine._ProductShortDesc
                    dtrPart("MixName") = typLine.MixName
                    dtrPart("Quantity") = decQty
                    dtrPart("UOMID") = typLine.UOMID
                    dtrPart("UOMCode") = typLine._UOMCode
                    dtrPart("UOMDesc") = typLine._UOMDesc
                    dtrPart("SOHConvQty") = decSOHConvQty
                    dtrPart("SOH_UOMID") = typLine._SOH_UOMID
                    dtrPart("Storage_UOMID") = typLine._Storage_UOMID
                    dtrPart("IsPackaging") = CInt(typLine.IsPackaging)
                    dtrPart("IsPrePack") = CInt(typLine.IsPrePack)
                    dtrPart("IsMakeItem") = If(typLine._IsMakeItem, YesNoType.Yes, YesNoType.No)
                    dtrPart("NonInventory") = CInt(typLine._NonInventory)
                    dtrPart("Wastage") = decWastage
                    dtrPart("TargetAmount") = decTargetAmount
                    dtrPart("TargetUOMID") = typLine._lTargetUOMID
                    dtrPart("ProductCost") = typLine._UnitCost
                    dtvParts.Table.Rows.Add(dtrPart)
                End If
            Next
            ' The filter is cleared so the caller sees every row.
            dtvParts.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the card's extra materials (BatchCardMaterials; read from [VALLATRO_BatchCardMaterial]
    ''' when not loaded) to the parts list, one row a product.
    ''' </summary>
    Public Shared Sub AddExtraMaterials(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal dtvParts As DataView, ByVal typConnection As IConnectionVars)
        Try
            Dim lstMaterials As New List(Of cls_VALLATRO_BatchCardMaterial)
            ' A list already on the card is used even when it is empty. The database is read only
            ' when no list was loaded and the card has been saved.
            If typBatchCard.BatchCardMaterials IsNot Nothing Then
                lstMaterials.AddRange(typBatchCard.BatchCardMaterials)
            ElseIf typBatchCard.ID > 0 Then
                Dim dtsMaterials As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ProductID], [Quantity], [UOMID] FROM [VALLATRO_BatchCardMaterial] WHERE [BatchCardID] = @BatchCardID", "Table", New Hashtable From {{"@BatchCardID", typBatchCard.ID}})
                If typConnection.dbcConnector.DatasetIsEmpty(dtsMaterials) = TrueFalseErrorType.False Then
                    For Each dtrMaterial As DataRow In dtsMaterials.Tables(0).Rows
                        ' Only product, quantity and UOM are read, so the display fields of
                        ' materials read here stay at their defaults.
                        lstMaterials.Add(New cls_VALLATRO_BatchCardMaterial With {.ProductID = CLng(dtrMaterial("ProductID")), .Quantity = CDbl(dtrMaterial("Quantity")), .UOMID = CLng(dtrMaterial("UOMID"))})
                    Next
                End If
            End If
            For Each typMaterial As cls_VALLATRO_BatchCardMaterial In lstMaterials
                If typMaterial Is Nothing OrElse typMaterial.ProductID = 0 Then Continue For
                ' Matching uses the product only, in any mix. An extra 2 of a product whose
                ' formula row holds 21.42 raises that row to 23.42, and the quantity is converted
                ' from Double to Decimal.
                dtvParts.RowFilter = "ProductID = " & typMaterial.ProductID
                If dtvParts.Count > 0 Then
                    dtvParts(0)("Quantity") = CDec(dtvParts(0)("Quantity")) + CDec(typMaterial.Quantity)
                Else
                    Dim typUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typMaterial.ProductID, typMaterial.UOMID)
                    Dim dtrPart As DataRow = dtvParts.Table.NewRow
                    dtrPart("ProductID") = typMaterial.ProductID
                    dtrPart("ProductCode") = typMaterial._ProductCode
                    dtrPart("ProductDesc") = typMaterial._ProductDesc
                    dtrPart("ProductShortDesc") = typMaterial._ProductShortDesc
                    dtrPart("Quantity") = CDec(typMaterial.Quantity)
                    dtrPart("UOMID") = typMaterial.UOMID
                    dtrPart("UOMCode") = typMaterial._UOMCode
                    dtrPart("UOMDesc") = typMaterial._UOMDesc
                    ' The stock-on-hand conversion is 0 when the product has no alternative UOM
                    ' for this UOM.
                    dtrPart("SOHConvQty") = If(typUOM IsNot Nothing, CDec(typUOM.ConversionQty), 0D)
                    dtrPart("NonInventory") = CInt(typMaterial._NonInventory)
                    dtrPart("ProductCost") = typMaterial.ProductCost
                    dtvParts.Table.Rows.Add(dtrPart)
                End If
            Next
            ' The filter is cleared so the caller sees every row.
            dtvParts.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


End Class
