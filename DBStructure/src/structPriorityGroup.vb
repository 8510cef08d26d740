''' <summary>
''' Holds a principal, a priority option and a warehouse ID together as one value.
''' </summary>
Public Structure structPriorityGroup
    Public Property PrincipalID As Long
    Public Property PriorityOption As Long
    Public Property WarehouseID As Long
End Structure
