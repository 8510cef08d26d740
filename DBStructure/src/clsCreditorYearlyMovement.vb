' Builds T-SQL batch text that keeps one movement row per creditor, GL year and currency in
' FMS_CreditorYearlyMovement. GetUpdateYearlyMovementAmount turns a single posted amount into a
' movement object. GetSQL_Save_YearlyMovement then emits an IF NOT EXISTS block: if the row is
' missing, it sets @CurrentBalance from GetSQL_OpeningBalance and inserts a row from
' GetSQL_Insert_YearlyMovement. After that block come the update statements, which add the
' movement's amounts to that year and add its balance change to each later year's existing row.
' When a builder throws, it returns an EXEC LogCriticalError call naming the method in place of
' its SQL, and it reports the exception to the connection's error handler.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsCreditorYearlyMovement

    Public Shared Function GetSQL_Insert_YearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement,
                                                        ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_YearlyMovement = ""
        Try
            With typYearlyMovement
                GetSQL_Insert_YearlyMovement = " INSERT INTO [FMS_CreditorYearlyMovement] "
                GetSQL_Insert_YearlyMovement += " ( "
                GetSQL_Insert_YearlyMovement += "  [CreditorID] "
                GetSQL_Insert_YearlyMovement += ", [GLYearID] "

                GetSQL_Insert_YearlyMovement += ", [YTDInvoices] "
                GetSQL_Insert_YearlyMovement += ", [YTDCredits] "
                GetSQL_Insert_YearlyMovement += ", [YTDReceipts] "
                GetSQL_Insert_YearlyMovement += ", [YTDJournals] "
                GetSQL_Insert_YearlyMovement += ", [YTDWithholdingTax] "
                GetSQL_Insert_YearlyMovement += ", [YTDAdjustments] "

                GetSQL_Insert_YearlyMovement += ", [CurrentBalance] "

                GetSQL_Insert_YearlyMovement += ", [CurrencyID] "

                GetSQL_Insert_YearlyMovement += " ) "
                GetSQL_Insert_YearlyMovement += " VALUES "
                GetSQL_Insert_YearlyMovement += " ( "
                GetSQL_Insert_YearlyMovement += "  " & .CreditorID
                GetSQL_Insert_YearlyMovement += ", " & .GLYearID


                ' The six YTD totals start at zero because the update that always follows in the
                ' save batch adds this movement's amounts; putting them here as well would count
                ' them twice.
                GetSQL_Insert_YearlyMovement += ", 0 "
                GetSQL_Insert_YearlyMovement += ", 0 "
                GetSQL_Insert_YearlyMovement += ", 0 "
                GetSQL_Insert_YearlyMovement += ", 0 "
                GetSQL_Insert_YearlyMovement += ", 0 "
                GetSQL_Insert_YearlyMovement += ", 0 "

                ' The row opens at the previous year's closing balance, and the following update
                ' adds the movement to it. For example, a previous close of 500 and an invoice of
                ' 200 insert 500, and the update then makes it 700.
                GetSQL_Insert_YearlyMovement += ", @CurrentBalance "

                GetSQL_Insert_YearlyMovement += ", " & .CurrencyID
                GetSQL_Insert_YearlyMovement += " ) "
            End With

        Catch ex As Exception
            ' On failure the caller's batch gets a LogCriticalError call instead of a half-built
            ' statement.
            GetSQL_Insert_YearlyMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns two statements separated by CRLF. The first adds each delta to the row for this
    ''' creditor, currency and year. The second carries only the balance change forward into later
    ''' years of the same creditor and currency.
    ''' </summary>
    Public Shared Function GetSQL_UpdateYearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement,
                                                       ByVal typConnection As IConnectionVars) As String

        GetSQL_UpdateYearlyMovement = ""
        Try
            ' The year is fetched only for its StartDate, which the second statement compares
            ' against.
            Dim typYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(typYearlyMovement.GLYearID, typConnection)

            With typYearlyMovement
                GetSQL_UpdateYearlyMovement = " UPDATE [FMS_CreditorYearlyMovement] "
                GetSQL_UpdateYearlyMovement += " SET "

                ' Invariant culture keeps the decimal separator a dot in the SQL text whatever the
                ' machine locale is, so 1234.5 is never written as 1234,5.
                GetSQL_UpdateYearlyMovement += "    [YTDCredits] = [YTDCredits] + " & .YTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += "   ,[YTDInvoices] = [YTDInvoices] + " & .YTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += "   ,[YTDJournals] = [YTDJournals] + " & .YTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += "   ,[YTDReceipts] = [YTDReceipts] + " & .YTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += "   ,[YTDWithholdingTax] = [YTDWithholdingTax] + " & .YTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += "   ,[YTDAdjustments] = [YTDAdjustments] + " & .YTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)

                GetSQL_UpdateYearlyMovement += "   ,[CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)

                GetSQL_UpdateYearlyMovement += " WHERE [CreditorID] = " & .CreditorID
                GetSQL_UpdateYearlyMovement += " AND [CurrencyID] = " & .CurrencyID
                GetSQL_UpdateYearlyMovement += " AND [GLYearID] = " & typYearlyMovement.GLYearID & vbCrLf
                'set the balance for all years after the one changed
                GetSQL_UpdateYearlyMovement += " UPDATE [FMS_CreditorYearlyMovement] "
                GetSQL_UpdateYearlyMovement += " SET "

                ' Only CurrentBalance rolls forward, because YTD totals belong to their own year.
                ' For example, 200 posted in year 1 raises the balance of year 1 and of each later
                ' existing row by 200, but leaves the later years' YTDInvoices unchanged.
                GetSQL_UpdateYearlyMovement += "   [CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_UpdateYearlyMovement += " FROM [FMS_CreditorYearlyMovement] "
                GetSQL_UpdateYearlyMovement += " INNER JOIN [FMS_GL_Year] ON [FMS_GL_Year].[ID] = [FMS_CreditorYearlyMovement].[GLYearID] "
                GetSQL_UpdateYearlyMovement += " WHERE [FMS_CreditorYearlyMovement].[CreditorID] = " & .CreditorID
                GetSQL_UpdateYearlyMovement += " AND [CurrencyID] = " & .CurrencyID
                ' The strict comparison skips the changed year itself, which the first statement
                ' already updated. Later years that have no row are not created here.
                GetSQL_UpdateYearlyMovement += " AND [StartDate]  > " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & vbCrLf
            End With
        Catch ex As Exception
            GetSQL_UpdateYearlyMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Used as the subquery of IF NOT EXISTS. The currency defaults to 0, so callers that omit it
    ''' match rows stored with CurrencyID 0.
    ''' </summary>
    Private Shared Function GetSQL_GetYearlyMovementID(ByVal lCreditorID As Long,
                                                       ByVal lGLYearID As Long,
                                                       ByVal typConnection As IConnectionVars,
                                              Optional lCurrencyID As Long = 0) As String

        GetSQL_GetYearlyMovementID = ""
        Try
            GetSQL_GetYearlyMovementID = " SELECT [ID] FROM [FMS_CreditorYearlyMovement] "
            GetSQL_GetYearlyMovementID += " WHERE [CreditorID] = " & lCreditorID
            GetSQL_GetYearlyMovementID += " AND [GLYearID] = " & lGLYearID
            GetSQL_GetYearlyMovementID += " AND [CurrencyID] = " & lCurrencyID

        Catch ex As Exception
            GetSQL_GetYearlyMovementID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try
    End Function

    'If a period is entered for a year that have no allready a creditor movement linked to it.
    'a movement for that year is created.
    Public Shared Function GetSQL_Save_YearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement,
                                                      ByVal typConnection As IConnectionVars,
                                             Optional bDeclareCurrentBalanceVar As Boolean = True) As String

        GetSQL_Save_YearlyMovement = ""
        Try
            With typYearlyMovement
                ' The existence check uses the same creditor, year and currency key as the
                ' update's WHERE clause, so the update that follows has a row to add to.
                GetSQL_Save_YearlyMovement = GetSQL_Save_YearlyMovement & " IF NOT EXISTS( " & GetSQL_GetYearlyMovementID(.CreditorID, .GLYearID, typConnection, .CurrencyID) & " ) " & vbCrLf & "   BEGIN " & vbCrLf
                'To get correct movement add yearend balance of previous year to opening balance
                If bDeclareCurrentBalanceVar Then
                    ' Passing False lets a caller that joins several saves into one batch declare
                    ' @CurrentBalance only once. T-SQL rejects a second DECLARE of the same name
                    ' in a batch, even inside a BEGIN block.
                    GetSQL_Save_YearlyMovement += " DECLARE @CurrentBalance AS Decimal(18,6) "
                End If

                ' Seeds the new row with the most recent earlier year's closing balance.
                GetSQL_Save_YearlyMovement += " SET @CurrentBalance = ( "
                GetSQL_Save_YearlyMovement += GetSQL_OpeningBalance(typYearlyMovement.CreditorID, typYearlyMovement.GLYearID, typConnection, .CurrencyID)
                GetSQL_Save_YearlyMovement += " ) "

                GetSQL_Save_YearlyMovement += GetSQL_Insert_YearlyMovement(typYearlyMovement, typConnection) & vbCrLf
                GetSQL_Save_YearlyMovement += "   END " & vbCrLf

                ' The update sits outside the IF block, so it runs both for a newly inserted row
                ' and for an existing one.
                GetSQL_Save_YearlyMovement += GetSQL_UpdateYearlyMovement(typYearlyMovement, typConnection) & vbCrLf
            End With

        Catch ex As Exception
            GetSQL_Save_YearlyMovement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Maps a period to its year and puts the amount into the one YTD column chosen by eType. The
    ''' amount goes into CurrentBalance whatever the type, so the caller supplies the sign: a
    ''' receipt passed as -300 lowers the balance, while 300 raises it.
    ''' </summary>
    Public Shared Function GetUpdateYearlyMovementAmount(ByVal lCreditorID As Long,
                                                        ByVal lGLPeriodID As Long,
                                                        ByVal decAmount As Decimal,
                                                        ByVal eType As eCreditorUpdateMovementTypes,
                                                        ByVal typConnection As IConnectionVars,
                                                        Optional lCurrencyID As Long = 0) As cls_CreditorYearlyMovement

        ' Starting with a blank movement means that a year ID of 0 or an exception returns an
        ' object with no year set rather than Nothing, because the catch does not reset it.
        GetUpdateYearlyMovementAmount = New cls_CreditorYearlyMovement
        Try
            Dim lYearID As Long = 0
            lYearID = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)
            If lYearID > 0 Then

                GetUpdateYearlyMovementAmount = New cls_CreditorYearlyMovement
                With GetUpdateYearlyMovementAmount
                    .CreditorID = lCreditorID
                    .GLYearID = lYearID
                    .CurrencyID = lCurrencyID
                    .ID = 0
                    .CurrentBalance = decAmount
                    Select Case eType
                        Case eCreditorUpdateMovementTypes.ucmtCredit
                            .YTDCredits = decAmount
                        Case eCreditorUpdateMovementTypes.ucmtInvoice
                            .YTDInvoices = decAmount
                        Case eCreditorUpdateMovementTypes.ucmtJournal
                            .YTDJournals = decAmount
                        Case eCreditorUpdateMovementTypes.ucmtReceipt
                            .YTDReceipts = decAmount
                        Case eCreditorUpdateMovementTypes.ucmtWithholdingTax
                            .YTDWithholdingTax = decAmount
                        Case eCreditorUpdateMovementTypes.ucmtAdjustment
                            .YTDAdjustments = decAmount

                        Case Else
                            ' Nothing is returned for any type not listed above. Passing it to
                            ' GetSQL_Save_YearlyMovement makes that method throw and return the
                            ' LogCriticalError call.
                            GetUpdateYearlyMovementAmount = Nothing
                    End Select
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    'Retrieves the balance up and untill the last yearend balance before the year of the current movement.
    Public Shared Function GetSQL_OpeningBalance(ByVal lCreditorID As Long,
                                                 ByVal lYearID As Long,
                                                 ByVal typConnection As IConnectionVars,
                                                 Optional lCurrencyID As Long = 0) As String
        'the balance at the end of the previous year
        GetSQL_OpeningBalance = ""
        Try
            ' The year lookup supplies the StartDate that bounds the earlier years.
            Dim typYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(lYearID, typConnection)
            GetSQL_OpeningBalance = "SELECT "
            ' SUM over the single-row subquery gives NULL when no earlier year exists, and the
            ' CASE turns that into 0, so a creditor's first year opens at 0.
            GetSQL_OpeningBalance += "	CASE WHEN SUM(CurrentBalance) IS NULL THEN "
            GetSQL_OpeningBalance += "		0 "
            GetSQL_OpeningBalance += "	ELSE "
            GetSQL_OpeningBalance += "		SUM(CurrentBalance) "
            GetSQL_OpeningBalance += "	END AS CurrentBalance "
            GetSQL_OpeningBalance += " FROM  ( "
            ' Each year's CurrentBalance already includes everything carried forward from earlier
            ' years, so only the latest earlier year is needed. For example, with year 1 closing
            ' at 500 and year 2 at 800, saving year 3 opens at 800, not 1300.
            GetSQL_OpeningBalance += " SELECT TOP 1 "
            GetSQL_OpeningBalance += "	FMS_CreditorYearlyMovement.CurrentBalance "
            GetSQL_OpeningBalance += " FROM FMS_CreditorYearlyMovement "
            GetSQL_OpeningBalance += " INNER JOIN FMS_GL_Year ON FMS_GL_Year.ID = FMS_CreditorYearlyMovement.GLYearID "
            GetSQL_OpeningBalance += " WHERE FMS_GL_Year.EndDate < " & typConnection.dbcConnector.Date2SQL(typYear.StartDate)
            GetSQL_OpeningBalance += " AND FMS_CreditorYearlyMovement.CreditorID = " & lCreditorID
            GetSQL_OpeningBalance += " AND FMS_CreditorYearlyMovement.CurrencyID = " & lCurrencyID

            GetSQL_OpeningBalance += " ORDER BY FMS_GL_Year.EndDate DESC "
            GetSQL_OpeningBalance += " )  AS Movements "

        Catch ex As Exception
            ' As in the other builders, the failure text replaces the subquery, so
            ' GetSQL_Save_YearlyMovement embeds the LogCriticalError call inside its SET.
            GetSQL_OpeningBalance = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


End Class
