' Dialog that collects the customer, effective date and commodity-rate option for a customer rate
' printout. The caller constructs it with a connection, may preset values through the properties,
' shows it, and afterwards reads Print to learn whether the user confirmed. The other properties
' read straight from the controls. Load wires the customer lookup box to the connection's handler
' and to a clsDebtor details object, so the customer lookup depends on Load having run.
Imports LANTAVIA.Interfaces
Public Class frmCustomerRatePrinting
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Private _bPrint As Boolean = False
    Private _typConnection As IConnectionVars

#Region "Constructors - Destructors"
    ''' <summary>
    ''' The connection is stored before InitializeComponent, and the control-backed properties
    ''' become usable once that call has created the controls.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        _typConnection = typConnection

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
#End Region

#Region "Properties"
    Public Property CustomerID() As Long
        Get
            Return txtCustomer.ID
        End Get
        Set(ByVal lCustomerID As Long)
            txtCustomer.ID = lCustomerID
        End Set
    End Property
    Public Property EffectiveDate() As Date
        Get
            Return dtePriceListDate.Value
        End Get
        Set(ByVal dteDate As Date)
            dtePriceListDate.Value = dteDate
        End Set
    End Property
    Public Property IncludesCommodityRates() As Boolean
        Get
            Return chkInclCommodityRates.Checked
        End Get
        Set(ByVal bValue As Boolean)
            chkInclCommodityRates.Checked = bValue
        End Set
    End Property
    ''' <summary>
    ''' Print starts False and becomes True only when btnPrint passes validation, so closing through
    ''' btnExit or the window leaves it as it was.
    ''' </summary>
    Public Property Print() As Boolean
        Get
            Return _bPrint
        End Get
        Set(ByVal bValue As Boolean)
            _bPrint = bValue
        End Set
    End Property

#End Region

#Region "Events"
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click

        Try
            ' The customer box must hold a value. The text of lblCustomer is passed along with the
            ' connection, and the form closes only when validation succeeds.
            If clsCommonFunctions.ValidateAdvText(txtCustomer, lblCustomer.Text, LANTAVIA.Enums.EValAdvText.ValAdvText_NotNull, _typConnection, False) Then
                _bPrint = True
                Me.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub btnCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCustomer.Click


        Try
            ' LookupCode relies on the handler and details object that InitialiseTextbox sets
            ' during Load.
            txtCustomer.LookupCode(True)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click

        Try
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmCustomerRatePrinting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The test button is shown only to users that the handler's security object reports as
            ' super users.
            btnTestRateCard.Visible = _typConnection.chlHandler.SecurityObject.IsSuperUser

            InitialiseTextbox()


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "HelperRoutines"

    Private Sub InitialiseTextbox()
        Try
            ' Any textboxes used for searches need to have this information.
            ' /////////////////
            ' Common to all.....
            txtCustomer.CentralHandler = _typConnection.chlHandler
            ' Unique to use.....
            txtCustomer.DetailsObject = New clsDebtor
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
End Class
