Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
''' <summary>
''' Plain record without sync attributes. MELNEREXFormID names the form used for the override.
''' </summary>
Public Class cls_MELNEREX_FormsOverride
    Public ID As Long
    Public ReportItemID As Long
    Public OverrideID As Long
    Public RefTypeID As Long
    Public ReferenceID As Long
    Public MELNEREXFormID As Long
    Public Notes As String = ""
    Public CreatedDate As Date
    Public CreatedByID As Long
    Public LastUpdatedDate As Date
    Public LastUpdatedByID As Long
    Public Active As YesNoType = 1

    Public Sub New()

    End Sub
End Class
