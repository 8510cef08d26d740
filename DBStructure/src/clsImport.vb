Option Explicit On

Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid


Partial Public Class clsImport
    Implements IDisposable

#Region " Members "

    ' --------------------------------------
    ' GET THESE VALUES FROM THE TEMPLATE
    ' --------------------------------------
    Private _bDataOnlyImport As Boolean = False
    Private _eThisImportDestination As enumImportGenDestinationType

    Private _bValidToImport As Boolean
    Private _dtImportedData As DataTable
    Private _lstWorkingColumns As List(Of String)
    Private _lstEssentialColumns As List(Of String)

    Private _bDisposedValue As Boolean = False   ' To detect redundant calls

    ' View related variables 
    Private _sErrDescColumnName As String = "_ErrDesc_"
    Private _bViewAllColumnsInFile As Boolean = False
    Private _bViewWorkingColumns As Boolean = False

    Private _clErrorRowBackColour As Color = Color.Salmon
    Private _clColumnNotInTemplateBackColour As Color = Color.LightYellow
    Private _clWorkingColumnBackColour As Color = Color.LightGray
    Private _clRecordInRowExistsColour As Color = Color.LightBlue
    Private _lstLegendItems As List(Of LegendItem) = New List(Of LegendItem)
    Private _lActualColumnsInFile As Integer

    Private _lValidRows As Long
    Private _lProblemRows As Long
    Private _lFirstRowIndexWithError As Long
    Private _sFileNameOnly As String = String.Empty

    Friend _dtvFleet As DataView
    Friend _dtvCreditor As DataView
    Friend _dtvGLLocation As DataView
    Friend _dtvGLAccount As DataView
    Friend _dtvGLPeriod As DataView
    Friend _dtvParamTaxCode As DataView
    Friend _dtvParamBASCategory As DataView

    Private _ImportedClass As Object
    Private _lExtraID1 As Long
    Private _lExtraID2 As Long
    Private _sExtraText1 As String
    Private _sExtraText2 As String

    Private _typConnection As IConnectionVars

    Private _lImportTemplateID As Long
    Private _prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar = Nothing

    Private _sMSGRequired As String = ""
    Private _sMSGNotRequired As String = ""

    Private _iProcessedSuccessfully As Integer
    Private _dtvMAPPricingCode As DataView
    Private _dtvTemplateNames As DataView
    Private _dtvGeneralType As DataView
    Private _dtvTemplateFields As DataView
    Private _dtvColumnType As DataView
    Private _dtvDataType As DataView
    Private _dtvPricingLink As DataView
    Private _dtvOrder As DataView
    Private _dtvDirectValues As DataView
    Private _dtvPricingTTypeEnum As DataView

    ''' <summary>
    ''' Number of fields in the output DB table which are 'Text' type
    ''' </summary>
    ''' <remarks></remarks>
    Public _iNumTextFields As Integer = -1

    ''' <summary>
    ''' Number of fields in the output DB table which are 'Flag' type
    ''' </summary>
    ''' <remarks></remarks>
    Public _iNumFlagFields As Integer = -1

    ''' <summary>
    ''' Number of fields in the output DB table which are 'Date' type
    ''' </summary>
    ''' <remarks></remarks>
    Public _iNumDateFields As Integer = -1

    ''' <summary>
    ''' Number of fields in the output DB table which are 'Numeric' type
    ''' </summary>
    ''' <remarks></remarks>
    Public _iNumNumericFields As Integer = -1

    Private _bImportLines As Boolean
    Private _bShowTaxInclusive As Boolean
    Private _bAutoInvoice As Boolean
    Private _typDefaultCreditorInvoice As clsDefaultValueVar
    Private _lstInFields As New List(Of IncomingField)
    Private _lstDefaultWarehouses As List(Of Long)

    Private _TemplateMaps As New List(Of TemplateMap)
    Private _typTemplateName As ImportTemplateName

#End Region

#Region " Initialisation "

    Public Sub New(ByVal eImportDestination As enumImportGenDestinationType, ByVal typConnection As IConnectionVars)
        Try
            _eThisImportDestination = eImportDestination

            ' Gives the table a starting value before any file is loaded; TransferToDatatable
            ' replaces it on each load.
            _dtImportedData = New DataTable("ImportedData")
            _typConnection = typConnection
            ' The connection is stored first because the checks use it. The result becomes
            ' CanImport.
            _bValidToImport = PerformPreliminaryChecks()

            ' ========================
        Catch Ex As Exception
            ' ========================

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when a check fails or an exception is reported, because the catch never sets
    ''' the result.
    ''' </summary>
    Public Function PerformPreliminaryChecks() As Boolean
        Try
            Select Case Me.ImportDestination
                ' ----------------------------------------
                Case enumImportGenDestinationType.eidtFleetTable
                    ' ----------------------------------------

                    PerformPreliminaryChecks = False

                    ' BEFORE WE CAN PROCEED WITH CONFIDENCE WE NEED TO START WITH ENSURES 
                    ' ALL OTHER AREAS OF THIS RECORD ARE NOT RECORD LOCKED . . . ALSO QUICKLY CHECK FOR TABLES
                    ' ======================================================  
                    If CheckFleetRecordLocks(_typConnection) = False Then Exit Function
                    ' ======================================================

                    ' -----------------------------------------
                    Dim strUpdatedFleetItems As String = ""
                    ' Runs only after the lock check passes, so fleet records are not updated
                    ' while a related record is locked. A negative count blocks the import; zero
                    ' means nothing needed changing.
                    Dim iAlteredCount As Long = UpdateGLLocationInFleet(_typConnection, strUpdatedFleetItems)
                    If (iAlteredCount > 0) Then
                        ' Tells the user how many fleet items had their ledger location changed,
                        ' and which ones.
                        _typConnection.chlHandler.MLMsg_Handler("clsImport_9", MsgBoxStyle.Information, iAlteredCount, strUpdatedFleetItems)
                    End If
                    ' ----------------------------------------

                    ' At this stage if we've got this far we can load the Data tables 
                    ' -----------------------------------------
                    PerformPreliminaryChecks = (iAlteredCount >= 0)

                    ' ----------------------------------
                Case Else
                    ' ----------------------------------
                    ' WE DON'T DO ANY PRELIMINARY CHECKS HERE
                    PerformPreliminaryChecks = True

                    ' ================= 
            End Select
            ' ================= 

        Catch Ex As Exception
            ' ==================
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " Import Related Members "


    ''' <summary>
    ''' Set the Incoming Data table object...as soon as its set, initialize view ! 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ImportDestination() As enumImportGenDestinationType
        Set(ByVal value As enumImportGenDestinationType)
            _eThisImportDestination = value
        End Set
        Get
            Return _eThisImportDestination
        End Get
    End Property


    ''' <summary>
    ''' Returns the value of the representative file being imported
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ImportedTable() As DataTable
        Get
            Return _dtImportedData
        End Get
        Set(ByVal value As DataTable)
            _dtImportedData = value
            ' Assigning a table reruns column setup and stores its result in the data-only flag.
            ' Assigning Nothing leaves the flag unchanged.
            If _dtImportedData IsNot Nothing Then _bDataOnlyImport = InitializeDatatable()
        End Set
    End Property


    ''' <summary>
    ''' Returns the value of the Working Columns (Debug function)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WorkingColumnNames() As List(Of String)
        Get
            Return _lstWorkingColumns
        End Get
        Private Set(ByVal value As List(Of String))
            _lstWorkingColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the value of the required columns which need to be present in the import file
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ImportedEssentialColumnNames() As List(Of String)
        Get
            Return _lstEssentialColumns
        End Get
        Private Set(ByVal value As List(Of String))
            _lstEssentialColumns = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the number of valid records/rows to import (No blank fields or invalid data)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ImportValidRows() As Long
        Get
            Return _lValidRows
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of skipped values
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ImportSkippedRows() As Long
        Get
            Return _lProblemRows
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the Sql class that we will be using as a vessel for storing these records to the DB.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ImportedClass() As Object
        Get
            Return _ImportedClass
        End Get
        Private Set(ByVal value As Object)
            _ImportedClass = value
        End Set
    End Property


    ''' <summary>
    ''' Gets a flag to see if we contain an acceptable data file for import
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanImport() As Boolean
        Get
            Return _bValidToImport
        End Get
    End Property

    ''' <summary>
    ''' Gets a flag to tell us if we are allowed to save any data from this import 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanSave() As Boolean
        Get
            ' Only require valid rows after we've accounted for the possible fleet items, not the total numbers of rows in the import
            Select Case Me.ImportDestination
                Case enumImportGenDestinationType.eidtFleetTable
                    ' Fleet imports may save with some rows skipped, so this needs only at least
                    ' one valid row and passing preliminary checks.
                    Return (ImportValidRows > 0 And _bValidToImport = True) ' Partial Saving is Allowed at this point 

                Case Else
                    ' Every other destination saves all or nothing: one skipped row blocks the
                    ' save even when valid rows exist.
                    Return (ImportSkippedRows = 0& And ImportValidRows > 0 And _bValidToImport = True)
            End Select 'Destination

        End Get
    End Property

    ''' <summary>
    ''' Gets the simple Filename value that we've successfully loaded
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileNameOnly() As String
        Get
            Return _sFileNameOnly
        End Get
    End Property

    Public ReadOnly Property UseCloudEmail() As Boolean
        Get

            ' Read afresh on each call. Any value other than the Yes value gives False.
            Select Case New clsDefaultValueVar(_typConnection, "EMAIL_TEMPLATE").GetValue_DefaultValue("CLOUD_EMAIL")
                Case clsYesNoVar.Yes(_typConnection) : Return True
                Case Else : Return False
            End Select


        End Get
    End Property

    ''' <summary>
    ''' Gets the ability to preference the file types
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileFilter() As String
        Get
            Dim filter As String
            ' Set filter for file extension and default file extension
            If UseCloudEmail Then
                filter = "Text or CSV (*.csv,*.txt)|*.csv;*.txt|CSV or Comma Delimited (*.csv)|*.csv|Text files (*.txt)|*.txt"
            Else
                filter = "Excel, Text or CSV (*.xls,*.xlsx,*.csv,*.txt)|*.xls;*.xlsx;*.csv;*.txt|CSV or Comma Delimited (*.csv)|*.csv|Text files (*.txt)|*.txt|Excel files *.xls|*.xls|Excel 2007 files *.xlsx|*.xlsx|All Files (*.*)|*.*"
            End If
            Return filter

        End Get
    End Property

    Public Property LegendItems() As List(Of LegendItem)
        Get
            Return _lstLegendItems
        End Get
        Set(ByVal value As List(Of LegendItem))
            _lstLegendItems = value
        End Set
    End Property

    Public Property ViewAllFileColumns(ByVal gdvImportedData As XtraDBGridView) As Boolean
        Get
            Return _bViewAllColumnsInFile
        End Get
        Set(ByVal value As Boolean)
            _bViewAllColumnsInFile = value

            Try

                If _bViewAllColumnsInFile Then  ' We just need to unhide all columns
                    ' ============
                    For Each dtColumn As DataColumn In _dtImportedData.Columns
                        ' Working columns and the error description column are left alone here;
                        ' ViewWorkingColumns controls them.
                        If Not (_lstWorkingColumns.Contains(dtColumn.ColumnName) Or dtColumn.ColumnName.Equals(_sErrDescColumnName)) Then
                            Dim thisColumn As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(dtColumn.ColumnName)

                            ' Only columns present in the grid are shown and resized.
                            If thisColumn IsNot Nothing Then
                                clsCommonFunctions.MakeColumnVisible(gdvImportedData, dtColumn.ColumnName, _typConnection, 0)
                                thisColumn.BestFit()
                            End If

                        End If

                    Next
                    ' ============
                Else
                    ' ============
                    For Each dtColumn As DataColumn In _dtImportedData.Columns
                        If Not (_lstWorkingColumns.Contains(dtColumn.ColumnName) Or dtColumn.ColumnName.Equals(_sErrDescColumnName)) Then
                            ' With the full view off, essential columns stay visible and every
                            ' other non-working file column is hidden.
                            If _lstEssentialColumns.Contains(dtColumn.ColumnName) Then ' SHOW 
                                clsCommonFunctions.MakeColumnVisible(gdvImportedData, dtColumn.ColumnName, _typConnection, 0)
                            Else
                                clsCommonFunctions.HideColumn(gdvImportedData, dtColumn.ColumnName, _typConnection)
                            End If

                        End If

                    Next
                    ' ============

                End If

                ' Colours and legend are reapplied after each change of visibility.
                SetFormatConditionsAndLegend(gdvImportedData)


            Catch Ex As Exception
                ' ========================
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            End Try

        End Set

    End Property


    Public Property ViewWorkingColumns(ByVal gdvImportedData As XtraDBGridView) As Boolean
        Get
            Return _bViewWorkingColumns
        End Get
        Set(ByVal value As Boolean)
            _bViewWorkingColumns = value
            Try
                ' With no working column list there is nothing to toggle, and formatting is not
                ' reapplied either.
                If _lstWorkingColumns Is Nothing Then Exit Try

                If _bViewWorkingColumns Then  ' We just need to unhide all columns
                    ' ============
                    For Each strColumnName As String In _lstWorkingColumns
                        Dim thisColumn As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(strColumnName)
                        ' MakeColumnVisible is called even when the grid has no such column; only
                        ' BestFit needs the column to exist.
                        clsCommonFunctions.MakeColumnVisible(gdvImportedData, strColumnName, _typConnection, 0)
                        If thisColumn IsNot Nothing Then thisColumn.BestFit()
                    Next
                    ' ============
                Else
                    ' ============
                    For Each strColumnName As String In _lstWorkingColumns
                        ' The error description column stays visible even when it is in the
                        ' working list.
                        If strColumnName = _sErrDescColumnName Then Continue For
                        clsCommonFunctions.HideColumn(gdvImportedData, strColumnName, _typConnection)

                    Next
                    ' ============
                End If

                ' DO AT ALL TIMES
                SetFormatConditionsAndLegend(gdvImportedData)

            Catch Ex As Exception
                ' ========================
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            End Try

        End Set

    End Property


    ''' <summary>
    ''' Allows the setting to attach specific record control id For the import to 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <summary>
    ''' The import template the file is read with (0 = none chosen).
    ''' </summary>
    Public Property TemplateID() As Long
        Get
            Return _lImportTemplateID
        End Get
        Set(ByVal value As Long)
            _lImportTemplateID = value
        End Set
    End Property

    Public Property ExtraID1() As Long
        Get
            Return _lExtraID1
        End Get
        Set(ByVal value As Long)
            _lExtraID1 = value
        End Set
    End Property

    ''' <summary>
    ''' Allows multiple owner ids.. set 2 VeRY ToE.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExtraID2() As Long
        Get
            Return _lExtraID2
        End Get
        Set(ByVal value As Long)
            _lExtraID2 = value
        End Set
    End Property

    ''' <summary>
    ''' Allows the setting to attach specific record control id For the import to 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExtraText1() As String
        Get
            Return _sExtraText1
        End Get
        Set(ByVal value As String)
            _sExtraText1 = value
        End Set
    End Property

    ''' <summary>
    ''' Allows setting of second record message
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExtraText2() As String
        Get
            Return _sExtraText2
        End Get
        Set(ByVal value As String)
            _sExtraText2 = value
        End Set
    End Property


#End Region

#Region " Actual Import Process Functions "

    ''' <summary>
    ''' This Function is designed to open most DB import file formats (*.xls, *.xlsx, *.csv and *.txt).
    ''' The function compares the file extension to determine the file type and call the relevent function
    ''' </summary>
    ''' <param name="sImportingFileName">Complete filename/path to be imported</param>
    ''' <returns>Returns True on successful import of file and False on failure or termination by user</returns>
    Public Function LoadInputFile(ByVal sImportingFileName As String) As Boolean
        Dim bRetValue As Boolean = False
        Try
            'compare the file extension and run the appropriate subroutine
            Dim sFileExtension As String = IO.Path.GetExtension(sImportingFileName)
            ' Only .xls and .xlsx, in any letter case, go through Excel. Every other extension,
            ' including none, is parsed as delimited text.
            If sFileExtension.ToUpper = ".XLS" Or sFileExtension.ToUpper = ".XLSX" Then
                bRetValue = LoadXLSFile(sImportingFileName)
            Else
                bRetValue = LoadCSVFile(sImportingFileName)
            End If
        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bRetValue
    End Function

    ''' <summary>
    ''' Sub designed to open Excel worksheets
    ''' </summary>
    ''' <param name="sImportingFileName">Complete filename/path of the workbook.</param>
    ''' <returns></returns>
    Public Function LoadXLSFile(ByVal sImportingFileName As String) As Boolean
        Dim bRetValue As Boolean = False
        Dim objExcelApp As Object = Nothing
        Dim filename As Object = Nothing
        Try

            Dim ExcelContents As New SortedDictionary(Of Long, String())
            _sFileNameOnly = System.IO.Path.GetFileName(sImportingFileName)

            Dim missing As Object = System.Reflection.Missing.Value

            Dim RowCount As Integer = 1
            Dim ColumnCount As Integer = 1
            Dim importRow As Integer = 1  'Row counter for location within Excel Worksheet record
            Dim importColumn As Integer = 1  'Field counter for location within each Excel Worksheet record
            Dim worksheet As Object

            ' setup the excel parsing object
            objExcelApp = CreateObject("Excel.Application")
            objExcelApp.Visible = False ' run invisible 

            ' ===========================

            ' open the excel file?
            Dim objWorkBooks As Object = objExcelApp.Workbooks

            ' turn off screen updating (trying to stop the tanking Of the excel program)

            With objExcelApp
                ' Alerts, screen redraw, workbook events and the link update prompt are switched
                ' off only around Open, so opening raises no dialogs or event code in the hidden
                ' instance. They are restored straight after.
                .DisplayAlerts = False
                .ScreenUpdating = False
                .EnableEvents = False
                .AskToUpdateLinks = False
            End With

            ' call the open of the Excel file
            ' ===============================
            filename = objWorkBooks.Open(sImportingFileName, False, True)
            ' ===============================

            ' turn screen updating back on

            With objExcelApp
                .DisplayAlerts = True
                .ScreenUpdating = True
                .EnableEvents = True
                .AskToUpdateLinks = True
            End With


            ' determine how many worksheets we have in this new file
            If Val(objExcelApp.Application.Version) >= 8 Then
                ' Only the active sheet is read; other sheets in the workbook are ignored.
                worksheet = objExcelApp.ActiveSheet
            Else
                worksheet = objExcelApp
            End If

            Dim range As Object = worksheet.UsedRange

            'find the range of the sheet data source
            RowCount = range.Row
            ColumnCount = range.Column
            importRow = RowCount + CInt(range.Rows.Count) - 1
            importColumn = ColumnCount + CInt(range.Columns.Count) - 1

            ' with progress bar
            Dim lIndex As Long = 1

            ProgressReset(importRow - RowCount + 1)

            For row As Integer = RowCount To importRow
                Dim lstRowContent As New List(Of String)
                For col As Integer = ColumnCount To importColumn
                    Dim valueObj As Object = worksheet.Cells(row, col).Value
                    ' Empty cells become empty strings, so every row keeps the same field count as
                    ' the used range width.
                    If IsDBNull(valueObj) Or valueObj Is Nothing Then
                        lstRowContent.Add(String.Empty)
                    ElseIf TypeOf valueObj Is DateTime Then
                        ' The "/" in this format is the current culture's date separator, not a
                        ' fixed slash. Day and month have no leading zeros, whatever format the
                        ' cell shows in the sheet.
                        lstRowContent.Add(String.Format("{0:d/M/yyyy}", valueObj))
                    Else
                        lstRowContent.Add(valueObj.ToString())
                    End If
                Next
                ' Keys start at 1 and run without gaps, as TransferToDatatable expects for the
                ' header row.
                ExcelContents.Add(lIndex, lstRowContent.ToArray)
                ' load the dictionary representation of the Excel data
                lIndex += 1

                ProgressIncrement()
            Next

            ' clean up the excel file
            filename.Close()
            filename = Nothing
            objExcelApp.Quit()
            objExcelApp = Nothing
            ' Collects released COM wrappers so they do not keep the Excel process alive after
            ' Quit.
            System.GC.Collect()

            bRetValue = TransferToDatatable(ExcelContents)

            ' Column setup runs only after a successful transfer, and its result becomes the
            ' return value.
            If bRetValue = True Then bRetValue = InitializeDatatable()

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        Finally
            If filename IsNot Nothing Then filename.Close(False)
            If objExcelApp IsNot Nothing Then objExcelApp.Quit()
        End Try

        Return bRetValue

    End Function

    ''' <summary>
    ''' GENERIC CSV FILE READER 
    ''' </summary>
    ''' <param name="sImportingFileName"></param>
    ''' <param name="HeaderFirstRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadCSVFile(ByVal sImportingFileName As String, Optional ByVal HeaderFirstRow As Boolean = True) As Boolean

        Dim bRetValue As Boolean = False

        Try
            Dim sbFileErrors As New Text.StringBuilder
            Dim SortedContents As New SortedDictionary(Of Long, String())

            _sFileNameOnly = System.IO.Path.GetFileName(sImportingFileName)

            ' OPEN THE DOCUMENT FOR READ . . .
            Using CSVParser As New FileIO.TextFieldParser(sImportingFileName)
                CSVParser.TextFieldType = FileIO.FieldType.Delimited

                Dim currentRow As String()
                Dim lCounter As Long = 1
                While CSVParser.EndOfData = False
                    Try
                        ' The delimiter is chosen once, from up to 1000 characters peeked before
                        ' the first record is read. Tab is used only when tabs outnumber commas,
                        ' so a tie or a line with neither uses a comma.
                        If lCounter = 1 Then
                            Dim strInput As String = CSVParser.PeekChars(1000)
                            Dim lCommas As Long = strInput.Count(Function(c As Char) c = ","c)
                            Dim lTabs As Long = strInput.Count(Function(c As Char) c = ControlChars.Tab)
                            If lTabs > lCommas Then
                                CSVParser.SetDelimiters(vbTab)
                            Else
                                CSVParser.SetDelimiters(",")
                            End If
                        End If
                        'Loop through all fields in the file. 
                        'If any lines are corrupt, report an error and continue parsing. 
                        currentRow = CSVParser.ReadFields()
                        'resume looping until all fields read
                        If currentRow.All(Function(s) s = String.Empty) = False Then
                            SortedContents.Add(lCounter, currentRow)
                        End If

                    Catch ex As FileIO.MalformedLineException
                        sbFileErrors.AppendLine("Line " & ex.Message & " is invalid.  Skipping")
                    End Try
                    ' Malformed lines also use up a key number.
                    lCounter += 1
                End While
                CSVParser.Close()

            End Using

            If sbFileErrors.Length > 0 Then _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(sbFileErrors.ToString), MsgBoxStyle.Exclamation)
            bRetValue = TransferToDatatable(SortedContents, HeaderFirstRow)
            If bRetValue = True Then bRetValue = InitializeDatatable()

        Catch Ex As Exception
            ' ========================
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue

    End Function

    ''' <summary>
    ''' Takes the 'Generic' dictionary contents from the Excel/CSV loaces and transfers it into a DB table for working with
    ''' </summary>
    ''' <param name="dicImportedData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TransferToDatatable(ByVal dicImportedData As SortedDictionary(Of Long, String()), Optional HeaderFirstRow As Boolean = True) As Boolean
        Try
            ' clear the data table
            _dtImportedData.Clear()
            _dtImportedData.Columns.Clear()
            ' A fresh table replaces the old one. Any reference taken earlier through
            ' ImportedTable still points at the emptied table, and the table name set in the
            ' constructor is not carried over.
            _dtImportedData = New DataTable

            ' configure our DataTable so it looks just like the import file 
            If dicImportedData.Count > 0 Then

                ' With a header row, key 1 holds the column names and data starts at key 2.
                ' Without one, key 1 is itself data.
                Dim importRowCounter As Integer = 2
                If Not HeaderFirstRow Then importRowCounter = 1

                'Add the translated columns to the data table
                For i As Long = 0 To dicImportedData.Item(1).Count - 1
                    'DataColumn object and private variable _dtColumn to hold object details
                    Dim _dtColumn As New DataColumn
                    Dim _column_index As Integer = 2
                    If HeaderFirstRow Then
                        _dtColumn.ColumnName = dicImportedData.Item(1).ToList()(CInt(i))
                        _dtColumn.Caption = dicImportedData.Item(1).ToList()(CInt(i))
                        _dtColumn.ReadOnly = False
                    Else
                        _dtColumn.ColumnName = $"COL_{i}"
                        _dtColumn.Caption = $"COL_{i}"
                        _dtColumn.ReadOnly = False
                    End If

                    ' Loop through Data Table to check for Column duplicates and append incremental counter to Column Name
                    Select Case GetColumnForcedDataType(_dtColumn.ColumnName)
                        Case enumDataType.Numeric
                            _dtColumn.DataType = System.Type.GetType("System.Double")
                        Case enumDataType.MultiRowDateField
                            _dtColumn.DataType = System.Type.GetType("System.DateTime")
                        Case enumDataType.Text
                            'do nothing.
                        Case enumDataType.UnSet
                            'do nothing.

                        Case Else
                    End Select

                    ' Duplicate headers get a counter suffix starting at 2, so three columns
                    ' headed "Code" become Code, Code_2 and Code_3. The data type above was chosen
                    ' from the unsuffixed name, so every copy gets the same forced type.
                    Do While _dtImportedData.Columns.Contains(_dtColumn.ColumnName)
                        If HeaderFirstRow Then
                            _dtColumn.ColumnName = dicImportedData.Item(1).ToList()(CInt(i)) & "_" & _column_index.ToString
                            _dtColumn.Caption = dicImportedData.Item(1).ToList()(CInt(i)) & "_" & _column_index.ToString
                        Else
                            _dtColumn.ColumnName = $"COL_{i}"
                            _dtColumn.Caption = $"COL_{i}"
                        End If

                        _column_index += 1

                    Loop

                    _dtImportedData.Columns.Add(_dtColumn)


                Next i

                ' reset the progress bar
                ProgressReset(dicImportedData.Count)

                For Each lImportRow As Long In dicImportedData.Keys.Skip(importRowCounter - 1)
                    Dim rowList As List(Of String) = New List(Of String)
                    rowList.AddRange(dicImportedData.Item(lImportRow).ToList)

                    ' add the row to the data table
                    Dim rowValues As Object() = rowList.Cast(Of Object).Take(_dtImportedData.Columns.Count).ToArray
                    For iCol As Integer = 0 To rowValues.Length - 1
                        Dim dteCell As Date
                        If _dtImportedData.Columns(iCol).DataType IsNot GetType(String) AndAlso CStr(rowValues(iCol)) = String.Empty Then
                            rowValues(iCol) = DBNull.Value
                        ElseIf _dtImportedData.Columns(iCol).DataType Is GetType(DateTime) AndAlso ParseDate(CStr(rowValues(iCol)), dteCell, "d/M/yyyy") Then
                            ' Day first, as the Excel reader writes dates and the import reads them.
                            rowValues(iCol) = dteCell
                        End If
                    Next
                    _dtImportedData.Rows.Add(rowValues)
                    ProgressIncrement()  ' UPDATE THE PROGRESS BAR 
                Next
            End If

            ' Loaded rows start in the Unchanged state rather than Added.
            _dtImportedData.AcceptChanges()
            ' An empty dictionary still returns True, leaving a table with no columns or rows.
            Return True

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


#End Region

End Class
