' Looks up rows of the SUBCONTRACTOR_PAYMENT_STATUS parameter list by payment status and returns
' one chosen field as text. The list is kept in a Shared DataView, so every instance and caller
' reads one copy. The constructor loads it, and GetValue loads it on first use if it is still
' Nothing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsSubcontractorPaymentStatusVar
    ''' <summary>
    ''' Shared by all instances, and each New call replaces it with a freshly loaded view.
    ''' </summary>
    Private Shared dtvDataview As DataView = Nothing
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUBCONTRACTOR_PAYMENT_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Filters the shared view to rows whose Numfield1 equals the numeric value of eStatus. It
    ''' returns the requested column only when exactly one row matches. No match, several matches,
    ''' or a ReturnTypes value not handled below all return an empty string. The filter stays
    ''' applied to the shared view after the call, until the next lookup sets another.
    ''' </summary>
    Shared Function GetValue(eStatus As eSubcontractorPaymentStatus, eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        Dim sValue As String = ""

        Try
            If IsNothing(dtvDataview) Then LoadData(typConnection)
            With dtvDataview
                .RowFilter = " [Numfield1] = " & Val(eStatus)
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            sValue = .Item(0).Item("Description").ToString
                        Case ReturnTypes.ID
                            sValue = .Item(0).Item("ID").ToString
                        Case ReturnTypes.NumField1
                            sValue = .Item(0).Item("NumField1").ToString
                        Case ReturnTypes.NumField2
                            sValue = .Item(0).Item("NumField2").ToString
                        Case ReturnTypes.NumField3
                            sValue = .Item(0).Item("NumField3").ToString
                        Case ReturnTypes.NumField4
                            sValue = .Item(0).Item("NumField4").ToString
                        Case ReturnTypes.NumField5
                            sValue = .Item(0).Item("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            sValue = .Item(0).Item("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            sValue = .Item(0).Item("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            sValue = .Item(0).Item("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            sValue = .Item(0).Item("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            sValue = .Item(0).Item("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            sValue = .Item(0).Item("TextField1").ToString
                        Case ReturnTypes.TextField2
                            sValue = .Item(0).Item("TextField2").ToString
                        Case ReturnTypes.TextField3
                            sValue = .Item(0).Item("TextField3").ToString
                        Case ReturnTypes.TextField4
                            sValue = .Item(0).Item("TextField4").ToString
                        Case ReturnTypes.TextField5
                            sValue = .Item(0).Item("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sValue
    End Function

End Class
