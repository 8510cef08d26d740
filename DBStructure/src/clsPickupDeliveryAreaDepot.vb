''' <summary>
''' The depots that serve a pickup/delivery area (PickupDeliveryAreaDepot), one of them the area's
''' default.
''' </summary>
Public Class clsPickupDeliveryAreaDepot

    ''' <summary>
    ''' The first area depot matching sWHERE (a complete clause with its own WHERE, over the columns
    ''' of PickupDeliveryAreaDepot), with the depot's code and name; a new one (ID 0) when none.
    ''' </summary>
    Public Shared Function GetPickupDeliveryAreaDepot(ByVal sWHERE As String, ByVal typConnectionVars As IConnectionVars) As cls_PickupDeliveryAreaDepot
        Dim typAreaDepot As New cls_PickupDeliveryAreaDepot
        Try
            Dim sSQL As String = "SELECT AD.[ID], AD.[DepotID], D.[Code] AS [DepotCode], D.[Name] AS [DepotName] " &
                                 " FROM (SELECT * FROM [PickupDeliveryAreaDepot] " & sWHERE & ") AS AD " &
                                 " LEFT JOIN [TMS_Depot] AS D ON D.[ID] = AD.[DepotID] ORDER BY AD.[ID]"
            Dim dtsDepots As DataSet = typConnectionVars.dbcConnector.GetDataSet(sSQL)
            Select Case typConnectionVars.dbcConnector.DatasetIsEmpty(dtsDepots)
                Case TrueFalseErrorType.Error
                    typConnectionVars.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnectionVars.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDepots.Tables(0).Rows(0)
                        typAreaDepot.ID = Val(.Item("ID").ToString)
                        typAreaDepot.DepotID = Val(.Item("DepotID").ToString)
                        typAreaDepot._DepotCode = .Item("DepotCode").ToString
                        typAreaDepot._DepotName = .Item("DepotName").ToString
                    End With
            End Select
        Catch ex As Exception
            typConnectionVars.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAreaDepot
    End Function

    ''' <summary>
    ''' Records the area's depot as its default area depot: the row is added when missing and every
    ''' other depot of the area stops being the default. An area without a depot clears the default.
    ''' Runs in the caller's open transaction.
    ''' </summary>
    Public Shared Function SaveAreaDepots(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim htParameters As New Hashtable From {{"@AreaID", typPickupDeliveryArea.ID}, {"@DepotID", typPickupDeliveryArea.DepotID}}
            Dim sSQL As String = "UPDATE [PickupDeliveryAreaDepot] SET [IsDefault] = 0 WHERE [PickupDeliveryAreaID] = @AreaID AND [DepotID] <> @DepotID" & vbNewLine
            If typPickupDeliveryArea.DepotID > 0 Then
                sSQL &= "IF EXISTS (SELECT 1 FROM [PickupDeliveryAreaDepot] WHERE [PickupDeliveryAreaID] = @AreaID AND [DepotID] = @DepotID)" & vbNewLine
                sSQL &= "  UPDATE [PickupDeliveryAreaDepot] SET [IsDefault] = 1 WHERE [PickupDeliveryAreaID] = @AreaID AND [DepotID] = @DepotID" & vbNewLine
                sSQL &= "ELSE" & vbNewLine
                sSQL &= "  INSERT INTO [PickupDeliveryAreaDepot] ([PickupDeliveryAreaID], [DepotID], [IsDefault]) VALUES (@AreaID, @DepotID, 1)" & vbNewLine
            End If
            Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
