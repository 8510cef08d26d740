Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The GL distribution of bank reconciliations: the distribution lines point at the extra items of a
''' reconciliation (FMS_DistributionDetail.DocumentRefID = FMS_ReconciliationExtra.ID). Cancelling a
''' journal sets those items back from Distributed to Entered.
''' </summary>
Public Class clsDistributions_BankReconciliation

    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            clsBankRecVariables.Initialise(typConnection)
            Dim dtsDocuments As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT DISTINCT DocumentRefID FROM FMS_DistributionDetail WHERE JournalHeaderID = @JournalHeaderID", "Table", New Hashtable From {{"@JournalHeaderID", typJournal.ID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocuments) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Dim sSQL As String = ""
            For Each dtrRow As DataRow In dtsDocuments.Tables(0).Rows
                sSQL &= clsReconciliationExtra.GetSQL_UpdateStatus(CLng(dtrRow("DocumentRefID")), clsBankRecVariables.ReconciliationExtraStatusID_Entered, typConnection) & vbNewLine
            Next
            ' A journal with no distribution lines has nothing to undo.
            If sSQL = "" Then Return True
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
