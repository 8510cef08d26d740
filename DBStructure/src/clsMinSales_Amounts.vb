''' <summary>
''' Holds quantity, value and weight figures for one product group ID.
''' </summary>
Public Class clsMinSales_Amounts
    Public ProductGroupID As Long
    Public Quantity As Decimal
    Public Value As Decimal
    Public Weight As Decimal
End Class
