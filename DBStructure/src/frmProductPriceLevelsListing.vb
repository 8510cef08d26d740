' Lists the price levels of one product and unit of measure that apply at a given effective date,
' either as a full listing or as a pick list. A caller sets SystemType, ProductID, UOMID and
' EffectiveDate, and changing either lookup box or picking a list-price date calls
' CriteriaChanged. Generate_Where turns those criteria into the grid's filter. When a row is
' chosen, SelectRow stores that row's effective date and price for the caller to read back through
' EffectiveDate and Price.
Option Explicit On


Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Interfaces.clsMLP
Imports LANTAVIA.Interfaces.Constants
Imports AdvancedTextBox
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_Controls
Partial Public Class frmProductPriceLevelsListing
	Implements LANTAVIAGrid.iQueryGeneration

#Region " Private Vars "

    Private _eSystemType As e_SystemType
    Private _dteEffectiveDate As Date
    Private _decPrice As Decimal
    ''' <summary>
    ''' Stored before InitializeComponent, because every handler, lookup and date conversion in the
    ''' form goes through this connection.
    ''' </summary>
    Private _typConnection As IConnectionVars

#End Region

    Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New()
        _typConnection = typConnection

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Overrides Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            MyBase.Mode = Value
            ' Any mode other than Listing or ListBox keeps the existing Name and Text.
            Select Case Value
                Case LANTAVIA.Enums.enumFormOpeningMode.Listing
                    Me.Name = "frmProductPriceLevelsListing"
                    Me.Text = "Product Price Levels - Listing"
                Case LANTAVIA.Enums.enumFormOpeningMode.ListBox
                    Me.Name = "frmProductPriceLevelsListbox"
                    Me.Text = "Product Price Levels"
            End Select

        End Set
    End Property

#Region " Properties "

    Public Property SystemType() As e_SystemType

        Get
            Return _eSystemType
        End Get
        Set(ByVal Value As e_SystemType)
            _eSystemType = Value

            ' The product lookup's menu and first search value both come from the system type, so
            ' set SystemType before the user browses for a product.
            txtProduct.MenuName = WMS_CommonFunction.GetProduct_MenuName_Listbox(Value, _typConnection)
            txtProduct.SearchField1Value = WMS_CommonFunction.GetIMS_PrincipalID(Value, _typConnection)
        End Set

    End Property

    Public Property ProductID() As Long

        Get
            Return txtProduct.ID
        End Get
        Set(ByVal Value As Long)
            txtProduct.ID = Value
            ' Only a positive ID triggers initialisation and loading of the product's details;
            ' zero or a negative value is simply stored.
            If Value > 0 Then
                InitialiseTextBoxes()
                txtProduct.PopulateDetails(0)
            End If
        End Set

    End Property

    Public Property UOMID() As Long

        Get
            Return txtUOM.ID
        End Get
        Set(ByVal Value As Long)
            txtUOM.ID = Value
            ' Unlike ProductID, this setter reinitialises and reloads details for any value,
            ' including zero.
            InitialiseTextBoxes()
            txtUOM.PopulateDetails(0)
        End Set

    End Property

    Public Property EffectiveDate() As Date

        Get
            Return _dteEffectiveDate
        End Get
        Set(ByVal Value As Date)
            _dteEffectiveDate = Value
            ' Assigns the Date straight to Text through implicit conversion, whereas the browse
            ' button formats the date with FormatDate and the box's Tag.
            txtListPriceDate.Text = Value
        End Set

    End Property

    Public ReadOnly Property Price() As Decimal
        Get
            ' Remains zero until SelectRow reads a row with a positive ID.
            Return _decPrice
        End Get
    End Property

#End Region

#Region " Form Events "

    Private Sub frmProductPriceLevelsListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Initialise()

            ' The PriceIncGST column stays visible only when the client preference equals Yes; any
            ' other value hides it.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_PRICES_INCLUDING_GST", _typConnection) <> clsYesNoVar.Yes(_typConnection) Then

                clsCommonFunctions.HideColumn(dgListing, "PriceIncGST", _typConnection)

            End If

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Also called from the ProductID and UOMID setters, so each call reassigns the handlers and
    ''' creates a new clsProduct details object.
    ''' </summary>
    Private Sub InitialiseTextBoxes()

        Try
            txtProduct.CentralHandler = _typConnection.chlHandler
            txtProduct.DetailsObject = New clsProduct()
            txtUOM.CentralHandler = _typConnection.chlHandler

            ' Make the text box readonly.
            clsCommonFunctions.ChangeReadonlyTextbox(txtProduct, True, _typConnection)
            clsCommonFunctions.ChangeReadonlyTextbox(txtUOM, True, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Overrides Sub Initialise()

        Try

            InitialiseTextBoxes()

            Dim PrintObject As New clsPrintObject

            ' Registers this form, as the iQueryGeneration implementer, before MyBase.Initialise
            ' runs.
            QueryObject = Me
            CentralHandler = _typConnection.chlHandler
            Me.PrintObject = PrintObject

            MyBase.Initialise()

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region
#Region " Browse Button Events "

    Private Sub btnBrowseListPrice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseListPrice.Click

        Dim frmListing As frmProductListPriceDateListing

        Try
            ' Without a product the button does nothing, because list-price dates are per product.
            If txtProduct.ID > 0 Then
                frmListing = DirectCast(_typConnection.chlHandler.ApplicationObject.GetForm("mnuProductListPriceDate_Listbox"), frmProductListPriceDateListing)
                frmListing.ProductID = txtProduct.ID()
                ' The dialog always opens at the current date and time, not at the form's current
                ' _dteEffectiveDate.
                frmListing.EffectiveDate = Now
                frmListing.UOMID = UOMID
                ' The date box, the stored date and the criteria change only when the dialog
                ' returns OK.
                If frmListing.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    txtListPriceDate.Text = _typConnection.mlpProcessor.FormatDate(frmListing.EffectiveDate, txtListPriceDate.Tag)
                    _dteEffectiveDate = frmListing.EffectiveDate
                    CriteriaChanged()
                End If

            End If

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region
#Region " Textbox Events "

    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed

        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub txtUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUOM.ID_Changed

        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region
#Region " Grid Events "

    Public Overrides Sub SelectRow()
        Dim obj As DataView

        Try
            MyBase.SelectRow()

            ' ID is set by the base SelectRow, so values are read only when a real row was
            ' selected.
            If ID > 0 Then

                obj = DirectCast(dgListing.DataSource, DataView)
                If IsDBNull(obj.Item(dgListing.CurrentRowIndex)("EffectiveDate")) Then
                    ' Nothing gives Date its default value, 1/01/0001, so a row without a date
                    ' leaves EffectiveDate at that default.
                    _dteEffectiveDate = Nothing
                Else
                    _dteEffectiveDate = CDate(obj.Item(dgListing.CurrentRowIndex)("EffectiveDate"))
                End If
                ' The price is parsed from the text of the row's Price column.
                _decPrice = gcmlFunction.GetValue(obj.Item(dgListing.CurrentRowIndex)("Price").ToString, 6)
                obj = Nothing

            End If

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
#End Region
#Region " Query Generation "
    ''' <summary>
    ''' The function's own return value stays empty; the clause reaches the grid only through the
    ''' %GenerateWhere% SQL variable. For example, with product 15, UOM 3, levels dated 1 Jan and 1
    ''' Mar, and an effective date of 15 Feb, the subquery picks 1 Jan, so only the rows dated 1 Jan
    ''' are listed.
    ''' </summary>
    Public Function Generate_Where() As String Implements LANTAVIAGrid.iQueryGeneration.Generate_Where
        Generate_Where = ""
        Dim SqlString As String

        Try

            SqlString = ""

            ' With no product the variable is set to an empty string, which places no filter on
            ' the grid.
            If txtProduct.ID > 0 Then

                SqlString += " WHERE ProductID = " & txtProduct.ID
                ' The UOM is filtered even when its ID is zero, so rows match only a UOMID of 0.
                SqlString += " AND UOMID = " & txtUOM.ID

                SqlString += " AND EffectiveDate = ( "
                SqlString += "   SELECT TOP 1 EffectiveDate "
                SqlString += "   FROM [ProductPriceLevel] "
                SqlString += "   WHERE ProductID = " & txtProduct.ID
                SqlString += "     AND UOMID = " & txtUOM.ID
                ' The date is converted with Date2SQL to give the connector's literal form.
                SqlString += "     AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(_dteEffectiveDate)
                SqlString += "   ORDER BY EffectiveDate DESC ) "

            End If

            ' Set even after a failure partway through, because the catch sits below this line and
            ' only the SQL building above it can skip it.
            dgListing.SQLVariables("%GenerateWhere%") = SqlString

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
#End Region
End Class
