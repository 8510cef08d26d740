' Maps rows of the FMS_StandingJNLDetail table to cls_FMS_StandingJNLDetail objects and builds the
' SQL text to select, insert, update and delete them, plus a bulk insert that sums distribution
' detail into standing journal lines. The GetSQL_ builders only return strings. The Insert and
' Update wrappers run those strings through the connector's ExecSQL, and the readers run a SELECT
' through GetDataSet and pass the result to Populate_FMS_StandingJNLDetail. Failures go to
' chlHandler.Err_Handler instead of being thrown, so callers get a default object, an empty array,
' an empty view or False. On error, the builders return a LogCriticalError EXEC string in place of
' their SQL.
Option Explicit On
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

Public Class clsStandingJNLDetail

#Region "DB Functions"

    ''' <summary>
    ''' Copies one row (lRow, default 0) of the first table into a new object. Columns are read by
    ''' name, so the caller's SELECT must return the columns listed in GetSQL_FMS_StandingJNLDetail.
    ''' If the row index is out of range or a numeric column holds DBNull, the conversion throws.
    ''' The catch reports it and returns the object partly filled.
    ''' </summary>
    Public Shared Function Populate_FMS_StandingJNLDetail(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_StandingJNLDetail

        Dim typFMS_StandingJNLDetail As New cls_FMS_StandingJNLDetail
        Dim typError As TrueFalseErrorType
        Dim drwRow As DataRow

        Try
            'Check Dataset
            typError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty is three-state. Error is reported using the connector's last
            ' exception. True (empty) silently returns a default object. Only False fills the
            ' fields.
            If typError <> TrueFalseErrorType.Error Then
                If typError = TrueFalseErrorType.False Then

                    'Supplied Values
                    drwRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    typFMS_StandingJNLDetail.ID = CLng(drwRow.Item("ID"))

                    typFMS_StandingJNLDetail.JournalHeaderID = CLng(drwRow.Item("JournalHeaderID"))
                    typFMS_StandingJNLDetail.JournalLineNo = CLng(drwRow.Item("JournalLineNo"))
                    typFMS_StandingJNLDetail.GL_LocationID = CLng(drwRow.Item("GL_LocationID"))
                    typFMS_StandingJNLDetail.GL_AccountID = CLng(drwRow.Item("GL_AccountID"))
                    typFMS_StandingJNLDetail.Amount = CDbl(drwRow.Item("Amount"))
                    ' ToString turns a DBNull Description into text instead of throwing, unlike
                    ' the CLng/CDbl/CDec conversions around it.
                    typFMS_StandingJNLDetail.Description = drwRow.Item("Description").ToString()
                    typFMS_StandingJNLDetail.CurrencyID = CLng(drwRow.Item("CurrencyID"))
                    typFMS_StandingJNLDetail.ExchangeRate = CDec(drwRow.Item("ExchangeRate"))
                    drwRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_StandingJNLDetail

    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. The statement is keyed on the object's ID
    ''' and rewrites every column, Description included.
    ''' </summary>
    Public Shared Function UpdateFMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_StandingJNLDetail(typFMS_StandingJNLDetail, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' ID is not part of the INSERT. JournalLineNo is written exactly as held by the object, so the
    ''' caller must assign it before calling.
    ''' </summary>
    Public Shared Function InsertFMS_StandingJNLDetail(ByVal typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_StandingJNLDetail(typFMS_StandingJNLDetail, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Returns SQL text, not a number. The text is built by clsCommonFunctions.GetSQL_GetNextNumber
    ''' on the JournalLineNo column, limited to rows of the given header, and is meant to be
    ''' embedded as a subquery. On exception the result stays an empty string.
    ''' </summary>
    Public Shared Function GetSQL_JournalLineNo(lJournalHeaderID As Long, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            Dim sCondition As String = ""
            sCondition = " WHERE [JournalHeaderID] = " & lJournalHeaderID
            sSQL = clsCommonFunctions.GetSQL_GetNextNumber("FMS_StandingJNLDetail", "JournalLineNo", typConnection, sCondition)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that turns the header's FMS_DistributionDetail rows into
    ''' standing journal lines. Rows sharing account, location, header description, exchange rate
    ''' and currency become one line whose Amount is their sum. For example, two rows for the same
    ''' account and location at rate 1 with amounts 100 and -30 produce one line of 70.
    ''' </summary>
    Public Shared Function GetSQL_SaveStandingStandingJNLDetailFromDistribution(lJournalHeaderID As Long, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " INSERT INTO " & vbNewLine
            sSQL &= " [FMS_StandingJNLDetail] " & vbNewLine
            sSQL &= " ( " & vbNewLine
            sSQL &= "  [JournalHeaderID] " & vbNewLine
            sSQL &= ", [JournalLineNo] " & vbNewLine
            sSQL &= ", [GL_LocationID] " & vbNewLine
            sSQL &= ", [GL_AccountID] " & vbNewLine
            sSQL &= ", [Description] " & vbNewLine
            sSQL &= ", [Amount] " & vbNewLine
            sSQL &= " ,[CurrencyID] " & vbNewLine
            sSQL &= ", [ExchangeRate] " & vbNewLine
            sSQL &= " ) " & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "   " & lJournalHeaderID & vbNewLine
            ' The line-number text from GetSQL_JournalLineNo is wrapped in parentheses so it runs
            ' as a scalar subquery inside this SELECT.
            sSQL &= "   , (" & GetSQL_JournalLineNo(lJournalHeaderID, typConnection) & ") AS [LineNumber] " & vbNewLine
            ' The star expands MainTable's columns by position: location, account, description,
            ' amount, currency, rate. That order must stay the same as the INSERT column list
            ' above, where Description comes before Amount.
            sSQL &= "   , * " & vbNewLine
            sSQL &= "   FROM " & vbNewLine
            sSQL &= "   (" & vbNewLine
            sSQL &= "       SELECT " & vbNewLine
            sSQL &= "           DD.[GL_LocationID] " & vbNewLine
            sSQL &= "           , DD.[GL_AccountID] " & vbNewLine
            ' The description comes through a LEFT JOIN, so distribution rows whose header is
            ' missing are still inserted, with a null Description.
            sSQL &= "           , JH.JournalDescription AS [Description] " & vbNewLine
            sSQL &= "           , SUM(DD.[Amount]) As [Amount] " & vbNewLine
            sSQL &= "           , DD.[CurrencyID] " & vbNewLine
            sSQL &= "           , DD.[ExchangeRate]  " & vbNewLine
            sSQL &= "       FROM " & vbNewLine
            sSQL &= "           [FMS_DistributionDetail] AS [DD] " & vbNewLine
            sSQL &= "           LEFT JOIN " & vbNewLine
            sSQL &= "           [FMS_JournalHeader] AS [JH]" & vbNewLine
            sSQL &= "           ON JH.ID = DD.JournalHeaderID " & vbNewLine
            sSQL &= "       WHERE " & vbNewLine
            sSQL &= "           DD.[JournalHeaderID] = " & lJournalHeaderID & vbNewLine
            sSQL &= "       GROUP BY " & vbNewLine
            ' Every non-aggregated column of the inner SELECT must appear here. Two rows that
            ' differ only in ExchangeRate or CurrencyID therefore stay separate lines.
            sSQL &= "           DD.[GL_AccountID], DD.[GL_LocationID], JH.JournalDescription, DD.ExchangeRate, DD.CurrencyID " & vbNewLine
            sSQL &= "   ) AS [MainTable]" & vbNewLine

        Catch ex As Exception
            ' The caller receives an executable statement that logs the failing method name,
            ' instead of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Single-row INSERT from the object's fields. Numeric properties are appended as their string
    ''' form, in the same order as the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_StandingJNLDetail(typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " INSERT INTO [FMS_StandingJNLDetail] "
                sSQL &= " ( "
                sSQL &= "  [JournalHeaderID] "
                sSQL &= ", [JournalLineNo] "
                sSQL &= ", [GL_LocationID] "
                sSQL &= ", [GL_AccountID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [Description] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [ExchangeRate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .JournalHeaderID
                sSQL &= ", " & .JournalLineNo
                sSQL &= ", " & .GL_LocationID
                sSQL &= ", " & .GL_AccountID
                sSQL &= ", " & .Amount
                ' Description is the only text column. It goes through the connector's Str2SQL,
                ' while every other value is concatenated directly.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .ExchangeRate
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

	End Function

    ''' <summary>
    ''' Overwrites every column, including JournalHeaderID and JournalLineNo, of the row whose ID
    ''' matches the object. An object whose ID was never set updates whatever row has that default
    ''' ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_StandingJNLDetail(typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " UPDATE [FMS_StandingJNLDetail] "
                sSQL &= " SET "
                sSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                sSQL &= ", [JournalLineNo] = " & .JournalLineNo
                sSQL &= ", [GL_LocationID] = " & .GL_LocationID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [Amount] = " & .Amount
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

	End Function
    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_FMS_StandingJNLDetail except that Description is left out of
    ''' the SET list, so the stored description is unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_StandingJNLDetail_NonML(typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_StandingJNLDetail
                sSQL = " UPDATE [FMS_StandingJNLDetail] "
                sSQL &= " SET "
                sSQL &= "  [JournalHeaderID] = " & .JournalHeaderID
                sSQL &= ", [JournalLineNo] = " & .JournalLineNo
                sSQL &= ", [GL_LocationID] = " & .GL_LocationID
                sSQL &= ", [GL_AccountID] = " & .GL_AccountID
                sSQL &= ", [Amount] = " & .Amount
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [ExchangeRate] = " & .ExchangeRate
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes a single line, matched by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_StandingJNLDetail(typFMS_StandingJNLDetail As cls_FMS_StandingJNLDetail, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_StandingJNLDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_StandingJNLDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Overload that removes every line belonging to a journal header. This suits clearing a
    ''' header's lines before regenerating them, for example with the distribution insert.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_StandingJNLDetail(lJournalHeaderID As Long, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_StandingJNLDetail] "
            sSQL &= " WHERE "
            sSQL &= " [JournalHeaderID] = " & lJournalHeaderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Base SELECT used by every reader here. sCondition is appended verbatim with no separator, so
    ''' it must start with a space and its own keyword (e.g. " WHERE [ID] = 5"). An empty condition
    ''' returns all rows.
    ''' </summary>
    Public Shared Function GetSQL_FMS_StandingJNLDetail(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JournalHeaderID] "
            sSQL &= ", [JournalLineNo] "
            sSQL &= ", [GL_LocationID] "
            sSQL &= ", [GL_AccountID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [Description] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [ExchangeRate] "
            sSQL &= " FROM [FMS_StandingJNLDetail] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Delegates to the string overload with an ID filter. When no row matches, Populate leaves the
    ''' object untouched, so the caller gets a fresh default instance, not Nothing.
    ''' </summary>
    Public Shared Function GetFMS_StandingJNLDetail(ByVal lFMS_StandingJNLDetailID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_StandingJNLDetail

        Dim typFMS_StandingJNLDetail As New cls_FMS_StandingJNLDetail

        Try
            typFMS_StandingJNLDetail = GetFMS_StandingJNLDetail(" WHERE [ID] = " & lFMS_StandingJNLDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_StandingJNLDetail

    End Function

    ''' <summary>
    ''' Runs the ID-filtered SELECT and converts every returned row. The array starts as {} so an
    ''' empty or failed query returns a zero-length array, not Nothing.
    ''' </summary>
    Public Shared Function GetStandingJNLDetail(ByVal lFMS_StandingJNLDetailID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_StandingJNLDetail()

        Dim dtsDataset As DataSet
        Dim lRow As Integer
        Dim typError As TrueFalseErrorType
        Dim sSQL As String = ""
        Dim typFMS_StandingJNLDetails() As cls_FMS_StandingJNLDetail = {}

        Try
            sSQL = GetSQL_FMS_StandingJNLDetail(typConnection, " WHERE [ID] = " & lFMS_StandingJNLDetailID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            typError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typError <> TrueFalseErrorType.Error Then
                If typError = TrueFalseErrorType.False Then
                    For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The array grows by one element per row, and Populate re-checks the whole
                        ' dataset for emptiness on each call.
                        ReDim Preserve typFMS_StandingJNLDetails(lRow)
                        typFMS_StandingJNLDetails(lRow) = Populate_FMS_StandingJNLDetail(dtsDataset, typConnection, lRow)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_StandingJNLDetails

    End Function

    ''' <summary>
    ''' Builds a display view of a header's lines. Signed amounts are split into Debit and Credit in
    ''' local terms, and zero currency or rate is replaced with defaults. Example: Amount 200 at
    ''' rate 2 gives Debit 100, Credit 0, LocalAmount 100. Amount -50 at rate 0 treats the rate as 1
    ''' and gives Debit 0, Credit 50, LocalAmount -50.
    ''' </summary>
    Public Shared Function GetStandingJNLDetail_Dataview(ByVal lJournalHeaderID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dtvDataview As New DataView

        Try
            Dim sSQL As String = ""
            ' The company's operating currency stands in for lines stored with CurrencyID 0.
            Dim lCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
            ' Looks up the code of that operating currency among the CURRENCY_TYPE parameters. It
            ' is used as the CurrencyCode when the line's currency has no Param row.
            Dim sCurrencyType As String = clsParamVar.GetValue(typConnection, "CURRENCY_TYPE", ReturnTypes.ID, lCurrencyID, ReturnTypes.Code, False, False)

            sSQL = " SELECT " & vbNewLine
            sSQL &= " JD.[ID], JD.[JournalHeaderID], JD.[JournalLineNo], JD.[GL_LocationID], JD.[GL_AccountID], JD.[Amount], JD.[Description] " & vbNewLine
            sSQL &= " ,GL_LOC.Code AS [GL_Location]" & vbNewLine
            sSQL &= " ,GL_ACC.GL_AccountNo AS [GL_AcctNo] " & vbNewLine
            ' The account name column comes from clsCommonFunctions.GetSQL_MLField, using the ACC
            ' and ACC_ML aliases joined below.
            sSQL &= " ," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "ACC", "ACC_ML", "GL_AcctName") & vbNewLine
            ' A zero ExchangeRate is treated as 1 so the division cannot fail. Results are rounded
            ' to 2 places, and non-positive amounts show a Debit of 0.
            sSQL &= " ,CASE WHEN JD.Amount > 0 THEN ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Debit] " & vbNewLine
            sSQL &= " ,CASE WHEN JD.Amount < 0 THEN ROUND((JD.Amount * -1) / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) ELSE 0 END AS [Credit] " & vbNewLine
            ' Constant placeholder columns, so the view has the same columns as views that do
            ' carry tax data.
            sSQL &= " , 0 AS BASCategoryID " & vbNewLine
            sSQL &= " , '' AS BASCategoryCode " & vbNewLine
            sSQL &= " , 0 AS TaxableFlag " & vbNewLine
            sSQL &= " , ROUND(JD.Amount / CASE WHEN JD.ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END, 2) AS LocalAmount " & vbNewLine
            ' Replaces CurrencyID 0 with the company currency, so every row shows a real currency.
            sSQL &= ", CASE WHEN [JD].CurrencyID = 0 THEN " & lCurrencyID & " ELSE [JD].[CurrencyID] END AS CurrencyID "
            sSQL &= ", CASE WHEN [JD].ExchangeRate = 0 THEN 1 ELSE JD.ExchangeRate END AS ExchangeRate "
            sSQL &= ", ISNULL([P_Currency].Code, " & typConnection.dbcConnector.Str2SQL(sCurrencyType) & ") AS CurrencyCode "
            sSQL &= " FROM " & vbNewLine
            sSQL &= " ( " & vbNewLine
            ' The standard SELECT, filtered to the header, becomes derived table JD, so the outer
            ' query can use its columns under that alias.
            sSQL &= GetSQL_FMS_StandingJNLDetail(typConnection, " WHERE [JournalHeaderID] = " & lJournalHeaderID) & vbNewLine
            sSQL &= " ) AS [JD] " & vbNewLine
            sSQL &= " LEFT JOIN [FMS_GL_Location] AS [GL_LOC] ON JD.GL_LocationID = GL_LOC.ID " & vbNewLine
            sSQL &= " LEFT JOIN [FMS_GL_Account] AS [GL_ACC] ON JD.GL_AccountID = GL_ACC.ID " & vbNewLine
            sSQL &= " LEFT JOIN [FMS_Account] AS [ACC] ON GL_ACC.AccountID = ACC.ID " & vbNewLine
            ' The language test sits in the ON clause, not in a WHERE. Accounts with no
            ' translation for the current language keep their row, with null ML columns.
            sSQL &= " LEFT JOIN [FMS_Account_ML] AS [ACC_ML] ON ( ACC.ID = ACC_ML.FMS_AccountID AND [LanguageID] = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID & ")" & vbNewLine
            ' Every join is a LEFT JOIN, so lines pointing at missing locations, accounts or
            ' currencies still appear, with null lookup columns.
            sSQL &= " LEFT JOIN [Param] AS [P_Currency] ON [P_Currency].[ID] = [JD].CurrencyID "
            dtvDataview = typConnection.dbcConnector.GetDataView(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return dtvDataview

    End Function

    ''' <summary>
    ''' Runs the base SELECT with a caller-supplied clause and keeps only the first row. With
    ''' several matches, which one is returned depends on the order the database returns them.
    ''' </summary>
    Public Shared Function GetFMS_StandingJNLDetail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_StandingJNLDetail

        Dim typFMS_StandingJNLDetail As New cls_FMS_StandingJNLDetail

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_StandingJNLDetail(typConnection, sSearchClause)
            typFMS_StandingJNLDetail = Populate_FMS_StandingJNLDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_StandingJNLDetail

    End Function

#End Region

End Class
