''' <summary>
''' The supplier invoice documents filed against consignments (ConsignmentInvoiceDocument).
''' </summary>
Public Class clsConsignmentInvoiceDocument

    ''' <summary>
    ''' The first document matching sCondition (a complete clause with its own WHERE); a new one
    ''' (ID 0) when none.
    ''' </summary>
    Public Shared Function GetConsignmentInvoiceDocument(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_ConsignmentInvoiceDocument
        ' Also returned as it stands when the query fails or an exception occurs, so callers
        ' always get an object and test its ID rather than checking for Nothing.
        Dim typDocument As New cls_ConsignmentInvoiceDocument
        Try
            ' sCondition sits between the table name and ORDER BY [ID], so it must not carry its
            ' own ORDER BY. With several matches, the one with the lowest ID is read.
            Dim dtsDocuments As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [ConsignmentInvoiceDocument] " & sCondition & " ORDER BY [ID]")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDocuments)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDocuments.Tables(0).Rows(0)
                        ' Val turns an empty or NULL value, read as an empty string, into 0.
                        typDocument.ID = Val(.Item("ID").ToString)
                        typDocument.ConsignmentID = Val(.Item("ConsignmentID").ToString)
                        typDocument.Reference = .Item("Reference").ToString
                        typDocument.Filename = .Item("Filename").ToString
                        typDocument.FolderName = .Item("FolderName").ToString
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocument
    End Function

End Class
