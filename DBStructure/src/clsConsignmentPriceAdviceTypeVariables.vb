''' <summary>
''' Maps a consignment price advice type enum to fields of its row in the
''' "CONSIGNMENT_PRICE_ADVICE_TYPE" parameter list. The constructor loads the DataView, and GetValue
''' reads it. GetValue filters on NumField1 and returns the chosen column as text. It returns an
''' empty string when no single row matches or an error is handled.
''' </summary>
Public Class clsConsignmentPriceAdviceTypeVariables


    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' This view is shared across all instances. Each new instance reloads it, replacing the view
    ''' the others read, and a RowFilter set by one instance's GetValue is seen by all of them.
    ''' </summary>
    Private Shared dtvDataType As DataView = Nothing

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try

            _typConnection = typConnection
            LoadData()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData()

        Try

            dtvDataType = _typConnection.prmParameters.GetParamDataView("CONSIGNMENT_PRICE_ADVICE_TYPE", True, False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' This does not reload data, so it reads whatever view the most recent constructor loaded.
    ''' </summary>
    Public Function GetValue(eType As LANTAVIA.Enums.enumConsignmentPricingAdviceType, eReturnField As LANTAVIA.Enums.ReturnTypes) As String
        Dim strReturn As String = ""

        Try
            With dtvDataType
                ' Val yields the enum's numeric value, which is concatenated into the filter, so 3
                ' gives " [NumField1] = 3".
                .RowFilter = " [NumField1] = " & Val(eType)
                ' Zero matches and duplicate matches both leave strReturn empty.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.Description : strReturn = .Item(0)("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID : strReturn = .Item(0)("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1 : strReturn = .Item(0)("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2 : strReturn = .Item(0)("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3 : strReturn = .Item(0)("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4 : strReturn = .Item(0)("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5 : strReturn = .Item(0)("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField1 : strReturn = .Item(0)("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField2 : strReturn = .Item(0)("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField3 : strReturn = .Item(0)("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField4 : strReturn = .Item(0)("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField5 : strReturn = .Item(0)("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField1 : strReturn = .Item(0)("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField2 : strReturn = .Item(0)("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField3 : strReturn = .Item(0)("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField4 : strReturn = .Item(0)("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField5 : strReturn = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell an empty column value from a missed lookup, because both return "".
        Return strReturn
    End Function

End Class
