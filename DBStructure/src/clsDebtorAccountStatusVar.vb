' Loads the DEBTOR_ACCOUNT_STATUS parameter rows into a DataView once, when the object is
' constructed, and then answers lookups by filtering that view on Numfield1 and returning one
' column as text. Failures in loading or lookup go to the connection's error handler instead of
' propagating.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsDebtorAccountStatusVar
    ''' <summary>
    ''' Stays Nothing if loading fails, so a later GetValue call raises inside its Try and returns
    ''' an empty string.
    ''' </summary>
    Private dtvDataview As DataView = Nothing

    Sub New(ByVal typConnection As IConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub    'constructor

    Private Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            dtvDataview = clsParamVar.GetParamDataView(typConnection, "DEBTOR_ACCOUNT_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub    'LoadData

    Public Function GetValue(ByVal eStatus As EnumDebtorAccountStatus,
                             ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        Dim strValue As String = ""

        Try
            With dtvDataview
                ' The filter stays on this shared view after each call, so every lookup sets it
                ' again before reading.
                .RowFilter = " [Numfield1] = " & Val(eStatus)
                ' An empty string is returned unless exactly one row matches; no match and
                ' duplicate matches give the same result.
                If .Count = 1 Then
                    ' The column is chosen by the enum member's name, so ReturnTypes names must
                    ' match column names in the view.
                    strValue = .Item(0)(eReturnField.ToString).ToString
                End If
            End With    'With DtvDataview
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strValue
    End Function    'GetValue

End Class    'clsDebtorAccountStatusVar
