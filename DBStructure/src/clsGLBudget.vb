Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' The yearly budget of a GL account at a location ([FMS_GL_Budget]: GLYearID, GLAccountID,
''' GLLocationID, BudgetAmount): the sum of the monthly budgets of that year's periods.
''' </summary>
Public Class clsGLBudget

    ''' <summary>
    ''' The year's total of the monthly budgets (FMS_GL_MonthlyMovement) of the account and location.
    ''' </summary>
    Private Shared Function GetSQL_YearBudget(ByVal typBudget As cls_FMS_GL_Budget) As String
        Return "(SELECT ISNULL(SUM(MM.[BudgetAmount]),0) FROM [FMS_GL_MonthlyMovement] MM INNER JOIN [FMS_GL_Calendar] CAL ON CAL.[ID] = MM.[GLPeriodID]" &
               " WHERE CAL.[YearID] = " & typBudget.GLYearID & " AND MM.[GLAccountID] = " & typBudget.GLAccountID & " AND MM.[GLLocationID] = " & typBudget.GLLocationID & ")"
    End Function

    Public Shared Function GetSQL_Insert_FMS_GL_Budget(ByVal typBudget As cls_FMS_GL_Budget, ByVal typConnection As IConnectionVars) As String
        With typBudget
            Return " INSERT INTO [FMS_GL_Budget] ([GLYearID], [GLAccountID], [GLLocationID], [BudgetAmount]) VALUES (" & .GLYearID & ", " & .GLAccountID & ", " & .GLLocationID & ", " & GetSQL_YearBudget(typBudget) & ") "
        End With
    End Function

    Public Shared Function GetSQL_Update_FMS_GL_Budget(ByVal typBudget As cls_FMS_GL_Budget, ByVal typConnection As IConnectionVars) As String
        With typBudget
            Return " UPDATE [FMS_GL_Budget] SET [BudgetAmount] = " & GetSQL_YearBudget(typBudget) & " WHERE [GLYearID] = " & .GLYearID & " AND [GLAccountID] = " & .GLAccountID & " AND [GLLocationID] = " & .GLLocationID & " "
        End With
    End Function

End Class
