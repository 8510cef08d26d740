' Two plain data holders: one carries the identifiers that describe a transport costing request,
' the other its resulting cost and a message that defaults to empty.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class TMS_CostingDetail

    Public ManifestType As e_ManifestJobType
    Public CreditorID As Long
    Public RouteCodeID As Long
    Public LoadTypeID As Long
    Public SubcontractorID As Long
    Public VehicleTypeID As Long
    Public UnitOfMeasureID As Long

End Class

Public Class TMS_CostingResult

    Public Cost As Decimal
    Public Message As String = String.Empty

End Class
