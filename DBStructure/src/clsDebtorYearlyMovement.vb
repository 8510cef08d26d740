Public Class clsDebtorYearlyMovement

    Public Shared Function GetSQL_Insert_YearlyMovement(ByVal typYearlyMovement As LANTAVIA.Entities.cls_YearlyMovement,
                                     typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try

            With typYearlyMovement
                strInternalSQLStatement = " INSERT INTO [FMS_DebtorYearlyMovement] "
                strInternalSQLStatement &= " ( "
                strInternalSQLStatement &= "  [DebtorID] "
                strInternalSQLStatement &= ", [GLYearID] "
                strInternalSQLStatement &= ", [YTDInvoices] "
                strInternalSQLStatement &= ", [YTDCredits] "
                strInternalSQLStatement &= ", [YTDSettlementDiscounts] "
                strInternalSQLStatement &= ", [YTDReceipts] "
                strInternalSQLStatement &= ", [YTDJournals] "
                strInternalSQLStatement &= ", [YTDSales] "
                strInternalSQLStatement &= ", [YTDAdjustments] "
                strInternalSQLStatement &= ", [YTDWithholdingTax] "
                strInternalSQLStatement &= ", [CurrentBalance] "
                strInternalSQLStatement &= ", [CurrencyID] "
                strInternalSQLStatement &= " ) "
                strInternalSQLStatement &= " VALUES "
                strInternalSQLStatement &= " ( "
                strInternalSQLStatement &= "  " & .DebtorID
                strInternalSQLStatement &= ", " & .GLYearID
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", 0 "
                strInternalSQLStatement &= ", @CurrentBalance "
                strInternalSQLStatement &= ", " & .CurrencyID
                strInternalSQLStatement &= " ) "
            End With
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Returns two UPDATE statements. The first adds the entity's deltas to the row for its debtor,
    ''' year and currency. The second adds only the CurrentBalance change to that debtor's rows for
    ''' every year that starts later, because each year opens from the one before. For example,
    ''' posting 40 raises this year's balance by 40 and each later year's balance by 40.
    ''' </summary>
    Public Shared Function GetSQL_UpdateYearlyMovement(ByVal typYearlyMovement As LANTAVIA.Entities.cls_YearlyMovement, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try
            ' The year record is read first because its StartDate bounds the second statement.
            Dim typYear As LANTAVIA.Entities.cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(typYearlyMovement.GLYearID, typConnection)
            With typYearlyMovement

                strInternalSQLStatement = " UPDATE [FMS_DebtorYearlyMovement] "
                strInternalSQLStatement &= " SET "
                strInternalSQLStatement &= "    [YTDCredits] = [YTDCredits] + " & .YTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDInvoices] = [YTDInvoices] + " & .YTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDJournals] = [YTDJournals] + " & .YTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDReceipts] = [YTDReceipts] + " & .YTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDSettlementDiscounts] = [YTDSettlementDiscounts] + " & .YTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDSales] = [YTDSales] + " & .YTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDAdjustments] = [YTDAdjustments] + " & .YTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[YTDWithholdingTax] = [YTDWithholdingTax] + " & .YTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Because GetUpdateYearlyMovementAmount sets CurrentBalance to the same amount as
                ' the one YTD total it fills, each posting shifts the balance by its signed
                ' amount.
                strInternalSQLStatement &= "   ,[CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= " WHERE "
                strInternalSQLStatement &= " [DebtorID] = " & .DebtorID
                strInternalSQLStatement &= " AND "
                strInternalSQLStatement &= " [GLYearID] = " & .GLYearID & vbNewLine

                strInternalSQLStatement &= " AND "
                strInternalSQLStatement &= " [CurrencyID] = " & .CurrencyID & vbNewLine

                ' The comparison is a strict StartDate greater than this year's, so the year the
                ' first statement has just updated is not raised a second time.
                strInternalSQLStatement &= " UPDATE [FMS_DebtorYearlyMovement] "
                strInternalSQLStatement &= " SET "
                strInternalSQLStatement &= "   [CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= " FROM "
                strInternalSQLStatement &= " [FMS_DebtorYearlyMovement] "
                strInternalSQLStatement &= " INNER JOIN "
                strInternalSQLStatement &= " [FMS_GL_Year] ON [FMS_GL_Year].[ID] = [FMS_DebtorYearlyMovement].[GLYearID] "
                strInternalSQLStatement &= " WHERE "
                strInternalSQLStatement &= " [FMS_DebtorYearlyMovement].[DebtorID] = " & .DebtorID
                strInternalSQLStatement &= " AND "
                strInternalSQLStatement &= " [StartDate]  > " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & vbNewLine

                strInternalSQLStatement &= " AND "
                ' Limiting the update to this currency keeps a posting from shifting the balances
                ' of the debtor's rows in another currency.
                strInternalSQLStatement &= " [CurrencyID] = " & .CurrencyID & vbNewLine

            End With
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Its WHERE keys match the first UPDATE's, so the insert happens only when that update would
    ''' otherwise find no row.
    ''' </summary>
    Private Shared Function GetSQL_GetYearlyMovementID(lDebtorID As Long, lGLYearID As Long,
                                                       typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                       lCurrencyID As Long) As String
        Dim strInternalSQLStatement As String = ""
        Try
            strInternalSQLStatement = " SELECT [ID] FROM [FMS_DebtorYearlyMovement] "
            strInternalSQLStatement &= " WHERE "
            strInternalSQLStatement &= " [DebtorID] = " & lDebtorID
            strInternalSQLStatement &= " AND "
            strInternalSQLStatement &= " [GLYearID] = " & lGLYearID
            strInternalSQLStatement &= " AND "
            strInternalSQLStatement &= " [CurrencyID] = " & lCurrencyID & vbNewLine
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Order matters: the insert block comes first, so a year seen for the first time gets its row
    ''' and opening balance before the update adds the deltas. The update is appended outside the
    ''' IF, so it runs in both cases.
    ''' </summary>
    Public Shared Function GetSQL_Save_YearlyMovement(ByVal typYearlyMovement As LANTAVIA.Entities.cls_YearlyMovement,
                                                      bDeclareVar As Boolean,
                                                      typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try
            With typYearlyMovement
                strInternalSQLStatement &= " IF NOT EXISTS( " & GetSQL_GetYearlyMovementID(.DebtorID, .GLYearID,
                                                                            typConnection, typYearlyMovement.CurrencyID) & " ) " & vbNewLine
                strInternalSQLStatement &= "   BEGIN " & vbNewLine
                ' T-SQL lets a variable be declared only once per batch, so when several saves are
                ' joined into one batch, only the first should pass True. Variables are scoped to
                ' the batch, not to BEGIN/END, so the declaration also holds for later saves whose
                ' NOT EXISTS branch is skipped.
                If bDeclareVar Then
                    strInternalSQLStatement &= " DECLARE @CurrentBalance AS Decimal(18,6) "
                End If
                strInternalSQLStatement &= " SET @CurrentBalance = ( "
                strInternalSQLStatement &= GetSQL_OpeningBalance(typYearlyMovement.DebtorID, typYearlyMovement.GLYearID,
                                                                 typConnection, typYearlyMovement.CurrencyID)
                strInternalSQLStatement &= " ) "
                strInternalSQLStatement &= GetSQL_Insert_YearlyMovement(typYearlyMovement, typConnection) & vbNewLine
                strInternalSQLStatement &= "   END " & vbNewLine


                ' Example for a new year: the opening balance is 500 and the posting is 40, so the
                ' insert writes 500, the first update makes it 540, and the second update raises
                ' each later year by 40.
                strInternalSQLStatement &= GetSQL_UpdateYearlyMovement(typYearlyMovement, typConnection) & vbNewLine

            End With
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Converts the period into its GL year. CurrentBalance always gets decAmount, and only the YTD
    ''' total for eType gets it as well; no case sets YTDSales. The result is Nothing when no
    ''' positive year ID comes back or when the type is not listed.
    ''' </summary>
    Public Shared Function GetUpdateYearlyMovementAmount(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long,
                                                 ByVal decAmount As Decimal, ByVal eType As eDebtorUpdateMovementTypes,
                                                typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lCurrencyID As Long = 0) As LANTAVIA.Entities.cls_YearlyMovement
        Dim typPeriodMovement As LANTAVIA.Entities.cls_YearlyMovement = Nothing
        Try
            Dim lYearID As Long = 0
            'Determine the year... Important
            lYearID = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)

            ' Only a positive year ID builds an entity; otherwise Nothing is returned, and callers
            ' must not pass it to the SQL builders.
            If lYearID > 0 Then
                typPeriodMovement = New LANTAVIA.Entities.cls_YearlyMovement
                With typPeriodMovement
                    .DebtorID = lDebtorID
                    .GLYearID = lYearID
                    .ID = 0
                    .CurrentBalance = decAmount
                    .CurrencyID = lCurrencyID
                    Select Case eType
                        Case eDebtorUpdateMovementTypes.Credits
                            .YTDCredits = decAmount
                        Case eDebtorUpdateMovementTypes.Invoices
                            .YTDInvoices = decAmount
                        Case eDebtorUpdateMovementTypes.Journals
                            .YTDJournals = decAmount
                        Case eDebtorUpdateMovementTypes.Receipts
                            .YTDReceipts = decAmount
                        Case eDebtorUpdateMovementTypes.SettlementDiscounts
                            .YTDSettlementDiscounts = decAmount
                        Case eDebtorUpdateMovementTypes.Adjustments
                            .YTDAdjustments = decAmount
                        Case eDebtorUpdateMovementTypes.WithHoldingTax
                            .YTDWithholdingTax = decAmount
                        ' An unlisted type discards the entity even though its keys and balance
                        ' are already filled.
                        Case Else
                            typPeriodMovement = Nothing
                    End Select
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPeriodMovement
    End Function

    Public Shared Function GetSQL_OpeningBalance(lDebtorID As Long,
                                                 lYearID As Long,
                                                typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                lCurrencyID As Long) As String
        Dim strOPENINGBALANCE As String = ""
        Try
            Dim typCurTrialBalanceYear As LANTAVIA.Entities.cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(lYearID, typConnection)

            strOPENINGBALANCE = "SELECT "
            ' SUM over the single TOP 1 row returns that row's balance. With no earlier row, SUM
            ' returns NULL, which the CASE turns into 0, so a debtor's first year opens at zero.
            strOPENINGBALANCE &= vbTab & "CASE WHEN SUM(CurrentBalance) IS NULL THEN "
            strOPENINGBALANCE &= vbTab & vbTab & "0 "
            strOPENINGBALANCE &= vbTab & "ELSE "
            strOPENINGBALANCE &= vbTab & vbTab & "SUM(CurrentBalance) "
            strOPENINGBALANCE &= vbTab & "END AS CurrentBalance "
            strOPENINGBALANCE &= " FROM  ( "
            strOPENINGBALANCE &= " SELECT TOP 1 "
            strOPENINGBALANCE &= vbTab & "FMS_DebtorYearlyMovement.CurrentBalance "
            strOPENINGBALANCE &= " FROM FMS_DebtorYearlyMovement "
            strOPENINGBALANCE &= " INNER JOIN FMS_GL_Year ON FMS_GL_Year.ID = FMS_DebtorYearlyMovement.GLYearID "
            ' Requiring EndDate to be strictly before this year's StartDate excludes the current
            ' year and any later one. A year with no row for the debtor is passed over, and the
            ' nearest earlier year that has a row supplies the balance.
            strOPENINGBALANCE &= " WHERE FMS_GL_Year.EndDate < " & typConnection.dbcConnector.Date2SQL(typCurTrialBalanceYear.StartDate)
            strOPENINGBALANCE &= " AND FMS_DebtorYearlyMovement.DebtorID = " & lDebtorID
            strOPENINGBALANCE &= " AND FMS_DebtorYearlyMovement.CurrencyID = " & lCurrencyID
            ' Descending EndDate makes TOP 1 pick the latest of the earlier years. For example,
            ' with rows for the year before last and last year, last year's balance is used.
            strOPENINGBALANCE &= " ORDER BY FMS_GL_Year.EndDate DESC "
            strOPENINGBALANCE &= " )  AS Movements "

        Catch ex As Exception
            strOPENINGBALANCE = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strOPENINGBALANCE
    End Function

End Class
