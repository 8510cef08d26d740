''' <summary>
''' Looks up consignment financial status settings from the CONSIGN_FIN_STATUS parameter list and
''' returns one chosen field of a status as text. LoadData caches that list in a shared DataView. It
''' reloads the list only when no view exists yet or the current language has changed since the last
''' load. GetValue calls LoadData first and then filters the same shared view, so its RowFilter
''' stays set between calls.
''' </summary>
Public Class clsConsignmentFinancialStatusVar

    ''' <summary>
    ''' Shared by all callers; each GetValue call overwrites its RowFilter before reading.
    ''' </summary>
    Shared dtvDataview As DataView
    ''' <summary>
    ''' Language the cached view was loaded for, compared on every LoadData call.
    ''' </summary>
    Shared lLastLanguageID As Long

    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try


            ' Reloads when no view exists or the language differs. For example, after a switch of
            ' language the next call rebuilds the view, so descriptions come back in the new
            ' language.
            If dtvDataview Is Nothing Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("CONSIGN_FIN_STATUS", True, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overloads Shared Function GetValue(ByVal eStatus As eConsignFinStatus, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim returnString As String = ""

        Try
            LoadData(typConnection)

            With dtvDataview
                ' Keeps only the rows whose NumField1 matches the status passed in.
                .RowFilter = " [Numfield1] = " & Val(eStatus)

                ' Zero matches, more than one match, or a return type not listed below all leave
                ' the result as an empty string. An empty string is also returned after an error.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.description
                            returnString = .Item(0).Item("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID
                            returnString = .Item(0).Item("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.numfield1
                            returnString = .Item(0).Item("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.numfield2
                            returnString = .Item(0).Item("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.numfield3
                            returnString = .Item(0).Item("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.numfield4
                            returnString = .Item(0).Item("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.numfield5
                            returnString = .Item(0).Item("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.flagfield1
                            returnString = .Item(0).Item("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.flagfield2
                            returnString = .Item(0).Item("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.flagfield3
                            returnString = .Item(0).Item("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.flagfield4
                            returnString = .Item(0).Item("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.flagfield5
                            returnString = .Item(0).Item("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.textfield1
                            returnString = .Item(0).Item("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.textfield2
                            returnString = .Item(0).Item("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.textfield3
                            returnString = .Item(0).Item("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.textfield4
                            returnString = .Item(0).Item("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.textfield5
                            returnString = .Item(0).Item("TextField5").ToString
                    End Select
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return returnString
    End Function

End Class
