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

End Class
