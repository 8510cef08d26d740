''' <summary>
''' Carries the supplier, product, unit of measure, pricing date and quantity for one pricing
''' lookup, and Clone returns a shallow memberwise copy of every field.
''' </summary>
Public Class cls_SupplierProductPricingDetail
    Implements ICloneable
    Public SupplierID As Long
    Public ProductID As Long
    Public UnitOfMeasureID As Long = 0
    Public _UnitOfMeasureDesc As String = ""
    Public PricingDate As Date
    Public Qty As Decimal = 0

#Region "Clone"

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

#End Region

End Class
