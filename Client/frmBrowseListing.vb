' Reads and shows the rows for one browse name, then reports the picked row. The constructor
' builds the dialog and its grid around the key it is given into Queries. The lookup must fill
' SearchConditions and SearchField1Value before the form loads, because Load calls Initialise.
' Initialise fills the grid through the shared gtypConnection connector. ChooseRow then copies the
' focused row into ID and Code before the modal dialog closes with OK. When a query fails, the
' error goes to gchlHandler and the grid stays empty.
Imports LANTAVIA.Enums

''' <summary>
''' The listing behind the lookup boxes' browse names whose own listing screens this program does
''' not hold (GetForm): the rows of the table the name stands for, with ID, Code and Description,
''' on the project's grid, narrowed by the SearchConditions and SearchField values that the lookup
''' hands it. OK (or a double click) hands back the chosen row's ID and Code.
''' </summary>
Public Class frmBrowseListing
    Inherits Form

    ''' <summary>
    ''' The keys ignore case, so a condition stored as "productid" still answers the "ProductID"
    ''' lookup in Initialise.
    ''' </summary>
    Public Property SearchConditions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Property SearchField1Value As String = ""
    Public Property SearchField2Value As String = ""
    ''' <summary>
    ''' ID and Code change only in ChooseRow, so a cancelled dialog leaves them at 0 and "".
    ''' </summary>
    Public Property ID As Long
    Public Property Code As String = ""

    ''' <summary>
    ''' This is the key into Queries, fixed at construction; Initialise looks up its SQL with it.
    ''' </summary>
    Private ReadOnly _sMenuName As String
    ''' <summary>
    ''' The grid is created with the form and the property is read-only, so callers can configure
    ''' this instance but not replace it.
    ''' </summary>
    Public ReadOnly Property dgListing As New LANTAVIAGrid.XtraDBGrid With {.Dock = DockStyle.Fill, .Name = "grdListing"}

    ''' <summary>
    ''' The query of each browse name: ID, Code and Description of its table. @SearchField1 is the
    ''' lookup's SearchField1Value and @ProductID its ProductID search condition.
    ''' </summary>
    Public Shared ReadOnly Property Queries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"mnudebtor_listbox", "SELECT [ID], [DebtorNo] AS [Code], [DebtorName] AS [Description] FROM [Debtor] WHERE [Active] = 1"},
        {"mnuIMS_Product_Listbox", "SELECT [ID], [Code], [LongDescription] AS [Description] FROM [Product] WHERE [Active] = 1 AND (@SearchField1 = '' OR [PrincipalID] = @SearchField1)"},
        {"mnuWarehouse_Listbox", "SELECT [ID], [Code], [Description] FROM [WMS_Warehouse] WHERE [Active] = 1"},
        {"mnuProductUOM_Listbox", "SELECT [Param].[ID], [Param].[Code], [Param].[Description] FROM [ProdAltUOM] INNER JOIN [Param] ON [Param].[ID] = [ProdAltUOM].[UOMID] WHERE [ProdAltUOM].[ProductID] = @ProductID"},
        {"mnuProductGroupUOM_Listbox", "SELECT DISTINCT [Param].[ID], [Param].[Code], [Param].[Description] FROM [ProdAltUOM] INNER JOIN [Product] ON [Product].[ID] = [ProdAltUOM].[ProductID] INNER JOIN [Param] ON [Param].[ID] = [ProdAltUOM].[UOMID] WHERE [Product].[ProductGroupID] = @SearchField1"},
        {"mnuIMS_ProductStyle_Listbox", "SELECT [ID], [Code], [Description] FROM [ProductStyle] WHERE [Active] = 1"},
        {"mnuProductStyleUOM_Listbox", "SELECT DISTINCT [Param].[ID], [Param].[Code], [Param].[Description] FROM [ProdAltUOM] INNER JOIN [Product] ON [Product].[ID] = [ProdAltUOM].[ProductID] INNER JOIN [Param] ON [Param].[ID] = [ProdAltUOM].[UOMID] WHERE [Product].[ProductStyleID] = @SearchField1"},
        {"mnuPromotionPricing_Listbox", "SELECT [ID], [Code], [Description] FROM [PromotionPrice]"},
        {"mnuCreditor_Listbox", "SELECT [ID], [Code], [Name] AS [Description] FROM [Creditor]"},
        {"mnuCreditorAdjustment_Listbox", "SELECT [ID], [InvoiceNo] AS [Code], [Reference] AS [Description] FROM [FMS_CreditorInvoice] WHERE [AdjustNoteFlag] = " & CInt(eCreditorInvoiceRecType.Adjustment)},
        {"mnubranch_listbox", "SELECT [ID], [Code], [Name] AS [Description] FROM [Branch]"},
        {"mnudepot_listbox", "SELECT [ID], [Code], [Name] AS [Description] FROM [TMS_Depot] WHERE [Active] = 1"},
        {"mnudriver_listbox", "SELECT [ID], [EmployeeNo] AS [Code], [Name] AS [Description] FROM [TMS_Driver] WHERE [Active] = 1"},
        {"mnudeliveryrun_Listbox", "SELECT [ID], [Code], [Description] FROM [DeliveryRun] WHERE [Active] = 1"},
        {"mnuworkcentre_listbox", "SELECT [ID], [Code], [Description] FROM [MFG_WorkCentre]"}}

    Public Sub New(ByVal sMenuName As String)
        _sMenuName = sMenuName
        Name = "frmBrowseListing"
        ' Strips a leading "mnu" and a trailing "_listbox" in any case, then turns underscores
        ' into spaces: "mnuIMS_Product_Listbox" becomes "IMS Product".
        Text = System.Text.RegularExpressions.Regex.Replace(sMenuName, "^mnu|_listbox$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace("_", " ")
        ' Upper-cases only the first letter: "debtor" becomes "Debtor", and the rest keeps its
        ' case.
        Text = Text.Substring(0, 1).ToUpper & Text.Substring(1)
        ClientSize = New Size(420, 360)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        Dim btnOK As New Button With {.Text = "OK", .Name = "btnOK"}
        ' Cancel carries DialogResult.Cancel, so it closes the dialog by itself. OK has none, so
        ' it closes only if ChooseRow finds a focused row.
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        ' The panel flows right to left, so Cancel, added first, sits at the far right with OK to
        ' its left.
        pnlButtons.Controls.AddRange(New Control() {btnCancel, btnOK})
        dgListing.MainView = New LANTAVIAGrid.XtraDBGridView
        dgListing.ReadOnly = True
        dgListing.SelectFullRow = True
        ' ID gets width 0, which GridColumn turns into a hidden column; it stays in the grid so
        ' ChooseRow can still read it.
        dgListing.GridColumnInfo = {GridColumn("ID", "ID", 0), GridColumn("Code", "Code", 120), GridColumn("Description", "Description", 260)}
        Controls.Add(dgListing)
        ' The bottom panel is added after the fill-docked grid, so it is laid out first and the
        ' grid fills only the space above the buttons.
        Controls.Add(pnlButtons)
        AcceptButton = btnOK
        CancelButton = btnCancel
        AddHandler btnOK.Click, Sub() ChooseRow()
        AddHandler dgListing.DoubleClick, Sub() ChooseRow()
        ' Enter pressed inside the grid is caught here so it picks a row, as the form's
        ' AcceptButton would; the key is then marked handled.
        AddHandler dgListing.ProcessGridKey, Sub(sender As Object, e As KeyEventArgs)
                                                  If e.KeyData <> Keys.Enter Then Exit Sub
                                                  ChooseRow()
                                                  e.Handled = True
                                              End Sub
    End Sub

    Private Shared Function GridColumn(ByVal sField As String, ByVal sHeader As String, ByVal iWidth As Integer) As LANTAVIA.Entities.TB_GridColumnInfoType
        ' Width doubles as visibility (0 hides the column), and every column is read-only.
        Return New LANTAVIA.Entities.TB_GridColumnInfoType With {.DBFieldName = sField, .HeaderText = sHeader, .ColWidth = iWidth, .Visible = iWidth > 0, .ReadonlyFlag = YesNoType.Yes}
    End Function

    Private Sub frmBrowseListing_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Initialise()
    End Sub

    ''' <summary>Reads the rows once the lookup has handed its conditions over (also for a lookup that finds a typed code in them).</summary>
    Public Sub Initialise()
        Try
            Dim oProductID As Object = Nothing
            ' When the lookup gave no ProductID, oProductID stays Nothing.
            SearchConditions.TryGetValue("ProductID", oProductID)
            ' Every query gets both parameters, whether or not it uses them. A Nothing field value
            ' becomes "", and a missing ProductID becomes 0. A condition of "125" becomes 125
            ' through Val and CLng. For the product query, "" drops the principal filter.
            Dim dtsRows As DataSet = gtypConnection.dbcConnector.GetDataSet(Queries(_sMenuName), "Table",
                New Hashtable From {{"@SearchField1", If(SearchField1Value, "")}, {"@ProductID", CLng(Val(If(oProductID, 0).ToString))}})
            ' Only ErrorFound stops here; any other result, including a set with no rows, is bound
            ' below as it is.
            If gtypConnection.dbcConnector.DatasetIsEmpty(dtsRows) = TrueFalseErrorType.ErrorFound Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, gtypConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' The grid shows the single table that GetDataSet named "Table".
            dgListing.DataSource = dtsRows.Tables(0)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>Hands the focused row back to the lookup and closes with OK; nothing when no row is focused.</summary>
    Private Sub ChooseRow()
        If dgListing.CurrentRowIndex < 0 Then Exit Sub
        ' Columns are found by name through ColIndex, so their order does not matter; the hidden
        ' ID value is converted to Long.
        ID = CLng(dgListing.Item(dgListing.CurrentRowIndex, dgListing.ColIndex("ID")))
        Code = dgListing.Item(dgListing.CurrentRowIndex, dgListing.ColIndex("Code")).ToString
        ' Setting DialogResult on a form shown with ShowDialog closes it and returns OK to the
        ' lookup.
        DialogResult = DialogResult.OK
    End Sub

End Class
