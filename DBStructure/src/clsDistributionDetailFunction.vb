Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL distribution lines of a journal ([FMS_DistributionDetail]): the account, location and
''' amount each document posts, from which clsJournalDetail builds the journal lines.
''' </summary>
Public Class clsDistributionDetailFunction

    Public Shared Function GetSQL_Insert_FMS_DistributionDetail(ByVal typDistribution As cls_FMS_DistributionDetail, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDistribution
                sSQL = " INSERT INTO [FMS_DistributionDetail] ([JournalHeaderID], [DocumentTypeID], [DocumentRefID], [DocumentDate], [GL_PeriodID], [GL_AccountID], [GL_LocationID], [Amount], [ExchangeRate], [CurrencyID]) VALUES ("
                sSQL &= .JournalHeaderID & ", " & .DocumentTypeID & ", " & .DocumentRefID
                sSQL &= ", " & If(.DocumentDate = Date.MinValue, "NULL", typConnection.dbcConnector.Date2SQL(.DocumentDate))
                sSQL &= ", " & .GL_PeriodID & ", " & .GL_AccountID & ", " & .GL_LocationID
                sSQL &= ", " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ExchangeRate.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CurrencyID & ") "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes every distribution line of a journal.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DistributionDetail(ByVal lJournalHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [FMS_DistributionDetail] WHERE [JournalHeaderID] = " & lJournalHeaderID & " " & vbNewLine
    End Function

    ''' <summary>
    ''' Cancels the distribution of a journal: runs, in one transaction, the statement fnGetSQL gives for
    ''' each document its distribution lines point at (FMS_DistributionDetail.DocumentRefID). Without
    ''' fnGetSQL the documents carry no distributed flag or status to set back, and only the reading
    ''' of the journal's distribution lines is checked.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal fnGetSQL As Func(Of Long, String), ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim dtsDocuments As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT DISTINCT DocumentRefID FROM FMS_DistributionDetail WHERE JournalHeaderID = @JournalHeaderID", "Table", New Hashtable From {{"@JournalHeaderID", typJournal.ID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDocuments) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            If fnGetSQL Is Nothing Then Return True
            Dim sSQL As String = ""
            For Each dtrRow As DataRow In dtsDocuments.Tables(0).Rows
                sSQL &= fnGetSQL(CLng(dtrRow("DocumentRefID"))) & vbNewLine
            Next
            ' A journal with no distribution lines has nothing to undo.
            If sSQL = "" Then Return True
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
