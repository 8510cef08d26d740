''' <summary>
''' Holds a principal, a product ID and code, and a warehouse ID as one value.
''' </summary>
Public Structure structProductGroup
    Public Property PrincipalID As Long
    Public Property ProductID As Long
    Public Property ProductCode As String
    Public Property WarehouseID As Long
End Structure
