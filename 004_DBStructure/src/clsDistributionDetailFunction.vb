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

End Class
