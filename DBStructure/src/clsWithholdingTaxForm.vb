Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The withholding tax certificate (form) of a document ([FMS_WithholdingTaxForm]: ID, RefType,
''' RefID, WTFormNumber, PNDTypeID, TaxID, CompBranch), beside its withholding tax lines
''' (clsWithholdingTax).
''' </summary>
Public Class clsWithholdingTaxForm

    ''' <summary>
    ''' The form of a document (an empty one, ID 0, when it has none).
    ''' </summary>
    Public Shared Function GetFMS_WithholdingTaxForm(ByVal eRefType As eWTReferenceType, ByVal lRefID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_WithholdingTaxForm
        Dim typForm As New cls_FMS_WithholdingTaxForm
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_WithholdingTaxForm] WHERE [RefType] = @RefType AND [RefID] = @RefID", "Table", New Hashtable From {{"@RefType", CInt(eRefType)}, {"@RefID", lRefID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    If Not IsDBNull(dtrRow("ID")) Then typForm.ID = CLng(dtrRow("ID"))
                    typForm.CompBranch = dtrRow("CompBranch").ToString
                    If Not IsDBNull(dtrRow("PNDTypeID")) Then typForm.PNDTypeID = CLng(dtrRow("PNDTypeID"))
                    If Not IsDBNull(dtrRow("TaxID")) Then typForm.TaxID = CLng(dtrRow("TaxID"))
                    typForm.WTFormNumber = dtrRow("WTFormNumber").ToString
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typForm
    End Function

End Class
