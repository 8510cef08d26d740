''' <summary>
''' The register of consignment numbers handed out in advance (TMS_ConsignmentNumber), each with
''' its status (CONSIGNMENT_NUMBER_STATUS).
''' </summary>
Public Class clsConsignmentNumber

    ''' <summary>
    ''' Moves the register entry to the status (e.g. Used once consignment ID has taken the number),
    ''' recording the user and time of the change. Runs in the caller's open transaction when there
    ''' is one.
    ''' </summary>
    Public Shared Function UpdateConsignmentNumberStatus(ByVal lConsignmentNumberID As Long, ByVal eStatusTo As eConsignmentNumberStatus, ByVal ID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, clsParamName.ConsignmentNumberStatus, CInt(eStatusTo), ReturnTypes.NumField1, False)
            If lStatusID <= 0 Then Return False
            Dim sSQL As String = "UPDATE [TMS_ConsignmentNumber] SET [StatusID] = @StatusID, [StatusChangedBy] = @UserID, [WrittenBy] = @UserID, [WrittenTxnDate] = GetDate() WHERE [ID] = @ID"
            Dim htParameters As New Hashtable From {{"@StatusID", lStatusID}, {"@UserID", typConnection.chlHandler.UserID}, {"@ID", lConsignmentNumberID}}
            Dim bOK As Boolean = If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
