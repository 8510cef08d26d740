Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The SSCC settings of Toll labels: the SSCC_PREFIX parameter row of the subcontractor
''' (NumField1) for the debtor (NumField2; 0 = every debtor), holding the company prefix
''' (TextField1) and the serial reference (NumField3).
''' </summary>
Public Class clsSSCCLabel

    ''' <summary>The debtor's own row before the subcontractor's general one; Nothing when neither exists.</summary>
    Public Shared Function GetSCCTollLabelParameter(ByVal lSubcontractorID As Long, ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_Param
        Try
            Dim dtvRows As DataView = clsParamVar.GetParamDataView(typConnection, clsParamName.SSCCPrefix, True, False)
            If dtvRows Is Nothing Then Return Nothing
            For Each lForDebtorID As Long In {lDebtorID, 0L}
                dtvRows.RowFilter = "NumField1 = " & lSubcontractorID & " AND NumField2 = " & lForDebtorID
                If dtvRows.Count > 0 Then Return clsParamVar.GetClass(typConnection, clsParamName.SSCCPrefix, CLng(dtvRows(0)("ID")), False)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
