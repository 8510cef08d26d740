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

End Class
