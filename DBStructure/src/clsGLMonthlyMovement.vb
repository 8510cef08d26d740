Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' The movement and budget of a GL account at a location in one GL period
''' ([FMS_GL_MonthlyMovement]).
''' </summary>
Public Class clsGLMonthlyMovement

    Private Shared Function Num(ByVal decValue As Decimal) As String
        Return decValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetSQL_Insert_GL_MonthlyMovement(ByVal typMovement As cls_FMS_GL_MonthlyMovement, ByVal typConnection As IConnectionVars) As String
        With typMovement
            Return " INSERT INTO [FMS_GL_MonthlyMovement] ([GLPeriodID], [GLAccountID], [GLLocationID], [CurrencyID], [MTDMovementAmount], [EOYMovementAmount], [BudgetAmount], [RevisedAmount]) VALUES (" &
                   .GLPeriodID & ", " & .GLAccountID & ", " & .GLLocationID & ", " & .CurrencyID & ", " & Num(.MTDMovementAmount) & ", " & Num(.EOYMovementAmount) & ", " & Num(.BudgetAmount) & ", " & Num(.RevisedAmount) & ") "
        End With
    End Function

    ''' <summary>
    ''' Adds the movement's MTD and end-of-year amounts to the period's row for its account and
    ''' location, or inserts the row; with bSetBudget its budget and revised amounts are set too.
    ''' </summary>
    Public Shared Function GetSQL_Save_MonthlyMovement(ByVal typMovement As cls_FMS_GL_MonthlyMovement, ByVal typConnection As IConnectionVars, ByVal bSetBudget As Boolean) As String
        With typMovement
            Dim sWhere As String = " WHERE [GLPeriodID] = " & .GLPeriodID & " AND [GLAccountID] = " & .GLAccountID & " AND [GLLocationID] = " & .GLLocationID
            Dim sSQL As String = " IF EXISTS (SELECT [ID] FROM [FMS_GL_MonthlyMovement]" & sWhere & ")" & vbNewLine
            sSQL &= "  UPDATE [FMS_GL_MonthlyMovement] SET [MTDMovementAmount] = ISNULL([MTDMovementAmount],0) + " & Num(.MTDMovementAmount) & ", [EOYMovementAmount] = ISNULL([EOYMovementAmount],0) + " & Num(.EOYMovementAmount)
            If bSetBudget Then sSQL &= ", [BudgetAmount] = " & Num(.BudgetAmount) & ", [RevisedAmount] = " & Num(.RevisedAmount)
            sSQL &= sWhere & vbNewLine
            sSQL &= " ELSE" & vbNewLine
            sSQL &= " " & GetSQL_Insert_GL_MonthlyMovement(typMovement, typConnection) & vbNewLine
            Return sSQL
        End With
    End Function

End Class
