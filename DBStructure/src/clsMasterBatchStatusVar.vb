''' <summary>
''' Keeps one shared view of the MASTER_BATCH_STATUS parameter rows and translates between
''' eMasterBatchStatus values, stored in NumField1, and a row's ID or another column. Either lookup
''' loads the view on first use, then sets a new RowFilter before reading the first matching row.
''' </summary>
Public Class clsMasterBatchStatusVar

    ''' <summary>
    ''' Shared by all callers; it stays Nothing after a failed load, so the next lookup tries
    ''' loading again.
    ''' </summary>
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("MASTER_BATCH_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Function GetValue(ByVal eStatus As eMasterBatchStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eField As LANTAVIA.Enums.ReturnTypes = LANTAVIA.Enums.ReturnTypes.Description) As String
        Dim sRetVal As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            ' The column is named by eField's enum name (Description by default); no matching row
            ' leaves an empty string.
            If _dtvView.Count > 0 Then sRetVal = CStr(_dtvView(0)(eField.ToString))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRetVal
    End Function
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As eMasterBatchStatus
        Dim eStatus As eMasterBatchStatus
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' With no matching ID, eStatus keeps the enum's zero default rather than Ready.
            If _dtvView Is Nothing Then Return eMasterBatchStatus.Ready
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then eStatus = CType(CInt(_dtvView(0)("NumField1")), eMasterBatchStatus)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eStatus
    End Function
End Class
