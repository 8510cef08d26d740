''' <summary>
''' Holds three public integer tallies for rows, errors and updates, each zero until set.
''' </summary>
Public Class ValidateZoneImportResult
    Public RowCount As Integer
    Public ErrorCount As Integer
    Public UpdateCount As Integer
End Class
