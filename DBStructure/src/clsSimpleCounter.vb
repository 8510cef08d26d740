''' <summary>
''' An entry of the counter lists that cls_DataMap and clsMapInfo keep for a mapping run. Nothing
''' reads or writes an entry yet, so it holds no members.
''' </summary>
Public Class clsSimpleCounter
End Class
