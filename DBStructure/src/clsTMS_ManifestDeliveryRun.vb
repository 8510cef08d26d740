''' <summary>
''' The delivery runs a manifest covers (TMS_ManifestDeliveryRun).
''' </summary>
Public Class clsTMS_ManifestDeliveryRun

    ''' <summary>
    ''' Replaces the stored delivery runs of the manifest with its DeliveryRuns list, in the
    ''' caller's open transaction.
    ''' </summary>
    Public Shared Function SaveDeliveryRuns(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [TMS_ManifestDeliveryRun] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typRun As cls_TMS_ManifestDeliveryRun In typManifest.DeliveryRuns
                If typRun.DeliveryRunID <= 0 Then Continue For
                typRun.ManifestID = typManifest.ID
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_ManifestDeliveryRun] ([ManifestID], [DeliveryRunID]) VALUES (@ManifestID, @DeliveryRunID)",
                                                                  New Hashtable From {{"@ManifestID", typManifest.ID}, {"@DeliveryRunID", typRun.DeliveryRunID}}) Then Return False
                typRun.ID = typConnection.dbcConnector.Identity()
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
