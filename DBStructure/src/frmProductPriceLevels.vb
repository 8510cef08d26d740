' Declares the controls and private state of a form, derived from LANTAVIA_DX_Form, that holds
' arrays of cls_PriceLevel and cls_Rounding along with a connection, default-value objects and
' flags. Other parts of this partial class share these fields, since nothing here fills them. On
' disposal the form releases its designer component container and then lets the base form clean
' up.
Imports LANTAVIA.Entities
Imports AdvancedSearch
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_Controls

Partial Public Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so handlers elsewhere in this partial class can attach through Handles
    ''' clauses. Each field stays Nothing until a control is created and assigned to it.
    ''' </summary>
    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkSelectAll As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkUnselectAll As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents dtpEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtProductGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblProdGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseProdGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExport As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPrint As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents frmProgress As AdvancedTextBox.frmProgressBar
    Friend WithEvents btnListProducts As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents picHandPointer As LANTAVIA_DX_Controls.LANTAVIA_DX_Picturebox
    Friend WithEvents tmrHandPointer As System.Windows.Forms.Timer
    Friend WithEvents cmbRoundToNoOfDecimal As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents lblRoundResult As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents grbMethod As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents btnPreviewResult As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtAmount As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents rdoSetAmountTo As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoDecreaseBy As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton

    ''' <summary>
    ''' Declared without bounds, so it is Nothing until an array is assigned.
    ''' </summary>
    Private _typPriceLevel() As cls_PriceLevel
    Private _bMovement As Boolean
    Private _iPrintObject As iPrintInterface
    Private _bUseProductStyles As Boolean
    Private _typDefaultValueVar As clsDefaultValueVar
    Private _typDefaultInventoryPricing As clsDefaultValueVar
    Private _typRounding() As cls_Rounding
    ''' <summary>
    ''' Held through the IConnectionVars interface, so any type that implements it can be stored
    ''' here.
    ''' </summary>
    Private _typConnection As IConnectionVars
    Private _typRoundingDirectionVar As clsRoundingDirectionVariables
    Private _bExitOnUpdate As Boolean
    Private _eMode As enumFormOpeningMode
    Private _bPriceSalesAndAltSalesUOMsOnly As Boolean

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on explicit disposal (disposing is True), because during
        ' finalization other managed objects may already be gone. The Nothing check covers a form
        ' whose container was never created.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs in every case, so LANTAVIA_DX_Form can release its own resources.
        MyBase.Dispose(disposing)
    End Sub
End Class
