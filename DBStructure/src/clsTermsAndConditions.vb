Imports LANTAVIA.Interfaces

''' <summary>
''' The terms and conditions printed after a quote: the printing format named TERMS_AND_CONDITIONS
''' (clsParamName.TermsAndConditions), one page.
''' </summary>
Public Class clsTermsAndConditions

    ''' <summary>The pages to append; none when no such format is set up.</summary>
    Public Shared Function TermsAndConditionsPrintingPages(ByVal typConnection As IConnectionVars) As String()
        Dim sPages() As String = {}
        Try
            Dim dtsData As DataSet = Nothing
            Dim sPage As String = ""
            Dim hstImages As New Hashtable
            If clsPrinting.GetPrintingData(clsParamName.TermsAndConditions, dtsData, sPage, hstImages, typConnection) AndAlso Not String.IsNullOrWhiteSpace(sPage) Then
                sPages = {sPage}
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sPages
    End Function

End Class
