''' <summary>
''' Plain holder for one gross, net and tax amount triple, without behaviour.
''' </summary>
Public Class clsThaiTax_Amounts
    Public GrossAmount As Double
    Public NetAmount As Double
    Public TaxAmount As Double
End Class
