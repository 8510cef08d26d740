''' <summary>
''' Maps eFCMRegisterStatus values to rows of the FCM_REGISTER_STATUS parameter list, matching the
''' enum's number against Numfield1.
''' </summary>
Public Class clsFCMRegisterStatusVar
    ''' <summary>
    ''' Holds the FCM_REGISTER_STATUS rows for this instance. It stays Nothing until LoadData
    ''' succeeds, and GetValue narrows it in place through RowFilter rather than working on a copy.
    ''' </summary>
    Private dtvDataview As DataView = Nothing

    ''' <summary>
    ''' The rows are loaded once, here, so an instance keeps what it read for its whole life. The
    ''' header lookup keeps a single shared instance and never reloads it.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Call LoadData(typConnection)
        Catch ex As Exception
            ' LoadData catches its own errors, so this handler only sees a failure in making the
            ' call itself.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Loaded once per instance. If this fails, dtvDataview stays Nothing, and every
            ' GetValue call then reports an error and returns an empty string.
            dtvDataview = typConnection.prmParameters.GetParamDataView("FCM_REGISTER_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns one column of the row whose Numfield1 equals the status's number, converted with
    ''' ToString, so a NULL column also comes back as an empty string. typConnection is used only to
    ''' report errors.
    ''' </summary>
    Public Function GetValue(ByVal eStatus As eFCMRegisterStatus, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With dtvDataview
                ' Each call replaces the filter on the shared view and leaves it set afterwards.
                ' Example: a status whose enum value is 3 gives the filter " [Numfield1] = 3".
                .RowFilter = " [Numfield1] = " & Val(eStatus)
                ' Zero or several matching rows return an empty string, as does a return type not
                ' listed below.
                If .Count = 1 Then
                    ' Each ReturnTypes member reads the column of the same name, so a new return
                    ' type needs its own Case here.
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.Code
                            strReturn = .Item(0).Item("Code").ToString
                        Case LANTAVIA.Enums.ReturnTypes.Description
                            strReturn = .Item(0).Item("Description").ToString
                        ' ID is the parameter row's own key. FCMRegisterHeader.StatusID holds this
                        ' value, which is why the register lookup asks for this field when it
                        ' filters by status.
                        Case LANTAVIA.Enums.ReturnTypes.ID
                            strReturn = .Item(0).Item("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1
                            strReturn = .Item(0).Item("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2
                            strReturn = .Item(0).Item("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3
                            strReturn = .Item(0).Item("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4
                            strReturn = .Item(0).Item("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5
                            strReturn = .Item(0).Item("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField1
                            strReturn = .Item(0).Item("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField2
                            strReturn = .Item(0).Item("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField3
                            strReturn = .Item(0).Item("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField4
                            strReturn = .Item(0).Item("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField5
                            strReturn = .Item(0).Item("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField1
                            strReturn = .Item(0).Item("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField2
                            strReturn = .Item(0).Item("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField3
                            strReturn = .Item(0).Item("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField4
                            strReturn = .Item(0).Item("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField5
                            strReturn = .Item(0).Item("TextField5").ToString

                    End Select
                End If
            End With
        Catch ex As Exception
            ' Each branch assigns strReturn only after its read succeeds, so a failure leaves it
            ' empty. A Nothing dtvDataview also ends here, because the With block dereferences it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Every miss gives an empty string, so a caller cannot tell a missing status apart from a
        ' blank column.
        Return strReturn
    End Function
End Class
