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
            Dim sSQL As String = " DELETE FROM [DebtorSubcontractor] WHERE [DebtorID] = " & typDebtor.ID & vbNewLine
            If typDebtor.DebtorSubcontractors IsNot Nothing Then
                For Each typLink As cls_DebtorSubcontractor In typDebtor.DebtorSubcontractors
                    typLink.DebtorID = typDebtor.ID
                    sSQL &= " INSERT INTO [DebtorSubcontractor] ([DebtorID], [SubcontractorID]) VALUES (" & typLink.DebtorID & ", " & typLink.SubcontractorID & ") " & vbNewLine
                Next
            End If
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
