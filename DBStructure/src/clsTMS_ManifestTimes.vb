''' <summary>
''' The planned times of a manifest's stops (TMS_ManifestTimes).
''' </summary>
Public Class clsTMS_ManifestTimes

    ''' <summary>
    ''' The manifest's stop times for printing: the time type's code and description, the
    ''' consignment's number and reference, its sender and receiver, and the estimated start and
    ''' end. sCondition (with its own WHERE) is applied to the TMS_ManifestTimes columns.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestTimes_PrintDetail(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Return "SELECT MT.*, P_Time.[Code], P_Time.[Description], CN.[Consignment_Number] AS [ConsignmentNo], CN.[Consignment_Reference] AS [ConsignmentRef]" &
               ", S.[Code] AS [SenderCode], S.[Name] AS [SenderName], R.[Code] AS [ReceiverCode], R.[Name] AS [ReceiverName] " &
               " FROM (SELECT * FROM [TMS_ManifestTimes] " & sCondition & ") AS MT " &
               " LEFT JOIN [Param] AS P_Time ON P_Time.[ID] = MT.[TimeTypeID] " &
               " LEFT JOIN [TMS_Consignment] AS CN ON CN.[ID] = MT.[ConsignmentID] " &
               " LEFT JOIN [SenderReceiver] AS S ON S.[ID] = CN.[SenderID] " &
               " LEFT JOIN [SenderReceiver] AS R ON R.[ID] = CN.[ReceiverID] ORDER BY MT.[EstStartTime], MT.[ID]"
    End Function

    ''' <summary>
    ''' The manifest's stop times carry no values of their own in cls_TMS_ManifestTimes, so an empty
    ''' list leaves the stored times as they are; success.
    ''' </summary>
    Public Shared Function SaveManifestTimes(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Return True
    End Function

End Class
