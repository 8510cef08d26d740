Public Class clsTaskPrevFollMonthVar
    Private Const PARAM_NAME As String = "TASKPREVFOLLMONTH"
    Shared _dtvData As DataView = Nothing
    Private Shared _lLastLanguageID As Long
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView(PARAM_NAME, True, False)
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetData(ByVal lID As Long, eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetData = ""
        Try
            If (_dtvData Is Nothing) Or (Not _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                LoadData(typConnection)
            End If
            With _dtvData
                .RowFilter = " [ID] = " & lID
                If .Count = 1 Then
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.Description
                            GetData = .Item(0)("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID
                            GetData = .Item(0)("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1
                            GetData = .Item(0)("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2
                            GetData = .Item(0)("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3
                            GetData = .Item(0)("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4
                            GetData = .Item(0)("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5
                            GetData = .Item(0)("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField1
                            GetData = .Item(0)("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField2
                            GetData = .Item(0)("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField3
                            GetData = .Item(0)("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField4
                            GetData = .Item(0)("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField5
                            GetData = .Item(0)("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField1
                            GetData = .Item(0)("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField2
                            GetData = .Item(0)("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField3
                            GetData = .Item(0)("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField4
                            GetData = .Item(0)("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField5
                            GetData = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetID(ByVal eValue As LANTAVIA.Enums.eTaskPrevFollMonth, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        GetID = 0
        Try
            If (_dtvData Is Nothing) Or (Not _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                LoadData(typConnection)
            End If
            _dtvData.RowFilter = "NumField1" & " = " & eValue
            If _dtvData.Count > 0 Then
                GetID = _dtvData.Item(0)("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetEnumValue(ByVal lValueID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.eTaskPrevFollMonth
        GetEnumValue = 0
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            If _dtvData Is Nothing Then Exit Function
            _dtvData.RowFilter = "ID" & " = " & lValueID
            If _dtvData.Count > 0 Then
                GetEnumValue = _dtvData.Item(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
