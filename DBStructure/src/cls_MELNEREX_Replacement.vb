' Pairs an old text with the new text that takes its place.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Public Class cls_MELNEREX_Replacement
    Public OldText As String = ""
    Public NewText As String = ""

End Class
