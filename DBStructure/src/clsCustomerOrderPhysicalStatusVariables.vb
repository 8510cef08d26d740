Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' The customer order physical statuses (parameter CUSTOMER_ORDER_PHYSICAL_STATUS; NumField1
''' holds the eCustOrdPhysicalStatus value), as clsSalesOrderPhysicalStatusVariables does for
''' sales orders. One shared DataView serves every caller, so each lookup sets its own RowFilter.
''' </summary>
Public Class clsCustomerOrderPhysicalStatusVariables

    Private Shared _dtvData As DataView = Nothing

    Sub New(ByVal typConnection As IConnectionVars)
        LoadData(typConnection)
    End Sub

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView("CUSTOMER_ORDER_PHYSICAL_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The requested field (ID, Description, NumField1..5, FlagField1..5, TextField1..5) of the
    ''' status with this ID, or "" when there is no such single status.
    ''' </summary>
    Public Shared Function GetStatus(ByVal lStatusID As Long, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        GetStatus = ""
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            _dtvData.RowFilter = " [ID] = " & lStatusID
            If _dtvData.Count = 1 Then
                Dim sColumn As String = ""
                Select Case eReturnField
                    Case ReturnTypes.ID : sColumn = "ID"
                    Case ReturnTypes.Description : sColumn = "Description"
                    Case ReturnTypes.NumField1 : sColumn = "NumField1"
                    Case ReturnTypes.NumField2 : sColumn = "NumField2"
                    Case ReturnTypes.NumField3 : sColumn = "NumField3"
                    Case ReturnTypes.NumField4 : sColumn = "NumField4"
                    Case ReturnTypes.NumField5 : sColumn = "NumField5"
                    Case ReturnTypes.FlagField1 : sColumn = "FlagField1"
                    Case ReturnTypes.FlagField2 : sColumn = "FlagField2"
                    Case ReturnTypes.FlagField3 : sColumn = "FlagField3"
                    Case ReturnTypes.FlagField4 : sColumn = "FlagField4"
                    Case ReturnTypes.FlagField5 : sColumn = "FlagField5"
                    Case ReturnTypes.TextField1 : sColumn = "TextField1"
                    Case ReturnTypes.TextField2 : sColumn = "TextField2"
                    Case ReturnTypes.TextField3 : sColumn = "TextField3"
                    Case ReturnTypes.TextField4 : sColumn = "TextField4"
                    Case ReturnTypes.TextField5 : sColumn = "TextField5"
                End Select
                If sColumn <> "" Then GetStatus = _dtvData.Item(0)(sColumn).ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The ID of the status whose NumField1 holds eStatus; 0 when there is none.
    ''' </summary>
    Public Shared Function GetStatusID(ByVal eStatus As eCustOrdPhysicalStatus, ByVal typConnection As IConnectionVars) As Long
        GetStatusID = 0
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            _dtvData.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvData.Count > 0 Then GetStatusID = CLng(_dtvData(0)("ID"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The eCustOrdPhysicalStatus value (NumField1) of the status with this ID; 0 when there is
    ''' none.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eCustOrdPhysicalStatus
        GetEnumValue = CType(0, eCustOrdPhysicalStatus)
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            If _dtvData Is Nothing Then Exit Function
            _dtvData.RowFilter = "ID = " & lStatusID
            If _dtvData.Count > 0 Then GetEnumValue = CType(CInt(Val(_dtvData.Item(0)("NumField1").ToString)), eCustOrdPhysicalStatus)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
