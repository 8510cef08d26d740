''' <summary>
''' The containers carried on a manifest (TMS_ManifestContainer), with their seal and de-hire
''' details.
''' </summary>
Public Class clsTMS_ManifestContainer

    ''' <summary>
    ''' Replaces the stored containers of the manifest with its ManifestContainers list, in the
    ''' caller's open transaction.
    ''' </summary>
    Public Shared Function SaveManifestContainers(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Deleting all rows first and then inserting each list item keeps the table equal to
            ' the list; a failed delete returns False before any insert.
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [TMS_ManifestContainer] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typContainer As cls_TMS_ManifestContainer In typManifest.ManifestContainers
                typContainer.ManifestID = typManifest.ID
                ' Containers whose ContainerNo, SealNo or DeHire is Nothing are stored with "" for
                ' that field, so no null goes to the insert.
                Dim htParameters As New Hashtable From {{"@ManifestID", typManifest.ID}, {"@ContainerID", typContainer.ContainerID}, {"@ContainerNo", If(typContainer.ContainerNo, "")},
                                                       {"@SealNo", If(typContainer.SealNo, "")}, {"@DeHire", If(typContainer.DeHire, "")}}
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_ManifestContainer] ([ManifestID], [ContainerID], [ContainerNo], [SealNo], [DeHire]) " &
                                                                  "VALUES (@ManifestID, @ContainerID, @ContainerNo, @SealNo, @DeHire)", htParameters) Then Return False
                ' Each container takes its new row's ID, so after a successful save the list
                ' matches the stored rows.
                typContainer.ID = typConnection.dbcConnector.Identity()
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an insert fails partway, rows inserted before it stay in the caller's transaction.
        Return False
    End Function

End Class
