''' <summary>
''' Caches the BATCH_CARD_STATUS parameter rows in one shared DataView, loaded on first use. It
''' translates a status enum value, matched against NumField1, into a row's ID or another column
''' chosen by eField, and a row ID back into its enum value. Each call sets RowFilter on the shared
''' view, so every call replaces the filter left by the previous one.
''' </summary>
Public Class clsBatchCardStatusVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("BATCH_CARD_STATUS", True, False)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(eStatus As eBatchCardStatus, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional eField As LANTAVIA.Enums.ReturnTypes = LANTAVIA.Enums.ReturnTypes.ID) As String
        Dim strRet As String = ""
        Try
            ' If loading fails, the view stays Nothing and every later call tries the load again.
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            _dtvView.RowFilter = "NumField1 = " & eStatus
            ' The column read is the one named by eField's enum name, so those names must match
            ' column names in the parameter view.
            If _dtvView.Count > 0 Then strRet = _dtvView(0).Item(eField.ToString)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strRet
    End Function

    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As eBatchCardStatus
        Dim eRet As eBatchCardStatus
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' When the view could not be loaded, the result is status value 1. An ID with no
            ' matching row returns the enum's default of 0.
            If _dtvView Is Nothing Then Return CType(1, eBatchCardStatus)
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then eRet = _dtvView(0).Item("NumField1")
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

End Class
