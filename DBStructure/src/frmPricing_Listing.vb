' A window that lists prices through four linked grids: pricing codes, the pricing tables of the
' selected code, the effective dates of the selected table row, and the quantity breaks of the
' selected date. Each listing routine fills its grid and then calls the next one, so
' ListPricingCode, ListTables, ListEffectiveDate and ListQtyBreak run as a cascade, and grid cell
' changes re-enter it partway down. Setting PricingType sets the caption and form name and adds
' the edit and delete menus to the effective-date grid. Load resolves the customer pricing table
' ID, starts the cascade and then clears bIsLoadingForm, which switches how effective dates are
' filtered. The edit and delete menu items act on the current effective-date row.
Imports LANTAVIA.Entities

Partial Public Class frmPricing_Listing : Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

#Region "Global Variables"
  ''' <summary>
  ''' ID of the "CUSTOMER" entry of the PRICING_TABLE parameter, set once in Load; it stays 0 until
  ''' then and is passed to the pricing-code and effective-date grid fills.
  ''' </summary>
  Private _lCustomerTableID As Long
  ''' <summary>
  ''' Stays True until Load completes; while True, ListEffectiveDate filters by IDs rather than by a
  ''' header built from the grdTables row.
  ''' </summary>
  Private bIsLoadingForm As Boolean = True

  ''' <summary>
  ''' Connection bundle used by every routine here for the error handler, parameters, database
  ''' connector and application object.
  ''' </summary>
  Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
#End Region

#Region "Initialisation (inc Constructors, Destructors & Dispose)"
  ''' <summary>
  ''' The connection is stored before InitializeComponent so that any handler raised while the
  ''' designer code runs finds it set.
  ''' </summary>
  Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
    _typConnection = typConnection
    ' Initialize Designer
    InitializeComponent()
  End Sub

  Private _ePricingType As LANTAVIA.Enums.enumPricingType
  Public Property PricingType() As LANTAVIA.Enums.enumPricingType
    Get
      PricingType = _ePricingType
    End Get
    Set(value As LANTAVIA.Enums.enumPricingType)
      _ePricingType = value
      Dim strFormType As String = "frmPricing"
      Dim strFormMidType As String = "_Listing"
      ' Looks up the PRICINGCODE_TYPE parameter whose code matches the enum value; its description
      ' becomes the caption when found.
      Dim typPricingType As cls_Param = clsParamVar.GetClass(_typConnection, "PRICINGCODE_TYPE", LANTAVIA.Enums.ReturnTypes.Code, _ePricingType, False)
      If Not typPricingType Is Nothing Then
        Me.Text = typPricingType.Description
      Else
        'MORE Pricing Types in Param Var are allowed than just the 3 in the Enumeration
        Me.Text = "Pricing Listing"
      End If
      ' The range test uses the enum's numeric order, so every value from Costing to
      ' Costing_Extended renames the form to frmCosting_Listing and keeps the parameter caption.
      ' Every other value, such as Selling, overwrites the caption with "Pricing Listing" and
      ' gives the name "frmPricing_Listing".
      Select Case _ePricingType
        Case LANTAVIA.Enums.enumPricingType.Costing To LANTAVIA.Enums.enumPricingType.Costing_Extended
          strFormType = "frmCosting"
        Case Else
          Me.Text = "Pricing Listing"
      End Select
      Me.Name = strFormType & strFormMidType
      ' Menus are added only here, so the effective-date grid has no edit or delete items until
      ' PricingType is set.
      Call InitialiseMenus()
    End Set
  End Property


  ''' <summary>
  ''' Adds the edit and delete context menu items to grdEffectiveDate. For Selling the edit item's
  ''' third argument is "mnuWMSPricing_Edit", which is also the key mEditPricing_Click uses to fetch
  ''' the edit form for Selling; the delete item is the same for every type.
  ''' </summary>
  Private Sub InitialiseMenus()
    Try
      Select Case _ePricingType
        Case LANTAVIA.Enums.enumPricingType.Selling
          Call grdEffectiveDate.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuWMSPricing_Edit", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mEditPricing_Click), False, "", False)
          Call grdEffectiveDate.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mnuPricing_Delete_Click), False, "", False)
        Case Else
          Call grdEffectiveDate.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuPricing_Edit", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mEditPricing_Click), False, "", False)
          Call grdEffectiveDate.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mnuPricing_Delete_Click), False, "", False)
      End Select
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region


#Region "Form Selection"
  ''' <summary>
  ''' Opens the pricing edit form for the current effective-date row. Nothing happens if no row is
  ''' current, if that row's first column is empty, or if GetMenuForm returns Nothing.
  ''' </summary>
  Private Sub mEditPricing_Click(ByVal sender As Object, ByVal e As EventArgs)

    Try
      Cursor = Cursors.WaitCursor
      With grdEffectiveDate
        If .CurrentRowIndex > -1 Then
          If .Item(.CurrentRowIndex, 0).ToString <> "" Then
            Dim typPricingHeader As New cls_PricingHeader
            Dim frmPricingEdit As frmPricing
            Select Case _ePricingType
              Case LANTAVIA.Enums.enumPricingType.Selling
                ' The menu keys here match those given to InitialiseMenus for the same pricing
                ' type.
                frmPricingEdit = CType(_typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuWMSPricing_Edit", False), frmPricing)
              Case Else
                frmPricingEdit = CType(_typConnection.chlHandler.ApplicationObject.GetMenuForm("mnupricing_edit", False), frmPricing)
            End Select
            If Not IsNothing(frmPricingEdit) Then
              ' The header carries the selected pricing code ID and, when a table row is current,
              ' that row's twelve table type and table IDs. The date is read from column 0 of the
              ' current effective-date row.
              typPricingHeader = GetPricingHeaderDetail()
              typPricingHeader.PricingEffectiveDate.EffectiveDate = GetSelectedEffectiveDate()
              frmPricingEdit.PricingType = _ePricingType
              frmPricingEdit.Mode = LANTAVIA.Enums.enumFormOpeningMode.Edit
              frmPricingEdit.PricingHeader = typPricingHeader
              frmPricingEdit.Show()
            End If
          End If
        End If
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    Finally
      ' Runs in Finally so the cursor is restored even when the form lookup or the header read
      ' fails.
      Cursor = Cursors.Default

    End Try

  End Sub

  Private Sub mnuPricing_Delete_Click(ByVal sender As Object, ByVal e As EventArgs)
    Try
      DeletePricing()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Deletes the pricing row behind the current effective-date row after a Yes/No confirmation,
  ''' then refreshes the effective dates.
  ''' </summary>
  Private Sub DeletePricing()
    Dim DeleteList As Hashtable
    Dim rID As Long
    Try
      Cursor = Cursors.WaitCursor
      Application.DoEvents()
      DeleteList = New Hashtable
      With grdEffectiveDate
        ' Exit Try continues after End Try, so every early exit still reaches the cursor reset at
        ' the end of the routine.
        If .CurrentRowIndex < 0 Then Exit Try
        ' Val turns a blank or non-numeric ID cell into 0, which the next line treats as nothing
        ' to delete.
        rID = Val(.Item(.CurrentRowIndex, .ColIndex("ID")).ToString)
        If rID = 0 Then Exit Try
        ' The Hashtable is keyed by the ID and holds one entry here, so the count passed to the
        ' confirmation message is 1.
        DeleteList(rID) = rID
      End With

      ' Any answer other than Yes, including closing the box, cancels the delete; the default
      ' button is the second one.
      If _typConnection.chlHandler.MLMsg_Handler("frmBulkPricing_3", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, DeleteList.Count) <> MsgBoxResult.Yes Then Exit Try
      Application.DoEvents()
      If clsPricing.DeletePricing(_typConnection, DeleteList) Then
        ' The effective dates are relisted only when DeletePricing reports success.
        ListEffectiveDate()
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Cursor = Cursors.Default
  End Sub

  Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
    Try
      Me.Close()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try


  End Sub

#End Region

#Region "List Grids"

  ''' <summary>
  ''' Choosing or clearing a customer reruns the whole cascade from the pricing-code grid down.
  ''' </summary>
  Private Sub txtPricingRef_ID_Changed(sender As Object, e As System.EventArgs) Handles txtPricingRef.ID_Changed
    Try
      Call ListPricingCode()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub


  ''' <summary>
  ''' Fills the quantity-break grid for the current effective-date row's ID, or for 0 when that grid
  ''' has no current row.
  ''' </summary>
  Private Sub ListQtyBreak()
    Dim lEffectiveDateID As Long
    Try
      With grdEffectiveDate
        If .CurrentRowIndex < 0 Then
          lEffectiveDateID = 0
        Else
          lEffectiveDateID = .Item(.CurrentRowIndex, .ColIndex("ID"))
        End If
      End With
      clsPricing_Listing.SetGrid_QtyBreak(grdQtyBreak, lEffectiveDateID, _typConnection)
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Reselects the current row so it stays highlighted after the grid loses focus.
  ''' </summary>
  Private Sub SelectEffectiveDate()
    Try
      With grdEffectiveDate
        If .CurrentRowIndex > -1 Then .Select(.CurrentRowIndex)
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub SelectPricingCode()
    Try
      With grdPricingCode
        If .CurrentRowIndex > -1 Then .Select(.CurrentRowIndex)
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub SelectTable()
    Try
      With grdTables
        If .CurrentRowIndex > -1 Then .Select(.CurrentRowIndex)
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Moving in the pricing-code grid relists its tables, which in turn relists effective dates and
  ''' quantity breaks.
  ''' </summary>
  Private Sub grdPricingCode_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPricingCode.CurrentCellChanged
    Try
      Call ListTables()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub grdEffectiveDate_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEffectiveDate.CurrentCellChanged
    Try
      Call ListQtyBreak()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub grdEffectiveDate_LostFocus(sender As Object, e As System.EventArgs) Handles grdEffectiveDate.LostFocus
    Try
      Call SelectEffectiveDate()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub grdPricingCode_LostFocus(sender As Object, e As System.EventArgs) Handles grdPricingCode.LostFocus
    Try
      Call SelectPricingCode()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Moving in the tables grid relists effective dates, which in turn relists quantity breaks.
  ''' </summary>
  Private Sub grdTables_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdTables.CurrentCellChanged
    Try
      Call ListEffectiveDate()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' In Standard mode the customer filter is 0. In customer mode with no customer chosen, the rows
  ''' of the grid's existing DataView table are cleared instead of queried, so that path needs
  ''' DataSource to already be a DataView.
  ''' </summary>
  Private Sub ListPricingCode()
    Try
      If rdoStandard.Checked = True Then
        clsPricing_Listing.SetGrid_UsedPricingCode(grdPricingCode, _lCustomerTableID, 0, _ePricingType, _typConnection)
      Else
        If txtPricingRef.ID = 0 Then
          CType(grdPricingCode.DataSource, DataView).Table.Rows.Clear()
        Else
          clsPricing_Listing.SetGrid_UsedPricingCode(grdPricingCode, _lCustomerTableID, txtPricingRef.ID, _ePricingType, _typConnection)
        End If
      End If

      ' Tables are relisted after the pricing-code grid is refilled so the lower grids follow its
      ' new current row.
      Call SelectPricingCode()
      ListTables()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Rebuilds the tables grid for the current pricing code, then lists its effective dates. With no
  ''' current code it empties the three lower grids and leaves; Exit Sub inside Try still runs the
  ''' Finally, so the cursor is reset.
  ''' </summary>
  Private Sub ListTables()
    Dim lPricingCodeID As Long
    Dim strSQL As String
    Dim lGridContents As LANTAVIA.Enums.eGridContents


    Try

      With grdPricingCode
        If .CurrentRowIndex < 0 Then
          lPricingCodeID = 0
        Else
          lPricingCodeID = .Item(.CurrentRowIndex, .ColIndex("PricingCodeID"))
        End If
      End With
      Call SelectTable()
      Cursor = Cursors.WaitCursor

      If lPricingCodeID = 0 Then
        grdTables.DataSource = Nothing
        grdEffectiveDate.DataSource = Nothing
        grdQtyBreak.DataSource = Nothing
        Exit Sub
      End If

      Dim clsPricingCodeVar As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
      Dim typPricingSearch As New cls_PricingSearch
      Dim eTableType As LANTAVIA.Enums.enumPricingTableType


      strSQL = ""
      ' Assigning Nothing to the enum gives its default value, which is what reaches
      ' GetGridColumnInfo unless the customer check below sets Debtor.
      eTableType = Nothing

      ' Pricing and product-group contents are always requested; retired rows are added only when
      ' Active Only is unchecked.
      lGridContents = LANTAVIA.Enums.eGridContents.egcPricing
      lGridContents = lGridContents Or LANTAVIA.Enums.eGridContents.egcProductGroup

      If Not chkActiveOnly.Checked Then
        lGridContents = lGridContents Or LANTAVIA.Enums.eGridContents.egcRetiredRows
      End If

      clsPricingCodeVar.SetPricingTableSearchSetting(LANTAVIA.Enums.EnumSearchSettings.SearchByIDOne)
      ' In customer mode the Debtor table filter is the chosen customer. In Standard mode it is 0.
      If rdoCustomer.Checked = True Then
        clsPricingCodeVar.SetPricingTableID(LANTAVIA.Enums.enumPricingTableType.Debtor, txtPricingRef.ID)
        If txtPricingRef.ID > 0 Then
          ' Debtor is chosen only when the code has at least one table that is not of Debtor type.
          ' For example, 3 tables with 1 Debtor gives 3 - 1 = 2 > 0. If all tables are Debtor, 2 -
          ' 2 = 0, and the type stays at its default.
          If clsPricingCodeVar.CodeTablesList.Count - (From x In clsPricingCodeVar.CodeTablesList Where x.TableTypeEnum = LANTAVIA.Enums.enumPricingTableType.Debtor).ToList.Count > 0 Then
            eTableType = LANTAVIA.Enums.enumPricingTableType.Debtor
          End If
        End If
      Else
        clsPricingCodeVar.SetPricingTableID(LANTAVIA.Enums.enumPricingTableType.Debtor, 0)
      End If

      ' The search is built for today's date, with the time part dropped.
      clsPricingCodeVar.AssignToPricingSearch(typPricingSearch, Now.Date, LANTAVIA.Enums.enumPricingTableType.Debtor)

      ' The quantity-break panel is shown only for codes flagged as quantity-break codes.
      If clsPricingCodeVar.IsQuantityBreak = True Then
        splitPrices.Panel2.Visible = True
        splitPrices.Panel2.Show()
      Else
        splitPrices.Panel2.Visible = False
        splitPrices.Panel2.Hide()
      End If

      ' The SQL and column layout are set before InitialiseGrid and RefreshData, which then load
      ' the rows with them.
      strSQL = clsPricingCodeVar.GetSQL_PricingCode(typPricingSearch, lGridContents)
      grdTables.SQL_Statement = strSQL
      grdTables.GridColumnInfo = clsPricingCodeVar.GetGridColumnInfo(eTableType, lGridContents, 130)
      grdTables.AutoFillGridColumnInfo = False
      grdTables.ParamName = ""
      grdTables.InitialiseGrid("grdTables", _typConnection.dbcConnector, _typConnection.chlHandler)
      grdTables.RefreshData(False)

      Call gcmlFunction.SetDefault(CType(grdTables.DataSource, DataView).Table.DataSet, "")
      Call ListEffectiveDate()

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    Finally
      Cursor = Cursors.Default
    End Try

  End Sub

  ''' <summary>
  ''' Returns Nothing, which is Date's default value, when no effective-date row is current.
  ''' Otherwise it reads column 0 of the current row as a date.
  ''' </summary>
  Private Function GetSelectedEffectiveDate() As Date
    GetSelectedEffectiveDate = Nothing
    Try
      With grdEffectiveDate
        If .CurrentRowIndex > -1 Then
          GetSelectedEffectiveDate = .Item(.CurrentRowIndex, 0)
        End If
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Returns 0 when no pricing-code row is current; if reading the row fails, the error is reported
  ''' and the function still returns 0, since the result was never assigned.
  ''' </summary>
  Private Function GetPricingCodeID() As Long
    Try
      With grdPricingCode
        If .CurrentRowIndex < 0 Then
          GetPricingCodeID = 0
        Else
          GetPricingCodeID = .Item(.CurrentRowIndex, .ColIndex("PricingCodeID"))
        End If
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Builds a pricing header from the current pricing-code ID and the current tables-grid row. If
  ''' there is no usable row, the header returned has only PricingCodeID set.
  ''' </summary>
  Private Function GetPricingHeaderDetail() As cls_PricingHeader
    GetPricingHeaderDetail = New cls_PricingHeader
    Try
      Dim rID As Long
      Dim PrmHdr As cls_PricingHeader
      Dim dtvGrid As DataView
      Dim drvRow As DataRowView

      rID = GetPricingCodeID()
      ' PrmHdr and the function result are the same object, so the Exit Function lines below
      ' return the header with its code ID already filled.
      PrmHdr = GetPricingHeaderDetail
      PrmHdr.PricingCodeID = rID

      With grdTables
        If .CurrentRowIndex < 0 Then Exit Function
        dtvGrid = grdTables.DataSource
        ' Guards a current index past the end of the view. For example, with 2 rows and index 2, 2
        ' - 1 < 2, so the row fields are left unset.
        If dtvGrid.Count - 1 < .CurrentRowIndex Then Exit Function
        drvRow = dtvGrid(.CurrentRowIndex)
        PrmHdr.PricingTableTypeID_1 = drvRow("PricingTableTypeID_1")
        PrmHdr.PricingTableTypeID_2 = drvRow("PricingTableTypeID_2")
        PrmHdr.PricingTableTypeID_3 = drvRow("PricingTableTypeID_3")
        PrmHdr.PricingTableTypeID_4 = drvRow("PricingTableTypeID_4")
        PrmHdr.PricingTableTypeID_5 = drvRow("PricingTableTypeID_5")
        PrmHdr.PricingTableTypeID_6 = drvRow("PricingTableTypeID_6")
        PrmHdr.PricingTableTypeID_7 = drvRow("PricingTableTypeID_7")
        PrmHdr.PricingTableTypeID_8 = drvRow("PricingTableTypeID_8")
        PrmHdr.PricingTableTypeID_9 = drvRow("PricingTableTypeID_9")
        PrmHdr.PricingTableTypeID_10 = drvRow("PricingTableTypeID_10")
        PrmHdr.PricingTableTypeID_11 = drvRow("PricingTableTypeID_11")
        PrmHdr.PricingTableTypeID_12 = drvRow("PricingTableTypeID_12")
        PrmHdr.PricingTableID_1 = drvRow("PricingTableID_1")
        PrmHdr.PricingTableID_2 = drvRow("PricingTableID_2")
        PrmHdr.PricingTableID_3 = drvRow("PricingTableID_3")
        PrmHdr.PricingTableID_4 = drvRow("PricingTableID_4")
        PrmHdr.PricingTableID_5 = drvRow("PricingTableID_5")
        PrmHdr.PricingTableID_6 = drvRow("PricingTableID_6")
        PrmHdr.PricingTableID_7 = drvRow("PricingTableID_7")
        PrmHdr.PricingTableID_8 = drvRow("PricingTableID_8")
        PrmHdr.PricingTableID_9 = drvRow("PricingTableID_9")
        PrmHdr.PricingTableID_10 = drvRow("PricingTableID_10")
        PrmHdr.PricingTableID_11 = drvRow("PricingTableID_11")
        PrmHdr.PricingTableID_12 = drvRow("PricingTableID_12")

        ' PricingTypeID is set only when a table row was read.
        PrmHdr.PricingTypeID = _ePricingType
      End With
      Return PrmHdr
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Fills the effective-date grid, then shows or hides the maximum-quantity columns according to
  ''' the current code, then lists quantity breaks for the current date.
  ''' </summary>
  Private Sub ListEffectiveDate()
    Dim lPricingCodeID As Long
    Dim clsPricingCodeVar As clsNewPricingCodeVariables
    Dim blnActiveOnly As Boolean

    Try
      lPricingCodeID = GetPricingCodeID()
      clsPricingCodeVar = clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
      Cursor = Cursors.WaitCursor
      blnActiveOnly = chkActiveOnly.Checked

      ' After Load, with the tables grid visible, dates are filtered by the header built from the
      ' current table row. During Load, or with that grid hidden, they are filtered by customer
      ' table ID, customer ID and code ID.
      If grdTables.Visible = True And Not bIsLoadingForm Then
        Dim PricingHeader As cls_PricingHeader
        PricingHeader = GetPricingHeaderDetail()
        clsPricing_Listing.SetGrid_EffectiveDate(blnActiveOnly, grdEffectiveDate, PricingHeader, _typConnection)
      Else
        clsPricing_Listing.SetGrid_EffectiveDate(blnActiveOnly, grdEffectiveDate, _lCustomerTableID, txtPricingRef.ID, lPricingCodeID, _typConnection, -1)
      End If

      ' Both maximum-quantity columns are hidden or shown together, at width 90 when shown.
      If clsPricingCodeVar.IsHideMaximumQty = True Then
        Call clsCommonFunctions.HideColumn(grdEffectiveDate, "MaximumQty", _typConnection)
        Call clsCommonFunctions.HideColumn(grdEffectiveDate, "MaximumQtyTypeText", _typConnection)
      Else
        Call clsCommonFunctions.MakeColumnVisible(grdEffectiveDate, "MaximumQty", _typConnection, 90, "")
        Call clsCommonFunctions.MakeColumnVisible(grdEffectiveDate, "MaximumQtyTypeText", _typConnection, 90, "")
      End If
      SelectEffectiveDate()
      ListQtyBreak()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    Finally
      Cursor = Cursors.Default
    End Try

  End Sub

  ''' <summary>
  ''' CheckedChanged fires both when Standard becomes checked and when it becomes unchecked, so
  ''' switching either way runs this. Events raised while the form is not yet visible are ignored.
  ''' </summary>
  Private Sub rdoStandard_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoStandard.CheckedChanged
    Try
      If Me.Visible = False Then Exit Sub
      If rdoStandard.Checked Then
        ' Standard mode makes the customer field read-only and disables its browse button;
        ' customer mode reverses both.
        clsCommonFunctions.ChangeReadonlyTextbox(txtPricingRef, True, _typConnection)
        btnBrowsePricingRef.Enabled = False
      Else
        clsCommonFunctions.ChangeReadonlyTextbox(txtPricingRef, False, _typConnection)
        btnBrowsePricingRef.Enabled = True
      End If
      ListPricingCode()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' The order matters. The customer text box is set up first, then the customer table ID that
  ''' ListPricingCode passes on is fetched, and only then is the cascade run. bIsLoadingForm is
  ''' cleared last, so the cascade during Load uses the ID-based date filter, and it stays True if
  ''' any earlier step fails.
  ''' </summary>
  Private Sub frmPricing_Listing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Try
      InitialiseTextBox()
      _lCustomerTableID = _typConnection.prmParameters.GetParamID("PRICING_TABLE", LANTAVIA.Enums.SearchParam_Types.enumID, "CUSTOMER", LANTAVIA.Enums.SearchParam_SortByTypes.SortByCode)
      ListPricingCode()
      bIsLoadingForm = False
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Gives the customer reference box the error handler and a debtor details object.
  ''' </summary>
  Private Sub InitialiseTextBox()
    Try
      txtPricingRef.CentralHandler = _typConnection.chlHandler
      txtPricingRef.DetailsObject = New clsDebtor
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub


  ''' <summary>
  ''' Table styles are created only for a grid that has none yet, so later resizes do not rebuild
  ''' them.
  ''' </summary>
  Private Sub frmPricing_Listing_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
    Try
      If grdEffectiveDate.TableStyles.Count = 0 Then clsPricing_Listing.SetTableStyle_EffectiveDate(grdEffectiveDate, _typConnection)
      If grdPricingCode.TableStyles.Count = 0 Then clsPricing_Listing.SetTableStyle_PricingCode(grdPricingCode, _typConnection, 130)
      If grdQtyBreak.TableStyles.Count = 0 Then clsPricing_Listing.SetTableStyle_QtyBreak(grdQtyBreak, _typConnection)
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Relists from the tables grid down, since the Active Only setting changes both the retired-row
  ''' flag in ListTables and the date filter in ListEffectiveDate.
  ''' </summary>
  Private Sub chkActiveOnly_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkActiveOnly.CheckedChanged
    Try
      Call ListTables()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Clears the ID, code, description and text of the customer reference box.
  ''' </summary>
  Private Sub cmbPricingTable_SelectedIndexChanged(sender As Object, e As System.EventArgs)
    Try
      With txtPricingRef
        .ID = 0
        .Code = ""
        .Description = ""
        .Text = ""
      End With
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

#End Region

End Class
