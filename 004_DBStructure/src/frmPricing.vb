Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DevExpress.XtraEditors
Imports ManageParameters
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIAGrid
Imports DevExpress.XtraGrid.Columns
Imports System.ComponentModel
Imports LANTAVIA_DX_Controls

Partial Public Class frmPricing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Designer container for components that need disposal. It stays Nothing when the designer
    ''' adds none, so Dispose checks it before use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents PanelMain As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents lblPricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtPricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced


#Region "Declarations"

    Private _eMode As enumFormOpeningMode
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Created by the field initializer, which runs before the constructor body. An instance
    ''' therefore already exists when InitializeComponent runs.
    ''' </summary>
    Private _typPricing As New cls_Pricing
    Private _bIsLoading As Boolean
    Private _iColQty As Integer
    Private _iColFixedValue As Integer
    Private _iColValuePerUnit As Integer
    Private _iColToQty As Integer
    ''' <summary>
    ''' Unlike _typOrig_PricingHeader, this is created up front. Code that reads it never gets
    ''' Nothing, even before a record is loaded.
    ''' </summary>
    Private _typPricingHeader As New cls_PricingHeader
    ''' <summary>
    ''' Declared without New, so it is Nothing until assigned. Check for Nothing before comparing it
    ''' with _typPricingHeader.
    ''' </summary>
    Private _typOrig_PricingHeader As cls_PricingHeader
    Private _ePricingType As enumPricingType
    ''' <summary>
    ''' A Long defaults to 0 anyway; the explicit 0 only makes the starting value visible.
    ''' </summary>
    Private _lPricingCodeID As Long = 0
    ''' <summary>
    ''' A Date field starts at Date.MinValue (1 Jan 0001) until assigned. Comparisons against it
    ''' before a load see that value, not an empty date.
    ''' </summary>
    Private _dteOrgEffectiveDate As Date
    Private _dteOrgEndDate As Date
    Private _typDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' The review date's interval ID and interval value are declared as a pair. Both start at 0
    ''' until set.
    ''' </summary>
    Private _lReviewDate_IntervalID As Long
    Private _iReviewDate_IntervalValue As Integer
    ''' <summary>
    ''' The end date's interval ID and interval value are kept the same way as the review date pair.
    ''' </summary>
    Private _lEndDate_IntervalID As Long
    Private _iEndDate_IntervalValue As Integer
    ''' <summary>
    ''' These four pricing-code flags start as False, so every feature reads as absent until they
    ''' are set.
    ''' </summary>
    Private _bPricingCodeHasSubcontractorZone As Boolean = False
    Private _bPricingCodeHasProductAndUOM As Boolean = False
    Private _bPricingCodeHasTotalCubicRange As Boolean = False
    Private _bPricingCodeHasTotalItemRange As Boolean = False
    ''' <summary>
    ''' Field numbers start at 0, and 0 can also be a real index. A 0 here does not by itself show
    ''' that the value was never set.
    ''' </summary>
    Private _iProductFieldNum As Integer = 0
    Private _iUOMFieldNum As Integer = 0
    Private _ttpLastUpdated As New ToolTip
    ''' <summary>
    ''' This is the only flag that starts as True; the other Boolean state starts as False.
    ''' </summary>
    Private _bShowQtyToCol As Boolean = True

#End Region


#Region "Properties"

    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            _eMode = Value
        End Set
    End Property

    Public Property PricingType() As enumPricingType
        Get
            Return _ePricingType
        End Get
        Set(ByVal Value As enumPricingType)
            _ePricingType = Value
        End Set
    End Property

    Public Property PricingHeader() As cls_PricingHeader
        Get
            Return _typPricingHeader
        End Get
        Set(ByVal Value As cls_PricingHeader)
            _typPricingHeader = Value
        End Set
    End Property

#End Region


#Region "New"
    ''' <summary>
    ''' The function object and the connection are set before InitializeComponent. Keep that order
    ''' if anything run during control setup relies on them.
    ''' </summary>
    Public Sub New(ByVal chlHandler As Handler, ByVal cmlFunction As CommonFunctions, ByVal prmParamObject As clsManageParameters)

        'sets all gcm global variables. Also sets all parameter variables from Param Object
        gcmlFunction = cmlFunction
        ' chlHandler is dereferenced for DatabaseObject and MultiLingualObject here. Passing
        ' Nothing throws NullReferenceException before InitialiseConnectionVar is entered.
        _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParamObject)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only when disposing is True. On the finalizer path
        ' (False) other managed objects may already be finalized and must not be touched.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Always called, whatever the value of disposing, so the base form can release its own
        ' resources on both paths.
        MyBase.Dispose(disposing)
    End Sub

End Class
