''' <summary>
''' The extra costs charged against a manifest (TMS_ManifestExtraCost).
''' </summary>
Public Class clsTMS_ManifestExtraCost

    ''' <summary>
    ''' Replaces the stored extra costs of the manifest with its ManifestExtraCosts list, in the
    ''' caller's open transaction.
    ''' </summary>
    Public Shared Function SaveManifestExtraCosts(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Unlike the driver save, every statement here goes through ExecTransaction, so the
            ' caller must already have opened the transaction. A False after the delete returns at
            ' once and leaves the rollback to the caller.
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [TMS_ManifestExtraCost] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typCost As cls_TMS_ManifestExtraCost In typManifest.ManifestExtraCosts
                ' Costs with no charge (ChargeID 0 or below) are skipped and not saved.
                If typCost.ChargeID <= 0 Then Continue For
                typCost.ManifestID = typManifest.ID
                ' A Nothing Description is stored as an empty string, and Override is sent as its
                ' CInt value. Quantity, Rate and Total are written as held, and Total is not
                ' recalculated here.
                Dim htParameters As New Hashtable From {{"@ManifestID", typManifest.ID}, {"@ChargeID", typCost.ChargeID}, {"@UOMID", typCost.UOMID}, {"@Quantity", typCost.Quantity},
                                                       {"@Rate", typCost.Rate}, {"@Total", typCost.Total}, {"@Override", CInt(typCost.Override)}, {"@Description", If(typCost.Description, "")}}
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_ManifestExtraCost] ([ManifestID], [ChargeID], [UOMID], [Quantity], [Rate], [Total], [Override], [Description]) " &
                                                                  "VALUES (@ManifestID, @ChargeID, @UOMID, @Quantity, @Rate, @Total, @Override, @Description)", htParameters) Then Return False
                ' The new row's ID is read straight after its insert and stored on the cost,
                ' together with the ManifestID set above.
                typCost.ID = typConnection.dbcConnector.Identity()
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
