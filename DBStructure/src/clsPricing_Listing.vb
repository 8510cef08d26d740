' Builds the data sources and column styles of three linked pricing grids: pricing codes, the
' effective dates of a code or header, and the quantity breaks of one effective date. Each
' SetGrid_ method assembles parameterised SQL and binds the DataView that GetDataView returns, or
' Nothing when the query fails. GetSQL_CustomerCondition supplies the customer test shared by the
' code list and the per-code date list, and its @CustomerTableID and @CustomerID parameters must
' be passed with it. Every SetTableStyle_ method maps its style to the table name "Table", the
' name GetDataView requests, so the styles fit grids bound through these methods.
Imports LANTAVIAGrid

''' <summary>
''' The lists of frmPricing_Listing: the pricing codes in use (standard or for one customer), the
''' effective dates of a pricing header or code, and the quantity breaks of an effective date;
''' and the effective-date listing SQL the costing searches filter.
''' </summary>
Public Class clsPricing_Listing

    ''' <summary>
    ''' The condition on header alias sAlias (joined to its PRICING_CODE parameter as PC) that it
    ''' is (lCustomerID > 0) or is not (0) priced for the customer: a slot of the code holds the
    ''' customer table lCustomerTableID (slots 1 to 9 in NumField1 to NumField9, 10 to 12 in
    ''' NumField11 to NumField13) and the header holds the customer in that slot. The values are
    ''' the parameters @CustomerTableID and @CustomerID.
    ''' </summary>
    Private Shared Function GetSQL_CustomerCondition(ByVal sAlias As String, ByVal lCustomerTableID As Long, ByVal lCustomerID As Long) As String
        ' Index i - 1 skips 10, so NumField10 is never tested.
        Dim aNumFields() As Integer = {1, 2, 3, 4, 5, 6, 7, 8, 9, 11, 12, 13}
        Dim lstConditions As New List(Of String)
        For i As Integer = 1 To 12
            ' With a customer, one slot is enough: e.g. a code holding the customer table in
            ' NumField3 matches headers whose PricingTableID_3 equals @CustomerID.
            If lCustomerID > 0 Then
                lstConditions.Add("(PC.NumField" & aNumFields(i - 1) & " = @CustomerTableID AND " & sAlias & ".PricingTableID_" & i & " = @CustomerID)")
            Else
                ' Without a customer, each test flags a header that names any customer in a
                ' customer-table slot, and the NOT below excludes those.
                lstConditions.Add("(PC.NumField" & aNumFields(i - 1) & " = @CustomerTableID AND " & sAlias & ".PricingTableID_" & i & " <> 0)")
            End If
        Next
        If lCustomerID > 0 Then Return " (" & String.Join(" OR ", lstConditions) & ") "
        ' When none of the code's slots equals the customer table, no test is true, so the NOT
        ' passes every header and they all count as standard pricing; a NULL slot makes its test
        ' unknown, and the NOT then drops the header.
        Return " NOT (" & String.Join(" OR ", lstConditions) & ") "
    End Function

    ''' <summary>
    ''' Named "Table" to match NewTableStyle's MappingName; on a query error the handler is told and
    ''' Nothing is returned, which callers bind as is.
    ''' </summary>
    Private Shared Function GetDataView(ByVal sSQL As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As DataView
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
        If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.ErrorEncountered Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        Return dtsData.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' The pricing codes of pricing type ePricingType that have pricing, for customer lCustomerID
    ''' (0: the standard pricing, held for no customer): PricingCodeID, Code, Description.
    ''' </summary>
    Public Shared Sub SetGrid_UsedPricingCode(ByVal grdGrid As XtraDBGrid, ByVal lCustomerTableID As Long, ByVal lCustomerID As Long, ByVal ePricingType As enumPricingType, ByVal typConnection As IConnectionVars)
        Try
            ' DISTINCT collapses the many headers of one code into one row; the Param join as PC
            ' also serves GetSQL_CustomerCondition.
            Dim sSQL As String = " SELECT DISTINCT PC.ID AS PricingCodeID, PC.Code, PC.Description " &
                                 " FROM [PricingHeader] PH INNER JOIN [Param] PC ON PC.ID = PH.PricingCodeID " &
                                 " WHERE PH.PricingTypeID = @PricingTypeID" &
                                 " AND " & GetSQL_CustomerCondition("PH", lCustomerTableID, lCustomerID) &
                                 " ORDER BY PC.Code "
            ' @CustomerID is passed even when 0, where the NOT branch does not use it.
            grdGrid.DataSource = GetDataView(sSQL, typConnection, New Hashtable From {{"@PricingTypeID", CInt(ePricingType)}, {"@CustomerTableID", lCustomerTableID}, {"@CustomerID", lCustomerID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The effective-date listing (EffectiveDate first, then EndDate, ReviewDate, FixedValue,
    ''' MinimumValue, MaximumQty, MaximumQtyTypeText, Active, Notes, PricingHeaderID, ID) of the
    ''' headers _PH_ and effective dates PED that sConditions ("WHERE ...") selects.
    ''' </summary>
    Public Shared Function GetSQL_EffectiveDateListing(ByVal sConditions As String, ByVal typConnection As IConnectionVars) As String
        ' EndDate is listed one day before the stored value, since the stored end is exclusive
        ' (see GetPricingEffectiveDateConditions): stored the 10th, listed the 9th, the last day
        ' in force; NULL stays NULL. The LEFT JOINs keep a date whose code or maximum type has no
        ' Param row, the type text then being empty.
        Return " SELECT PED.EffectiveDate, DATEADD(DAY, -1, PED.EndDate) AS EndDate, PED.ReviewDate, PED.FixedValue, PED.MinimumValue, PED.MaximumQty, " &
               " ISNULL(PMAXTYPE.TextField1, '') AS MaximumQtyTypeText, PED.Active, PED.Notes, PED.PricingHeaderID, PED.ID " &
               " FROM [PricingHeader] _PH_ INNER JOIN [PricingEffectiveDate] PED ON PED.PricingHeaderID = _PH_.ID " &
               " LEFT JOIN [Param] PC ON PC.ID = _PH_.PricingCodeID " &
               " LEFT JOIN [Param] PMAXTYPE ON PMAXTYPE.Param = 'PRICING_MAX_VALUE_TYPE' AND PMAXTYPE.NumField1 = PED.MaximumQtyTypeEnum " &
               sConditions & " "
    End Function

    ''' <summary>
    ''' The effective dates of the header that typPricingHeader's code and 12 tables name.
    ''' </summary>
    Public Shared Sub SetGrid_EffectiveDate(ByVal bActiveOnly As Boolean, ByVal grdGrid As XtraDBGrid, ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As IConnectionVars)
        Try
            ' Every value is bound as a parameter; the 12 type and table IDs must all match, zeros
            ' included, so one header's dates are listed.
            Dim sbWhere As New System.Text.StringBuilder(" WHERE _PH_.PricingCodeID = @PricingCodeID")
            Dim htParameters As New Hashtable From {{"@PricingCodeID", typPricingHeader.PricingCodeID}}
            With typPricingHeader
                Dim aTypes() As Long = { .PricingTableTypeID_1, .PricingTableTypeID_2, .PricingTableTypeID_3, .PricingTableTypeID_4, .PricingTableTypeID_5, .PricingTableTypeID_6,
                                         .PricingTableTypeID_7, .PricingTableTypeID_8, .PricingTableTypeID_9, .PricingTableTypeID_10, .PricingTableTypeID_11, .PricingTableTypeID_12}
                Dim aIDs() As Long = { .PricingTableID_1, .PricingTableID_2, .PricingTableID_3, .PricingTableID_4, .PricingTableID_5, .PricingTableID_6,
                                       .PricingTableID_7, .PricingTableID_8, .PricingTableID_9, .PricingTableID_10, .PricingTableID_11, .PricingTableID_12}
                For i As Integer = 1 To 12
                    ' Both the type and the ID of each slot must match, so a header with the same
                    ' IDs under another table type is not listed.
                    sbWhere.Append(" AND _PH_.PricingTableTypeID_" & i & " = @PricingTableTypeID_" & i & " AND _PH_.PricingTableID_" & i & " = @PricingTableID_" & i)
                    htParameters.Add("@PricingTableTypeID_" & i, aTypes(i - 1))
                    htParameters.Add("@PricingTableID_" & i, aIDs(i - 1))
                Next
            End With
            ' The Active test is on the effective date, not the header.
            If bActiveOnly Then sbWhere.Append(" AND PED.Active = " & CInt(YesNoType.Yes))
            grdGrid.DataSource = GetDataView(GetSQL_EffectiveDateListing(sbWhere.ToString, typConnection) & " ORDER BY PED.EffectiveDate DESC ", typConnection, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The effective dates of every header of pricing code lPricingCodeID for customer lCustomerID
    ''' (0: the standard pricing); lMaxRows above 0 keeps only that many of the latest.
    ''' </summary>
    Public Shared Sub SetGrid_EffectiveDate(ByVal bActiveOnly As Boolean, ByVal grdGrid As XtraDBGrid, ByVal lCustomerTableID As Long, ByVal lCustomerID As Long, ByVal lPricingCodeID As Long,
                                            ByVal typConnection As IConnectionVars, Optional ByVal lMaxRows As Long = -1)
        Try
            ' PC, which GetSQL_CustomerCondition tests, is the LEFT JOIN on the header's code in
            ' GetSQL_EffectiveDateListing.
            Dim sWhere As String = " WHERE _PH_.PricingCodeID = @PricingCodeID AND " & GetSQL_CustomerCondition("_PH_", lCustomerTableID, lCustomerID)
            If bActiveOnly Then sWhere &= " AND PED.Active = " & CInt(YesNoType.Yes)
            Dim dtvData As DataView = GetDataView(GetSQL_EffectiveDateListing(sWhere, typConnection) & " ORDER BY PED.EffectiveDate DESC ", typConnection,
                                                  New Hashtable From {{"@PricingCodeID", lPricingCodeID}, {"@CustomerTableID", lCustomerTableID}, {"@CustomerID", lCustomerID}})
            ' Rows are cut from the end of the table, which holds the EffectiveDate DESC order, so
            ' the latest lMaxRows stay; e.g. 5 with 8 rows drops the 3 oldest. The default -1, or
            ' any value up to 0, keeps them all, and a Nothing view is bound unchanged.
            If dtvData IsNot Nothing AndAlso lMaxRows > 0 Then
                Do While dtvData.Table.Rows.Count > lMaxRows
                    dtvData.Table.Rows.RemoveAt(dtvData.Table.Rows.Count - 1)
                Loop
            End If
            grdGrid.DataSource = dtvData
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The quantity breaks of effective date lEffectiveDateID (none for 0).
    ''' </summary>
    Public Shared Sub SetGrid_QtyBreak(ByVal grdGrid As XtraDBGrid, ByVal lEffectiveDateID As Long, ByVal typConnection As IConnectionVars)
        Try
            ' Rows in QtyFrom order, as in GetPricingQuantityBreaks.
            grdGrid.DataSource = GetDataView(" SELECT [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit], [PricingEffectiveDateID], [ID] FROM [PricingQuantityBreak] " &
                                             " WHERE [PricingEffectiveDateID] = @PricingEffectiveDateID ORDER BY [QtyFrom] ", typConnection, New Hashtable From {{"@PricingEffectiveDateID", lEffectiveDateID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Sub AddColumn(ByVal tsStyle As clsXtraDBGridTableStyle, ByVal sMappingName As String, ByVal sHeader As String, ByVal iWidth As Integer,
                                 ByVal eAlignment As System.Windows.Forms.HorizontalAlignment, Optional ByVal sFormat As String = "")
        Dim tcColumn As New DataGridTextColumn
        ' An empty sFormat leaves the column's format as SetGridCol set it.
        gcmlFunction.SetGridCol(tcColumn, sMappingName, sHeader, iWidth, eAlignment, "", 1)
        If sFormat <> "" Then tcColumn.Format = sFormat
        tsStyle.GridColumnStyles.Add(tcColumn)
    End Sub

    ''' <summary>
    ''' MappingName "Table" ties the style to the table GetDataView loads; AllowSorting is switched
    ''' on for every listing.
    ''' </summary>
    Private Shared Function NewTableStyle(ByVal grdGrid As XtraDBGrid) As clsXtraDBGridTableStyle
        Dim tsStyle As New clsXtraDBGridTableStyle(grdGrid)
        tsStyle.MappingName = "Table"
        tsStyle.AllowSorting = True
        tsStyle.RowHeadersVisible = False
        Return tsStyle
    End Function

    Public Shared Sub SetTableStyle_PricingCode(ByVal grdGrid As XtraDBGrid, ByVal typConnection As IConnectionVars, ByVal iWidth As Integer)
        Try
            Dim tsStyle As clsXtraDBGridTableStyle = NewTableStyle(grdGrid)
            ' iWidth sizes only the Code column; Description is fixed at 200.
            AddColumn(tsStyle, "Code", "Code", iWidth, System.Windows.Forms.HorizontalAlignment.Left)
            AddColumn(tsStyle, "Description", "Description", 200, System.Windows.Forms.HorizontalAlignment.Left)
            ' Width 0 and no header hide PricingCodeID from view while the column stays in the
            ' style.
            AddColumn(tsStyle, "PricingCodeID", "", 0, System.Windows.Forms.HorizontalAlignment.Left)
            grdGrid.TableStyles.Add(tsStyle)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub SetTableStyle_EffectiveDate(ByVal grdGrid As XtraDBGrid, ByVal typConnection As IConnectionVars)
        Try
            ' Date and decimal formats come from the handler's language settings, so values show
            ' in the user's formats.
            Dim sDate As String = typConnection.chlHandler.Language.Formats("Date_Short")
            Dim sDecimal As String = typConnection.chlHandler.Language.Formats("Decimal")
            Dim tsStyle As clsXtraDBGridTableStyle = NewTableStyle(grdGrid)
            AddColumn(tsStyle, "EffectiveDate", "Effective Date", 90, System.Windows.Forms.HorizontalAlignment.Left, sDate)
            ' Shows the listing's adjusted EndDate, the last day in force.
            AddColumn(tsStyle, "EndDate", "End Date", 90, System.Windows.Forms.HorizontalAlignment.Left, sDate)
            AddColumn(tsStyle, "ReviewDate", "Review Date", 90, System.Windows.Forms.HorizontalAlignment.Left, sDate)
            AddColumn(tsStyle, "FixedValue", "Fixed Value", 90, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            AddColumn(tsStyle, "MinimumValue", "Minimum", 90, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            AddColumn(tsStyle, "MaximumQty", "Maximum Qty", 90, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            ' Empty text when no PRICING_MAX_VALUE_TYPE row matches, as the listing SQL uses
            ' ISNULL.
            AddColumn(tsStyle, "MaximumQtyTypeText", "Maximum Type", 90, System.Windows.Forms.HorizontalAlignment.Left)
            AddColumn(tsStyle, "Notes", "Notes", 200, System.Windows.Forms.HorizontalAlignment.Left)
            ' Active and PricingHeaderID are selected but get no column; ID is kept hidden at
            ' width 0.
            AddColumn(tsStyle, "ID", "", 0, System.Windows.Forms.HorizontalAlignment.Left)
            grdGrid.TableStyles.Add(tsStyle)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub SetTableStyle_QtyBreak(ByVal grdGrid As XtraDBGrid, ByVal typConnection As IConnectionVars)
        Try
            Dim sDecimal As String = typConnection.chlHandler.Language.Formats("Decimal")
            Dim tsStyle As clsXtraDBGridTableStyle = NewTableStyle(grdGrid)
            AddColumn(tsStyle, "QtyFrom", "Qty From", 80, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            AddColumn(tsStyle, "QtyTo", "Qty To", 80, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            AddColumn(tsStyle, "FixedValue", "Fixed Value", 90, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            AddColumn(tsStyle, "ValuePerUnit", "Value Per Unit", 90, System.Windows.Forms.HorizontalAlignment.Right, sDecimal)
            ' PricingEffectiveDateID is selected but gets no column; ID is hidden at width 0.
            AddColumn(tsStyle, "ID", "", 0, System.Windows.Forms.HorizontalAlignment.Left)
            grdGrid.TableStyles.Add(tsStyle)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
