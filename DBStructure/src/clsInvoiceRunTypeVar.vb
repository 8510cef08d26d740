''' <summary>
''' Caches the INVOICE_RUN_TYPE parameter rows in a shared DataView and translates in both
''' directions between a row's ID and the eInvoiceRunType number held in its NumField1 column. Both
''' lookups load the view on first use.
''' </summary>
Public Class clsInvoiceRunTypeVar

    ''' <summary>
    ''' Shared by every caller and loaded once. Each lookup overwrites its RowFilter, so the filter
    ''' left by one call stays in place until the next.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("INVOICE_RUN_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetValue(ByVal eStatus As eInvoiceRunType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long

        Dim lResult As Long
        Try
            If _dtvView Is Nothing Then LoadData(typConnection:=typConnection)

            ' If loading failed, the view stays Nothing, and each call tries to load it again.
            If _dtvView Is Nothing Then Return 0

            ' For example, an enum value of 2 gives "NumField1 = 2", and the ID of the first
            ' matching row is returned, or 0 when nothing matches.
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then lResult = CLng(_dtvView.Item(0).Item("ID"))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lResult
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As eInvoiceRunType

        Dim eResult As eInvoiceRunType
        Try
            If _dtvView Is Nothing Then LoadData(typConnection:=typConnection)

            If _dtvView Is Nothing Then Return eInvoiceRunType.UNKNOWN

            _dtvView.RowFilter = "ID = " & lStatusID

            ' When no row has this ID, eResult keeps the enum's zero value rather than UNKNOWN.
            If _dtvView.Count > 0 Then eResult = CType(CInt(_dtvView.Item(0).Item("NumField1")), eInvoiceRunType)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eResult
    End Function

End Class
