' Fills a cls_POS_PurchaseOrderLine from a purchase order line. It links the source line, looks up
' the product's stock-on-hand unit through clsProdAltUOM, sets the label count from the ordered
' quantity and clears SmallLabel.
Imports DBConnector
Imports System.Reflection
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsPOSPurchaseOrderLine

    Public Sub InitializePurchaseOrderLine(ByVal typPOSPurchaseOrderLine As cls_POS_PurchaseOrderLine, ByVal typPurchaseOrderLine As cls_PurchaseOrderLine, ByVal typConnection As IConnectionVars)

        Try
            typPOSPurchaseOrderLine.PurchaseOrderLineObject = typPurchaseOrderLine
            typPOSPurchaseOrderLine.SOHUOM = clsProdAltUOM.GetProdAltUOM_SOH(-1, typPurchaseOrderLine.ProductID, typConnection)
            ' CInt rounds half to even, so 2.5 gives 2 labels. An overflowing value throws, and
            ' the fields already set stay in place.
            typPOSPurchaseOrderLine.NoLabels = CInt(typPOSPurchaseOrderLine.PurchaseOrderLineObject.SOHQtyOrdered)
            typPOSPurchaseOrderLine.SmallLabel = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
