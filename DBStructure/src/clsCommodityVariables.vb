''' <summary>
''' Looks up fields of a single commodity record by its ID in the "COMMODITY" parameter list. The
''' constructor loads the list once through the shared clsParamVar helper. GetCommodity then reloads
''' it on every call before filtering on ID, so each result reflects the list as the helper returns
''' it at that moment. The requested column comes back as text. An empty string stands for no single
''' match, an unsupported field type or a handled error.
''' </summary>
Public Class clsCommodityVariables
    ''' <summary>
    ''' LoadData replaces this view on every call, so the filter set in GetCommodity applies only to
    ''' the view fetched for that call.
    ''' </summary>
    Private dtvCommodityType As DataView = Nothing
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            LoadData()

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData()
        Try
            ' The other lookups go through prmParameters, but this list comes from the shared
            ' clsParamVar.GetParamDataView helper, which is given the connection explicitly.
            dtvCommodityType = clsParamVar.GetParamDataView(_typConnection, "COMMODITY", True, False)
        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function GetCommodity(lCommodityID As Long, eReturnField As LANTAVIA.Enums.ReturnTypes) As String
        Dim strReturn As String = ""
        Try
            ' Reloading here costs one fetch per lookup. If the reload fails, the handler reports
            ' it and the filter below runs on the previous view, or throws on Nothing and the
            ' method returns "".
            LoadData()
            With dtvCommodityType
                ' The ID is concatenated as a number, so 42 gives the filter " [ID] = 42".
                .RowFilter = " [ID] = " & lCommodityID
                ' Zero matches and several matches both leave the result as an empty string.
                If .Count = 1 Then
                    Select Case eReturnField
                        ' This list also exposes Code and NumField6 to NumField10, which the
                        ' charge-method lookup does not read.
                        Case LANTAVIA.Enums.ReturnTypes.Code : strReturn = .Item(0)("Code").ToString
                        Case LANTAVIA.Enums.ReturnTypes.Description : strReturn = .Item(0)("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID : strReturn = .Item(0)("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1 : strReturn = .Item(0)("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2 : strReturn = .Item(0)("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3 : strReturn = .Item(0)("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4 : strReturn = .Item(0)("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5 : strReturn = .Item(0)("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField6 : strReturn = .Item(0)("NumField6").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField7 : strReturn = .Item(0)("NumField7").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField8 : strReturn = .Item(0)("NumField8").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField9 : strReturn = .Item(0)("NumField9").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField10 : strReturn = .Item(0)("NumField10").ToString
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

        Return strReturn
    End Function

End Class
