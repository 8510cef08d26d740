Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The forms a debtor's documents print and e-mail with, by report item ([DebtorDocumentFormat]:
''' DebtorID, ReportItemID, PrintFormID, EmailFormID, DataWizardReportID). A debtor without a row
''' for a report item uses the report's default form (ID 0 here).
''' </summary>
Public Class clsDebtorDocumentFormat

    ''' <summary>
    ''' Replaces the debtor's document formats with its DocumentFormats, in the caller's transaction.
    ''' </summary>
    Public Shared Function SaveDebtorDocumentFormat(ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = " DELETE FROM [DebtorDocumentFormat] WHERE [DebtorID] = @DebtorID" & vbNewLine
            Dim htParameters As New Hashtable From {{"@DebtorID", typDebtor.ID}}
            If typDebtor.DocumentFormats IsNot Nothing Then
                Dim iFormat As Integer = 0
                For Each typFormat As cls_DebtorDocumentFormat In typDebtor.DocumentFormats
                    typFormat.DebtorID = typDebtor.ID
                    iFormat += 1
                    sSQL &= " INSERT INTO [DebtorDocumentFormat] ([DebtorID], [ReportItemID], [PrintFormID], [EmailFormID], [DataWizardReportID]) VALUES ("
                    sSQL &= "@DebtorID, @ReportItemID" & iFormat & ", @PrintFormID" & iFormat & ", @EmailFormID" & iFormat & ", @DataWizardReportID" & iFormat & ") " & vbNewLine
                    htParameters.Add("@ReportItemID" & iFormat, typFormat.ReportItemID)
                    htParameters.Add("@PrintFormID" & iFormat, typFormat.PrintFormID)
                    htParameters.Add("@EmailFormID" & iFormat, typFormat.EmailFormID)
                    htParameters.Add("@DataWizardReportID" & iFormat, typFormat.DataWizardReportID)
                Next
            End If
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The column sColumn of the debtor's format row for the report item; 0 when none. sSQL_DebtorID
    ''' is a subquery that gives the debtor, with its values in htParameters.
    ''' </summary>
    Private Shared Function GetFormatValue(ByVal sSQL_DebtorID As String, ByVal htParameters As Hashtable, ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal sColumn As String, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim sSQL As String = " SELECT TOP 1 [" & sColumn & "] FROM [DebtorDocumentFormat] WHERE [DebtorID] = (" & sSQL_DebtorID & ") AND [ReportItemID] = @ReportItemID "
            htParameters("@ReportItemID") = CInt(eReportItem)
            Dim dtsFormat As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormat)
                Case TrueFalseErrorType.False
                    Return CLng(Val(dtsFormat.Tables(0).Rows(0)(sColumn).ToString))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    Private Shared Function GetFormID(ByVal sSQL_DebtorID As String, ByVal htParameters As Hashtable, ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal bForEmail As Boolean, ByVal typConnection As IConnectionVars) As Long
        Dim lFormID As Long = 0
        If bForEmail Then lFormID = GetFormatValue(sSQL_DebtorID, htParameters, eReportItem, "EmailFormID", typConnection)
        If lFormID <= 0 Then lFormID = GetFormatValue(sSQL_DebtorID, htParameters, eReportItem, "PrintFormID", typConnection)
        Return lFormID
    End Function

    ''' <summary>
    ''' The form an invoice's debtor uses for the report item: the e-mail form when bForEmail and
    ''' one is set, else the print form; 0 for the report's default.
    ''' </summary>
    Public Shared Function GetInvoiceDocumentFormID(ByVal lInvoiceID As Long, ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal bForEmail As Boolean, ByVal typConnection As IConnectionVars) As Long
        Return GetFormID("SELECT [CustID] FROM [FMS_InvoiceHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", lInvoiceID}}, eReportItem, bForEmail, typConnection)
    End Function

    ''' <summary>
    ''' The form for a warehouse document (a customer order, or a stock order for ReportStockOrder):
    ''' that of the debtor of the document's principal, as GetInvoiceDocumentFormID.
    ''' </summary>
    Public Shared Function GetDocumentFormIDByReferenceID(ByVal lReferenceID As Long, ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal bForEmail As Boolean, ByVal typConnection As IConnectionVars) As Long
        Dim sTable As String = If(eReportItem = enumLANTAVIAFormsReportItem.ReportStockOrder, "[StockOrder]", "[CustomerOrder]")
        Return GetFormID("SELECT [WMS_Principal].[CustomerID] FROM " & sTable & " INNER JOIN [WMS_Principal] ON [WMS_Principal].[ID] = " & sTable & ".[PrincipalID] WHERE " & sTable & ".[ID] = @ID",
                         New Hashtable From {{"@ID", lReferenceID}}, eReportItem, bForEmail, typConnection)
    End Function

    ''' <summary>
    ''' The data wizard report an invoice's debtor uses for the report item's attachment; 0 when none.
    ''' </summary>
    Public Shared Function GetInvoiceDocumentReportID(ByVal lInvoiceID As Long, ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal typConnection As IConnectionVars) As Long
        Return GetFormatValue("SELECT [CustID] FROM [FMS_InvoiceHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", lInvoiceID}}, eReportItem, "DataWizardReportID", typConnection)
    End Function

End Class
