''' <summary>
''' Moving scheduled batch cards to another work centre, shift and date.
''' </summary>
Public Class clsPlanMoveScheduledItems

    ''' <summary>
    ''' The batch cards that one move takes along (clsBatchPlanning collects them shift by shift).
    ''' </summary>
    Public Class clsBatchesToMove

        ''' <summary>
        ''' One batch card to move, with what decides whether it may still be scheduled.
        ''' </summary>
        Public Class clsMoveItem
            Public StatusID As Long
            Public QtyCompleted As Decimal
        End Class

        ''' <summary>
        ''' One planned batch of a shift with the formula, product and sales order delivery date it
        ''' belongs to (clsShiftPlanning).
        ''' </summary>
        Public Class clsFullPlanDetail
            Public typBCPlan As cls_VALLATRO_BatchCardPlan
            Public FormulaID As Long
            Public ProductID As Long
            Public SalesOrderDeliveryDate As Date
        End Class

    End Class

End Class
