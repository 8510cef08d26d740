''' <summary>
''' Shared parts of the transport costing engines (clsTransportCosting_GeneralFreight,
''' clsTransportCosting_LowestOfMany).
''' </summary>
Public Class clsTransportCostingCommon

    ''' <summary>
    ''' One carrier's costing of a sales order or consignment, as clsTransportCosting_LowestOfMany
    ''' collects them to pick the cheapest.
    ''' </summary>
    Public Class clsContractorCostDetail
        Public Index As Integer
        Public SalesOrder As cls_SalesOrder
        Public Consignment As cls_TMS_Consignment
        Public CarrierCost As Decimal
        Public Subcontractor As cls_TMS_Subcontractor
        Public SubcontractorZone As cls_TMS_SubcontractorZone
    End Class

    ''' <summary>
    ''' Records a costing result on the consignment's cost record: the part named by eCostDetail
    ''' takes decCost (an overridden onforwarding or pre-forwarding cost is kept), the total is
    ''' worked out again and, with bSaveCosts, the record is saved. typNewCost gets the record.
    ''' Found on success, Error when the save failed.
    ''' </summary>
    Public Shared Function SaveCostingResult(ByVal typConsignment As cls_TMS_Consignment, ByVal decCost As Decimal, ByVal eCostDetail As CostDetail, ByVal bSaveCosts As Boolean,
                                             ByVal typConnection As IConnectionVars, ByRef typNewCost As cls_TMS_ConsignmentCost) As TrueFalseErrorType
        Try
            typNewCost = clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, False, typConnection)
            If typNewCost Is Nothing Then typNewCost = New cls_TMS_ConsignmentCost
            typNewCost.ConsignmentID = typConsignment.ID
            Select Case eCostDetail
                Case CostDetail.OnforwardCost
                    If typNewCost.OverrideOnforwardCost <> YesNoType.Yes Then typNewCost.OnforwardCost = decCost
                Case CostDetail.PreForwardCost
                    If typNewCost.OverridePreforwardCost <> YesNoType.Yes Then typNewCost.PreForwardCost = decCost
                Case CostDetail.ShippingCost
                    typNewCost.ShippingCost = decCost
                Case CostDetail.SubContractorCost
                    typNewCost.SubContractorCost = decCost
                Case CostDetail.LinehaulCost
                    typNewCost.LinehaulCost = decCost
                Case CostDetail.LocalCost
                    typNewCost.LocalCost = decCost
                Case CostDetail.ExtraCost
                    typNewCost.ExtraCost = decCost
            End Select
            typNewCost.CalculateTotalCost()
            If bSaveCosts AndAlso typConsignment.ID > 0 Then
                Dim sSQL As String = clsConsignmentCost.GetSQL_Save_TMS_ConsignmentCost(typNewCost, False, typConnection)
                Dim bOK As Boolean = If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL), typConnection.dbcConnector.ExecSQL(sSQL))
                If Not bOK Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                End If
            End If
            Return TrueFalseErrorType.Found
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return TrueFalseErrorType.Error
    End Function

    ''' <summary>
    ''' The extra charge that carries freight costs onto sales orders: the active charge of the
    ''' Transport_SalesOrder_Auto_Freight pricing code; 0 when none.
    ''' </summary>
    Public Shared Function GetExtraChargeForFreightCosts(ByVal typConnection As IConnectionVars) As Long
        Dim lPricingCodeID As Long = clsPricingCode.GetPricingCodeID(enumInternalPricingCode.Transport_SalesOrder_Auto_Freight, typConnection)
        If lPricingCodeID <= 0 Then Return 0
        Return clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & lPricingCodeID & " AND Active = 1", typConnection).ID
    End Function

    ''' <summary>
    ''' Sets the sales order's charge line for the freight charge to decCost, adding the line when
    ''' the order has none. With bCalculateMinimumCharge (a rate was found) an existing higher charge
    ''' stands as the minimum.
    ''' </summary>
    Public Shared Sub AddChargeToSalesOrder(ByRef typSalesOrder As cls_SalesOrder, ByVal lChargeID As Long, ByVal bCalculateMinimumCharge As Boolean, ByVal decCost As Decimal, ByVal typConnection As IConnectionVars)
        Try
            If lChargeID <= 0 Then Return
            Dim typLine As cls_SalesOrderExtraCharge = typSalesOrder.SalesOrderExtraCharges.FirstOrDefault(Function(x) x.ChargeID = lChargeID)
            If typLine Is Nothing Then
                Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge(lChargeID, typConnection)
                typLine = New cls_SalesOrderExtraCharge With {.ChargeID = lChargeID, ._ChargeCode = typCharge.Code, ._ChargeDesc = typCharge.Description}
                typSalesOrder.SalesOrderExtraCharges = typSalesOrder.SalesOrderExtraCharges.Concat({typLine}).ToArray
                typLine.ChargeTotal = decCost
            ElseIf Not (bCalculateMinimumCharge AndAlso typLine.ChargeTotal > decCost) Then
                typLine.ChargeTotal = decCost
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the charge's line off the sales order.
    ''' </summary>
    Public Shared Sub RemoveChargeFromSalesOrder(ByRef typSalesOrder As cls_SalesOrder, ByVal lChargeID As Long, ByVal typConnection As IConnectionVars)
        Try
            If lChargeID <= 0 OrElse typSalesOrder.SalesOrderExtraCharges Is Nothing Then Return
            typSalesOrder.SalesOrderExtraCharges = typSalesOrder.SalesOrderExtraCharges.Where(Function(x) x.ChargeID <> lChargeID).ToArray
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
