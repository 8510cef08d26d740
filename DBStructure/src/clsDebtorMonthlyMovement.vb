''' <summary>
''' Builds T-SQL text that keeps a debtor's month-to-date totals in FMS_DebtorMonthlyMovement, keyed
''' by debtor, GL period and currency. GetUpdateMonthlyMovementAmount turns one posted amount and a
''' movement type into an entity carrying that delta. GetSQL_Save_MonthlyMovement wraps the UPDATE
''' and INSERT builders in an IF EXISTS test over the ID lookup, so the batch adds to an existing
''' row or creates one. Nothing here runs against the database; callers execute the returned text.
''' Each builder catches its own exceptions, reports them through the connection's error handler and
''' returns an EXEC LogCriticalError call naming the method in place of the SQL.
''' </summary>
Public Class clsDebtorMonthlyMovement

    ''' <summary>
    ''' Inserts the entity's amounts as they are, so a new row starts with the totals of this
    ''' posting rather than zero; it is the ELSE branch of the save batch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MonthlyMovement(ByVal typMonthlyMovement As LANTAVIA.Entities.cls_DebtorMonthlyMovement,
                                     typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try

            With typMonthlyMovement
                strInternalSQLStatement = " INSERT INTO [FMS_DebtorMonthlyMovement] "
                strInternalSQLStatement &= " ( "
                strInternalSQLStatement &= "  [DebtorID] "
                strInternalSQLStatement &= ", [GLPeriodID] "
                strInternalSQLStatement &= ", [MTDInvoices] "
                strInternalSQLStatement &= ", [MTDCredits] "
                strInternalSQLStatement &= ", [MTDSettlementDiscounts] "
                strInternalSQLStatement &= ", [MTDReceipts] "
                strInternalSQLStatement &= ", [MTDJournals] "
                strInternalSQLStatement &= ", [MTDSales] "
                strInternalSQLStatement &= ", [MTDAdjustments] "
                strInternalSQLStatement &= ", [MTDWithholdingTax] "
                strInternalSQLStatement &= ", [CurrencyID] "
                strInternalSQLStatement &= " ) "
                strInternalSQLStatement &= " VALUES "
                strInternalSQLStatement &= " ( "
                strInternalSQLStatement &= "  " & .DebtorID
                strInternalSQLStatement &= ", " & .GLPeriodID
                ' InvariantCulture keeps a period as the decimal separator, so 12.5 is written as
                ' 12.5 even where the current culture would give 12,5, which SQL would read as two
                ' values and so break the column count.
                strInternalSQLStatement &= ", " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= ", " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' The column list and the values list must stay in the same order when a column is
                ' added.
                strInternalSQLStatement &= ", " & .CurrencyID
                strInternalSQLStatement &= " ) "
            End With
        Catch ex As Exception
            ' The partly built text is discarded and replaced by a logging call naming this
            ' method, so the caller gets a statement that records the failure.
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Adds each entity total onto the stored one rather than overwriting it, so the entity carries
    ''' a delta: with MTDInvoices 100 stored and 25 in the entity, the row ends at 125, and every
    ''' other column rises by whatever the entity holds for it.
    ''' </summary>
    Public Shared Function GetSQL_UpdateMonthlyMovement(ByVal typMonthlyMovement As LANTAVIA.Entities.cls_DebtorMonthlyMovement, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try

            With typMonthlyMovement

                strInternalSQLStatement = " UPDATE [FMS_DebtorMonthlyMovement] "
                strInternalSQLStatement &= " SET "
                strInternalSQLStatement &= "    [MTDCredits] = [MTDCredits] + " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDInvoices] = [MTDInvoices] + " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDJournals] = [MTDJournals] + " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDReceipts] = [MTDReceipts] + " & .MTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDSettlementDiscounts] = [MTDSettlementDiscounts] + " & .MTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDSales] = [MTDSales] + " & .MTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDAdjustments] = [MTDAdjustments] + " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= "   ,[MTDWithholdingTax] = [MTDWithholdingTax] + " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInternalSQLStatement &= " WHERE "
                ' The WHERE uses the same three keys as GetSQL_GetMonthlyMovementID, so the row
                ' the IF EXISTS test finds is the one this UPDATE changes.
                strInternalSQLStatement &= " [DebtorID] = " & .DebtorID
                strInternalSQLStatement &= " AND "
                strInternalSQLStatement &= " [GLPeriodID] = " & .GLPeriodID
                strInternalSQLStatement &= " AND "
                strInternalSQLStatement &= " [CurrencyID] = " & .CurrencyID

            End With
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Used only as the subquery of IF EXISTS, so all that matters is whether it returns a row.
    ''' </summary>
    Private Shared Function GetSQL_GetMonthlyMovementID(lDebtorID As Long, lGLPeriodID As Long,
                                                        typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                        lCurrencyID As Long) As String
        Dim strInternalSQLStatement As String = ""
        Try
            strInternalSQLStatement = " SELECT [ID] FROM [FMS_DebtorMonthlyMovement] "
            strInternalSQLStatement &= " WHERE "
            strInternalSQLStatement &= " [DebtorID] = " & lDebtorID
            strInternalSQLStatement &= " AND "
            strInternalSQLStatement &= " [GLPeriodID] = " & lGLPeriodID
            strInternalSQLStatement &= " AND "
            strInternalSQLStatement &= " [CurrencyID] = " & lCurrencyID
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' After this batch runs, the row holds its earlier totals plus this entity's, or only this
    ''' entity's when the row is new, because both branches receive the same entity.
    ''' </summary>
    Public Shared Function GetSQL_Save_MonthlyMovement(ByVal typMonthlyMovement As LANTAVIA.Entities.cls_DebtorMonthlyMovement, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strInternalSQLStatement As String = ""
        Try
            With typMonthlyMovement

                ' The inner builders catch their own errors, so this Catch only sees failures in
                ' this method, such as a Nothing entity.
                strInternalSQLStatement &= " IF EXISTS( " & GetSQL_GetMonthlyMovementID(.DebtorID, .GLPeriodID, typConnection, .CurrencyID) & " ) " & vbNewLine
                strInternalSQLStatement &= "   BEGIN " & vbNewLine
                strInternalSQLStatement &= GetSQL_UpdateMonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
                strInternalSQLStatement &= "   END " & vbNewLine
                strInternalSQLStatement &= " ELSE " & vbNewLine
                strInternalSQLStatement &= "   BEGIN " & vbNewLine
                strInternalSQLStatement &= GetSQL_Insert_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
                strInternalSQLStatement &= "   END " & vbNewLine

            End With
        Catch ex As Exception
            strInternalSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInternalSQLStatement
    End Function

    ''' <summary>
    ''' Only the total matching eType receives decAmount, and ID is set to 0. CurrencyID is 0 when
    ''' the caller omits it. For example, Invoices with 250 gives an entity with MTDInvoices 250 for
    ''' that debtor and period.
    ''' </summary>
    Public Shared Function GetUpdateMonthlyMovementAmount(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long,
                                                 ByVal decAmount As Decimal, ByVal eType As eDebtorUpdateMovementTypes,
                                                typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lCurrencyID As Long = 0) As LANTAVIA.Entities.cls_DebtorMonthlyMovement
        Dim typPeriodMovement As New LANTAVIA.Entities.cls_DebtorMonthlyMovement
        Try
            With typPeriodMovement
                .DebtorID = lDebtorID
                .GLPeriodID = lGLPeriodID
                .CurrencyID = lCurrencyID
                .ID = 0

                Select Case eType
                    Case eDebtorUpdateMovementTypes.Credits
                        .MTDCredits = decAmount
                    Case eDebtorUpdateMovementTypes.Invoices
                        .MTDInvoices = decAmount
                    Case eDebtorUpdateMovementTypes.Journals
                        .MTDJournals = decAmount
                    Case eDebtorUpdateMovementTypes.Receipts
                        .MTDReceipts = decAmount
                    Case eDebtorUpdateMovementTypes.SettlementDiscounts
                        .MTDSettlementDiscounts = decAmount
                    Case eDebtorUpdateMovementTypes.Adjustments
                        .MTDAdjustments = decAmount
                    Case eDebtorUpdateMovementTypes.WithHoldingTax
                        .MTDWithholdingTax = decAmount
                    ' An unlisted type makes the method return Nothing, so callers must check the
                    ' result before passing it to the SQL builders. No case sets MTDSales.
                    Case Else
                        typPeriodMovement = Nothing
                End Select
            End With
        Catch ex As Exception
            ' An exception here still returns the partly filled entity.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPeriodMovement
    End Function

End Class
