''' <summary>
''' The depots (with their areas) a sender/receiver is served from (SenderReceiverDepot).
''' </summary>
Public Class clsSenderReceiverDepot

    ''' <summary>
    ''' The sender/receiver's depot row whose depot serves the area (a depot of the area in
    ''' PickupDeliveryAreaDepot), the default one first, then the nearest; a new one (ID 0) when none.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot_byArea(ByVal lSenderReceiverID As Long, ByVal lAreaID As Long, ByVal typConnection As IConnectionVars) As cls_SenderReceiverDepot
        ' Left with ID 0 when no depot qualifies, on error, or on an exception; callers can test
        ' for that.
        Dim typDepot As New cls_SenderReceiverDepot
        Try
            ' EXISTS keeps only depots that PickupDeliveryAreaDepot links to the area; the row's
            ' own AreaID is not compared. A default row wins over any distance, so (not default,
            ' 5) loses to (default, 20), and the nearest then lowest ID settles the rest.
            Dim sSQL As String = "SELECT SRD.* FROM [SenderReceiverDepot] AS SRD WHERE SRD.[SenderReceiverID] = @SenderReceiverID" &
                                 " AND EXISTS (SELECT 1 FROM [PickupDeliveryAreaDepot] AS AD WHERE AD.[PickupDeliveryAreaID] = @AreaID AND AD.[DepotID] = SRD.[DepotID])" &
                                 " ORDER BY SRD.[IsDefault] DESC, SRD.[Distance], SRD.[ID]"
            Dim dtsDepots As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@SenderReceiverID", lSenderReceiverID}, {"@AreaID", lAreaID}})
            ' Same result handling as elsewhere: only a non-empty set is read, and only its first
            ' row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDepots)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typDepot = Populate_SenderReceiverDepot(dtsDepots.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDepot
    End Function

    ''' <summary>
    ''' Maps one SenderReceiverDepot row by column name. Val on the text turns DBNull or empty into
    ''' 0, and any nonzero IsDefault becomes Yes.
    ''' </summary>
    Public Shared Function Populate_SenderReceiverDepot(ByVal drwDepot As DataRow) As cls_SenderReceiverDepot
        Dim typDepot As New cls_SenderReceiverDepot
        With typDepot
            .ID = Val(drwDepot("ID").ToString)
            .SenderReceiverID = Val(drwDepot("SenderReceiverID").ToString)
            .DepotID = Val(drwDepot("DepotID").ToString)
            .AreaID = Val(drwDepot("AreaID").ToString)
            .Distance = Val(drwDepot("Distance").ToString)
            .IsDefault = If(Val(drwDepot("IsDefault").ToString) <> 0, YesNoType.Yes, YesNoType.No)
        End With
        Return typDepot
    End Function

    ''' <summary>
    ''' Replaces the stored depots of the sender/receiver with its SenderReceiverDepot list, in the
    ''' caller's open transaction. Each row takes its new ID.
    ''' </summary>
    Public Shared Function SaveSenderReceiverDepot(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Nothing leaves the stored rows untouched, while an empty list deletes them all and
            ' inserts none.
            If typSenderReceiver.SenderReceiverDepot Is Nothing Then Return True
            ' Delete then reinsert relies on the caller's transaction. A False return part-way
            ' leaves the delete and earlier inserts pending for the caller to roll back.
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [SenderReceiverDepot] WHERE [SenderReceiverID] = @ID", New Hashtable From {{"@ID", typSenderReceiver.ID}}) Then Return False
            For Each typDepot As cls_SenderReceiverDepot In typSenderReceiver.SenderReceiverDepot
                ' Each row is tied to the saved sender/receiver, whatever SenderReceiverID it
                ' carried before.
                typDepot.SenderReceiverID = typSenderReceiver.ID
                ' IsDefault is stored as its enum number.
                Dim htParameters As New Hashtable From {{"@SenderReceiverID", typDepot.SenderReceiverID}, {"@DepotID", typDepot.DepotID}, {"@AreaID", typDepot.AreaID},
                                                       {"@Distance", typDepot.Distance}, {"@IsDefault", CInt(typDepot.IsDefault)}}
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [SenderReceiverDepot] ([SenderReceiverID], [DepotID], [AreaID], [Distance], [IsDefault]) " &
                                                                  "VALUES (@SenderReceiverID, @DepotID, @AreaID, @Distance, @IsDefault)", htParameters) Then Return False
                ' Identity is read straight after each insert so the ID belongs to that row.
                typDepot.ID = typConnection.dbcConnector.Identity()
            Next
            ' True is returned even when the list was empty.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after a caught exception has been reported.
        Return False
    End Function

End Class
