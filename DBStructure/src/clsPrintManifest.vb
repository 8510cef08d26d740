' Builds and prints a transport manifest, and optionally a dangerous goods declaration, by filling
' text templates from the MANIFEST_PRINT_FORMAT parameters and stacking them page by page in
' millimetres. The constructor loads the manifest rows with a stored query, merges item rows into
' one row per consignment line, and caches the templates. PrintDocument then lays out header,
' optional sections, lines, totals and footer in a loop until _bMoreToCome stays false, stores
' each page in _sPages, numbers the pages and sends them to preview, printer or PDF. The header,
' line and DG builders share the view _dtvView, the row cursor _iLineCounter and the height
' _dCurrPageHeight, so they must run in the loop's order. The shared PrintManifest entry points
' ask which documents to print and send the manifest form, pick slip, consignment notes, invoices
' and stored category documents to their chosen printers.
Imports LANTAVIA.Enums
Imports System.ComponentModel
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web
Imports Print_Preview

''' <summary>
''' Each instance is tied to one manifest and holds mutable layout state (view, cursor, page buffer,
''' heights) that carries over between calls. The Shared members hold the template cache and the
''' configuration flags used by every instance.
''' </summary>
Public Class clsPrintManifest

    Private Const dPageHeight As Double = 210     'Height of manifest page in mm (A4)
    Private Const dDGPageHeight As Double = 160     'Height of a DG page in mm... it is smaller than the normal page because the footer needs to be the space of the longest description within that page. We shall take 160mm because it approximately can fit 10 lines
    ''' <summary>
    ''' Used only by PrintDocumentStorageDocuments, to fetch stored files from the server's document
    ''' storage API.
    ''' </summary>
    Private Shared gcmlAPIHelper As New CommonLibrary.APIHelper()

    ''' <summary>
    ''' Rows being printed. Holds the merged manifest rows until InitDGDocument replaces it with the
    ''' dangerous goods rows, so anything reading it after that call sees DG rows.
    ''' </summary>
    Private _dtvView As DataView
    ''' <summary>
    ''' Markup of the page being filled. It is pushed into _sPages when the next page starts, and it
    ''' is also reused as scratch space when page numbers are filled in.
    ''' </summary>
    Private _stbCurrentPage As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Finished pages, one string each, in print order. It grows one slot at a time through ReDim
    ''' Preserve and is handed whole to the preview or printer.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Number of manifest pages started. It is only used to decide whether an open page must be
    ''' stored before the next header is appended.
    ''' </summary>
    Private _iManPageNumber As Int32
    ''' <summary>
    ''' Same role for the DG declaration. AppendDGDocument resets it to 0, so its first page never
    ''' stores the manifest page that was already saved.
    ''' </summary>
    Private _iDGPageNumber As Int32
    ''' <summary>
    ''' Row cursor shared by the header and line builders. The line builders leave it on the first
    ''' row that did not fit, and the next page's header reads its depot and manifest fields from
    ''' that same row.
    ''' </summary>
    Private _iLineCounter As Int32
    ''' <summary>
    ''' Paging loop flag. The print loops clear it before each page's lines, and a line builder sets
    ''' it again when a row does not fit; that is the only way another page starts.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Vertical position in millimetres reached on the current page. Section builders read it as
    ''' their starting Y, and the print loops add each section's height to it.
    ''' </summary>
    Private _dCurrPageHeight As Double
    ''' <summary>
    ''' Image table handed to the preview and printer. PrintDocument stores the two barcode images
    ''' in it under the keys BARCODE_MANIFEST and BARCODE_REFERENCE.
    ''' </summary>
    Private _hstImages As Hashtable
    Private ReadOnly _lManifestID As Int64
    Private ReadOnly _eManifestStatus As e_ManifestStatus
    ''' <summary>
    ''' GetManifestLines overwrites this with each laid-out row's SubcontractorCost. Totals and
    ''' footer therefore show the value of the last row laid out so far, not a sum.
    ''' </summary>
    Private _dSubcontractorCost As Decimal = 0.0
    ''' <summary>
    ''' Freight type description of the first row's consignment. It is set once in the constructor
    ''' and printed in every footer.
    ''' </summary>
    Private ReadOnly _sFreightType As String = ""
    Private ReadOnly _sSPAFormat As String = ""             ' this is to handle custom uppercase sofrware printing format
    ''' <summary>
    ''' These start as empty instances so the templates can still be filled if the constructor's
    ''' lookups fail. The constructor replaces them with the company, the manifest, the first
    ''' consignment, the subcontractor's creditor and that creditor's postal address.
    ''' </summary>
    Private ReadOnly _typCompanyInfo As New cls_CompanyInfo
    Private ReadOnly _typManifest As New cls_TMS_Manifest
    Private ReadOnly _typConsignment As New cls_TMS_Consignment
    Private ReadOnly _typCreditor As New cls_Creditor
    Private ReadOnly _typCreditorAddress As New cls_Address
    ''' <summary>
    ''' Shared template cache keyed by parameter Code, such as ManifestLine or ManifestFooter. Each
    ''' value is a cls_Param whose TextField4 holds the markup and whose NumField1 to NumField3 hold
    ''' the height and wrap widths that GetReportXML hands out.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    Private Shared ReadOnly _lLastLanguageID As Int64
    ''' <summary>
    ''' Newest LastUpdated among the cached templates. The constructor reloads the cache when
    ''' IsUpdatedSince reports a change after this time.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    Private Shared _typClientPref As clsDefaultValueVar
    ''' <summary>
    ''' Built on first access with the connection passed in, then returned for every later call,
    ''' whatever connection those calls pass, for the rest of the process.
    ''' </summary>
    Public Shared ReadOnly Property _typManifestDefaults(ByVal typConnection As IConnectionVars) As clsDefaultValueVar
        Get
            If _typClientPref Is Nothing Then
                _typClientPref = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            Return _typClientPref
        End Get
    End Property

    Private Shared _bPrintManifestConsignment As Boolean = False
    ''' <summary>
    ''' The getter re-reads the PRINT_MANIFEST_CONNOTE default on every call and overwrites the
    ''' backing field, so a value assigned through the setter is lost at the next read. It is True
    ''' when that default maps to YesNoType.Yes through the YESNO parameter's NumField1.
    ''' </summary>
    Public Shared Property PrintManifestConsignment(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bPrintManifestConsignment = clsParamVar.GetEnum(typConnection, "YESNO", _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_MANIFEST_CONNOTE"), ReturnTypes.NumField1, False) = YesNoType.Yes

            Return _bPrintManifestConsignment
        End Get
        Set(ByVal value As Boolean)
            _bPrintManifestConsignment = value
        End Set
    End Property

    Private Shared _bShowPrintManifestConsignment As Boolean = False
    ''' <summary>
    ''' Uses the hide-value flag of the same PRINT_MANIFEST_CONNOTE default. PrintManifest treats
    ''' True as "offer the consignment checkbox even when it is not ticked by default".
    ''' </summary>
    Public Shared Property ShowPrintManifestConsignment(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bShowPrintManifestConsignment = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_MANIFEST_CONNOTE")
            Return _bShowPrintManifestConsignment
        End Get
        Set(ByVal value As Boolean)
            _bShowPrintManifestConsignment = value
        End Set
    End Property

    Private Shared _bPrintClientInvoice As Boolean = False
    ''' <summary>
    ''' Same pattern as PrintManifestConsignment, for the PRINT_THIRD_PARTY_INVOICE default; a value
    ''' set through the setter does not survive the next read.
    ''' </summary>
    Public Shared Property PrintClientInvoice(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bPrintClientInvoice = clsParamVar.GetEnum(typConnection, "YESNO", _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_THIRD_PARTY_INVOICE"), ReturnTypes.NumField1, False) = YesNoType.Yes

            Return _bPrintClientInvoice
        End Get
        Set(ByVal value As Boolean)
            _bPrintClientInvoice = value
        End Set
    End Property
    Private Shared _bShowPrintClientInvoice As Boolean = False
    ''' <summary>
    ''' Hide-value flag of PRINT_THIRD_PARTY_INVOICE; it decides whether the client invoice checkbox
    ''' is offered.
    ''' </summary>
    Public Shared Property ShowPrintClientInvoice(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bShowPrintClientInvoice = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_THIRD_PARTY_INVOICE")
            Return _bShowPrintClientInvoice
        End Get
        Set(ByVal value As Boolean)
            _bShowPrintClientInvoice = value
        End Set
    End Property

    Private Shared _bPrintPickSlip As Boolean = False
    ''' <summary>
    ''' Compares the raw PRINT_PICKING_SLIP default directly with the connection's Yes value, unlike
    ''' the two properties above, which go through the YESNO enum lookup.
    ''' </summary>
    Public Shared Property PrintPickSlip(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bPrintPickSlip = _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_PICKING_SLIP") = clsYesNoVar.Yes(typConnection)
            Return _bPrintPickSlip
        End Get
        Set(ByVal value As Boolean)
            _bPrintPickSlip = value
        End Set
    End Property

    Private Shared _bShowPrintPickSlip As Boolean = False
    ''' <summary>
    ''' Hide-value flag of PRINT_PICKING_SLIP; it decides whether the pick slip checkbox is offered.
    ''' </summary>
    Public Shared Property ShowPrintPickSlip(ByVal typConnection As IConnectionVars) As Boolean
        Get
            _bShowPrintPickSlip = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_PICKING_SLIP")
            Return _bShowPrintPickSlip
        End Get
        Set(ByVal value As Boolean)
            _bShowPrintPickSlip = value
        End Set
    End Property

    ''' <summary>
    ''' When True, PrintManifest prints local delivery manifests as a tally sheet instead of the
    ''' manifest form.
    ''' </summary>
    Public Shared ReadOnly Property PrintTallySheet(ByVal typConnection As IConnectionVars) As Boolean
        Get
            Return _typManifestDefaults(typConnection).GetValue_DefaultValue("USE_TALLY_SHEET") = clsYesNoVar.Yes(typConnection)
        End Get
    End Property

    ' This is a flag used to indicate whether storage categories should be handled as CustomerOrder Documents or Line Haul delivery documents
    Public Shared ReadOnly Property ShowPrintStorageCategories(ByVal typConnection As IConnectionVars) As Boolean
        Get
            ' PrintManifest starts from this value and, for line haul, also requires
            ' ShowPrintStorageCategoriesLineHaul.
            Return _typManifestDefaults(typConnection).GetValue_DefaultValue("SHOW_STORAGE_CATEGORIES") = clsYesNoVar.Yes(typConnection)
        End Get
    End Property

    ' This is a flag used to indicate whether categories that represent LH documnts should be collated into a single printjob.
    Public Shared ReadOnly Property CollateStorageCategories(ByVal typConnection As IConnectionVars) As Boolean
        Get
            ' The hide-value flag of SHOW_STORAGE_CATEGORIES is reused here. PrintManifest
            ' collates per consignment only when this flag is set, consignment notes are chosen
            ' and at least one category is ticked.
            Return _typManifestDefaults(typConnection).GetValue_HideValue("SHOW_STORAGE_CATEGORIES")
        End Get
    End Property

    ' This is a MANDATORY flag used to indicate whether storage categories should be handled as CustomerOrder Documents or Line Haul delivery documents
    Public Shared ReadOnly Property ShowPrintStorageCategoriesLineHaul(ByVal typConnection As IConnectionVars) As Boolean
        Get
            ' For line haul manifests, PrintManifest turns storage category printing off unless
            ' this flag is set. Local deliveries rely on ShowPrintStorageCategories alone.
            Return _typManifestDefaults(typConnection).GetValue_MandatoryValue("SHOW_STORAGE_CATEGORIES")
        End Get
    End Property

    ''' <summary>
    ''' Loads everything one print needs: company, manifest, status, the rows of the stored
    ''' 'prnManifestPrintQuery' statement, the first row's consignment and subcontractor creditor,
    ''' the merged item lines and the shared templates. Errors go to the connection's handler
    ''' instead of being thrown, so callers always get an instance, though its view may be empty or
    ''' unset.
    ''' </summary>
    Public Sub New(ByVal lManifestID As Int64, typConnection As IConnectionVars, Optional ByVal sSPAFormat As String = "MANIFEST")

        Try
            Dim SQLs As New cls_SQLStatements
            Dim sSQL As String = ""
            Dim lConsignmentID As Int64 = 0
            Dim typSubcontractor As New cls_TMS_Subcontractor
            Dim lFreightTypeID As Int64 = 0

            _lManifestID = lManifestID
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            _sSPAFormat = sSPAFormat
            _typManifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False)

            ' Maps the manifest's StatusID to e_ManifestStatus through the MANIFEST_STATUS
            ' parameter's NumField1. GetManifestHeader compares the result with LoadPlan.
            _eManifestStatus = CType(clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, _typManifest.StatusID, ReturnTypes.NumField1, False, False), e_ManifestStatus)

            ' The stored statement carries the %ManifestID% and %LangID% placeholders, which are
            ' replaced as text. The query therefore decides which columns exist, and later code
            ' probes for them with Columns.Contains.
            sSQL = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnManifestPrintQuery'", typConnection).SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            ' An empty statement means the named query was not found. The exception is caught
            ' below and reported, and _dtvView stays unset.
            If sSQL = "" Then
                Throw New Exception("It seems the 'prnManifestPrintQuery' SQL Statement does not exist in current database.")
            End If

            _dtvView = typConnection.dbcConnector.GetDataView(sSQL)

            ' On a failed query the connector keeps the exception. It is reported and then cleared
            ' so it does not surface on a later call, and the constructor stops before touching
            ' any rows.
            If _dtvView Is Nothing OrElse _dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
                Exit Sub
            End If

            ' Only the first row's consignment is loaded, and its instructions and freight type
            ' appear in every footer. A failure inside is swallowed, leaving the empty defaults
            ' from the field initialisers.
            If _dtvView.Table.Columns.Contains("ConsignmentID") AndAlso _dtvView(0)("ConsignmentID").ToString <> "" Then
                Try
                    lConsignmentID = CType(_dtvView(0)("ConsignmentID").ToString, Int64)
                    _typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False, False)

                    If _typManifest.SubcontractorID > 0 Then
                        typSubcontractor = clsSubcontractor.GetSubcontractor(_typManifest.SubcontractorID, typConnection)
                    End If
                    ' With no subcontractor, typSubcontractor stays a new instance whose
                    ' CreditorID is 0. No creditor is then loaded, and the header prints the
                    ' default instance's values.
                    If typSubcontractor.CreditorID > 0 Then
                        _typCreditor = clsCreditor.GetCreditor(typSubcontractor.CreditorID, typConnection, False)
                        '_typCreditorAddress not defined anywhere else, therefore, defining it here.
                        _typCreditorAddress = _typCreditor.PostalAddress
                    End If

                    lFreightTypeID = _typConsignment.FreightTypeID
                    _sFreightType = clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, lFreightTypeID, ReturnTypes.Description, False, False)

                Catch ex As Exception
                End Try
            End If

            ' Item-level queries return one row per item. Merging must happen here, before any
            ' paging, so that heights, counts and totals all see one row per consignment line.
            If _dtvView.Table.Columns.Contains("CNItemLineID") Then
                ProcessCNItemLines(typConnection)
            End If

            ' Templates are shared by all instances. They are reloaded only when missing, when the
            ' language differs from the recorded one, or when MANIFEST_PRINT_FORMAT changed after
            ' the newest LastUpdated seen at the last load.
            If _hstFormats Is Nothing Or Not (_lLastLanguageID = sysInfo.CurrentLanguageID) Then
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "MANIFEST_PRINT_FORMAT", typConnection) Then
                LoadFormats(typConnection)
            End If

        Catch ex As Exception
            ' Any other failure is reported, and the instance is still returned with whatever
            ' fields were set before the error.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Merges each consignment line's item rows into its first row. The item numbers go into a new
    ''' Items table in the view's DataSet, the first row receives the summed cubic, weight, item and
    ''' pallet values, and the other rows of the group are flagged and then deleted.
    ''' </summary>
    Private Sub ProcessCNItemLines(typConnection As IConnectionVars)

        Try

            Dim dtbItems As New DataTable("Items")

            ' The query may already supply this flag column. When it is added here its values
            ' start as DBNull, which Val reads as 0, meaning "not yet processed".
            If Not _dtvView.Table.Columns.Contains("Deleted") Then
                _dtvView.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If

            dtbItems.Columns.Add(New DataColumn("ItemNo", GetType(Integer)))
            dtbItems.Columns.Add(New DataColumn("ConsignmentID", GetType(Int64)))
            dtbItems.Columns.Add(New DataColumn("ConsignmentLineID", GetType(Int64)))
            dtbItems.Columns.Add(New DataColumn("YNIncomplete", GetType(String)))

            ' Added as the DataSet's second table. AddConsignmentToItemsTable and GetItemLine
            ' reach it as Tables(1), so the DataSet must hold only the query table before this
            ' point.
            _dtvView.Table.DataSet.Tables.Add(dtbItems)

            ' Rows without an item line id are left as they are and never merged.
            _dtvView.RowFilter = "CNItemLineID > 0 "

            For i = 0 To _dtvView.Count - 1
                If Val(_dtvView(i)("Deleted").ToString) = 0 Then
                    AddConsignmentToItemsTable(_dtvView, i, typConnection)
                End If
            Next

            ' Commits the flag and total edits so the next RowFilter works on the new Deleted
            ' values.
            _dtvView.Table.AcceptChanges()

            _dtvView.RowFilter = "Deleted = " & YesNoType.Yes

            ' Deleting through the filtered view drops the row from the view, so the loop always
            ' deletes index 0 until the view is empty. AcceptChanges after each delete removes the
            ' row from the table instead of leaving it marked as deleted.
            While _dtvView.Count > 0
                _dtvView.Delete(0)
                _dtvView.Table.AcceptChanges()
            End While

            ' Clearing the filter restores the full view that paging and the totals read from.
            _dtvView.RowFilter = ""
            _dtvView.Table.AcceptChanges()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region " Functions for formatting the XML "

    ' Function to consolidate Items Lines of consignments
    ' ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Shared Sub AddConsignmentToItemsTable(ByVal dtvLines As DataView, ByVal iRow As Integer, typConnection As IConnectionVars)

        Dim dtvItemLines As New DataView

        Try

            Dim lrItemLine As DataRow
            Dim lConsignmentID As Int64
            Dim lConsignmentLineID As Int64
            Dim iItems As Integer
            Dim dTotalCubic As Decimal
            Dim dTotalWeight As Decimal
            Dim dTotalItems As Decimal
            Dim dTotalPallets As Decimal

            lConsignmentID = dtvLines(iRow)("ConsignmentID")
            lConsignmentLineID = dtvLines(iRow)("ConsignmentLineID")

            ' A separate view is used so that changing its filter does not disturb the caller's
            ' view, which is still being walked by index.
            dtvItemLines = New DataView(dtvLines.Table)           'Fix added because of conflict with DG

            dtvItemLines.RowFilter = "ConsignmentID = " & lConsignmentID & " AND ConsignmentLineID = " & lConsignmentLineID

            For iItems = 0 To dtvItemLines.Count - 1
                lrItemLine = dtvItemLines.Table.DataSet.Tables(1).NewRow
                lrItemLine("ConsignmentID") = lConsignmentID
                lrItemLine("ConsignmentLineID") = lConsignmentLineID
                lrItemLine("ItemNo") = dtvItemLines(iItems)("ItemNo")
                dtvItemLines.Table.DataSet.Tables(1).Rows.Add(lrItemLine)
                dtvItemLines(iItems)("Deleted") = YesNoType.Yes
                ' Totals are only summed when the query returns measure columns. They include
                ' iRow's own values, because iRow matches its own filter. Example: cubic values of
                ' 0.5, 0.25 and 0.25 leave 1.0 on the surviving row.
                If dtvItemLines.Table.Columns.Contains("Cubic") Then
                    dTotalCubic += gcmlFunction.GetValue(dtvItemLines(iItems)("Cubic").ToString, 6)
                    dTotalWeight += gcmlFunction.GetValue(dtvItemLines(iItems)("Weight").ToString, 6)
                    dTotalItems += gcmlFunction.GetValue(dtvItemLines(iItems)("Items").ToString, 6)
                    dTotalPallets += gcmlFunction.GetValue(dtvItemLines(iItems)("Pallets").ToString, 6)
                End If
            Next

            ' This must come after the loop, because the loop flagged iRow as well.
            dtvLines(iRow)("Deleted") = YesNoType.No
            dtvLines(iRow)("Cubic") = dTotalCubic
            dtvLines(iRow)("Weight") = dTotalWeight
            dtvLines(iRow)("Items") = dTotalItems
            dtvLines(iRow)("Pallets") = dTotalPallets

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            ' The helper view is disposed even on failure. The table and the new item rows stay
            ' owned by the caller's DataSet.
            dtvItemLines.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns "Y" when the consignment has more item lines overall than it has lines on this
    ''' manifest, and "N" otherwise. Example: 5 item lines but only 3 lines on this manifest gives
    ''' "Y". A query failure leaves "N", because the bare Catch swallows it.
    ''' </summary>
    Private Function ConsignmentIsIncomplete(ByVal lConsignmentID As Int64, typConnection As IConnectionVars) As String

        Dim sReturnValue As String = "N"
        Dim dstNumConsignments As New DataSet

        Try
            Dim sSQL As String = ""
            Dim iNumLines As Integer = 0
            Dim iNumItemLines As Integer = 0

            'Count the number of lines this consignment has in LINEHAUL
            sSQL = "Select COUNT(*) FROM TMS_ManifestLine WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            sSQL = sSQL & " and TMS_manifestLine.ManifestID = " & _lManifestID
            dstNumConsignments = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty gives a three-way answer, and only False_ means there is a row to
            ' read. An empty or failed query leaves the count at 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dstNumConsignments) = TrueFalseErrorType.False_ Then
                iNumLines = dstNumConsignments.Tables(0).Rows(0).Item(0)
            End If

            'Count the number of items this consignment has
            sSQL = "SELECT COUNT(*) FROM TMS_CNItemLine JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID"
            sSQL = sSQL & " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID
            dstNumConsignments = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dstNumConsignments) = TrueFalseErrorType.False_ Then
                iNumItemLines = dstNumConsignments.Tables(0).Rows(0).Item(0)
            End If

            If iNumItemLines > iNumLines Then
                sReturnValue = "Y"
            End If

        Catch
        Finally
            dstNumConsignments.Dispose()
        End Try

        Return sReturnValue

    End Function

#End Region

    ''' <summary>
    ''' Refreshes the shared template cache from MANIFEST_PRINT_FORMAT. An empty parameter set exits
    ''' without touching the current cache; otherwise a new Hashtable replaces it, so codes that
    ''' were removed disappear.
    ''' </summary>
    Private Sub LoadFormats(ByVal typConnection As IConnectionVars)

        Dim dtvTemp As New DataView

        Try
            Dim dstFormats As DataSet = typConnection.prmParameters.GetParamDataset("MANIFEST_PRINT_FORMAT", True, False)
            Dim typFormat As cls_Param

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstFormats)
                Case TrueFalseErrorType.True_
                    Exit Try
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            _hstFormats = New Hashtable

            ' The indexer overwrites duplicates, so the last row for a given code wins.
            For iRow As Int32 = 0 To dstFormats.Tables(0).Rows.Count - 1
                typFormat = typConnection.prmParameters.PopulateParam(dstFormats, iRow)
                _hstFormats(dstFormats.Tables(0).Rows(iRow).Item("Code")) = typFormat
            Next

            dtvTemp = New DataView(dstFormats.Tables(0))

            ' A descending sort puts the newest change at index 0. The empty check above
            ' guarantees that row exists.
            dtvTemp.Sort = "LastUpdated DESC"
            _dteLastUpdated = dtvTemp(0)("LastUpdated")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            dtvTemp.Dispose()
        End Try

    End Sub

#Region " DG Functions"

    ''' <summary>
    ''' Returns the DG header for the job type. It is filled with the print time, the user, the
    ''' company, and the depot and manifest fields of the row at _iLineCounter, which is the first
    ''' row the page will show. The template height comes back through dSectionHeight.
    ''' </summary>
    Private Function GetDGManifestHeader(ByVal eManifestJobType As e_ManifestJobType, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try

            Dim stbHeader As New StringBuilder

            ' Local delivery has its own template. Line haul and every other job type, including
            ' the unset default, use the line haul header.
            If eManifestJobType = e_ManifestJobType.LineHaul Then
                stbHeader.Append(GetReportXML("DangerousGoodsDecLineHaulHeader", dSectionHeight, typConnection))

            ElseIf eManifestJobType = e_ManifestJobType.LocalDelivery Then
                stbHeader.Append(GetReportXML("DangerousGoodsDecLocalHeader", dSectionHeight, typConnection))

            Else
                stbHeader.Append(GetReportXML("DangerousGoodsDecLineHaulHeader", dSectionHeight, typConnection))

            End If

            stbHeader.Replace("%PrintWhen%", typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime"))
            stbHeader.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))

            If _dtvView.Table.Columns.Contains("SubcontractorName") Then
                stbHeader.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_dtvView(0)("SubcontractorName").ToString))
            End If

            ' With no rows, the depot and manifest placeholders are left in the markup.
            If _dtvView.Table.Rows.Count > 0 Then
                stbHeader.Replace("%FromDepotName%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotName").ToString))
                stbHeader.Replace("%FromDepotAddress%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotAddress").ToString))
                stbHeader.Replace("%FromDepotPostCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotPostCode").ToString))
                stbHeader.Replace("%FromDepotCountry%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotCountry").ToString))
                stbHeader.Replace("%ToDepotName%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotName").ToString))
                stbHeader.Replace("%ToDepotAddress%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotAddress").ToString))
                stbHeader.Replace("%ToDepotPostCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotPostCode").ToString))
                stbHeader.Replace("%ToDepotCountry%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotCountry").ToString))
                stbHeader.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ManifestNumber").ToString))
                If Not IsDBNull(_dtvView(_iLineCounter)("DateEntered")) Then
                    stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(_iLineCounter)("DateEntered"), Date), "DATE_Short")))
                Else
                    stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
                End If

                stbHeader.Replace("%SealNumber%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("SealNumber").ToString))
                stbHeader.Replace("%LoadedBy%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("LoadedBy").ToString))

            End If

            sReturnValue = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Lays out DG rows from _iLineCounter on, within dAvailable millimetres. It adds each line's
    ''' height to dSectionHeight and adds the printed quantities to the Kg and Lt totals passed by
    ''' reference. At the first row that does not fit it sets _bMoreToCome and leaves the cursor on
    ''' that row, so the next page resumes there.
    ''' </summary>
    Private Function GetDGManifestLines(ByVal dAvailable As Double, ByRef dTotDGWeightKG As Double, ByRef dTotDGWeightLT As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try

            Dim stbLines As New StringBuilder
            Dim dLineHeight As Double
            Dim sLine As String = ""
            Dim dLine1Column2Width As Double
            Dim dLine1Column3Width As Double
            Dim dCurrHeight As Double
            Dim dTotalPackages As Double
            Dim sUNID As String = ""
            Dim dItems As Double
            Dim dPallets As Double

            ' When the cursor is already past the last row, nothing is produced and _bMoreToCome
            ' stays as the caller left it.
            If _iLineCounter > _dtvView.Count - 1 Then
                sReturnValue = stbLines.ToString
                Return sReturnValue
            End If

            ' Ensure we add the rembered height to the section height
            dCurrHeight = _dCurrPageHeight

            ' Work out the heights for each line based on the length of its contents
            ' This will be the height of the largest
            sLine = GetReportXML("DangerousGoodsLine", dLineHeight, typConnection, dLine1Column2Width, dLine1Column3Width)

            Dim dLine1Column2Height, dLine1Column3Height As Double
            ' cHeights keeps the template's own height as the minimum for every row.
            Dim cHeights As Double = dLineHeight

            ' The field itself is the loop variable, so the cursor moves in place; after a full
            ' pass it equals the row count. Each row's height is the largest of the template
            ' height and the wrapped heights, in 9 pt Verdana, of the shipping description and the
            ' packaging description at the template's two column widths.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1
                'Column 2 Material Description
                dLine1Column2Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView(_iLineCounter)("DGShippingDesc").ToString, dLine1Column2Width, typConnection, 0, "Verdana", 9, Drawing.FontStyle.Regular)

                'Column 3 Packaging Description
                dLine1Column3Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView(_iLineCounter)("Description").ToString, dLine1Column3Width, typConnection, 0, "Verdana", 9, Drawing.FontStyle.Regular)

                'Set the height to be used for this line
                dLineHeight = Math.Max(cHeights, Math.Max(dLine1Column2Height, dLine1Column3Height))

                ' if this will not fit on this page then move onto the next page
                If dAvailable < dLineHeight Then
                    ' Need to set this to true cos the flag it re-incialised at start of this function
                    _bMoreToCome = True
                    Exit For
                End If

                ' The template is appended and its placeholders are replaced across the whole
                ' builder. Earlier rows are already filled, so only the new copy still contains
                ' placeholders.
                stbLines.Append(sLine)

                ' %LineY1% gets the row's top and %LineY2% a point one millimetre lower. Example:
                ' the second 8 mm row on a page whose lines start at 40 gets 48 and 49.
                stbLines.Replace("%LineY1%", dCurrHeight)
                stbLines.Replace("%LineY2%", dCurrHeight + 1)

                With _dtvView(_iLineCounter)
                    ' The stored UN number is formatted by MakeUNID before it is encoded.
                    sUNID = clsDangerousGoodsUNID.MakeUNID(.Item("DGUNIDNumber").ToString)

                    stbLines.Replace("%UNIDNumber%", HttpUtility.HtmlEncode(sUNID))
                    stbLines.Replace("%ProperShippingDesc%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))

                    ' Class, sub-risk and packing group ids are printed as the Code of their
                    ' DG_CLASS, DG_SUBCLASS and DG_PACKGROUP parameter. A null id prints blank.
                    If Not IsDBNull(.Item("DGClassID")) Then
                        Dim sDGClass As String = ""
                        sDGClass = typConnection.prmParameters.GetParamID("DG_CLASS", SearchParam_Types.ID, CType(.Item("DGClassID"), String), SearchParam_SortByTypes.Code)

                        stbLines.Replace("%Class%", HttpUtility.HtmlEncode(sDGClass))
                    Else
                        stbLines.Replace("%Class%", HttpUtility.HtmlEncode(""))

                    End If

                    'Retrieving Sub Risk Code and input it to report

                    If Not IsDBNull(.Item("DGSubClassID")) Then
                        Dim sDGSubClass As String = ""
                        sDGSubClass = typConnection.prmParameters.GetParamID("DG_SUBCLASS", SearchParam_Types.ID, CType(.Item("DGSubClassID"), String), SearchParam_SortByTypes.Code)

                        stbLines.Replace("%SubRisk%", HttpUtility.HtmlEncode(sDGSubClass))
                    Else
                        stbLines.Replace("%SubRisk%", HttpUtility.HtmlEncode(""))

                    End If

                    'Get Packaging Group

                    If Not IsDBNull(.Item("DGPackGroupID")) Then
                        Dim sDGPackGroup As String = ""
                        sDGPackGroup = typConnection.prmParameters.GetParamID("DG_PACKGROUP", SearchParam_Types.ID, CType(.Item("DGPackGroupID"), String), SearchParam_SortByTypes.Code)

                        stbLines.Replace("%PackagingGroup%", HttpUtility.HtmlEncode(sDGPackGroup))
                    Else
                        stbLines.Replace("%PackagingGroup%", HttpUtility.HtmlEncode(""))

                    End If

                    stbLines.Replace("%PackageType%", HttpUtility.HtmlEncode(.Item("Description").ToString))

                    'Work out which is larger between Pallets and Items (We will be using the larger value)

                    dPallets = 0
                    If Not IsDBNull(.Item("Pallets")) Then
                        dPallets = CDbl(.Item("Pallets"))
                    End If

                    dItems = 0
                    If Not IsDBNull(.Item("Items")) Then
                        dItems = CDbl(.Item("Items"))
                    End If

                    ' The package count is the larger of pallets and items, with null counting as
                    ' 0. Example: 2 pallets and 10 items print 10; 3 pallets and no items print 3.
                    If dPallets > dItems Then
                        dTotalPackages = dPallets
                    Else
                        dTotalPackages = dItems
                    End If

                    stbLines.Replace("%NumPackages%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalPackages, "Decimal")))

                    'Quantity per UN Number

                    ' Compute the total weight for each DG Line for footer and fpr DG total at bottom of report
                    If Not IsDBNull(.Item("DGWeightValue")) AndAlso Not IsDBNull(.Item("DGWeightType")) Then
                        ' Weight type "K" adds to the Kg total and "L" to the Lt total, and
                        ' GetDGWeightTotal prints both per page. Any other type, or a missing
                        ' value, prints no quantity and adds nothing.
                        If .Item("DGWeightType") = "K" Then
                            dTotDGWeightKG = CType(dTotDGWeightKG + .Item("DGWeightValue"), Double)
                            stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("DGWeightValue").ToString, 2), Double), "Decimal") & " Kg"))
                        ElseIf .Item("DGWeightType") = "L" Then
                            dTotDGWeightLT = CType(dTotDGWeightLT + .Item("DGWeightValue"), Double)
                            stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("DGWeightValue").ToString, 2), Double), "Decimal") & " Lt"))
                        Else
                            stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                            stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                        End If
                    Else
                        stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                        stbLines.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                    End If

                    stbLines.Replace("%Reference%", HttpUtility.HtmlEncode(.Item("Reference")))
                    stbLines.Replace("%ConNoteNumber%", HttpUtility.HtmlEncode(.Item("Consignment_Number")))
                End With

                ' Remember the page height
                dCurrHeight = dCurrHeight + dLineHeight
                ' Increase the size of this section report
                dSectionHeight = dSectionHeight + dLineHeight
                ' Reduce the size of the space available on the current report by Total Width of members of same grouping
                dAvailable -= dLineHeight

            Next

            sReturnValue = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' The footer template needs no data; only its markup and height are returned.
    ''' </summary>
    Private Function GetDGManifestFooter(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbFooter As New StringBuilder

        Try
            stbFooter.Append(GetReportXML("DangerousGoodsDecFooter", dSectionHeight, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbFooter.ToString

    End Function

    ''' <summary>
    ''' Replaces _dtvView with the 'prnManifestDGPrintQuery' rows for the manifest, sorted by UN
    ''' number. Callers must be finished with the merged manifest rows, because this view takes
    ''' their place.
    ''' </summary>
    Private Sub InitDGDocument(ByVal lManifestID As Int64, typConnection As IConnectionVars)

        Try
            Dim sSQL As String = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnManifestDGPrintQuery'", typConnection).SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            _dtvView = typConnection.dbcConnector.GetDataView(sSQL)
            _dtvView.Sort = "DGUNIDNumber"

            System.Console.WriteLine(_dtvView.Table.Rows.Count)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Appends DG declaration pages to _sPages, using the same fill-then-store loop as
    ''' PrintDocument but against the fixed dDGPageHeight. It first resets the DG page counter,
    ''' cursor, height and page buffer, so it can follow manifest pages that are already stored.
    ''' </summary>
    Private Sub AppendDGDocument(ByVal eManifestJobType As e_ManifestJobType, typConnection As IConnectionVars)
        Try
            Dim sDGManifestHeader As String
            Dim dHeaderHeight As Double
            Dim dLineHeight As Double
            Dim sDGManifestFooter As String
            Dim dFooterHeight As Double
            Dim sDGManifestWeightSum As String
            Dim dWeightSumHeight As Double
            Dim dTotDGWeightKG As Double
            Dim dTotDGWeightLT As Double

            ' Initialize vars that we want to evaluate at top of loop
            sDGManifestHeader = ""
            sDGManifestFooter = ""
            sDGManifestWeightSum = ""
            _iDGPageNumber = 0
            _iLineCounter = 0
            _dCurrPageHeight = 0
            dTotDGWeightKG = 0
            dTotDGWeightLT = 0
            _stbCurrentPage = New StringBuilder

            ' Only get the footer once as it will never change
            sDGManifestFooter = GetDGManifestFooter(dFooterHeight, typConnection)

            ' Called before the loop only to learn the weight block's height, which is then taken
            ' off every page's space for lines.
            sDGManifestWeightSum = GetDGWeightTotal(dTotDGWeightKG, dTotDGWeightLT, dWeightSumHeight, typConnection)

            ' Now loop through the document "filling a page, then starting on the next" until all the section has been covered
            _bMoreToCome = True
            While _bMoreToCome
                ' Get the header for the next page - doesn't change in this report (except for page number which is done when document is finished
                sDGManifestHeader = GetDGManifestHeader(eManifestJobType, dHeaderHeight, typConnection)
                ' Cleared before the lines are laid out; only GetDGManifestLines sets it again,
                ' when a row overflows.
                _bMoreToCome = False

                ' In practice, only the last pag e in the document will have a backer normally, except for very data-rich pages
                If _iDGPageNumber > 0 Then      ' This sub is auto-incremented - never gets to 0 once we start
                    ' Add a new element to the array - this will be next page to be worked on
                    ReDim Preserve _sPages(_sPages.Length)
                    ' Write the old (copmleted page) to the array
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    ' re-initialise the page
                    _stbCurrentPage = New StringBuilder

                    ' Remember the page height
                    _dCurrPageHeight = 0        'Header height set to 0 as it remains the same after calling GetManifestHeader page by page
                End If

                ' Counted after the store check, so the first pass never stores a page; from the
                ' second pass on, the previous page is stored before the new header goes in.
                _iDGPageNumber += 1

                ' Add the heading for the page of the section we are about to commence
                _stbCurrentPage.Append(sDGManifestHeader)
                ' Remember the page height
                _dCurrPageHeight += dHeaderHeight

                ' The line builder adds to the height it is given, so the height is zeroed for
                ' every page.
                dLineHeight = 0

                ' Add the members of the group
                _stbCurrentPage.Append(GetDGManifestLines(dDGPageHeight - dWeightSumHeight, dTotDGWeightKG, dTotDGWeightLT, dLineHeight, typConnection))

                ' Remember the page height
                _dCurrPageHeight += dLineHeight

                ' Add the DG Weight sum for current page
                dLineHeight = 0
                ' Rebuilt after the lines, so the block shows cumulative Kg and Lt totals up to
                ' this page. Example: 100 Kg on page one and 50 Kg on page two make page two show
                ' 150 Kg.
                sDGManifestWeightSum = GetDGWeightTotal(dTotDGWeightKG, dTotDGWeightLT, dWeightSumHeight, typConnection)
                _stbCurrentPage.Append(sDGManifestWeightSum)

                ' Home this is a large enough page to fit the footer
                sDGManifestFooter = GetDGManifestFooter(dFooterHeight, typConnection)
                _stbCurrentPage.Append(sDGManifestFooter)

            End While

            ' Send the last page to the array
            ReDim Preserve _sPages(_sPages.Length)
            ' Stores the page that is still open when the loop ends.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the manifest pages from the loaded rows and sends them to PDF, printer or preview. A
    ''' DG declaration is appended when configured and a printed row carried a DG flag. Prices and
    ''' page totals appear only with the mnuManifest_PrintPriced permission, and the manifest is
    ''' flagged as printed afterwards whichever output was used.
    ''' </summary>
    Public Sub PrintDocument(ByVal eManifestJobType As e_ManifestJobType, typConnection As IConnectionVars, Optional ByVal bSendToPrinterOnly As Boolean = False, Optional ByVal pstSettings As Drawing.Printing.PrinterSettings = Nothing, Optional ByVal bPrintToPDF As Boolean = False, Optional ByVal sReportName As String = "")

        Try

            Dim sManifestFooter As String
            Dim dManifestFooterHeight As Double
            Dim sManifestHeader As String
            Dim dManifestHeaderHeight As Double
            Dim dManifestLineHeight As Double
            Dim sManifestTotals As String
            Dim dManifestTotalsHeight As Double
            Dim dPreferredStartHeight As Double
            Dim bAnyDangerousGoods As Boolean

            Dim clsTotalsData As New cls_ReportTotalsData

            Dim bCanSeePrices As Boolean = typConnection.chlHandler.SecurityObject.Permission("mnuManifest_PrintPriced")

            ' Initialize vars that we want to ealuate at top of loop
            sManifestFooter = ""
            sManifestTotals = ""
            sManifestHeader = ""
            ' _sPages starts empty, so the ReDim Preserve growth below begins at one page.
            _sPages = New String() {}

            ' Built once up front only to learn the footer's height; it is rebuilt at its real
            ' position on every page.
            sManifestFooter = GetManifestFooter(0, clsTotalsData, dManifestFooterHeight, typConnection)
            ' The totals height is also learned first, so its space can be reserved from the
            ' lines. Without price permission it stays 0 and no space is reserved.
            If bCanSeePrices Then sManifestTotals = GetManifestTotal(clsTotalsData, dManifestTotalsHeight, typConnection)

            ' Grand totals must exist before the first header is built, because headers and
            ' footers print them on every page.
            GetManifestGrandTotals(clsTotalsData, typConnection)

            ' Now loop through the document "filling a page, then starting on the next" until all the section has been covered
            _bMoreToCome = True
            While _bMoreToCome
                ' Get the header for the next page
                sManifestHeader = GetManifestHeader(eManifestJobType, dManifestHeaderHeight, clsTotalsData, typConnection)
                ' Cleared before the lines are laid out; GetManifestLines sets it again when a row
                ' overflows, and that is what creates the next page.
                _bMoreToCome = False

                ' In practice, only the last pag e in the document will have a backer normally, except for very data-rich pages
                If _iManPageNumber > 0 Then      ' This sub is auto-incremented - never gets to 0 once we start
                    ' Add a new element to the array - this will be next page to be worked on
                    ReDim Preserve _sPages(_sPages.Length)
                    ' Write the old (copmleted page) to the array
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    ' re-initialise the page
                    _stbCurrentPage = New StringBuilder

                    ' Remember the page height
                    _dCurrPageHeight = 0        'Header height set to 0 as it remains the same after calling GetManifestHeader page by page
                End If

                ' Counted after the store check, so the first pass keeps the page buffer as it is.
                _iManPageNumber += 1

                ' Add the heading for the page of the section we are about to commence
                _stbCurrentPage.Append(sManifestHeader)         'If previous page finished at height 200mm, heading should still start at dManifestHeight = 210
                ' Remember the page height
                _dCurrPageHeight += dManifestHeaderHeight

                ' Each optional section reports its height through this variable. The height is
                ' added to the page position and zeroed before the next section.
                dPreferredStartHeight = 0

                ' Initialize totals
                clsTotalsData.dPageTotalWeight = 0
                ' Page totals restart on every page; the grand totals computed earlier are left
                ' untouched.
                clsTotalsData.dPageTotalCubic = 0
                clsTotalsData.lPageTotalConsignments = 0
                clsTotalsData.dPageTotalItems = 0
                clsTotalsData.dPageTotalConsignmentCost = 0

                ' Add the Fleet section
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_FLEET", EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' Fleet, drivers, times and the column header are printed when their
                    ' MF_PRINT_* default equals the connection's Yes value. Each is repeated on
                    ' every page, stacked in this order below the header.
                    _stbCurrentPage.Append(GetManifestFleet(dPreferredStartHeight, typConnection))
                    ' Remember the page height
                    _dCurrPageHeight += dPreferredStartHeight
                    dPreferredStartHeight = 0
                End If

                ' Add the Drivers section
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_DRIVERS", EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    _stbCurrentPage.Append(GetManifestDrivers(dPreferredStartHeight, typConnection))
                    ' Remember the page height
                    _dCurrPageHeight += dPreferredStartHeight
                    dPreferredStartHeight = 0
                End If

                ' Add the Time details section (if needed)
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_TIMES", EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    _stbCurrentPage.Append(GetManifestTimes(dPreferredStartHeight, typConnection))
                    ' Remember the page height
                    _dCurrPageHeight += dPreferredStartHeight
                    dPreferredStartHeight = 0
                End If

                ' Add the LineHeader
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_LINEHEADER", EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    _stbCurrentPage.Append(GetManifestLineHeader(dPreferredStartHeight, typConnection))
                    ' Remember the page height
                    _dCurrPageHeight += dPreferredStartHeight
                    dPreferredStartHeight = 0
                End If

                ' The lines get whatever remains of the 210 mm page after the parts already
                ' placed, the footer and the totals. Example: a 45 mm header and an 8 mm column
                ' header, a 50 mm footer and 10 mm of totals leave 210 − 53 − 50 − 10 = 97 mm.
                dManifestLineHeight = 0

                ' Add the members of the group
                _stbCurrentPage.Append(GetManifestLines(dPageHeight - _dCurrPageHeight - dManifestFooterHeight - dManifestTotalsHeight, dManifestLineHeight, clsTotalsData, bAnyDangerousGoods, bCanSeePrices, typConnection))

                ' Remember the page height
                _dCurrPageHeight += dManifestLineHeight
                dManifestLineHeight = 0

                ' Add the Totals for current page
                If bCanSeePrices Then
                    ' Rebuilt after the lines, so it carries this page's amounts and sits at the
                    ' height the lines reached.
                    sManifestTotals = GetManifestTotal(clsTotalsData, dManifestTotalsHeight, typConnection)
                    _stbCurrentPage.Append(sManifestTotals)
                End If

                ' Home this is a large enough page to fit the footer
                If _dCurrPageHeight <= dPageHeight - dManifestFooterHeight Then
                    ' The footer is placed so that it ends at the page bottom. Example: a 50 mm
                    ' footer starts at 160.
                    dPreferredStartHeight = dPageHeight - dManifestFooterHeight
                Else
                    dPreferredStartHeight = dPageHeight - dManifestFooterHeight
                End If

                ' Always add the footer
                sManifestFooter = GetManifestFooter(dPreferredStartHeight, clsTotalsData, dManifestFooterHeight, typConnection)
                _stbCurrentPage.Append(sManifestFooter)

            End While

            ' Send the last page to the array
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' GetPrintingImages receives the last page's markup and the image table. The two
            ' barcode entries are then set under fixed keys, both built from the first row's
            ' ManifestNumber with the MANIFEST and CONSIGNMENT barcode settings.
            clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection)
            _hstImages("BARCODE_MANIFEST") = clsBarCodeInfo.GetBarCodeImage("MANIFEST", CType(_dtvView(0)("ManifestNumber"), String), typConnection, False)
            _hstImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CType(_dtvView(0)("ManifestNumber"), String), typConnection, False)

            ' Page numbers are filled in only now, because the page count is known only after
            ' paging ends. Example: three pages get %PageNo% 1, 2 and 3, and %NumPages% 3.
            For iRow As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iRow))
                _stbCurrentPage.Replace("%PageNo%", iRow + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iRow) = _stbCurrentPage.ToString
            Next

            Dim ppwPrintPreview As New PrintPreview(False)

#Region "Version 3.3.15 In-house only, Editing"
            ' Superusers get a preview they can edit.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ppwPrintPreview.EditingMode = True
            End If
#End Region

            ' Add the DG Documentation if necessary
            ' (format contstant is set to YesNoType.No)
            If Val(_typManifestDefaults(typConnection).GetValue("MANIFEST_DG_DOCUMENT", EnumReturnValue.DefaultValue)) <> clsYesNoVar.GetValue(typConnection, YesNoType.No, ReturnTypes.ID) And bAnyDangerousGoods Then
                ' DG pages are added when MANIFEST_DG_DOCUMENT is anything other than the No value
                ' and GetManifestLines saw a non-empty DGFlag. iPages marks where those pages
                ' begin, so they are numbered on their own. Example: 3 manifest pages and 2 DG
                ' pages give the DG pages 1 of 2 and 2 of 2, while the manifest keeps 1 to 3 of 3.
                Dim iPages As Integer = _sPages.Length

                ' After this call _dtvView holds DG rows, so nothing below may read manifest rows.
                InitDGDocument(_lManifestID, typConnection)
                If _dtvView.Table.Rows.Count <> 0 Then
                    AppendDGDocument(eManifestJobType, typConnection)
                Else
                    ' With no DG rows, only a message is shown and no DG pages are added.
                    typConnection.chlHandler.MLMsg_Handler("clsPrintManifestDGPrint_1", MsgBoxStyle.Exclamation)

                End If

                For iRow As Integer = iPages To _sPages.Length - 1
                    _stbCurrentPage = New StringBuilder(_sPages(iRow))
                    _stbCurrentPage.Replace("%PageNo%", iRow - iPages + 1)
                    _stbCurrentPage.Replace("%NumPages%", _sPages.Length - iPages)
                    _sPages(iRow) = _stbCurrentPage.ToString
                Next

            End If

            ' PDF output needs both the flag and a report name. Otherwise the printer is used when
            ' requested, with the given settings if there are any, and the preview in every other
            ' case.
            If bPrintToPDF And sReportName <> "" Then
                ppwPrintPreview.PrintToPDF(sReportName, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)

            ElseIf bSendToPrinterOnly Then
                If pstSettings IsNot Nothing Then
                    ppwPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    ppwPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If

            Else
                ppwPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)

            End If

            ' Now Flag manifest as having been printed
            clsTMS_Manifest.UpdatePrintedFlag(_lManifestID, YesNoType.Yes, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Prints only the DG declaration. It loads the DG rows, pages them with AppendDGDocument,
    ''' numbers the pages and sends them to printer or preview. It does not mark the manifest as
    ''' printed.
    ''' </summary>
    Public Sub PrintDangerousGoodsDeclaration(ByVal eManifestJobType As e_ManifestJobType, typConnection As IConnectionVars, Optional ByVal bSendToPrinterOnly As Boolean = False, Optional ByVal pstSettings As Drawing.Printing.PrinterSettings = Nothing)

        Try

            Dim ppwPrintPreview As New PrintPreview(False)

#Region "Version 3.3.15 In-house only, Editing"
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ppwPrintPreview.EditingMode = True
            End If
#End Region

            ' Starts a fresh page list, because AppendDGDocument only appends to it.
            _sPages = {}

            ' Add the DG Documentation
            ' (format contstant is set to YesNoType.Yes)
            InitDGDocument(_lManifestID, typConnection)
            If _dtvView.Table.Rows.Count <> 0 Then
                AppendDGDocument(eManifestJobType, typConnection)
            Else
                typConnection.chlHandler.MLMsg_Handler("clsPrintManifestDGPrint_1", MsgBoxStyle.Exclamation)

            End If

            ' Guarded because having no DG rows leaves _sPages empty.
            If _sPages.Length > 0 Then clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection)

            For iRow As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iRow))
                _stbCurrentPage.Replace("%PageNo%", iRow + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iRow) = _stbCurrentPage.ToString
            Next

            If bSendToPrinterOnly Then
                If pstSettings IsNot Nothing Then
                    ppwPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    ppwPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If

            Else
                ppwPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region " Functions for formatting the XML "

    ''' <summary>
    ''' Sums weight, cubic, items and total amount over every row in the view, and counts the rows
    ''' as consignments. Item rows are already merged, so each consignment line counts once.
    ''' Example: rows of 100, 250 and 50 kg give 400 kg and a count of 3.
    ''' </summary>
    Private Sub GetManifestGrandTotals(ByRef clsTotalsData As cls_ReportTotalsData, typConnection As IConnectionVars)
        Try
            clsTotalsData.dGrandTotalWeight = 0
            clsTotalsData.dGrandTotalCubic = 0
            clsTotalsData.dGrandTotalItems = 0
            clsTotalsData.lGrandTotalConsignments = 0
            clsTotalsData.dGrandTotalConsignmentCost = 0

            For lRow As Int64 = 0 To _dtvView.Count - 1
                With _dtvView(lRow)

                    clsTotalsData.dGrandTotalWeight += CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, -1))
                    clsTotalsData.dGrandTotalCubic += CDbl(gcmlFunction.GetValue(.Item("Cubic").ToString, -1))
                    clsTotalsData.dGrandTotalItems += CDbl(gcmlFunction.GetValue(.Item("Items").ToString, -1))
                    clsTotalsData.dGrandTotalConsignmentCost += gcmlFunction.GetValue(.Item("TotalAmount").ToString, -1)

                End With
            Next

            clsTotalsData.lGrandTotalConsignments = _dtvView.Count

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one page header from the chosen template, filling the company, subcontractor
    ''' creditor, depot, manifest and grand total placeholders. Depot and manifest fields come from
    ''' the row at _iLineCounter, which is the first row the page will print, so this must run
    ''' before the page's lines move the cursor.
    ''' </summary>
    Private Function GetManifestHeader(ByVal eManifestJobType As e_ManifestJobType, ByRef dSectionHeight As Double, ByVal clsTotalsData As cls_ReportTotalsData, ByVal typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""
        Dim sSubcontractorZipCodeCountry As String = ""

        Try

            Dim stbHeader As New System.Text.StringBuilder
            Dim bLoadPlan As Boolean = False
            Dim sCompanyAddress As String = ""

            ' If the manifest status is loadplan only, we need to temporarily change
            ' the page format constant to $$LOAD_PLAN
            If _eManifestStatus = e_ManifestStatus.LoadPlan AndAlso Val(_typManifestDefaults(typConnection).GetValue("PRINT_LOAD_PLAN", EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                ' Load plan templates are used only when the manifest is in LoadPlan status and
                ' the PRINT_LOAD_PLAN default equals Yes.
                bLoadPlan = True
            End If

            ' Bit messy, but sSPAFOrmat is used for custom uppercase format, bLoadPlan and 
            If bLoadPlan Then
                If eManifestJobType = e_ManifestJobType.LineHaul Then
                    stbHeader.Append(GetReportXML("LoadPlanLineHaulHeader", dSectionHeight, typConnection))
                ElseIf eManifestJobType = e_ManifestJobType.LocalDelivery Then
                    stbHeader.Append(GetReportXML("LoadPlanLocalHeader", dSectionHeight, typConnection))
                Else
                    stbHeader.Append(GetReportXML("LoadPlanLineHaulHeader", dSectionHeight, typConnection))
                End If
            Else
                ' Template order: load plan first, then the SPA format given to the constructor,
                ' then the job type. Unknown job types get the line haul template.
                If _sSPAFormat = "SPA" Then
                    ' special handling for some SPA Sub Contractors. Do not reinit the 3rd character of the report name
                    stbHeader.Append(GetReportXML("ManifestLineHaulHeader_SPA", dSectionHeight, typConnection))
                ElseIf eManifestJobType = e_ManifestJobType.LineHaul Then
                    stbHeader.Append(GetReportXML("ManifestLineHaulHeader", dSectionHeight, typConnection))
                ElseIf eManifestJobType = e_ManifestJobType.LocalDelivery Then
                    stbHeader.Append(GetReportXML("ManifestLocalHeader", dSectionHeight, typConnection))
                Else
                    stbHeader.Append(GetReportXML("ManifestLineHaulHeader", dSectionHeight, typConnection))
                End If
            End If

            stbHeader.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")))
            stbHeader.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbHeader.Replace("%PrintedByName%", HttpUtility.HtmlEncode(clsUser.GetUser(typConnection.chlHandler.UserID, typConnection).Name))

            With _typCompanyInfo
                ' The company address takes two lines, each ended by CRLF: street first, then
                ' suburb, state code and postcode.
                sCompanyAddress = .PostalAddress.Address & vbCrLf & .PostalAddress.Suburb & " " & .PostalAddress._StateCode & " " & .PostalAddress.Postcode & vbCrLf
                stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sCompanyAddress))
                stbHeader.Replace("%CompanyTelephone%", HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%CompanyFax%", HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%CompanyWeb%", HttpUtility.HtmlEncode(.WebAddress))
                stbHeader.Replace("%CompanyEmail%", HttpUtility.HtmlEncode(.EmailAddress))
                stbHeader.Replace("%CompanyContact%", HttpUtility.HtmlEncode(.OperationContact))
            End With

            stbHeader.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_typCreditor.Name))
            stbHeader.Replace("%SubcontractorAddress%", HttpUtility.HtmlEncode(_typCreditorAddress.Address))
            ' The subcontractor postcode placeholder holds suburb and postcode together, e.g.
            ' "Springfield 4000".
            sSubcontractorZipCodeCountry = _typCreditorAddress.Suburb & " " & _typCreditorAddress.Postcode
            stbHeader.Replace("%SubcontractorPostCode%", HttpUtility.HtmlEncode(sSubcontractorZipCodeCountry))
            stbHeader.Replace("%SubcontractorCountry%", HttpUtility.HtmlEncode(_typCreditorAddress._CountryDescription))

            stbHeader.Replace("%FromDepotCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotCode").ToString))
            stbHeader.Replace("%FromDepotName%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotName").ToString))
            stbHeader.Replace("%FromDepotAddress%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotAddress").ToString))
            stbHeader.Replace("%FromDepotPostCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotPostCode").ToString))
            stbHeader.Replace("%FromDepotCountry%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("FromDepotCountry").ToString))

            stbHeader.Replace("%ToDepotCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotCode").ToString))
            stbHeader.Replace("%ToDepotName%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotName").ToString))
            stbHeader.Replace("%ToDepotAddress%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotAddress").ToString))
            stbHeader.Replace("%ToDepotPostCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotPostCode").ToString))
            stbHeader.Replace("%ToDepotCountry%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ToDepotCountry").ToString))

            stbHeader.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("ManifestNumber").ToString))
            stbHeader.Replace("%RouteCode%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("RouteCode").ToString))

            If Not IsDBNull(_dtvView(_iLineCounter)("DateEntered")) Then
                stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(_iLineCounter)("DateEntered"), Date), "DATE_Short")))
            Else
                stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
            End If

            ' Estimated times are filled only when the query returns those columns, and a null
            ' prints blank. Without the column, the placeholder stays in the markup.
            If _dtvView.Table.Columns.Contains("EstStartDateTime") Then
                stbHeader.Replace("%EstStartDateTime%", If(IsDBNull(_dtvView(_iLineCounter)("EstStartDateTime")), "", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(_iLineCounter)("EstStartDateTime"), Date), "DATE_andTime"))))
            End If

            If _dtvView.Table.Columns.Contains("EstFinishDateTime") Then
                stbHeader.Replace("%EstFinishDateTime%", If(IsDBNull(_dtvView(_iLineCounter)("EstFinishDateTime")), "", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(_iLineCounter)("EstFinishDateTime"), Date), "DATE_andTime"))))
            End If

            stbHeader.Replace("%SealNumber%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("SealNumber").ToString))
            stbHeader.Replace("%LoadedBy%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("LoadedBy").ToString))
            stbHeader.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(_dtvView(_iLineCounter)("SubcontractorCost"), Double), "Currency").ToString))
            stbHeader.Replace("%Note%", HttpUtility.HtmlEncode(_dtvView(_iLineCounter)("Note").ToString))
            stbHeader.Replace("%GrandTotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalWeight, "Decimal")))
            stbHeader.Replace("%GrandTotalCubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalCubic, "Round_3")))
            stbHeader.Replace("%GrandTotalItems%", HttpUtility.HtmlEncode(clsTotalsData.dGrandTotalItems.ToString))
            stbHeader.Replace("%GrandTotalConNotes%", HttpUtility.HtmlEncode(clsTotalsData.lGrandTotalConsignments.ToString))

            sReturnValue = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Builds the footer with its top at dPreferredStartHeight. Every vertical coordinate in the
    ''' template is relative: the named %LineYF*% and %LineYC*% markers get fixed offsets added, and
    ''' each %FP&lt;n&gt;% marker gets n added. Content comes from the first row, so every page
    ''' shows the same manifest details, alongside that page's weight total.
    ''' </summary>
    Private Function GetManifestFooter(ByVal dPreferredStartHeight As Double, ByVal clsTotalsData As cls_ReportTotalsData, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbHeader As New StringBuilder
        Dim dStartHeight As Double = dPreferredStartHeight ' Used for footer accuraccty, this variable is used to add footer numbers without altering the original variable.

        Try
            ' Matches markers such as %FP12% or %FP12.5%; group 1 is the number without the
            ' percent signs.
            Dim reg As New Regex("%FP((\d)+(\.(\d)+)?)%")
            If _sSPAFormat = "SPA" Then
                stbHeader.Append(GetReportXML("ManifestFooter_SPA", dSectionHeight, typConnection))
            Else
                stbHeader.Append(GetReportXML("ManifestFooter", dSectionHeight, typConnection))
            End If
            ' Manifest footer
            clsCommonFunctions.SetXMLPosition(stbHeader, "LineY@", dStartHeight, typConnection) '231') - 40)

            'Footer Stuff
            stbHeader.Replace("%LineYF1%", dStartHeight) '231)    ' top line
            ' The closing percent sign stops %LineYF1% from matching inside %LineYF10% to
            ' %LineYF19%, so the order of replacement does not matter. Example: with the footer at
            ' 160, %LineYF2% becomes 166 and %LineYF18% becomes 167.5.
            stbHeader.Replace("%LineYF2%", dStartHeight + 6) '237)    ' comments
            stbHeader.Replace("%LineYF3%", dStartHeight + 14) '245)    ' Top Line of Client Instructions
            stbHeader.Replace("%LineYF4%", dStartHeight + 10) '241)    ' Line with Recieved in Good Condition
            stbHeader.Replace("%LineYF5%", dStartHeight + 20) '251)    ' Entered by
            stbHeader.Replace("%LineYF6%", dStartHeight + 26) '257)    ' Print subcontreactor total costs
            stbHeader.Replace("%LineYF7%", dStartHeight + 32) '263)    ' driver details
            stbHeader.Replace("%LineYF8%", dStartHeight + 38) '269)    ' driver details
            stbHeader.Replace("%LineYF9%", dStartHeight + 44) '275)    ' driver details
            stbHeader.Replace("%LineYF10%", dStartHeight + 50) '281)    ' driver details
            stbHeader.Replace("%LineYF11%", dStartHeight + 30) '261)    ' driver details
            stbHeader.Replace("%LineYF12%", dStartHeight + 12) '243)    ' driver details (Line1Column1)
            stbHeader.Replace("%LineYF13%", dStartHeight + 18) '249)    ' driver details (Line2Column1)
            stbHeader.Replace("%LineYF14%", dStartHeight + 24) '255)    ' driver details (Line3Column1)
            stbHeader.Replace("%LineYF15%", dStartHeight + 36) '267)    ' driver details (daLine3Column3)
            stbHeader.Replace("%LineYF16%", dStartHeight + 42) '273)    ' driver details (daLine4Column3)
            stbHeader.Replace("%LineYF17%", dStartHeight + 48) '279)    ' driver details (daLine5Column3)
            stbHeader.Replace("%LineYF18%", dStartHeight + 7.5) 'bounding boxes
            stbHeader.Replace("%LineYF19%", dStartHeight + 13.5) 'bounding boxes
            stbHeader.Replace("%LineYF20%", dStartHeight + 19.5) 'bounding boxes
            stbHeader.Replace("%LineYF20B%", dStartHeight + 25.5) '(This no. is for footLine3column3)
            stbHeader.Replace("%LineYF21%", dStartHeight + 31.5) 'bounding boxes 
            stbHeader.Replace("%LineYF22%", dStartHeight + 37.5) 'bounding boxes
            stbHeader.Replace("%LineYF23%", dStartHeight + 43.5) 'bounding boxes
            stbHeader.Replace("%LineYF24%", dStartHeight + 7) 'bounding boxes for annexure A line 
            stbHeader.Replace("%LineYF25%", dStartHeight + 27) '(box below instructions)

            ' The LineYC markers follow the same relative scheme for the company and driver block.
            stbHeader.Replace("%LineYC1%", dStartHeight + 6) '237)    ' logo & depot section has %Y
            stbHeader.Replace("%LineYC2%", dStartHeight + 7) '238)    ' route code & no of consignment
            stbHeader.Replace("%LineYC3%", dStartHeight + 8) '239)    ' route code
            stbHeader.Replace("%LineYC4%", dStartHeight + 10) '241)    ' email address
            stbHeader.Replace("%LineYC5%", dStartHeight + 10.5) '241.5)    ' email address
            stbHeader.Replace("%LineYC6%", dStartHeight + 12) '243)    ' driver details
            stbHeader.Replace("%LineYC7%", dStartHeight + 13) '244)    ' driver details
            stbHeader.Replace("%LineYC8%", dStartHeight + 14) '245)    ' driver details
            stbHeader.Replace("%LineYC9%", dStartHeight + 15) '246)    ' driver details
            stbHeader.Replace("%LineYC10%", dStartHeight + 18) '249)    ' driver details
            stbHeader.Replace("%LineYC11%", dStartHeight + 19) '250)    ' driver details
            stbHeader.Replace("%LineYC12%", dStartHeight + 20) '251)    ' driver details
            stbHeader.Replace("%LineYC13%", dStartHeight + 21) '252)    ' driver details
            stbHeader.Replace("%LineYC14%", dStartHeight + 24) '255)    ' driver details
            stbHeader.Replace("%LineYC15%", dStartHeight + 25) '256)    ' driver details
            stbHeader.Replace("%LineYC16%", dStartHeight + 26) '257)    ' driver details
            stbHeader.Replace("%LineYC17%", dStartHeight + 27) '258)    ' driver details
            stbHeader.Replace("%LineYC18%", dStartHeight + 30) '261)    ' driver details
            stbHeader.Replace("%LineYC19%", dStartHeight + 32) '263)    ' driver details

            'Added to fix Footer where the %FP# DO NOT add to %LineY#-
            Dim words As MatchCollection = reg.Matches(stbHeader.ToString)
            ' Matches are taken from a snapshot of the text, so their indexes drift once earlier
            ' markers are replaced by text of a different length; iReplacedCount carries that
            ' drift. Example: with the footer at 160, "%FP6%" (5 characters) becomes "166" (3
            ' characters), moving later matches 2 characters left.
            Dim iReplacedCount As Integer = 0

            For Each word As Match In words
                Dim start As Integer = word.Groups.Item(0).Index
                Dim length As Integer = word.Groups.Item(0).Length
                Dim number As Double = Double.Parse(word.Groups.Item(1).Value) + dStartHeight
                Dim replacementStr As String = number.ToString
                stbHeader.Remove(start + iReplacedCount, length) 'replace until index
                stbHeader.Insert(start + iReplacedCount, number.ToString) 'replace until index
                iReplacedCount = iReplacedCount + (replacementStr.Length - length)
            Next

            ' This data from note on manifest First, then their consignment instructions if manifest is not filled then use their consignment instructions. 

            If _dtvView.Table.Rows.Count > 0 Then
                ' Manifest details come from the first row; with no rows, each placeholder is
                ' blanked instead.
                stbHeader.Replace("%Note%", HttpUtility.HtmlEncode(_dtvView(0)("Note").ToString))

                stbHeader.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_dtvView(0)("SubcontractorName").ToString))
                If Not IsDBNull(_dtvView(0)("ETA")) Then
                    stbHeader.Replace("%ETA%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(0)("ETA"), Date), "DATE_AndTime")))
                Else
                    stbHeader.Replace("%ETA%", HttpUtility.HtmlEncode(""))
                End If
                stbHeader.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView(0)("ManifestNumber").ToString))
                stbHeader.Replace("%Fleet%", HttpUtility.HtmlEncode(_dtvView(0)("Fleet").ToString))
                stbHeader.Replace("%SubcontractorInvoiceRef%", HttpUtility.HtmlEncode(_dtvView(0)("SubcontractorInvoiceRef").ToString))
                stbHeader.Replace("%DriverName%", HttpUtility.HtmlEncode(_dtvView(0)("DriverName").ToString))
                stbHeader.Replace("%Rego%", HttpUtility.HtmlEncode(_dtvView(0)("Rego").ToString))
                stbHeader.Replace("%CarrierName%", HttpUtility.HtmlEncode(_dtvView(0)("CarrierName").ToString))
                stbHeader.Replace("%TruckNo%", HttpUtility.HtmlEncode(_dtvView(0)("FleetNo").ToString))
                If Not IsDBNull(_dtvView(0)("DateEntered")) Then
                    stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(_dtvView(0)("DateEntered"), Date), "DATE_Short")))
                Else
                    stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
                End If
            Else
                stbHeader.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%Note%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%ETA%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%Fleet%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%SubcontractorInvoiceRef%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%DriverName%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%Rego%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%CarrierName%", HttpUtility.HtmlEncode(""))
                stbHeader.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
            End If
            stbHeader.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")))
            stbHeader.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbHeader.Replace("%PrintedByName%", HttpUtility.HtmlEncode(clsUser.GetUser(typConnection.chlHandler.UserID, typConnection).Name))
            stbHeader.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_dSubcontractorCost, "Currency")))

            Dim dGSTAmount As Decimal
            Dim dTaxRate As Decimal
            Dim dTotalRate As Decimal

            ' Tax is the default tax rate, as a percentage, of the last subcontractor cost seen,
            ' rounded to cents. Example: a cost of 250.00 at rate 10 gives 25.00 tax and 275.00 in
            ' total.
            dTaxRate = clsTax.GetDefaultTaxRate(typConnection)
            dGSTAmount = CType(Math.Round(_dSubcontractorCost * (dTaxRate * 0.01), 2), Decimal)
            dTotalRate = _dSubcontractorCost + dGSTAmount

            stbHeader.Replace("%SubcontractorGST%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dGSTAmount, "Currency")))
            stbHeader.Replace("%SubcontractorTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalRate, "Currency")))
            ' Special instructions come from the first row's consignment loaded in the
            ' constructor, so every page repeats them.
            stbHeader.Replace("%SpecialInstructions%", HttpUtility.HtmlEncode(_typConsignment.Instructions))
            stbHeader.Replace("%FreightType%", HttpUtility.HtmlEncode(_sFreightType))
            ' %TotalWeight% is this page's weight; the grand values cover the whole manifest.
            stbHeader.Replace("%TotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dPageTotalWeight, "Decimal")))
            stbHeader.Replace("%GrandTotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalWeight, "Decimal")))
            stbHeader.Replace("%GrandTotalCubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalCubic, "Round_3")))
            stbHeader.Replace("%GrandTotalItems%", HttpUtility.HtmlEncode(clsTotalsData.dGrandTotalItems.ToString))
            stbHeader.Replace("%GrandTotalConNotes%", HttpUtility.HtmlEncode(clsTotalsData.lGrandTotalConsignments.ToString))


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbHeader.ToString

    End Function

    ''' <summary>
    ''' Fills the DG quantity block with the running Kg and Lt totals at the current page height.
    ''' The totals are passed by value, so this never changes them.
    ''' </summary>
    Private Function GetDGWeightTotal(ByVal dTotalDGWeightKG As Double, ByVal dTotalDGWeightLT As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbWeightSum As New StringBuilder
        Dim dCurrHeight As Double = _dCurrPageHeight

        Try

            stbWeightSum.Append(GetReportXML("DangerousGoodsDecTotalQty", dSectionHeight, typConnection))

            stbWeightSum.Replace("%TotalWeightKG%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalDGWeightKG, "Decimal") & " Kg"))
            stbWeightSum.Replace("%TotalWeightLT%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalDGWeightLT, "Decimal") & " Lt"))

            stbWeightSum.Replace("%LineYF1%", dCurrHeight)    ' top line
            stbWeightSum.Replace("%LineYF2%", dCurrHeight + 6)    ' comments

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbWeightSum.ToString

    End Function

    ''' <summary>
    ''' Builds the priced totals block at the current page height: subcontractor cost, this page's
    ''' consignment amount and this page's item count.
    ''' </summary>
    Private Function GetManifestTotal(ByRef clsTotalData As cls_ReportTotalsData, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbPackageFooter As New System.Text.StringBuilder
        Dim dCurrHeight As Double = _dCurrPageHeight

        Try

            If _sSPAFormat = "SPA" Then
                stbPackageFooter.Append(GetReportXML("ManifestTotal_SPA", dSectionHeight, typConnection))
            Else
                stbPackageFooter.Append(GetReportXML("ManifestTotal", dSectionHeight, typConnection))
            End If
            ' On the up-front call in PrintDocument no rows have been laid out, so the cost is 0
            ' there. The per-page call shows the cost of the last row laid out.
            stbPackageFooter.Replace("%TotalSubcontCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(_dSubcontractorCost, Double), "Currency")))
            stbPackageFooter.Replace("%TotalConsignAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPageTotalConsignmentCost, "Currency")))

            stbPackageFooter.Replace("%PageTotalItems%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPageTotalItems, "Decimal")))

            stbPackageFooter.Replace("%LineYF1%", dCurrHeight)    ' top line
            stbPackageFooter.Replace("%LineYF2%", dCurrHeight + 6)    ' comments

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbPackageFooter.ToString

    End Function


    ''' <summary>
    ''' Lists the manifest's fleet rows below the fleet section template, starting at the current
    ''' page height. The section format's NumField2, returned as dLine1Column2Width, is the offset
    ''' from the section top to its first row, and each row then moves down by the ManifestFleetLine
    ''' height. The height passed back is the section's fixed NumField1, however many rows are
    ''' listed.
    ''' </summary>
    Private Function GetManifestFleet(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbReturnValue As New System.Text.StringBuilder

        Try

            Dim sReport As String = ""
            Dim sLine As String = ""
            Dim dLineHeight As Double
            Dim dLine1Column2Width As Double
            Dim dCurrHeight As Double = _dCurrPageHeight
            Dim dvFleet As DataView
            Dim iRow As Integer

            sReport = GetReportXML("ManifestFleet", dSectionHeight, typConnection, dLine1Column2Width)
            sLine = GetReportXML("ManifestFleetLine", dLineHeight, typConnection)

            stbReturnValue.Append(sReport)
            clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)        'Set the position for the header
            dCurrHeight += dLine1Column2Width       'Update height as header starts at 210 thus the updated value after the footer from the previous page needs to be taken into account

            dvFleet = typConnection.dbcConnector.GetDataView(clsTMS_ManifestFleet.GetSQL_TMS_ManifestFleet(" WHERE ManifestID = " & _typManifest.ID, typConnection))

            If dvFleet Is Nothing OrElse dvFleet.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
                ' The GoTo skips past the Catch and returns the markup built so far, which is the
                ' section heading without rows.
                GoTo DoneFleet
            End If

            For iRow = 0 To dvFleet.Count - 1
                ' Each appended row is positioned at dCurrHeight through its LineYP marker before
                ' its fields are filled.
                stbReturnValue.Append(sLine)
                '' Position header XML
                clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)
                With dvFleet(iRow)

                    stbReturnValue.Replace("%FleetNo%", HttpUtility.HtmlEncode(.Item("FleetNo").ToString))
                    stbReturnValue.Replace("%RegistrationNo%", HttpUtility.HtmlEncode(.Item("RegistrationNo").ToString))
                    stbReturnValue.Replace("%VehicleType%", HttpUtility.HtmlEncode(.Item("VehicleType").ToString))
                    stbReturnValue.Replace("%VehicleTypeDesc%", HttpUtility.HtmlEncode(.Item("VehicleTypeDesc").ToString))

                End With

                ' Remember the page height
                dCurrHeight += dLineHeight
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

DoneFleet:
        Return stbReturnValue.ToString

    End Function

    ''' <summary>
    ''' Same layout as GetManifestFleet, for the drivers assigned to the manifest: employee number,
    ''' name, category, licence type and depot.
    ''' </summary>
    Private Function GetManifestDrivers(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbReturnValue As New System.Text.StringBuilder

        Try

            Dim sReport As String = ""
            Dim sLine As String = ""
            Dim dLineHeight As Double
            Dim dLine1Column2Width As Double
            Dim dCurrHeight As Double = _dCurrPageHeight
            Dim dvDriver As DataView
            Dim iRow As Integer

            sReport = GetReportXML("ManifestDrivers", dSectionHeight, typConnection, dLine1Column2Width)
            sLine = GetReportXML("ManifestDriversLine", dLineHeight, typConnection)

            stbReturnValue.Append(sReport)
            clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)
            dCurrHeight += dLine1Column2Width

            dvDriver = typConnection.dbcConnector.GetDataView(clsTMS_ManifestDriver.GetSQL_TMS_ManifestDriver(" WHERE ManifestID = " & _typManifest.ID, typConnection))

            If dvDriver Is Nothing OrElse dvDriver.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
                GoTo DoneDrivers
            End If

            For iRow = 0 To dvDriver.Count - 1
                stbReturnValue.Append(sLine)
                clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)
                With dvDriver(iRow)

                    stbReturnValue.Replace("%EmployeeNo%", HttpUtility.HtmlEncode(.Item("EmployeeNo").ToString))
                    stbReturnValue.Replace("%EmployeeName%", HttpUtility.HtmlEncode(.Item("Name").ToString))
                    stbReturnValue.Replace("%Category%", HttpUtility.HtmlEncode(.Item("Category").ToString))
                    stbReturnValue.Replace("%LicenseType%", HttpUtility.HtmlEncode(.Item("LicenseType").ToString))
                    stbReturnValue.Replace("%DriverDepot%", HttpUtility.HtmlEncode(.Item("Depot").ToString))

                End With

                ' Remember the page height
                dCurrHeight += dLineHeight
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

DoneDrivers:
        Return stbReturnValue.ToString

    End Function

    ''' <summary>
    ''' Same layout as GetManifestFleet, for the manifest's time entries, each with its consignment,
    ''' sender, receiver and estimated start and end. A null time prints blank.
    ''' </summary>
    Private Function GetManifestTimes(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbReturnValue As New System.Text.StringBuilder

        Try

            Dim sReport As String = ""
            Dim sLine As String = ""
            Dim dLineHeight As Double
            Dim dLine1Column2Width As Double
            Dim dCurrHeight As Double = _dCurrPageHeight
            Dim dvManTimes As DataView
            Dim iRow As Integer
            Dim sWhereClause As String = ""

            sReport = GetReportXML("ManifestTimes", dSectionHeight, typConnection, dLine1Column2Width)
            sLine = GetReportXML("ManifestTimesLine", dLineHeight, typConnection)

            stbReturnValue.Append(sReport)
            clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)
            dCurrHeight += dLine1Column2Width

            ' Modification as a 'quick-fix-ency'... and there are no rest periods in the image we get from a customer
            sWhereClause = " WHERE ManifestID = " & _typManifest.ID
            ' With MF_PRINT_TIMES_CNONLY set to Yes, only time entries tied to a consignment are
            ' listed.
            If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_TIMES_CNONLY", EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then sWhereClause &= " AND ConsignmentID > 0 "
            dvManTimes = typConnection.dbcConnector.GetDataView(clsTMS_ManifestTimes.GetSQL_TMS_ManifestTimes_PrintDetail(sWhereClause, typConnection))

            If dvManTimes Is Nothing OrElse dvManTimes.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
                GoTo DoneTimes
            End If

            For iRow = 0 To dvManTimes.Count - 1
                stbReturnValue.Append(sLine)
                clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)
                With dvManTimes(iRow)

                    stbReturnValue.Replace("%TimeCode%", HttpUtility.HtmlEncode(.Item("Code").ToString))
                    stbReturnValue.Replace("%TimeDesc%", HttpUtility.HtmlEncode(.Item("Description").ToString))
                    stbReturnValue.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(.Item("ConsignmentNo").ToString))
                    stbReturnValue.Replace("%ConsignmentRef%", HttpUtility.HtmlEncode(.Item("ConsignmentRef").ToString))
                    stbReturnValue.Replace("%SenderCode%", HttpUtility.HtmlEncode(.Item("SenderCode").ToString))
                    stbReturnValue.Replace("%SenderName%", HttpUtility.HtmlEncode(.Item("SenderName").ToString))
                    stbReturnValue.Replace("%ReceiverCode%", HttpUtility.HtmlEncode(.Item("ReceiverCode").ToString))
                    stbReturnValue.Replace("%ReceiverName%", HttpUtility.HtmlEncode(.Item("ReceiverName").ToString))
                    If IsDBNull(.Item("EstStartTime")) Then
                        stbReturnValue.Replace("%EstStartTime%", HttpUtility.HtmlEncode(""))
                    Else
                        stbReturnValue.Replace("%EstStartTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(.Item("EstStartTime"), Date), "DATE_AndTime")))
                    End If
                    If IsDBNull(.Item("EstEndTime")) Then
                        stbReturnValue.Replace("%EstEndTime%", HttpUtility.HtmlEncode(""))
                    Else
                        stbReturnValue.Replace("%EstEndTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(.Item("EstEndTime"), Date), "DATE_AndTime")))
                    End If

                End With

                ' Remember the page height
                dCurrHeight += dLineHeight
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

DoneTimes:
        Return stbReturnValue.ToString

    End Function

    ''' <summary>
    ''' Lays out manifest rows from _iLineCounter on, within dAvailable millimetres. It fills each
    ''' row's copy of the template, adds to the page totals in clsTotalData, records the last
    ''' subcontractor cost, and sets bAnyDangerousGoods for any row with a non-empty DGFlag. A row
    ''' with item numbers also gets an item line below it, and the two must fit together.
    ''' </summary>
    Private Function GetManifestLines(ByVal dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_ReportTotalsData, ByRef bAnyDangerousGoods As Boolean, bShowPrices As Boolean, typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try

            Dim stbLines As New System.Text.StringBuilder
            Dim dLineHeight As Double
            Dim sLine As String = ""
            Dim dLine1Column2Width As Double
            Dim dLine1Column3Width As Double
            Dim dCurrHeight As Double
            Dim sConsignmentIncomplete As String = ""
            Dim lConsignmentID As Int64 = 0
            Dim dSubcontractorTotalCost As Decimal
            Dim dItemLineHeight As Double

            ' Ensure we add the rembered height to the section height
            dCurrHeight = _dCurrPageHeight

            ' Work out the heights for each line based on the length of its contents
            ' This will be the height of the largest
            If _sSPAFormat = "SPA" Then
                sLine = GetReportXML("ManifestLine_SPA", dLineHeight, typConnection, dLine1Column2Width, dLine1Column3Width)
            Else
                sLine = GetReportXML("ManifestLine", dLineHeight, typConnection, dLine1Column2Width, dLine1Column3Width)
            End If
            ' A template taller than the space left returns an empty string and leaves the cursor
            ' where it is.
            If dLineHeight > dAvailable Then Exit Function

            Dim dLine1Column2Height As Double
            Dim cHeights As Double = dLineHeight

            If _iLineCounter > _dtvView.Count - 1 Then
                sReturnValue = stbLines.ToString
                Return sReturnValue
            End If

            For _iLineCounter = _iLineCounter To _dtvView.Count - 1
                ' When the template gives a third column width, the row grows to the wrapped
                ' height of FreightDesc at that width, never below the template height. With a
                ' width of 0, every row keeps the template height.
                If dLine1Column3Width <> 0 Then
                    dLine1Column2Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView(_iLineCounter)("FreightDesc").ToString, dLine1Column3Width, typConnection, cHeights, "Verdana", 9, Drawing.FontStyle.Regular)

                    dLineHeight = Math.Max(cHeights, dLine1Column2Height)
                End If

                ' The item line printed under a merged row must fit on the same page.
                If _dtvView.Table.Columns.Contains("CNItemLineID") Then
                    ' Only the template height is read here and its markup is discarded, so the
                    ' row and its item line are tested together. Example: a 12 mm row plus a 6 mm
                    ' item line, with 15 mm left, both move to the next page unless it is the
                    ' page's first row.
                    If _dtvView(_iLineCounter)("CNItemLineID") > 0 Then GetReportXML("ItemLine", dItemLineHeight, typConnection)
                End If

                ' The first row of a page is always printed, so paging always moves on.
                If dLineHeight + dItemLineHeight > dAvailable AndAlso dSectionHeight > 0 Then
                    ' Need to set this to true cos the flag it re-incialised at start of this function
                    _bMoreToCome = True
                    Exit For
                End If

                stbLines.Append(sLine)

                ' Same positioning as the DG lines: %LineY1% at the row top, %LineY2% one
                ' millimetre lower, and the underline marker at the row top.
                stbLines.Replace("%LineY1%", dCurrHeight)
                stbLines.Replace("%LineY2%", dCurrHeight + 1)
                ' position the underline
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYUnder", dCurrHeight, typConnection)

                ' A null consignment id becomes 0, and ConsignmentIsIncomplete is then queried
                ' with 0.
                If IsDBNull(_dtvView(_iLineCounter)("ConsignmentID")) Then
                    lConsignmentID = 0
                Else
                    lConsignmentID = CType(_dtvView(_iLineCounter)("ConsignmentID"), Int64)
                End If

                With _dtvView(_iLineCounter)

                    ' GetFieldValue is used for columns the query may leave out; it returns an
                    ' empty string when the column is missing, where .Item would throw.
                    stbLines.Replace("%SenderCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SenderCode", typConnection)))
                    stbLines.Replace("%ReceiverCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "ReceiverCode", typConnection)))

                    stbLines.Replace("%SenderName%", HttpUtility.HtmlEncode(.Item("SenderName").ToString))
                    stbLines.Replace("%ReceiverName%", HttpUtility.HtmlEncode(.Item("ReceiverName").ToString))

                    stbLines.Replace("%Suburb%", HttpUtility.HtmlEncode(.Item("Suburb").ToString))

                    stbLines.Replace("%Consignment_Number%", HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))
                    stbLines.Replace("%Consignment_Reference%", HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
                    stbLines.Replace("%Consignment_Instructions%", HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))

                    stbLines.Replace("%Container_Number%", HttpUtility.HtmlEncode(.Item("ContainerNo").ToString))
                    stbLines.Replace("%FreightDesc%", HttpUtility.HtmlEncode(.Item("FreightDesc").ToString))
                    stbLines.Replace("%FreightType%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "FreightType", typConnection)))

                    stbLines.Replace("%DebtorNumber%", HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
                    ' Printname and Signature taken out.
                    stbLines.Replace("%PrintName%", HttpUtility.HtmlEncode("___________"))
                    stbLines.Replace("%Signature%", HttpUtility.HtmlEncode("___________"))

                    ' Measures are printed both as decimals and as whole numbers, so a template
                    ' can use either placeholder.
                    stbLines.Replace("%Items%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Items").ToString, 2), Decimal), "Decimal")))
                    stbLines.Replace("%Pallets%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Pallets").ToString, 2), Decimal), "Decimal")))
                    stbLines.Replace("%PalletSpaces%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("PalletSpaces").ToString, 2), Decimal), "Decimal")))
                    stbLines.Replace("%Weight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Weight").ToString, 2), Decimal), "Decimal")))
                    stbLines.Replace("%Items_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Items").ToString, 0), Decimal), "Integer")))
                    stbLines.Replace("%Pallets_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Pallets").ToString, 0), Decimal), "Integer")))
                    stbLines.Replace("%Weight_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Weight").ToString, 0), Decimal), "Integer")))
                    stbLines.Replace("%Cubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("Cubic").ToString, 3), Double), "Round_3")))

                    ' Without price permission the amount prints blank, though it is still added
                    ' to the page amount below.
                    If bShowPrices Then
                        stbLines.Replace("%TotalAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("TotalAmount").ToString, 3), Decimal), "Currency")))
                    Else
                        stbLines.Replace("%TotalAmount%", HttpUtility.HtmlEncode(""))
                    End If

                    ' When the conversion throws, the previous row's cost is kept for both the
                    ' printed value and _dSubcontractorCost.
                    Try
                        dSubcontractorTotalCost = gcmlFunction.GetValue(CType(.Item("SubcontractorCost"), String), -1)
                        _dSubcontractorCost = dSubcontractorTotalCost
                    Catch
                    End Try
                    stbLines.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(dSubcontractorTotalCost, Double), "Currency")))

                    stbLines.Replace("%SalesInvNo%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SalesInvNo", typConnection)))
                    stbLines.Replace("%SalesInvTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "SalesInvTotal", typConnection), -1), Double), "Currency")))
                    stbLines.Replace("%SalesDelRunCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SalesDelRunCode", typConnection)))
                    stbLines.Replace("%CODTerms%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "CODTerms", typConnection)))
                    stbLines.Replace("%NumDrops%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "NumDrops", typConnection), 0), Double), "Integer")))
                    stbLines.Replace("%NumCons%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "NumCons", typConnection), 0), Double), "Integer")))

                    ' Also sum up the totals for the report that are printed at the foter
                    clsTotalData.dPageTotalConsignmentCost += gcmlFunction.GetValue(.Item("TotalAmount").ToString, -1)
                    ' Page totals grow with each printed row and are zeroed by PrintDocument at
                    ' every new page. Example: rows of 120.5 and 80 kg give a page weight of
                    ' 200.5.
                    clsTotalData.dPageTotalWeight += CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, -1))
                    clsTotalData.dPageTotalCubic += CDbl(gcmlFunction.GetValue(.Item("Cubic").ToString, -1))
                    clsTotalData.dPageTotalItems += CDbl(gcmlFunction.GetValue(.Item("Items").ToString, -1))
                    clsTotalData.lPageTotalConsignments = _dtvView.Count

                    ' Any non-empty DGFlag marks the manifest as holding dangerous goods, which
                    ' lets PrintDocument append the declaration.
                    If Not IsDBNull(.Item("DGFlag")) Then
                        stbLines.Replace("%DGFlag%", HttpUtility.HtmlEncode(.Item("DGFlag").ToString))
                        If .Item("DGFlag") <> "" Then
                            bAnyDangerousGoods = True
                        End If
                    Else
                        stbLines.Replace("%DGFlag%", HttpUtility.HtmlEncode(""))
                    End If

                    stbLines.Replace("%DGClass%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "DGClass", typConnection)))
                    stbLines.Replace("%DGDetails%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "DGDetails", typConnection)))

                    ' The incomplete marker costs two queries per row and runs only when the query
                    ' includes the YNIncomplete column. The returned "Y" or "N" is inserted as it
                    ' is.
                    If _dtvView.Table.Columns.Contains("YNIncomplete") Then
                        sConsignmentIncomplete = ConsignmentIsIncomplete(lConsignmentID, typConnection)
                        stbLines.Replace("%YNIncomplete%", sConsignmentIncomplete)
                    Else
                        stbLines.Replace("%YNIncomplete%", HttpUtility.HtmlEncode(""))
                    End If

                    stbLines.Replace("%DepartTime%", HttpUtility.HtmlEncode(""))

                End With

                ' Remember the page height
                dCurrHeight += dLineHeight
                ' Increase the size of this section report
                dSectionHeight += dLineHeight
                ' Reduce the size of the space available on the current report by Total Width of members of same grouping
                dAvailable -= dLineHeight

                If _dtvView.Table.Columns.Contains("CNItemLineID") Then        'This could be removed if repairs code was also applied to 04 system
                    If _dtvView(_iLineCounter)("CNItemLineID") > 0 Then
                        'This adds an extra line in the manifest which contains the 'Line No.'
                        stbLines.Append(GetItemLine(dCurrHeight, dItemLineHeight, typConnection))

                        dCurrHeight += dItemLineHeight
                        ' Increase the size of this section report
                        dSectionHeight += dItemLineHeight
                        ' Reduce the size of the space available on the current report by Total Width of members of same grouping
                        dAvailable -= dItemLineHeight
                        ' Reset so that a row without item numbers reserves no item line space in
                        ' the next fit test.
                        dItemLineHeight = 0
                    End If
                End If

            Next

            sReturnValue = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Returns the ItemLine template filled with the item numbers merged into the current row,
    ''' comma-separated in the Items table's order and positioned at dHeight. Example: items 1, 2
    ''' and 5 print "1, 2, 5". The template height comes back through dSectionHeight.
    ''' </summary>
    Private Function GetItemLine(ByVal dHeight As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            Dim stbLine As New System.Text.StringBuilder
            Dim dtvItemLine As New DataView(_dtvView.Table.DataSet.Tables(1))
            Dim sItems As String = ""
            Dim lrLine As DataRowView

            lrLine = _dtvView(_iLineCounter)

            ' Filters on the same consignment and line pair that AddConsignmentToItemsTable used,
            ' so it selects exactly the item numbers recorded for this row.
            dtvItemLine.RowFilter = "ConsignmentID = " & lrLine("ConsignmentID") & " AND ConsignmentLineID = " & lrLine("ConsignmentLineID")

            For iItems As Integer = 0 To dtvItemLine.Count - 1
                If sItems <> "" Then
                    sItems += ", "
                End If
                sItems += dtvItemLine(iItems)("ItemNo").ToString
            Next

            lrLine = Nothing

            '' Draws the line and bounding box around the line
            stbLine.Append(GetReportXML("ItemLine", dSectionHeight, typConnection))

            stbLine.Replace("%LineNo%", HttpUtility.HtmlEncode(sItems))

            clsCommonFunctions.SetXMLPosition(stbLine, "LineY", dHeight, typConnection)

            sReturnValue = stbLine.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Column headings at the current page height; apart from its position, the template is not
    ''' filled.
    ''' </summary>
    Private Function GetManifestLineHeader(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String

        Dim stbReturnValue As New System.Text.StringBuilder

        Try

            Dim sReport As String = ""
            Dim dCurrHeight As Double = _dCurrPageHeight

            sReport = GetReportXML("ManifestLineHeader", dSectionHeight, typConnection)

            stbReturnValue.Append(sReport)
            clsCommonFunctions.SetXMLPosition(stbReturnValue, "LineYP", dCurrHeight, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbReturnValue.ToString

    End Function

    ''' <summary>
    ''' Returns the field as text, or an empty string when the column is missing or reading fails.
    ''' The row is taken from dtvView.Table.Rows by position.
    ''' </summary>
    Private Shared Function GetFieldValue(ByVal dtvView As DataView, ByVal iRow As Integer, ByVal sFieldName As String, ByVal typConnection As IConnectionVars) As String

        Dim sReturnValue As String = ""

        Try

            If dtvView.Table.Columns.Contains(sFieldName) Then
                sReturnValue = dtvView.Table.Rows(iRow).Item(sFieldName).ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Looks up a template by code in the shared cache: TextField4 is the markup, NumField1 its
    ''' height in millimetres, and NumField2 and NumField3 two widths used by callers that wrap
    ''' columns. An unknown code returns an empty string and leaves every ByRef value unchanged.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef dSectionHeight As Double,
                                    ByVal typConnection As IConnectionVars,
                                    Optional ByRef dWordWrapWidth1 As Double = 0, Optional ByRef dWordWrapWidth2 As Double = 0) As String

        Dim sReturnValue As String = ""

        Try

            Dim pxml As cls_Param = _hstFormats(sReportName)

            If pxml IsNot Nothing Then
                sReturnValue = pxml.TextField4
                dSectionHeight = pxml.NumField1

                dWordWrapWidth1 = pxml.NumField2
                dWordWrapWidth2 = pxml.NumField3

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnValue

    End Function

#End Region

#Region " Shared functions for Printing "

    ''' <summary>
    ''' Interactive entry point. It reads the default document choices and shows the option dialog
    ''' when any extra document is on or may be offered, then prints the manifest or tally sheet and
    ''' the chosen extra documents, each to its selected printer. Cancelling the dialog returns
    ''' False. The result reflects only consignment and invoice printing, so a run that prints just
    ''' the manifest returns False.
    ''' </summary>
    Public Shared Function PrintManifest(ByVal lManifestID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal sManifestNo As String = "", Optional ByVal eManifestJobType As e_ManifestJobType = -1, Optional ByVal bPrintManifest As Boolean = True) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim bPrinted As Boolean = False
            Dim frmManifestOption As New frmPrintManifestOption
            Dim bPrintConsignment As Boolean = PrintManifestConsignment(typConnection)
            Dim bPrintClientInvoice As Boolean = clsPrintManifest.PrintClientInvoice(typConnection)
            Dim bPrintPickSlip As Boolean = clsPrintManifest.PrintPickSlip(typConnection)
            Dim bPrintStorageCategories As Boolean = clsPrintManifest.ShowPrintStorageCategories(typConnection)

            Dim bPreviewManifest As Boolean = True
            Dim cManifestFormsItem As clsFormsReportFormat = New clsFormsReportFormat(typConnection)
            Dim typManifestFormItem As cls_FormsReportFormat
            Dim lManifestItemID As Int64
            Dim sManPrinterName As String = ""
            Dim sPickSlipPrinterName As String = ""
            Dim sConsignmentPrinterName As String = ""
            Dim dicCategoryPrints As New Dictionary(Of Int64, String)

            Dim bCollateCategories As Boolean = CollateStorageCategories(typConnection)

            ' The forms report item is looked up by job type. Line haul also turns storage
            ' categories off unless the mandatory flag allows them.
            If eManifestJobType = e_ManifestJobType.LocalDelivery Then
                lManifestItemID = clsParamVar.GetID(typConnection, "LANTAVIA_FORMS_REPORT_ITEM", 1003, ReturnTypes.NumField1, False)
            Else
                lManifestItemID = clsParamVar.GetID(typConnection, "LANTAVIA_FORMS_REPORT_ITEM", 1002, ReturnTypes.NumField1, False)
                If Not ShowPrintStorageCategoriesLineHaul(typConnection) Then
                    bPrintStorageCategories = False
                End If
            End If

            typManifestFormItem = cManifestFormsItem.GetFormsReportFormat(" WHERE [ReportItemID] = " & lManifestItemID)

            ' When that report's default output is the printer, the manifest is printed directly
            ' instead of previewed.
            If clsParamVar.GetEnum(typConnection, "LANTAVIA_FORMS_REPORT_DESTINATION", typManifestFormItem.DefaultOutputTypeID, ReturnTypes.NumField1, False) = enumLANTAVIAFormsOutputDestination.Printer Then
                bPreviewManifest = False
            End If

            ' The dialog is skipped when no extra document is on by default or offered; the
            ' manifest then prints with the defaults.
            If bPrintConsignment OrElse bPrintClientInvoice OrElse bPrintPickSlip OrElse ShowPrintClientInvoice(typConnection) OrElse ShowPrintManifestConsignment(typConnection) OrElse ShowPrintPickSlip(typConnection) Then

                With frmManifestOption
                    .ConnectionObject = typConnection
                    .PreviewManifest = bPreviewManifest
                    .chkManifest.Checked = bPrintManifest
                    .chkConsignment.Checked = bPrintConsignment
                    .chkClientInvoice.Checked = bPrintClientInvoice
                    .chkPickSlip.Checked = bPrintPickSlip

                    ' Hide unwanted options

                    If bPrintConsignment OrElse ShowPrintManifestConsignment(typConnection) Then
                        .chkConsignment.Visible = True
                    Else
                        .chkConsignment.Visible = False
                    End If

                    If bPrintClientInvoice OrElse ShowPrintClientInvoice(typConnection) Then
                        .chkClientInvoice.Visible = True
                    Else
                        .chkClientInvoice.Visible = False
                    End If

                    If bPrintPickSlip OrElse ShowPrintPickSlip(typConnection) Then
                        .chkPickSlip.Visible = True
                    Else
                        .chkPickSlip.Visible = False
                    End If

                    ' Show Storage Categories if line haul document as this can vary by freight type
                    ' Dynamically create category selection fields
                    If bPrintStorageCategories Then
                        ' Adds one checkbox and one printer combo per storage category before the
                        ' dialog opens.
                        ConfigureDocumentStorageCheckboxes(frmManifestOption, typConnection)
                    End If

                    ' Any result other than OK leaves the function with bResult still False.
                    If .ShowDialog(typConnection.chlHandler.ApplicationObject) <> System.Windows.Forms.DialogResult.OK Then Exit Function

                    bPrintManifest = .chkManifest.Checked
                    bPrintConsignment = .chkConsignment.Checked
                    bPrintClientInvoice = .chkClientInvoice.Checked
                    bPrintPickSlip = .chkPickSlip.Checked

                    If bPrintStorageCategories Then
                        dicCategoryPrints = GetCategoryPrints(frmManifestOption, typConnection)
                    End If

                    ' Printer names come from the combo text. The consignment and pick slip names
                    ' stay empty unless an item is selected.
                    sManPrinterName = .cmbManifestPrinter.Text

                    If Not .cmbConsignmentPrinter.SelectedItem Is Nothing Then
                        sConsignmentPrinterName = .cmbConsignmentPrinter.Text
                    End If
                    If Not .cmbPickSlipPrinter.SelectedItem Is Nothing Then
                        sPickSlipPrinterName = .cmbPickSlipPrinter.Text
                    End If
                    If Not .cmbClientInvoicePrinter.SelectedItem Is Nothing Then
                        Dim sSubCPrinterName As String = .cmbClientInvoicePrinter.Text
                    End If

                End With
            End If

            Dim ppwPrintPreview As New Print_Preview.PrintPreview(False)
            Dim psSettings As New System.Drawing.Printing.PrinterSettings

            '' If no documents other than Manifest be prnted then we send straight to printer!
            If bPrintManifest AndAlso Not bPrintConsignment AndAlso Not bPrintClientInvoice AndAlso Not bPrintPickSlip And (Not bPrintStorageCategories OrElse dicCategoryPrints.Count = 0) Then

                If Not bPreviewManifest Then
                    psSettings = New Drawing.Printing.PrinterSettings
                    With psSettings
                        .PrinterName = sManPrinterName
                    End With
                End If
                ' Local delivery manifests print as a tally sheet when USE_TALLY_SHEET is Yes.
                If eManifestJobType = e_ManifestJobType.LocalDelivery And PrintTallySheet(typConnection) Then
                    clsPrintManifestTallySheet.PrintTallySheet(lManifestID, typConnection, psSettings)
                Else
                    ' Passing Not bPreviewManifest sends the form straight to the printer;
                    ' otherwise the form is previewed.
                    PrintManifestLANTAVIAForm(typConnection, eManifestJobType, lManifestID, Not bPreviewManifest, psSettings)
                End If
            Else

                ' One PrinterSettings object is reused, and its PrinterName is switched before
                ' each document, so each print call gets the name meant for it.
                psSettings = New Drawing.Printing.PrinterSettings

                ' ...Otherwise we need to loop through the docuemnts we want to print and
                ' send each to a specific printer

                If bPrintManifest Then

                    ' Set the correct printer name as default
                    psSettings.PrinterName = sManPrinterName

                    If eManifestJobType = e_ManifestJobType.LocalDelivery And PrintTallySheet(typConnection) Then
                        clsPrintManifestTallySheet.PrintTallySheet(lManifestID, typConnection, psSettings)
                    Else
                        PrintManifestLANTAVIAForm(typConnection, eManifestJobType, lManifestID, True, psSettings)  ' Document ID 1002
                    End If
                End If


                ' Send pick slip if selected
                '
                If bPrintPickSlip Then
                    ' Set the correct printer name as default
                    psSettings.PrinterName = sPickSlipPrinterName

                    ' 1004 = Pick Slip
                    clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection, enumLANTAVIAFormsReportItem.PickSlip, "ManifestID", lManifestID, psSettings, Nothing, 1, 0, Nothing)

                End If


                ' Collated mode prints, for each consignment, its note, then its client invoice,
                ' then its storage documents, so each consignment's paperwork comes out together.
                ' Otherwise notes and invoices print as one batch, and storage documents follow
                ' for the whole manifest.
                If bCollateCategories AndAlso bPrintConsignment AndAlso dicCategoryPrints.Count > 0 Then

                    ' Retrieve a collection of all consignments for this manifest
                    Dim lConsignments As New List(Of Int64)
                    Dim sInvoicePath As String = ""

                    lConsignments = clsPrintManifestConsignment.GetManifestConsignmentsID(lManifestID, typConnection)

                    If bPrintClientInvoice Then
                        ' The invoice folder is looked up once, outside the loop.
                        sInvoicePath = clsDirectoryConfig.GetDirectoryPath(LANTAVIA.Enums.eDirectoryType.Invoices, typConnection)
                    End If

                    ' Loop throught the consignment members that also have Linehaul documents
                    For Each lConsignmentID In lConsignments

                        ' Set the correct printer name as default
                        psSettings.PrinterName = sConsignmentPrinterName

                        ' Get and print the consignment notes
                        clsConsignment.PrintConsignment(lConsignmentID, Nothing, psSettings, typConnection)

                        ' Get and print the client invoice if it exists (Booking made previously)
                        If bPrintClientInvoice Then
                            ' bPrinted ends up holding the result of the last consignment's
                            ' invoice print.
                            bPrinted = clsTMS_ThirdPartyInvoice.PrintInvoice(lConsignmentID, sInvoicePath, psSettings, typConnection)        'Send to transeport if no client invoice
                        End If

                        ' Print Linehaul consignment documents if necessary
                        If bPrintStorageCategories AndAlso dicCategoryPrints.Count > 0 Then
                            ' Set up a DataView to get the necessary data
                            PrintDocumentStorageDocuments(dicCategoryPrints, typConnection, lManifestID, lConsignmentID)
                        End If
                    Next

                Else ' Handle documents are not to be collated
                    ' Set the correct printer name as default
                    psSettings.PrinterName = sConsignmentPrinterName

                    ' PrintManifestConsignment prints notes and invoices together, and its result
                    ' becomes the return value.
                    bPrinted = clsPrintManifestConsignment.PrintManifestConsignment(lManifestID, sManifestNo, psSettings, typConnection, bPrintConsignment,
                                                                                   bPrintClientInvoice)

                    ' Set up a DataView to get the necessary data
                    If bPrintStorageCategories AndAlso dicCategoryPrints.Count > 0 Then
                        PrintDocumentStorageDocuments(dicCategoryPrints, typConnection, lManifestID)
                    End If
                End If

            End If

            bResult = bPrinted

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Creates one checkbox and printer combo per enabled customer order storage category, meaning
    ''' FlagField1 is Yes and NumField1 equals the customer order reference type id. The first
    ''' category reuses the form's designer controls, and each later one gets a new pair stacked 3
    ''' pixels below the previous pair. Controls are named "chk&lt;ID&gt;" and
    ''' "cmb&lt;ID&gt;Printer", which GetCategoryPrints relies on.
    ''' </summary>
    Private Shared Sub ConfigureDocumentStorageCheckboxes(ByVal frm As frmPrintManifestOption, ByVal typConnection As IConnectionVars)

        Dim cboCategoryControl As New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Dim dvCategories As New DataView
        Dim chkNew As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Dim cboNew As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Dim chkTempl As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Dim lTypeID As Int64

        Try

            chkTempl = Nothing
            lTypeID = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", eDocumentStorageReferenceType.Customer_Order, ReturnTypes.NumField1, False)
            dvCategories = clsParamVar.GetParamDataView(typConnection, "DOCUMENT_STORAGE_CATEGORY", True, True)
            '' NumField1 in this parameter ID denotes the Reference Type

            dvCategories.RowFilter = "FlagField1 = " & YesNoType.Yes & " AND NumField1 = " & lTypeID

            For Each lrRow As DataRowView In dvCategories

                ' chkTempl is Nothing only for the first category, so the designer pair is renamed
                ' rather than copied.
                If chkTempl Is Nothing Then
                    chkNew = frm.chkCategory
                    chkNew.Name = "chk" & lrRow.Item("ID")
                    cboNew = frm.cmbCategoryPrinter
                    cboNew.Name = "cmb" & lrRow.Item("ID") & "Printer"
                Else
                    chkNew = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                    chkNew.AutoSize = False
                    chkNew.Size = chkTempl.Size
                    chkNew.Left = chkTempl.Left
                    ' Example: a previous checkbox at top 40 with height 20 places the next one at
                    ' 63.
                    chkNew.Top = chkTempl.Top + chkTempl.Height + 3
                    cboNew = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
                    ' By now cboCategoryControl is the previous row's combo, so the unplaced
                    ' instance it started as is never used for positioning.
                    cboNew.Left = cboCategoryControl.Left
                    cboNew.Width = cboCategoryControl.Width
                    cboNew.Top = cboCategoryControl.Top + cboCategoryControl.Height + 3
                    chkNew.Name = "chk" & lrRow.Item("ID")
                    cboNew.Name = "cmb" & lrRow.Item("ID") & "Printer"

                    frm.grpCustomerOrderDocuments.Controls.Add(chkNew)
                    frm.grpCustomerOrderDocuments.Controls.Add(cboNew)
                End If
                chkNew.Text = lrRow.Item("Description")
                chkNew.Visible = True
                ' Every category starts ticked.
                chkNew.Checked = True
                cboNew.Visible = True
                cboNew.Enabled = True

                chkTempl = chkNew
                cboCategoryControl = cboNew
                frm.grpCustomerOrderDocuments.Visible = True
                ' The group and the form grow after each category so that the last pair stays
                ' visible. The group height becomes the last checkbox top plus 30, and the form
                ' height the group bottom plus 81.
                frm.grpCustomerOrderDocuments.Height = chkTempl.Top + 30
                frm.Height = frm.grpCustomerOrderDocuments.Top + frm.grpCustomerOrderDocuments.Height + 81
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            dvCategories.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Reads the ticked category checkboxes back into a map from category id to printer name. The
    ''' id is the checkbox name after its three-character "chk" prefix, and the printer is the text
    ''' of the combo named "cmb&lt;ID&gt;Printer". Example: a ticked "chk42" whose combo shows
    ''' "Office" maps 42 to "Office".
    ''' </summary>
    Private Shared Function GetCategoryPrints(ByVal frm As frmPrintManifestOption, ByVal typConnection As IConnectionVars) As Dictionary(Of Int64, String)

        Dim dicReturnValue As New Dictionary(Of Int64, String)
        Dim lKey As Int64
        Dim sPrinter As String

        Try

            sPrinter = ""
            For Each cotTest As Control In frm.grpCustomerOrderDocuments.Controls
                If TypeOf (cotTest) Is LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox Then
                    If CType(cotTest, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked Then
                        lKey = Val(cotTest.Name.Substring(3))
                        sPrinter = CType(frm.grpCustomerOrderDocuments.Controls("cmb" & lKey & "Printer"), LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox).Text

                        dicReturnValue.Add(lKey, sPrinter)

                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dicReturnValue

    End Function

    ''' <summary>
    ''' Non-interactive variant for given printer settings. The job type is local delivery when the
    ''' manifest starts and ends at the same depot, and line haul otherwise. Consignments print only
    ''' when PRINT_MANIFEST_CONNOTE is Yes, and the manifest form only when that consignment print
    ''' reports success. With consignments off, nothing prints and False comes back, boxed as Object
    ''' because no return type is declared.
    ''' </summary>
    Public Shared Function PrintManifest(ByVal lManifestID As Int64, ByVal typConnection As IConnectionVars, ByVal pstSettings As Drawing.Printing.PrinterSettings)

        Dim bResult As Boolean = False

        Try

            Dim bPrintConsignment As Boolean = PrintManifestConsignment(typConnection)
            Dim bPrintClientInvoice As Boolean = clsPrintManifest.PrintClientInvoice(typConnection)
            Dim eManifestJobType As e_ManifestJobType = -1

            Dim Manifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)

            Select Case Manifest.FromDepotID = Manifest.ToDepotID
                Case True
                    eManifestJobType = e_ManifestJobType.LocalDelivery
                Case False
                    eManifestJobType = e_ManifestJobType.LineHaul
            End Select

            If bPrintConsignment Then bResult = clsPrintManifestConsignment.PrintManifestConsignment(lManifestID, "", pstSettings, typConnection, bPrintConsignment, bPrintClientInvoice)
            If bResult Then PrintManifestLANTAVIAForm(typConnection, eManifestJobType, lManifestID, True, pstSettings)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Prints stored documents of the chosen categories that are attached to non-cancelled customer
    ''' orders whose consignments are on the manifest, optionally limited to one consignment. Each
    ''' file is fetched from the server's document storage API, written to the temp folder, printed
    ''' on its category's printer and then deleted.
    ''' </summary>
    Private Shared Sub PrintDocumentStorageDocuments(ByVal dicCategoryPrinters As Dictionary(Of Int64, String), ByVal typConnection As IConnectionVars, ByVal lManifestID As Int64, Optional ByVal lConsignmentID As Int64 = 0)

        Try

            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim sDirList As String = ""
            Dim sFilename As String = ""
            Dim pstSettings As New Drawing.Printing.PrinterSettings
            Dim typFileContent As cls_FileStructure
            Dim lConsignmentOrderTypeID As Int64 = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", eDocumentStorageReferenceType.Customer_Order, ReturnTypes.NumField1, False)

            ' Grouping gives one row per order and document even when an order spans several
            ' manifest lines, and MIN keeps the first line position at which the order appears.
            sSQL &= " SELECT * FROM ( " & vbCrLf
            sSQL &= " SELECT "
            '' For the order documents we need to know the line on which the order is first used so we can sort on this value
            '' This is also used to ensure we don't att
            sSQL &= vbTab & "  CustomerOrder.ID "
            sSQL &= vbTab & ", DOC.ID AS DocStorageID "
            sSQL &= vbTab & ", DOC.Filename "
            sSQL &= vbTab & ", MIN(TMS_ManifestLine.OrderPosition) AS OrderPosition " & vbCrLf
            sSQL &= "   , DOC.CategoryID "
            sSQL &= " FROM TMS_ManifestLine " & vbCrLf
            '' this gets the consignment ID, but is also designed to ensure that only one line with a consignment ID is present.
            '' This will cause other lines to be ignored
            sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ConsignmentID = TMS_ManifestLine.ConsignmentID " & vbCrLf
            sSQL &= " INNER JOIN DocumentStorage DOC ON DOC.ReferenceID = CustomerOrder.ID AND DOC.ReferenceTypeID = " & lConsignmentOrderTypeID & vbCrLf
            sSQL &= " WHERE CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False) & vbCrLf
            sSQL &= " AND TMS_ManifestLine.ManifestID = " & lManifestID & vbCrLf
            ' Category ids come straight from the dictionary keys. Both callers check that there
            ' is at least one key, because an empty IN list would not be valid SQL.
            sSQL &= " AND DOC.CategoryID IN (" & String.Join(",", dicCategoryPrinters.Keys) & ") "
            ' A consignment id of 0 means every consignment on the manifest.
            If lConsignmentID > 0 Then
                sSQL &= " AND TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            End If
            sSQL &= " GROUP BY CustomerOrder.ID, DOC.ID, DOC.Filename, DOC.CategoryID " & vbCrLf
            sSQL &= " ) AS TPI" & vbCrLf
            ' Within each category, documents for later manifest lines print first.
            sSQL &= " ORDER BY CategoryID, OrderPosition DESC " & vbCrLf

            ' get the demographic printer detail
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                    Exit Sub
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
            End Select

            ' Retrieve location of files in temp directory
            sDirList = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage, typConnection)
            If Not sDirList.EndsWith("\") Then
                sDirList &= "\"
            End If

            ' PrintAll the documents
            For Each lrRow As DataRow In dsData.Tables(0).Rows

                sFilename = IO.Path.GetTempPath() & lrRow("Filename")
                ' The API address is built from the configured server IP and port, and a
                ' successful response body is read as JSON into a cls_FileStructure.
                Dim urlGetFiles = String.Format("http://{0}:{1}/api/DocumentStorage/GetDocumentStorage", sysInfo.ServerIP, sysInfo.ServerPortNo)
                Dim responseMessage As HttpResponseMessage = gcmlAPIHelper.GetDocumentStorage(urlGetFiles, lrRow.Item("DocStorageID"), "")
                typFileContent = Nothing
                If responseMessage.IsSuccessStatusCode Then
                    typFileContent = JsonConvert.DeserializeObject(Of cls_FileStructure)(responseMessage.Content.ReadAsStringAsync().Result)
                End If

                If Not typFileContent Is Nothing Then
                    ' A file structure without a filename counts as an error: the response text is
                    ' shown and the remaining documents are not printed.
                    If typFileContent.Filename = "" Then
                        typConnection.chlHandler.Msg_Handler(responseMessage.Content.ReadAsStringAsync().Result, MsgBoxStyle.Critical, DialogResult.None)
                        Exit Sub
                    Else

                        clsFile.SaveToLocalDisk(typFileContent, sFilename, typConnection)
                    End If
                End If

                ' The printer is chosen by the row's category id, from the map the dialog
                ' returned.
                pstSettings.PrinterName = dicCategoryPrinters(lrRow("CategoryID"))
                clsFilePrinting.PrintFile(sFilename, pstSettings, typConnection)

                ' Delete file and ignore any errors if file locked - won't be much we can do about it anyway
                Try
                    IO.File.Delete(sFilename)
                Catch

                End Try

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ' This function was introduced from LANTAVIA3 here with the original object structure so that stock client do not need to be identical to the PrintLib.
    Public Shared Sub PrintManifestLANTAVIAForm(ByVal typConnection As IConnectionVars, ByVal eManifestJobType As e_ManifestJobType, ByVal lManifestID As Int64, Optional ByVal bSendToPrinterOnly As Boolean = False, Optional ByVal pstSettings As Drawing.Printing.PrinterSettings = Nothing, Optional ByVal bPrintToPDF As Boolean = False, Optional ByVal sReportFilename As String = "")

        ' Prints the manifest through the forms report engine. The report item is chosen from the
        ' job type and the load plan status, ManifestID is the only criterion, and output goes to
        ' the printer, a PDF file or the default destination. Job types other than line haul and
        ' local delivery leave cForm at its default value.
        Try
            Dim clsLANTAVIAForm As clsLANTAVIAForms
            Dim cForm As enumLANTAVIAFormsReportItem
            Dim ppwPrintPreview As New Print_Preview.PrintPreview(False)
            Dim sStatus As String = ""

            '' If Loadplans the report ID should also cange

            If clsTMS_Manifest.GetManifestStatus(lManifestID, sStatus, typConnection) = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ReturnTypes.NumField1, False) AndAlso Val(_typManifestDefaults(typConnection).GetValue("PRINT_LOAD_PLAN", EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then 'Start here if Manifest status = "Loadplan"

                ' Load plan forms are used when GetManifestStatus matches the status looked up
                ' from MANIFEST_STATUS and PRINT_LOAD_PLAN is Yes, like the template choice in
                ' GetManifestHeader.
                If eManifestJobType = e_ManifestJobType.LineHaul Then
                    cForm = enumLANTAVIAFormsReportItem.ManifestLoadPlanLineHaul
                End If
                If eManifestJobType = e_ManifestJobType.LocalDelivery Then
                    cForm = enumLANTAVIAFormsReportItem.ManifestLoadPlanGoodsOut
                End If

            Else

                If eManifestJobType = e_ManifestJobType.LineHaul Then
                    cForm = enumLANTAVIAFormsReportItem.Manifest     ' Shows report id 1002
                End If
                If eManifestJobType = e_ManifestJobType.LocalDelivery Then
                    cForm = enumLANTAVIAFormsReportItem.ManifestGoodsOut  ' Shows report id 1003
                End If

            End If

            If bSendToPrinterOnly Then
                clsLANTAVIAForm = New clsLANTAVIAForms(typConnection, cForm, enumLANTAVIAFormsOutputDestination.Printer)

            Else
                clsLANTAVIAForm = New clsLANTAVIAForms(typConnection, cForm)

            End If

            clsLANTAVIAForm.Criteria("ManifestID") = lManifestID

            If bSendToPrinterOnly Then
                clsLANTAVIAForm.ReportDestination = enumLANTAVIAFormsOutputDestination.Printer
                clsLANTAVIAForm.PrinterSettings = pstSettings
                clsLANTAVIAForm.SetLegacyArguments(lManifestID, bSendToPrinterOnly, pstSettings)

            Else
                ' PDF output needs both the flag and a filename; without them the form goes to its
                ' default destination.
                If bPrintToPDF And sReportFilename <> "" Then
                    clsLANTAVIAForm.SetLegacyArguments(lManifestID, False, Nothing, True, sReportFilename)
                    clsLANTAVIAForm.ReportDestination = enumLANTAVIAFormsOutputDestination.PDF
                    clsLANTAVIAForm.ReportFilename = sReportFilename
                Else
                    clsLANTAVIAForm.SetLegacyArguments(lManifestID)
                End If

            End If

            clsLANTAVIAForm.Print()
            ' The report object is disposed right after printing and is not reused.
            clsLANTAVIAForm.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Mutable totals passed between the print loop and the section builders. PrintDocument zeroes
    ''' the page fields at every page and GetManifestLines increases them, while
    ''' GetManifestGrandTotals sets the grand fields once before paging.
    ''' </summary>
    Private Class cls_ReportTotalsData

        Public lPageTotalConsignments As Int64 = 0
        Public dPageTotalWeight As Double = 0
        Public dPageTotalCubic As Double = 0
        Public dPageTotalItems As Double = 0
        Public dPageTotalConsignmentCost As Decimal = 0

        ' Grand Totals - accumulating totals printed on the last page (footer)
        Public lGrandTotalConsignments As Int64 = 0
        Public dGrandTotalWeight As Double = 0
        Public dGrandTotalCubic As Double = 0
        Public dGrandTotalItems As Double = 0
        Public dGrandTotalConsignmentCost As Decimal = 0

    End Class


End Class
