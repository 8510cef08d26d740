' Saves a debtor's eleven text fields for the current language into Debtor_ML with one upsert
' batch. The values are gathered in the order of _sColumns and bound as parameters named after
' their columns. An IF EXISTS batch then updates the row for the DebtorID and LanguageID pair, or
' inserts it if it is missing. Failure is reported to the handler and returns False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection

''' <summary>
''' A debtor's texts in the current language ([Debtor_ML]: DebtorID, LanguageID and the texts that
''' clsDebtor.GetSQL_Debtor reads through it), as clsCreditor_ML does for creditors.
''' </summary>
Public Class clsDebtor_ML

    ' The columns in the order Update_Debtor_ML lists their values.
    Private Shared ReadOnly _sColumns() As String = {"DebtorNo", "DebtorName", "PostalContactPerson", "OperationalContactPerson", "Notes", "TaxExempt", "UserDef1", "UserDef2", "UserDef3", "UserDef4", "CompBranch"}

    ''' <summary>
    ''' Updates the debtor's row of the current language, or inserts it, in the open transaction.
    ''' </summary>
    Public Shared Function Update_Debtor_ML(ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Position i of this list pairs with _sColumns(i), so adding or moving a column means
            ' changing both lists.
            Dim lstValues As New List(Of String)
            With typDebtor
                lstValues.Add(.DebtorNo)
                lstValues.Add(.DebtorName)
                lstValues.Add(.PostalContactPerson)
                lstValues.Add(.OperationalContactPerson)
                lstValues.Add(.Notes)
                lstValues.Add(.TaxExempt)
                lstValues.Add(.UserDef1)
                lstValues.Add(.UserDef2)
                lstValues.Add(.UserDef3)
                lstValues.Add(.UserDef4)
                lstValues.Add(.CompBranch)
            End With
            Dim htParameters As New Hashtable
            htParameters("@DebtorID") = typDebtor.ID
            ' The language is the handler's active one, so only that language's row is written.
            htParameters("@LanguageID") = typConnection.chlHandler.Language.CurrentLanguageID
            For i As Integer = 0 To _sColumns.Length - 1
                ' A Nothing value is bound as "", so the row stores empty text, not NULL.
                htParameters("@" & _sColumns(i)) = If(lstValues(i), "")
            Next
            Dim sWhere As String = " WHERE [DebtorID] = @DebtorID AND [LanguageID] = @LanguageID"
            Dim sSQL As String = " IF EXISTS (SELECT [ID] FROM [Debtor_ML]" & sWhere & ")" & vbNewLine
            ' This builds "[DebtorNo] = @DebtorNo, [DebtorName] = @DebtorName, …, [CompBranch] =
            ' @CompBranch".
            sSQL &= "  UPDATE [Debtor_ML] SET " & String.Join(", ", _sColumns.Select(Function(sColumn) "[" & sColumn & "] = @" & sColumn)) & sWhere & vbNewLine
            sSQL &= " ELSE" & vbNewLine
            ' The columns and the parameters come from the same array, giving "([DebtorID],
            ' [LanguageID], [DebtorNo], …) VALUES (@DebtorID, @LanguageID, @DebtorNo, …)".
            sSQL &= "  INSERT INTO [Debtor_ML] ([DebtorID], [LanguageID], [" & String.Join("], [", _sColumns) & "]) VALUES (@DebtorID, @LanguageID, @" & String.Join(", @", _sColumns) & ")" & vbNewLine
            If typConnection.dbcConnector.ExecTransaction(sSQL, htParameters) Then Return True
            ' This is reached only when ExecTransaction returned False, so the connector's last
            ' error is what gets reported.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
