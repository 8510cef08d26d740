' Replaces all of a debtor's subcontractor links in one batch. It deletes every stored link for
' the debtor, then adds one parameterised INSERT per entry in DebtorSubcontractors, and runs the
' whole batch through the connection's ExecTransaction. A failed run or an exception is reported
' to the handler and gives False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The subcontractors linked to a debtor ([DebtorSubcontractor]: DebtorID, SubcontractorID).
''' </summary>
Public Class clsDebtorSubcontractor

    ''' <summary>
    ''' Replaces the debtor's subcontractors with its DebtorSubcontractors, in the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function SaveDebtorSubcontractor(ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim htParameters As New Hashtable From {{"@DebtorID", typDebtor.ID}}
            Dim sSQL As String = " DELETE FROM [DebtorSubcontractor] WHERE [DebtorID] = @DebtorID" & vbNewLine
            ' When DebtorSubcontractors is Nothing, only the DELETE runs, so the debtor is left
            ' with no links.
            If typDebtor.DebtorSubcontractors IsNot Nothing Then
                For Each typLink As cls_DebtorSubcontractor In typDebtor.DebtorSubcontractors
                    typLink.DebtorID = typDebtor.ID
                    ' Count is read before the Add below, so the names follow the links in order:
                    ' the first link gets @SubcontractorID1 (only @DebtorID is in the table yet),
                    ' the second gets @SubcontractorID2. The INSERT text and the Add must stay in
                    ' this order.
                    sSQL &= " INSERT INTO [DebtorSubcontractor] ([DebtorID], [SubcontractorID]) VALUES (@DebtorID, @SubcontractorID" & htParameters.Count & ") " & vbNewLine
                    htParameters.Add("@SubcontractorID" & htParameters.Count, typLink.SubcontractorID)
                Next
            End If
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This is reached only after an exception has been reported.
        Return False
    End Function

End Class
