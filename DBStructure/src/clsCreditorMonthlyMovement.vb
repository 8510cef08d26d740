' Assembles T-SQL text for monthly creditor movement rows but never runs it; the caller executes
' the returned string. GetSQL_Save_MonthlyMovement joins the ID lookup, the additive UPDATE and
' the INSERT into one IF EXISTS batch, so those three builders must agree on the same key columns.
' GetUpdateMonthlyMovementAmount prepares a movement carrying a single amount for that batch. Each
' builder catches its own exceptions, reports them through chlHandler and returns a logging
' statement in place of the SQL.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Builds SQL text for FMS_CreditorMonthlyMovement. A row is identified by CreditorID, GLPeriodID
''' and CurrencyID.
''' </summary>
Public Class clsCreditorMonthlyMovement

#Region "Getters"

    ''' <summary>
    ''' The column list includes MTDWithholdingTax and MTDAdjustments. On insert, those columns
    ''' get the movement's amounts.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MonthlyMovement(typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMonthlyMovement
                sSQL = " INSERT INTO [FMS_CreditorMonthlyMovement] "
                sSQL &= " ( "
                sSQL &= "  [CreditorID] "
                sSQL &= ", [GLPeriodID] "
                sSQL &= ", [MTDInvoices] "
                sSQL &= ", [MTDCredits] "
                sSQL &= ", [MTDPayments] "
                sSQL &= ", [MTDJournals] "
                sSQL &= ", [MTDWithholdingTax] "
                sSQL &= ", [MTDAdjustments] "
                sSQL &= ", [CurrencyID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .CreditorID
                sSQL &= ", " & .GLPeriodID
                ' Decimals are written with the invariant culture so the decimal point is always
                ' '.'. Under a comma-decimal locale, 1234.5 would otherwise become "1234,5", which
                ' the VALUES list would read as two separate values and so break the column count.
                sSQL &= ", " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MTDPayments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CurrencyID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On error a logging statement is returned in place of the SQL, so the caller's batch
            ' still runs and records the failure.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Adds each amount to its current column value. A zero amount leaves its column unchanged, so
    ''' one statement serves every movement type.
    ''' </summary>
    Public Shared Function GetSQL_UpdateMonthlyMovement(typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMonthlyMovement
                sSQL = " UPDATE [FMS_CreditorMonthlyMovement] "
                sSQL &= " SET "
                sSQL &= "    [MTDCredits] = [MTDCredits] + " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= "   ,[MTDInvoices] = [MTDInvoices] + " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= "   ,[MTDJournals] = [MTDJournals] + " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= "   ,[MTDPayments] = [MTDPayments] + " & .MTDPayments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= "   ,[MTDWithholdingTax] = [MTDWithholdingTax] + " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= "   ,[MTDAdjustments] = [MTDAdjustments] + " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' These are the same three columns that GetSQL_GetMonthlyMovementID filters on, so
                ' in the upsert batch this UPDATE touches only the rows that IF EXISTS found.
                sSQL &= " WHERE [CreditorID] = " & .CreditorID
                sSQL &= " AND [GLPeriodID] = " & .GLPeriodID
                sSQL &= " AND [CurrencyID] = " & .CurrencyID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' With the default lCurrencyID of 0, only rows stored with CurrencyID 0 match.
    ''' </summary>
    Private Shared Function GetSQL_GetMonthlyMovementID(ByVal lCreditorID As Long, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars, Optional lCurrencyID As Long = 0) As String
        Dim sSQL As String = ""

        Try

            sSQL &= " SELECT [ID] FROM [FMS_CreditorMonthlyMovement] "
            sSQL &= " WHERE [CreditorID] = " & lCreditorID
            sSQL &= " AND [GLPeriodID] = " & lGLPeriodID
            ' CurrencyID is part of the key. The same creditor and period in two currencies are
            ' therefore kept as separate rows.
            sSQL &= " AND [CurrencyID] = " & lCurrencyID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an upsert as a single batch. It updates the matching row if one exists and otherwise
    ''' inserts one. For example, journals of 100 and then -30 in one period first insert
    ''' MTDJournals 100 and then update it to 70.
    ''' </summary>
    Public Shared Function GetSQL_Save_MonthlyMovement(typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMonthlyMovement
                ' The movement's own CurrencyID is passed explicitly, so the lookup does not use
                ' the default of 0 and matches the key the UPDATE and INSERT use.
                sSQL &= " IF EXISTS( " & GetSQL_GetMonthlyMovementID(.CreditorID, .GLPeriodID, typConnection, .CurrencyID) & " ) " & vbCrLf
                sSQL &= "   BEGIN " & vbCrLf
                ' Each nested statement is placed on its own line inside BEGIN/END. If a nested
                ' builder failed, its logging EXEC replaces that branch's statement and runs only
                ' when that branch is taken.
                sSQL &= GetSQL_UpdateMonthlyMovement(typMonthlyMovement, typConnection) & vbCrLf
                sSQL &= "   END " & vbCrLf
                sSQL &= " ELSE " & vbCrLf
                sSQL &= "   BEGIN " & vbCrLf
                sSQL &= GetSQL_Insert_MonthlyMovement(typMonthlyMovement, typConnection) & vbCrLf
                sSQL &= "   END " & vbCrLf
            End With

        Catch ex As Exception
            ' If building the batch itself fails, the whole upsert is replaced by the single
            ' logging statement, so neither the update nor the insert runs.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a movement with only the column for eType set to decAmount. An unrecognised eType
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetUpdateMonthlyMovementAmount(ByVal lCreditorID As Long, ByVal lGLPeriodID As Long, ByVal decAmount As Decimal, eType As eCreditorUpdateMovementTypes, ByVal typConnection As IConnectionVars, Optional lCurrencyID As Long = 0) As cls_CreditorMonthlyMovement
        Dim typMonthlyMovement As cls_CreditorMonthlyMovement = New cls_CreditorMonthlyMovement

        Try

            With typMonthlyMovement
                .CreditorID = lCreditorID
                .GLPeriodID = lGLPeriodID
                .CurrencyID = lCurrencyID
                ' ID is cleared because neither the UPDATE nor the INSERT uses it. The row is
                ' found by CreditorID, GLPeriodID and CurrencyID alone.
                .ID = 0

                ' For example, eType Journal with decAmount -150 sets MTDJournals to -150. The
                ' other amount columns keep whatever the new object holds, and the upsert then
                ' adds them too.
                Select Case eType
                    Case eCreditorUpdateMovementTypes.CreditMemo
                        .MTDCredits = decAmount

                    Case eCreditorUpdateMovementTypes.Invoice
                        .MTDInvoices = decAmount

                    Case eCreditorUpdateMovementTypes.Journal
                        .MTDJournals = decAmount

                    Case eCreditorUpdateMovementTypes.Payment
                        .MTDPayments = decAmount

                    Case eCreditorUpdateMovementTypes.WithholdingTax
                        .MTDWithholdingTax = decAmount

                    Case eCreditorUpdateMovementTypes.Adjustments
                        .MTDAdjustments = decAmount

                    Case Else
                        ' The return value becomes Nothing. If it is passed to
                        ' GetSQL_Save_MonthlyMovement, reading .CreditorID throws, and that
                        ' builder returns its logging statement instead of an upsert.
                        typMonthlyMovement = Nothing
                End Select
            End With

        Catch ex As Exception
            ' After an exception, the partly filled movement is still returned, not Nothing.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMonthlyMovement
    End Function


#End Region

End Class
