''' <summary>
''' Holds message text, show and warning flags, and numeric fields plus a code.
''' </summary>
Public Class clsMinSales_Message
    Public ShowMessage As Boolean
    Public Warning As Boolean

    Public Message As String

    Public Quantity As Decimal
    Public Value As Decimal
    Public Weight As Decimal
    Public Multiple As Decimal
    Public Code As String

End Class
