''' <summary>
''' Holds consignment, transport package and event type identifiers together as one value.
''' </summary>
Public Structure structConsignmentPhotoQueue
    Public Property ConsignmentID As Long
    Public Property TransportPackageID As Long
    Public Property EventTypeID As Long
End Structure
