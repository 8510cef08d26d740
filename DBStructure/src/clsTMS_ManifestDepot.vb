''' <summary>
''' The depots a manifest passes through (TMS_ManifestDepot).
''' </summary>
Public Class clsTMS_ManifestDepot

    ''' <summary>
    ''' Replaces the stored depots of the manifest with its ManifestDepot list, in the caller's open
    ''' transaction.
    ''' </summary>
    Public Shared Function SaveManifestDepot(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [TMS_ManifestDepot] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typDepot As cls_TMS_ManifestDepot In typManifest.ManifestDepot
                If typDepot.DepotID <= 0 Then Continue For
                typDepot.ManifestID = typManifest.ID
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_ManifestDepot] ([ManifestID], [DepotID]) VALUES (@ManifestID, @DepotID)",
                                                                  New Hashtable From {{"@ManifestID", typManifest.ID}, {"@DepotID", typDepot.DepotID}}) Then Return False
                typDepot.ID = typConnection.dbcConnector.Identity()
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
