' Builds the views and SQL text for standing journals: an empty view shaped like journal detail
' rows, a check for whether a standing journal code is already used, and a detail query for one
' journal header. GetJournalDetail_Dataview puts the plain SELECT from GetSQL_FMS_JournalDetail
' inside a derived table [JD]. It then joins location, account, translated account name and
' currency lookups onto that table. On an exception, each method reports to
' typConnection.chlHandler and returns whatever it held at that point.
Imports System.Data.OleDb
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums

Public Class clsStandingJNL
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Most column names match the aliases returned by GetJournalDetail_Dataview, but ID,
    ''' JournalHeaderID and JournalLineNo are left out. typConnection is used only to report errors.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dtv As New DataView(New DataTable("Table"))

        Try
            With dtv.Table.Columns
                .Add("GL_Location", GetType(System.String))
                .Add("GL_AcctNo", GetType(System.String))
                .Add("GL_AcctName", GetType(System.String))
                .Add("Description", GetType(System.String))
                .Add("Amount", GetType(System.Decimal))
                .Add("Debit", GetType(System.Decimal))
                .Add("Credit", GetType(System.Decimal))

                .Add("GL_LocationID", GetType(System.Int64))
                .Add("GL_AccountID", GetType(System.Int64))
                .Add("LocalAmount", GetType(System.Decimal))
                .Add("CurrencyID", GetType(System.Int64))
                .Add("CurrencyCode", GetType(System.String))
                .Add("ExchangeRate", GetType(System.Decimal))
            End With

            ' Adding the table to a new DataSet means dtv.Table.DataSet is set rather than
            ' Nothing.
            Dim ds As New DataSet
            ds.Tables.Add(dtv.Table)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtv
    End Function

    ''' <summary>
    ''' lExceptID leaves one row out of the search, so a record being edited does not match its own
    ''' code. With the default 0, every row whose ID is not 0 counts. An exception returns False.
    ''' </summary>
    Public Shared Function IsExist_FMS_StandingJournal(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnExist As Boolean = False

        Try
            Dim sqlStr As String
            sqlStr = " WHERE [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sqlStr &= " AND [ID] <> " & lExceptID
            ' A match is taken to exist when the returned header has an ID above 0.
            If clsStandingJNLHeader.GetFMS_StandingJNLHeader(sqlStr, typConnection).ID > 0 Then
                blnExist = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnExist
    End Function

    Public Shared Function GetJournalDetail_Dataview(ByVal lJournalHeaderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dtvJournalDetail As New DataView

        Try
            Dim sSQLStr As String = ""
            ' The company's operating currency ID and its code are both needed: the ID replaces a
            ' zero CurrencyID, and the code is the fallback when no Param row joins.
            Dim lCompanyOperCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
            Dim sDefaultCurrency As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ReturnTypes.ID, lCompanyOperCurrencyID, ReturnTypes.Code, False, False)

            sSQLStr = " SELECT " & vbNewLine
            sSQLStr &= " JD.[ID], JD.[JournalHeaderID], JD.[JournalLineNo], JD.[GL_LocationID], JD.[GL_AccountID], JD.[Amount], JD.[Description] " & vbNewLine
            sSQLStr &= " ,GL_LOC.Code AS [GL_Location]" & vbNewLine
            sSQLStr &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbNewLine
            sSQLStr &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbNewLine
            ' A zero ExchangeRate is treated as 1 so the division never fails. For example, Amount
            ' 150 at rate 1.5 gives Debit 100.00, Credit 0 and LocalAmount 100.00. Amount -150 at
            ' the same rate gives Debit 0, Credit 100.00 and LocalAmount -100.00.
            sSQLStr &= " ,CASE WHEN JD.Amount > 0 THEN ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Debit] " & vbNewLine
            sSQLStr &= " ,CASE WHEN JD.Amount < 0 THEN ROUND((JD.Amount * -1) / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Credit] " & vbNewLine
            sSQLStr &= " , ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbNewLine
            ' Only the output column is replaced here. The Param join below still uses the stored
            ' JD.CurrencyID, so a stored 0 reaches the ISNULL fallback only when Param has no row
            ' with ID 0.
            sSQLStr &= ", CASE WHEN [JD].CurrencyID = 0 THEN " & lCompanyOperCurrencyID & " ELSE [JD].[CurrencyID] END AS CurrencyID "
            sSQLStr &= ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
            sSQLStr &= ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(sDefaultCurrency) & ") AS CurrencyCode "
            sSQLStr &= " FROM " & vbNewLine
            sSQLStr &= " ( " & vbNewLine
            sSQLStr &= GetSQL_FMS_JournalDetail(typConnection, " WHERE [JournalHeaderID] = " & lJournalHeaderID) & vbNewLine
            sSQLStr &= " ) AS [JD] " & vbNewLine
            sSQLStr &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbNewLine
            sSQLStr &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbNewLine
            sSQLStr &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbNewLine
            ' The language filter is in the ON clause, so an account with no translation for the
            ' current language still returns its row, with a null name from the ML table.
            sSQLStr &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON ( ACC.ID = ACC_ML.FMS_AccountID AND [LanguageID] = " & sysInfo.CurrentLanguageID & ")" & vbNewLine
            sSQLStr &= " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "
            dtvJournalDetail = typConnection.dbcConnector.GetDataView(sSQLStr)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvJournalDetail
    End Function

    ''' <summary>
    ''' sCondition is appended as given, so it must start with a space and its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_FMS_JournalDetail(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLStr As String = ""

        Try
            sSQLStr = " SELECT "
            sSQLStr &= "  [ID] "
            sSQLStr &= ", [JournalHeaderID] "
            sSQLStr &= ", [JournalLineNo] "
            sSQLStr &= ", [GL_LocationID] "
            sSQLStr &= ", [GL_AccountID] "
            sSQLStr &= ", [Amount] "
            sSQLStr &= ", [Description] "
            sSQLStr &= ", [CurrencyID] "
            sSQLStr &= ", [ExchangeRate] "
            sSQLStr &= " FROM [FMS_StandingJNLDetail] "
            sSQLStr &= sCondition
        Catch ex As Exception
            ' If building the text fails, the method returns a LogCriticalError call that names
            ' this method instead of the SELECT.
            sSQLStr = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLStr
    End Function

End Class
