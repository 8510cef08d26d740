Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid

''' <summary>
''' Shows one fixed message over non-empty cells whose field name ends in "ProvisionalCode".
''' </summary>
Public Class clsProductCostProvisionalTooltip
    Private _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Private _ttpTooltip As New ToolTip
    Private _bShowingTooltip As Boolean
    Private _sMessage As String = ""
    ''' <summary>
    ''' -1 matches no data row, since only row handles of zero or more reach this field.
    ''' </summary>
    Private _iLastRow As Integer = -1

#Region "Tooltip"
    Public Sub Initialise(grdGrid As XtraDBGrid, typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _grdXtraGrid = grdGrid
            AddHandler _grdXtraGrid.MouseMove, AddressOf _grdXtraGrid_MouseMove
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub _grdXtraGrid_MouseMove(sender As Object, e As MouseEventArgs)
        Dim grvMainView As XtraDBGridView
        Dim ghiTooltip As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo
        Dim bShowTooltip As Boolean
        Dim iX As Integer
        Dim iY As Integer
        Dim gciInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridCellInfo

        Try
            grvMainView = _grdXtraGrid.MainView
            ghiTooltip = grvMainView.CalcHitInfo(e.X, e.Y)

            'Set bShowToolTip to True if mouse is over a cell in a Provisional Code column
            If (_grdXtraGrid.DataSource IsNot Nothing AndAlso ghiTooltip.InRowCell) And
                    ghiTooltip.RowHandle >= 0 AndAlso ghiTooltip.RowHandle < _grdXtraGrid.Rows_Count AndAlso
                        ghiTooltip.Column.FieldName.EndsWith("ProvisionalCode") Then
                ' Row handles follow the grid's sort and filter order, so the handle is mapped
                ' back to the DataView row index before the field is read. A cell holding an empty
                ' string gets no tooltip.
                If CType(_grdXtraGrid.DataSource, DataView)(grvMainView.GetDataSourceRowIndex(ghiTooltip.RowHandle))(ghiTooltip.Column.FieldName).ToString <> "" Then
                    bShowTooltip = True
                End If
            End If

            'Hide the tooltip if we are not over a grid cell in a Provisional Code column but are still showing a tooltip or have just moved
            'on to another row in which case the grid scrolls and a tooltip may not be showing
            If (Not bShowTooltip Or _iLastRow <> ghiTooltip.RowHandle) Then
                If _bShowingTooltip Then
                    _ttpTooltip.Hide(_grdXtraGrid)
                    _bShowingTooltip = False
                    _iLastRow = -1
                End If
            End If

            'Show the tooltip if: 
            '   1) we are over a grid cell in a Provisional Code column and:
            '       a) are not showing a tooltip, or
            '       b) have just moved on to another row with a different RowHandle - in this case the grid scrolls and a tooltip may not be showing
            If bShowTooltip AndAlso (Not _bShowingTooltip Or _iLastRow <> ghiTooltip.RowHandle) Then
                ' The message is looked up once and cached. It is looked up again only while the
                ' result is empty.
                If _sMessage = "" Then _sMessage = _typConnection.chlHandler.GetMLMessage("clsProductCostProvisionalTooltip")
                gciInfo = grvMainView.GetViewInfo.GetGridCellInfo(ghiTooltip)
                If (ghiTooltip IsNot Nothing) Then
                    ' Places the tip 10 pixels in from the cell's left edge and on its bottom
                    ' edge, in grid coordinates. A cell at Y 40 with height 20 gives Y 59.
                    iX = gciInfo.Bounds.X + 10
                    iY = gciInfo.Bounds.Y + gciInfo.Bounds.Height - 1
                End If
                ' The tooltip closes itself after 10 seconds, but _bShowingTooltip stays True. It
                ' does not reappear until the pointer leaves the cell or moves to another row.
                _ttpTooltip.Show(_sMessage, _grdXtraGrid, New Point(iX, iY), 10000)
                _bShowingTooltip = True
                _iLastRow = ghiTooltip.RowHandle
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub HideAllTips()
        Try
            _ttpTooltip.Hide(_grdXtraGrid)
            _bShowingTooltip = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Shared Code"
    Public Shared Sub HideProvisionalFields(grdGrid As XtraDBGrid, typConnection As IConnectionVars)
        Dim grvMainView As XtraDBGridView

        Try
            grvMainView = grdGrid.MainView

            'First check that we have any columns to make invisible
            If grvMainView.Columns.Count = 0 Then
                Exit Sub
            End If

            'Make invisible columns with provisional fields
            For Each gcColumn As DevExpress.XtraGrid.Columns.GridColumn In grvMainView.Columns
                ' This is the same case-sensitive suffix the tooltip tests for.
                If gcColumn.FieldName.EndsWith("ProvisionalCode") Then
                    clsCommonFunctions.HideColumn(grdGrid, gcColumn.FieldName, typConnection)
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
