' Clears and refills a warehouse row in grdWarehouses after its code cell is edited. The row's
' WarehouseID and WarehouseDesc are reset first. If the typed code is not blank,
' LoadWarehouseDetails runs the shared _txtBrowseBox lookup. When that lookup yields a positive
' ID, the row's ID, code and description are overwritten with the result.
Imports DBStructure
Partial Public Class frmUser
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

#Region "Private Constant/Variable Declarations"
#End Region


#Region "Warehouse Logic             &      LoadWarehouseDetails"
    Private Sub WarehouseCode_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim sTemp As String = ""
            sTemp = grdWarehouses.Item(grdWarehouses.CurrentCell).ToString


            With DirectCast(grdWarehouses.DataSource, DataView)
                ' The ID and description are cleared before the lookup because
                ' LoadWarehouseDetails writes only on success, so a code that finds nothing leaves
                ' the row with ID 0 and an empty description instead of the previous warehouse.
                .Item(grdWarehouses.CurrentRowIndex)("WarehouseID") = 0
                .Item(grdWarehouses.CurrentRowIndex)("WarehouseDesc") = ""
                grdWarehouses.RefreshDataSource()
                ' A blank code ends here, with the row cleared and no lookup.
                If sTemp.Trim = "" Then Exit Sub
                Me.LoadWarehouseDetails(False)
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    Private Sub LoadWarehouseDetails(ByVal bAlwaysBrowse As Boolean)
        Try

            Dim sTemp As String = ""
            sTemp = grdWarehouses.Item(grdWarehouses.CurrentCell).ToString
            ' The browse box is reconfigured on every call, with the cell text, menu name and a
            ' new clsWarehouse details object, before LookupCode runs.
            _txtBrowseBox.Text = sTemp
            _txtBrowseBox.CentralHandler = gchlHandler ' 09 12 16
            _txtBrowseBox.MenuName = "mnuWarehouse_Listbox" ' 09 12 16
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.DetailsObject = New clsWarehouse()
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            ' An ID above zero is the only success test; zero or less leaves the row untouched.
            If _txtBrowseBox.ID > 0 Then
                With DirectCast(grdWarehouses.DataSource, DataView)
                    .Item(grdWarehouses.CurrentRowIndex)("WarehouseID") = _txtBrowseBox.ID
                    ' The code is replaced by the one the lookup returned, not the text typed into
                    ' the cell.
                    .Item(grdWarehouses.CurrentRowIndex)("WarehouseCode") = _txtBrowseBox.Code
                    .Item(grdWarehouses.CurrentRowIndex)("WarehouseDesc") = _txtBrowseBox.Description
                End With
                grdWarehouses.RefreshDataSource()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region


End Class
