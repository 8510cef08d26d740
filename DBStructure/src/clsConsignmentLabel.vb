''' <summary>
''' Builds the barcodes printed on consignment labels.
''' </summary>
Public Class clsConsignmentLabel

    ''' <summary>
    ''' The barcode of one item of the consignment from the merge format: TextField1 of the first
    ''' active LABEL_BARCODE_FORMAT entry, where {CONNOTE} stands for the consignment number,
    ''' {ITEMNO} for the item number (three digits) and {LINEID} for the consignment line's ID.
    ''' Without an entry the format is "{CONNOTE}{ITEMNO}", e.g. CN1001 item 2 gives "CN1001002".
    ''' </summary>
    Public Shared Function GetItemBarcodeUsingMergeFormat(ByVal typConsignment As cls_TMS_Consignment, ByVal lItemNo As Long, ByVal lConsignmentLineID As Long, ByVal typConnection As IConnectionVars) As String
        Try
            Dim sFormat As String = "{CONNOTE}{ITEMNO}"
            Dim dtsFormat As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 [TextField1] FROM [Param] WHERE [Param] = " & typConnection.dbcConnector.Str2SQL(clsParamName.LabelBarcodeFormat) & " AND [Active] = 1 ORDER BY [ID]")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsFormat) = TrueFalseErrorType.False AndAlso dtsFormat.Tables(0).Rows(0)(0).ToString.Trim <> "" Then
                sFormat = dtsFormat.Tables(0).Rows(0)(0).ToString.Trim
            End If
            Return sFormat.Replace("{CONNOTE}", typConsignment.Consignment_Number).Replace("{ITEMNO}", lItemNo.ToString("000")).Replace("{LINEID}", lConsignmentLineID.ToString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

    Public Shared Function GetItemBarcodeUsingMergeFormat(ByVal lConsignmentID As Long, ByVal lItemNo As Long, ByVal lConsignmentLineID As Long, ByVal typConnection As IConnectionVars) As String
        Return GetItemBarcodeUsingMergeFormat(clsConsignment.GetConsignment(lConsignmentID, typConnection, True), lItemNo, lConsignmentLineID, typConnection)
    End Function

End Class
