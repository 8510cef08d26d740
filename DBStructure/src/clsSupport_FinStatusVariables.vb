' Resolves the support financial statuses, stored as parameter rows fetched under
' "SUPPORT_FIN_STATUS", to their row IDs and other fields. LoadData fetches those rows once into a
' shared DataView and caches the ID of each status in the shared lStatusID_* fields; the
' constructor only calls LoadData. GetStatus and GetStatusEnum both filter that same view, by
' NumField1 or by ID. LoadData must therefore have run first, and the view's RowFilter is shared
' state that each call overwrites.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsSupport_FinStatusVariables

    Public Sub New(typConnection As IConnectionVars)
        Try
            LoadData(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each field stays 0 until LoadData runs. It is also 0 when no single parameter row matches
    ''' its status, because GetStatus then returns an empty string and Val of that is 0.
    ''' </summary>
    Public Shared lStatusID_Cancelled As Long = 0
    Public Shared lStatusID_Entered As Long = 0
    Public Shared lStatusID_Support As Long = 0
    Public Shared lStatusID_Priced As Long = 0
    Public Shared lStatusID_ReadyToInvoice As Long = 0
    Public Shared lStatusID_InvoicedCompleted As Long = 0

    ''' <summary>
    ''' Loaded once and shared by all instances and Shared calls; Nothing means the rows have not
    ''' been loaded yet.
    ''' </summary>
    Private Shared dtvDataview As DataView

    ''' <summary>
    ''' Loads only while the view is Nothing, so later calls and later instances reuse the first
    ''' load, and parameter rows changed afterwards are not seen.
    ''' </summary>
    Public Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        'sets up variables for the different statuses.
        Try
            If dtvDataview Is Nothing Then
                dtvDataview = typConnection.prmParameters.GetParamDataView("SUPPORT_FIN_STATUS", True, False)

                ' Each ID text goes through Val and then CLng, so "17" gives 17 and "" gives 0.
                lStatusID_Cancelled = CLng(Val(GetStatus(eSupportFinancialStatus.Cancelled, ReturnTypes.ID, typConnection)))
                lStatusID_Entered = CLng(Val(GetStatus(eSupportFinancialStatus.Entered, ReturnTypes.ID, typConnection)))
                lStatusID_Support = CLng(Val(GetStatus(eSupportFinancialStatus.OnSupport, ReturnTypes.ID, typConnection)))
                lStatusID_Priced = CLng(Val(GetStatus(eSupportFinancialStatus.Priced, ReturnTypes.ID, typConnection)))
                lStatusID_ReadyToInvoice = CLng(Val(GetStatus(eSupportFinancialStatus.ReadyToInvoice, ReturnTypes.ID, typConnection)))
                lStatusID_InvoicedCompleted = CLng(Val(GetStatus(eSupportFinancialStatus.Completed, ReturnTypes.ID, typConnection)))

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Filters the view to the row whose NumField1 equals the status's enum value and returns the
    ''' requested field as text. Any status not listed, Entered included, filters on Entered. The
    ''' result is empty unless exactly one row matches, so a missing or duplicated status yields "".
    ''' The filter stays applied after the call.
    ''' </summary>
    Public Shared Function GetStatus(ByVal eStatus As eSupportFinancialStatus, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        Dim sResult As String = ""

        Try
            With dtvDataview
                Select Case eStatus
                    Case eSupportFinancialStatus.Cancelled
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Cancelled
                    Case eSupportFinancialStatus.OnSupport
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.OnSupport
                    Case eSupportFinancialStatus.Priced
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Priced
                    Case eSupportFinancialStatus.ReadyToInvoice
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.ReadyToInvoice
                    Case eSupportFinancialStatus.Completed
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Completed
                    Case Else
                        .RowFilter = " [Numfield1] = " & eSupportFinancialStatus.Entered
                End Select

                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            sResult = .Item(0).Item("Description").ToString
                        Case ReturnTypes.ID
                            sResult = .Item(0).Item("ID").ToString
                        Case ReturnTypes.NumField1
                            sResult = .Item(0).Item("NumField1").ToString
                        Case ReturnTypes.NumField2
                            sResult = .Item(0).Item("NumField2").ToString
                        Case ReturnTypes.NumField3
                            sResult = .Item(0).Item("NumField3").ToString
                        Case ReturnTypes.NumField4
                            sResult = .Item(0).Item("NumField4").ToString
                        Case ReturnTypes.NumField5
                            sResult = .Item(0).Item("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            sResult = .Item(0).Item("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            sResult = .Item(0).Item("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            sResult = .Item(0).Item("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            sResult = .Item(0).Item("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            sResult = .Item(0).Item("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            sResult = .Item(0).Item("TextField1").ToString
                        Case ReturnTypes.TextField2
                            sResult = .Item(0).Item("TextField2").ToString
                        Case ReturnTypes.TextField3
                            sResult = .Item(0).Item("TextField3").ToString
                        Case ReturnTypes.TextField4
                            sResult = .Item(0).Item("TextField4").ToString
                        Case ReturnTypes.TextField5
                            sResult = .Item(0).Item("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Maps a status row ID back to its enum by reading NumField1 of the matching row, then clears
    ''' the filter. With no matching row, the function's implicit return value is the enum's
    ''' default, 0.
    ''' </summary>
    Public Shared Function GetStatusEnum(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eSupportFinancialStatus

        Try
            dtvDataview.RowFilter = "ID = " & lStatusID
            If dtvDataview.Count > 0 Then
                GetStatusEnum = CType(dtvDataview(0).Item("Numfield1"), eSupportFinancialStatus)
            End If
            dtvDataview.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
End Class
