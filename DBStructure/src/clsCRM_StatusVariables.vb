' Looks up the open and closed CRM status IDs from the CRM_STATUS parameter rows and keeps them in
' public fields. The constructor must run LoadData first, since GetStatus filters the view that
' LoadData stores. GetStatus picks a row by Numfield1 (1 for closed, 0 for any other status) and
' returns one chosen column as a string. Failures go to the connection's error handler instead of
' being thrown, so an ID that cannot be found stays 0.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsCRM_StatusVariables
    ''' <summary>
    ''' Shared by every GetStatus call, and each call rewrites its RowFilter, so the filter from the
    ''' last lookup stays on the view afterwards.
    ''' </summary>
    Dim dtvDataview As DataView = Nothing
    Public lStatusID_Open As Long = 0
    Public lStatusID_Closed As Long = 0

    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            LoadData(typConnection)
            ' Val turns the ID text into a number, so "12" gives 12, and an empty result from a
            ' failed or ambiguous lookup gives 0.
            lStatusID_Open = Val(GetStatus(eCRM_Status.Open, ReturnTypes.ID, typConnection))
            lStatusID_Closed = Val(GetStatus(eCRM_Status.Closed, ReturnTypes.ID, typConnection))
        Catch ex As Exception
            ' Errors are reported, not rethrown, so the object is still created with whichever IDs
            ' were set before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            dtvDataview = typConnection.prmParameters.GetParamDataView("CRM_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Function GetStatus(ByVal eStatus As eCRM_Status, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        Dim RtnValue As String = ""
        Try
            ' If LoadData failed, the view is Nothing, so this access throws, the handler is
            ' called and an empty string is returned.
            With dtvDataview
                Select Case eStatus
                    Case eCRM_Status.Closed
                        .RowFilter = " [Numfield1] = " & 1
                    Case Else
                        .RowFilter = " [Numfield1] = " & 0
                End Select

                ' Exactly one row must match, so no match or several matches leave the result
                ' empty.
                If .Count = 1 Then
                    ' A return type not listed below also leaves the result empty.
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            RtnValue = .Item(0)("Description").ToString
                        Case ReturnTypes.ID
                            RtnValue = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1
                            RtnValue = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2
                            RtnValue = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3
                            RtnValue = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4
                            RtnValue = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5
                            RtnValue = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            RtnValue = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            RtnValue = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            RtnValue = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            RtnValue = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            RtnValue = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            RtnValue = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2
                            RtnValue = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3
                            RtnValue = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4
                            RtnValue = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5
                            RtnValue = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RtnValue
    End Function
End Class
