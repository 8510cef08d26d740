' Switches the promotion price form's discount options whenever one of its radio buttons changes
' state. Each handler responds to CheckedChanged in one of three ways: it shows or hides unit
' labels, makes one of two textboxes editable, or swaps grid columns and the products group
' caption. All handlers share _typConnection, which supplies the error handler and the
' multilingual messages, and the rdoAnyProducts handler also reads _eMode. Any exception goes to
' Err_Handler as a critical message under the handler's own name rather than escaping the event.
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.InterfacesWin

Partial Public Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
    Implements IDocumentID

    ''' <summary>
    ''' These controls are declared WithEvents so that the Handles clauses below can attach the
    ''' CheckedChanged handlers to them.
    ''' </summary>
    Friend WithEvents lblSupplyAltAmount As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblSupplyAltPerc As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtDiscountPer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents rdoDiscountPerUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoPricePerUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoSupplyAltPercentage As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoAnyProducts As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents lblPercentage As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents rdoPercentage As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoAmount As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton


#Region "Controls Events"

    Private Sub rdoSupplyAltPercentage_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSupplyAltPercentage.CheckedChanged
        Try
            ' The handler acts only when this button becomes checked, so unchecking it leaves the
            ' two labels as they were.
            If rdoSupplyAltPercentage.Checked Then
                lblSupplyAltAmount.Visible = False
                lblSupplyAltPerc.Visible = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub rdoPricePerUOM_CheckedChanged(sender As Object, e As EventArgs) Handles rdoPricePerUOM.CheckedChanged
        Try
            If rdoPricePerUOM.Checked Then

                ' These two calls keep exactly one of txtSupplyAltPrice and txtDiscountPer
                ' editable, so the user enters either a price or a discount, not both.
                clsCommonFunctions.ChangeReadonlyTextbox(txtSupplyAltPrice, False, _typConnection)
                clsCommonFunctions.ChangeReadonlyTextbox(txtDiscountPer, True, _typConnection)

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub rdoDiscountPerUOM_CheckedChanged(sender As Object, e As EventArgs) Handles rdoDiscountPerUOM.CheckedChanged
        Try
            If rdoDiscountPerUOM.Checked Then

                ' This mirrors the price handler: the discount textbox becomes editable and the
                ' price textbox becomes read-only.
                clsCommonFunctions.ChangeReadonlyTextbox(txtDiscountPer, False, _typConnection)
                clsCommonFunctions.ChangeReadonlyTextbox(txtSupplyAltPrice, True, _typConnection)

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoAnyProducts_CheckedChanged(sender As Object, e As EventArgs) Handles rdoAnyProducts.CheckedChanged
        Try
            ' Unlike the other handlers, this one also reacts to unchecking, so after each change
            ' the grid shows either Multiplier (any products) or Quantity (all products) with the
            ' matching caption, never both columns.
            If rdoAnyProducts.Checked Then

                clsCommonFunctions.MakeColumnVisible(gdvProducts, "Multiplier", _typConnection, 0)
                clsCommonFunctions.HideColumn(gdvProducts, "Quantity", _typConnection)
                grpProducts.Text = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_AnyProducts")
            Else
                clsCommonFunctions.HideColumn(gdvProducts, "Multiplier", _typConnection)
                clsCommonFunctions.MakeColumnVisible(gdvProducts, "Quantity", _typConnection, 0)
                grpProducts.Text = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_AllProducts")
            End If

            ' In view mode the textbox's read-only state is left untouched. Otherwise txtSalesQty
            ' is editable only while rdoAnyProducts is checked: checked passes False as the
            ' read-only flag, and unchecked passes True.
            If _eMode <> LANTAVIA.Enums.enumFormOpeningMode.view Then
                clsCommonFunctions.ChangeReadonlyTextbox(txtSalesQty, Not rdoAnyProducts.Checked, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoAmount_CheckedChanged(sender As Object, e As EventArgs) Handles rdoAmount.CheckedChanged
        Try
            ' The dollar label replaces the percentage label so that the entered value reads as an
            ' amount rather than a percentage.
            If rdoAmount.Checked Then
                lblDollar.Visible = True
                lblPercentage.Visible = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoPercentage_CheckedChanged(sender As Object, e As EventArgs) Handles rdoPercentage.CheckedChanged
        Try
            If rdoPercentage.Checked Then
                lblDollar.Visible = False
                lblPercentage.Visible = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

End Class
