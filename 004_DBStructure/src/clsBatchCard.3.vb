Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Multilingual

Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    Public Delegate Sub BatchCardUpdatedEventHandler(sender As Object, e As EventArgs)

    Public Class clsCapacityBreach
        Public Sub New()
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

    Public Class clsForceBatchQty
        Public Sub New()
        End Sub
        Public ProductID As Long
        Public NewQTY As Decimal

    End Class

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
        CheckScheduledQuantities = False
        Try
            ' The old quantity is converted to Double so it can be compared with the batch
            ' quantity.
            If typBatchCard.Quantity <> Convert.ToDouble(typBatchCard._OldQuantity) Then
                Dim lVallatro_BatchCardPlans As List(Of cls_VALLATRO_BatchCardPlan) = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(typBatchCard.ID, typConnection)
                If lVallatro_BatchCardPlans.Count = 0 Then
                    Return True
                End If
                ' The plan quantities are added as Decimal, so plans of 2 and 3.5 total 5.5.
                Dim sum As Decimal = 0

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
                        dr = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_21", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question)
                    ElseIf Convert.ToDouble(gcmlFunction.RoundNumber(sum, 3)) < typBatchCard.Quantity Then
                        dr = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_22", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question)
                    End If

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
                        Return subBMError
                    Else
                        Return False
                    End If
                End If
            Else
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any used-part row for the batch has PickedQty above zero and False when
    ''' none has. Returns Error when the query fails.
    ''' </summary>
    Public Shared Function HasBatchCardHadStockIssued(lBatchCardID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As TrueFalseErrorType
        Dim rval As TrueFalseErrorType
        Try
            'returns True if there are any parts relating to this batch card which have actually been issued, otherwise return false
            Dim sSQL As String = ""
            ' Only existence matters, so TOP 1 is enough.
            sSQL = "SELECT TOP 1 ID FROM VALLATRO_BatchCardPartsUsed WHERE BatchCardID = " & lBatchCardID & " AND PickedQty >0 "
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty answers the opposite question, so True and False are swapped on
            ' return.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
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
        Dim sSQL As String = " SELECT BC.*, PRD.[Code] AS [_ProductCode], PRD.[LongDescription] AS [_ProductDesc], PRD.[ShortDescription] AS [_ProductShortDesc], UOM.[Code] AS [_UOMCode] "
        sSQL &= " FROM [VALLATRO_BatchCard] BC "
        sSQL &= " LEFT JOIN [Product] PRD ON PRD.[ID] = BC.[ProductID] "
        sSQL &= " LEFT JOIN [ProdAltUOM] UOM ON UOM.[ID] = BC.[UOMID] "
        Return sSQL & " " & sCondition
    End Function

    ''' <summary>
    ''' A batch card (an empty one when not found) with its formula work centre when
    ''' bLoadWorkCentre, and its finished products and formula work centre when bLoadDetails. The
    ''' _Orig/_Old fields keep the loaded status, warehouse, quantity and dates for the update.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCard(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bLoadDetails As Boolean = False, Optional ByVal bLoadWorkCentre As Boolean = False) As cls_VALLATRO_BatchCard
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_VALLATRO_BatchCard(typConnection, " WHERE BC.[ID] = " & lBatchCardID))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typBatchCard = Populate_VALLATRO_BatchCard(dtsDataset, typConnection, 0)
                    typBatchCard._OrigStatusID = typBatchCard.StatusID
                    typBatchCard._OrigWarehouseID = typBatchCard.WarehouseID
                    typBatchCard._OldQuantity = CDec(typBatchCard.Quantity)
                    typBatchCard._OldQtyCompleted = typBatchCard.QtyCompleted
                    typBatchCard._OldScheduledDate = typBatchCard.ScheduledDate
                    typBatchCard._OrigBatchNumber = typBatchCard.BatchNumber
                    If bLoadDetails OrElse bLoadWorkCentre Then
                        typBatchCard.FMWorkCentre = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(typBatchCard.FMWorkCentreID, typConnection, True)
                    End If
                    If bLoadDetails Then
                        Dim dtvProducts As New DataView(typConnection.dbcConnector.GetDataSet(clsBatchCardProduct.GetSQL_VALLATRO_BatchCardProduct(typConnection, " WHERE [BatchCardID] = " & typBatchCard.ID)).Tables(0))
                        For iRow As Integer = 0 To dtvProducts.Count - 1
                            typBatchCard.FinishedProducts.Add(clsBatchCardProduct.Populate_VALLATRO_BatchCardProduct(dtvProducts, typConnection, iRow))
                        Next
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBatchCard
    End Function

    ''' <summary>
    ''' Row lRow of a batch card select (GetSQL_VALLATRO_BatchCard): every column the entity holds
    ''' under the same name (NULLs leave the defaults).
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCard(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_VALLATRO_BatchCard
        Dim typBatchCard As New cls_VALLATRO_BatchCard
        Try
            Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
            For Each dtcColumn As DataColumn In dtrRow.Table.Columns
                Dim prpField As System.Reflection.PropertyInfo = GetType(cls_VALLATRO_BatchCard).GetProperty(dtcColumn.ColumnName)
                If prpField Is Nothing OrElse Not prpField.CanWrite OrElse IsDBNull(dtrRow(dtcColumn)) Then Continue For
                If prpField.PropertyType.IsEnum Then
                    prpField.SetValue(typBatchCard, [Enum].ToObject(prpField.PropertyType, CInt(dtrRow(dtcColumn))))
                ElseIf prpField.PropertyType.IsPrimitive OrElse prpField.PropertyType Is GetType(String) OrElse prpField.PropertyType Is GetType(Date) OrElse prpField.PropertyType Is GetType(Decimal) Then
                    prpField.SetValue(typBatchCard, Convert.ChangeType(dtrRow(dtcColumn), prpField.PropertyType, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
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
        Return typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_RollbackOnOrderQty(lBatchCardID, bWasForecast, typConnection))
    End Function

    ''' <summary>
    ''' Puts the card's outstanding finished products on order again (after RollbackCommitments),
    ''' with the completed quantities recounted first, in the caller's transaction.
    ''' </summary>
    Public Shared Function ReApplyCommittments(ByVal lBatchCardID As Long, ByVal bIsForecast As Boolean, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As Boolean
        If Not typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_UpdateCompletedQty(lBatchCardID, typConnection)) Then Return False
        Return typConnection.dbcConnector.ExecTransaction(clsBatchCardProduct.GetSQL_UpdateOnOrderQty(lBatchCardID, bIsForecast, typConnection))
    End Function

#End Region

End Class
