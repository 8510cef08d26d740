Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Due dates of documents from the trading terms of the account they belong to. The terms are the
''' parameters of group TRADING_TERMS; NumField1 holds the number of days to pay.
''' </summary>
Public Class clsDocumentAgeing

    ''' <summary>
    ''' The date a document of lAccountID dated dteDocumentDate falls due. iAccountType 0 reads the
    ''' terms of a creditor, 1 those of a debtor. lTermsID above 0 takes those terms instead of the
    ''' account's own. Without terms the document is due on its own date.
    ''' </summary>
    Public Shared Function GetDueDate(ByVal lAccountID As Long, ByVal dteDocumentDate As Date, ByVal typConnection As IConnectionVars, ByVal iAccountType As Integer, ByVal lTermsID As Long) As Date
        Dim dteDue As Date = dteDocumentDate
        Try
            If lTermsID <= 0 Then
                Dim sTable As String = If(iAccountType = 1, "[Debtor]", "[Creditor]")
                Dim dtbTerms As DataTable = typConnection.dbcConnector.GetDataTable(" SELECT [TermsID] FROM " & sTable & " WHERE [ID] = @AccountID", New Hashtable From {{"@AccountID", lAccountID}})
                If dtbTerms IsNot Nothing AndAlso dtbTerms.Rows.Count > 0 AndAlso Not IsDBNull(dtbTerms.Rows(0)("TermsID")) Then lTermsID = CLng(dtbTerms.Rows(0)("TermsID"))
            End If
            If lTermsID > 0 Then
                Dim typTerms As cls_Param = typConnection.prmParameters.GetParamClass("TRADING_TERMS", lTermsID)
                If typTerms IsNot Nothing Then dteDue = dteDocumentDate.AddDays(CDbl(typTerms.NumField1))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteDue
    End Function

End Class
