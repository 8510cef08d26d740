Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' The movement of a GL account at a location in one GL year ([FMS_GL_YearlyMovement]).
''' </summary>
Public Class clsGLYearlyMovement

    ''' <summary>
    ''' Adds the movement's YTD and end-of-year amounts to the year's row for its account and
    ''' location, or inserts the row.
    ''' </summary>
    Public Shared Function GetSQL_Save_YearlyMovement(ByVal typMovement As cls_FMS_GL_YearlyMovement, ByVal typConnection As IConnectionVars) As String
        With typMovement
            Dim sYTD As String = .YTDMovementAmount.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim sEOY As String = .EOYMovementAmount.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim sWhere As String = " WHERE [GLYearID] = " & .GLYearID & " AND [GLAccountID] = " & .GLAccountID & " AND [GLLocationID] = " & .GLLocationID
            Dim sSQL As String = " IF EXISTS (SELECT [ID] FROM [FMS_GL_YearlyMovement]" & sWhere & ")" & vbNewLine
            sSQL &= "  UPDATE [FMS_GL_YearlyMovement] SET [YTDMovementAmount] = ISNULL([YTDMovementAmount],0) + " & sYTD & ", [EOYMovementAmount] = ISNULL([EOYMovementAmount],0) + " & sEOY & sWhere & vbNewLine
            sSQL &= " ELSE" & vbNewLine
            sSQL &= "  INSERT INTO [FMS_GL_YearlyMovement] ([GLYearID], [GLAccountID], [GLLocationID], [CurrencyID], [YTDMovementAmount], [EOYMovementAmount]) VALUES (" &
                    .GLYearID & ", " & .GLAccountID & ", " & .GLLocationID & ", " & .CurrencyID & ", " & sYTD & ", " & sEOY & ")" & vbNewLine
            Return sSQL
        End With
    End Function

End Class
