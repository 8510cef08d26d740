''' <summary>
''' The TRACKING_STATUS and TRACKING_LOCATION parameter IDs that the manifest, POD and package
''' SQL builders put into their statements, looked up once when the object is created.
''' </summary>
Public Class clsTrackingParams

    ''' <summary>
    ''' Each status ID is set only in the constructor, through its backing field, so it keeps the
    ''' value read at creation for the life of the object.
    ''' </summary>
    Public ReadOnly Property PickupStatusID As Long
    Public ReadOnly Property ProposedStatusID As Long
    Public ReadOnly Property ReadyStatusID As Long
    Public ReadOnly Property NotifiedStatusID As Long
    Public ReadOnly Property ActiveStatusID As Long
    Public ReadOnly Property CompletedStatusID As Long
    Public ReadOnly Property NotDeliveredStatusID As Long
    Public ReadOnly Property ScheduledStatusID As Long
    Public ReadOnly Property PickedUpStatusID As Long
    Public ReadOnly Property PickupInProgressStatusID As Long

    ''' <summary>
    ''' The location IDs are looked up in TRACKING_LOCATION by location reference type (Pickup,
    ''' Destination, Warehouse_Depot), asking for NumField1 like the status lookups.
    ''' </summary>
    Public ReadOnly Property PickupLocationID As Long
    Public ReadOnly Property DestinationLocationID As Long
    Public ReadOnly Property DepotLocationID As Long

    Public Sub New(ByVal typConnectionVars As IConnectionVars)
        ' The lookups run in the order written. If one throws, every property not yet assigned
        ' keeps the Long default of 0.
        Try
            _PickupStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Pickup)
            _ProposedStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Proposed)
            _ReadyStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Ready)
            _NotifiedStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Notified)
            _ActiveStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Active)
            _CompletedStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Completed)
            _NotDeliveredStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.NotDelivered)
            _ScheduledStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.Scheduled)
            _PickedUpStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.PickedUp)
            _PickupInProgressStatusID = GetStatusID(typConnectionVars, e_TrackingStatus.PickupInProgress)

            _PickupLocationID = clsParamVar.GetID(typConnectionVars, "TRACKING_LOCATION", e_LocationReferenceType.Pickup, ReturnTypes.NumField1, False)
            _DestinationLocationID = clsParamVar.GetID(typConnectionVars, "TRACKING_LOCATION", e_LocationReferenceType.Destination, ReturnTypes.NumField1, False)
            _DepotLocationID = clsParamVar.GetID(typConnectionVars, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ReturnTypes.NumField1, False)
        Catch ex As Exception
            ' The error is reported but not rethrown, so construction still completes and callers
            ' receive an object whose later IDs may be 0.
            typConnectionVars.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shared helper so that each status lookup differs only by the enum value passed as the
    ''' TRACKING_STATUS key.
    ''' </summary>
    Private Shared Function GetStatusID(ByVal typConnectionVars As IConnectionVars, ByVal eStatus As e_TrackingStatus) As Long
        Return clsParamVar.GetID(typConnectionVars, "TRACKING_STATUS", eStatus, ReturnTypes.NumField1, False)
    End Function

End Class
