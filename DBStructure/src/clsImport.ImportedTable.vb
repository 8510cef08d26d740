Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports CommonLibrary.clsCommonFunctions
Imports CommonLibrary.clsMiscellaneous
Imports CommonLibrary.clsRegistryFunctions
Imports CommonLibrary.DataObjectFields
Imports DBConnector.DataAccessFunctions
Imports LANTAVIA.Classes
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid
Imports Util

Partial Public Class clsImport
    Implements IDisposable

#Region "Class Variables"

#End Region

#Region "Subs & Functions"

    ''' <summary>
    ''' Returns False when the destination's columns could not be prepared or an exception was
    ''' raised.
    ''' </summary>
    Private Function InitializeDatatable() As Boolean

        Dim bReturnVal As Boolean = False

        Try
            ' Counted before InitialiseDataSpecificColumns adds the error and working columns, so
            ' this holds only the columns read from the file.
            _lActualColumnsInFile = _dtImportedData.Columns.Count

            bReturnVal = InitialiseDataSpecificColumns()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnVal

    End Function

    ''' <summary>
    ''' This is called after the data is read in from the .CSV, and add on specific columns for the working storage
    ''' for the incoming data points (Hidden columns)
    ''' </summary>
    ''' <returns></returns>
    Public Function InitialiseDataSpecificColumns() As Boolean
        Dim bReturnVal As Boolean = False
        Try

            'Initialise working columns list
            If _lstWorkingColumns Is Nothing Then
                _lstWorkingColumns = New List(Of String)
            End If
            'Initialise essential columns list
            If _lstEssentialColumns Is Nothing Then
                _lstEssentialColumns = New List(Of String)
            End If

            'Add the additional working column for storing the stuff that may go wrong with stuff...
            If Not _dtImportedData.Columns.Contains(_sErrDescColumnName) Then
                ' The existence checks make this safe to run again on the same table.
                ' ProcessImportedTable relinks template imports after this has already run.
                _dtImportedData.Columns.Add(New DataColumn(_sErrDescColumnName, GetType(String)))
            End If
            'and add it to the list too...
            If Not _lstWorkingColumns.Contains(_sErrDescColumnName) Then
                _lstWorkingColumns.Add(_sErrDescColumnName)
            End If

            'At this point the import will adjust the table data for what it expects (necessary)
            Select Case _eThisImportDestination

                Case enumImportGenDestinationType.budgetImport, enumImportGenDestinationType.budgetRevisedImport
                    bReturnVal = PrepareBudgetImportColumns()

                Case enumImportGenDestinationType.FuelTransaction
                    bReturnVal = PrepareFuelTransactionColumns()

                Case enumImportGenDestinationType.CreditorInvoice
                    bReturnVal = PrepareCreditorInvoiceColumns()

                Case enumImportGenDestinationType.PricingRateCards, enumImportGenDestinationType.LiveProductData, enumImportGenDestinationType.ProductData
                    '_dtImportedData will have the columns added for necessary data (if there are any)
                    '_dtimportedData will be used to store the incoming file's data for checking/verifying/updating etc.. Once we get the word to effect the import
                    bReturnVal = LinkIncomingDataToTemplate() 'Sets the columns from the loaded template, (mapping the sources) and populates the lists for processing the data

                ' Loading a template changes no columns and counts as success.
                Case enumImportGenDestinationType.loadTemplate
                    bReturnVal = True

                ' Any other destination leaves the table without its specific columns and returns
                ' False.
                Case Else
                    bReturnVal = False

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnVal
    End Function

    ''' <summary>
    ''' This does the actual processing of the imported data into whatever for the "file types" (for want for a better word)
    ''' </summary>
    ''' <param name="gdvImportedData"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Things to bare in mind
    ''' 1) All the Validation is done at this point, the "work does not start until the FINAL IMPORT command
    ''' 2) THis is where the Field List is populated according to what is being imported
    ''' 3) The "SAVING" from _dtImportedData (and other tables) to the local DB is done via a call to LANTAVIA
    ''' </remarks>
    Public Function ProcessImportedTable(ByVal gdvImportedData As XtraDBGridView) As Boolean

        Dim bReturnVal As Boolean = False

        Try

            'Initialise the first error row index
            _lFirstRowIndexWithError = -1

            'Template only check
            If FileNameOnly.Trim = "" And (Not _bDataOnlyImport) Then Exit Try

            'First up is to call the LANTAVIA layer for "common data" sections
            ProgressReset(100)
            ' The template is checked only when it loaded; otherwise processing carries on without
            ' the check.
            If LoadImportTemplate() Then
                CheckTemplateWithMessage(True, False, False)
            End If
            'Work out which "ProcessData" sub to call, then call that...
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.PricingRateCards, enumImportGenDestinationType.LiveProductData, enumImportGenDestinationType.ProductData
                    ' Validation runs only when the incoming columns were linked to the template.
                    bReturnVal = LinkIncomingDataToTemplate() 'Sets the columns from the loaded template, (mapping the sources) and populates the lists for processing the data
                    If bReturnVal Then
                        '... from here it can on to the individual Import functions, as ALL the required work done for all 
                        bReturnVal = ProcessTemplateImportDataValidation()
                    End If

                Case enumImportGenDestinationType.FuelTransaction
                    bReturnVal = ProcessFuelTransactionImportData(Nothing)

                Case enumImportGenDestinationType.CreditorInvoice
                    bReturnVal = ProcessCreditorInvoiceImportData()

                Case enumImportGenDestinationType.budgetImport, enumImportGenDestinationType.budgetRevisedImport
                    bReturnVal = ProcessBudgetImportData()

                Case Else
                    bReturnVal = False

            End Select
            'Finally ensure correct error formats are applied:
            SetFormatConditionsAndLegend(gdvImportedData)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' The bar is hidden in Finally so it disappears even after an error.
            If _prgProgress IsNot Nothing Then
                _prgProgress.Visible = False
            End If
        End Try

        Return bReturnVal

    End Function

    ''' <summary>
    ''' This is to cause the save of the live data (live tables are altered directly here) for various imports
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1) Live tables have the data inserted directly, like immediately, with a confirmation message that is not suppressed
    ''' 2) Incoming data (ie. non-live tables)  are first processed here.... the the re-save (after updates) is then done whilst suppressing a confirmation message (at this point) OR
    ''' IF a Template is being processed, the saving does a complete save to EVERY table listed in the template at this point
    ''' </remarks>
    Public Function SaveImportedTable(bSuppressConfirmationMessage As Boolean) As Boolean
        Dim bReturnVal As Boolean = False

        Try

            ' Nothing is saved, and False is returned, until _bValidToImport has been set.
            If Not _bValidToImport Then Exit Try

            ' The progress range is one step per imported row.
            ProgressReset(_dtImportedData.Rows.Count)

            Select Case _eThisImportDestination

                Case enumImportGenDestinationType.budgetImport
                    bReturnVal = SaveGLBudgetAmount()

                Case enumImportGenDestinationType.budgetRevisedImport
                    bReturnVal = SaveGLBudgetRevisedAmount()

                Case enumImportGenDestinationType.CreditorInvoice
                    bReturnVal = WriteCreditorInvoiceToClass()
                    ' This is to insert each line of the imported Creditor data into the respective "top level" data block
                    ' For example, all the lines that pertain to one invoice get added/updated to that one specific invoice

                Case enumImportGenDestinationType.FuelTransaction
                    bReturnVal = WriteFuelTransactionsToCreditorInvoice()
                    If bReturnVal Then
                        bReturnVal = WriteFuelTransactionsFromImport(Nothing)
                    End If

                Case enumImportGenDestinationType.PricingRateCards
                    bReturnVal = WritePricingRateCardsToClass(bSuppressConfirmationMessage)
                    ' The DB write is attempted only when writing to the class succeeded.
                    If bReturnVal Then
                        bReturnVal = WritePricingRateCardsToDB(bSuppressConfirmationMessage)
                    End If

                Case enumImportGenDestinationType.LiveProductData, enumImportGenDestinationType.ProductData
                    bReturnVal = WriteProductDataToClass(bSuppressConfirmationMessage)
                    ' Same order as rate cards: the class first, then the DB only on success.
                    If bReturnVal Then
                        bReturnVal = WriteProductDataToDB(bSuppressConfirmationMessage)
                    End If

                Case Else
                    bReturnVal = False

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If _prgProgress IsNot Nothing Then
                _prgProgress.Visible = False
            End If
        End Try

        Return bReturnVal
    End Function

    Public Sub DisplayInGrid(grdImportedData As XtraDBGrid, Optional bShowAllFileColumns As Boolean = False, Optional bShowWorkingColumns As Boolean = False)
        'Need to check which columns to draw, as there is a possibility of columns having to be not drawn.
        Dim gdvImportedData As XtraDBGridView
        Dim lColWidth As Integer
        Dim bIsWorkingColumn As Boolean
        Try
            gdvImportedData = grdImportedData.MainView
            'Clear out any columns which exist already...
            gdvImportedData.Columns.Clear()
            'Set the "datasource" to null, and then set the columns, as if not, the column count is incorrect, the  "allow edit flag" is completely screwed
            grdImportedData.BeginUpdate()
            grdImportedData.DataSource = Nothing

            For Each dcCol As DataColumn In ImportedTable.Columns

                Select Case ImportDestination
                    Case enumImportGenDestinationType.FuelTransaction
                        lColWidth = 90
                    Case enumImportGenDestinationType.PricingRateCards
                        lColWidth = 100
                    Case enumImportGenDestinationType.budgetImport, enumImportGenDestinationType.budgetRevisedImport
                        ' Budget imports give the first two columns a width of 150 and the rest
                        ' 70.
                        If ImportedTable.Columns.IndexOf(dcCol) < 2 Then
                            lColWidth = 150
                        Else
                            lColWidth = 70
                        End If
                    Case Else
                        lColWidth = 90
                End Select

                Dim oGridCol As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.AddVisible(dcCol.Caption)
                'Initialise the "isWorkingColumn" flag to False
                bIsWorkingColumn = False
                For Each sStr In _lstWorkingColumns
                    ' Working-column names match regardless of case.
                    If sStr.ToUpper = dcCol.ColumnName.ToUpper Then
                        bIsWorkingColumn = True
                        oGridCol.AppearanceCell.BackColor = _clWorkingColumnBackColour
                        Exit For
                    End If
                Next
                ' The error column is found by caption, not by column name. It is widened to 200
                ' and locked even if it is not in the working list.
                If _sErrDescColumnName.ToUpper = dcCol.Caption.ToUpper Then
                    lColWidth = 200
                    bIsWorkingColumn = True
                    oGridCol.AppearanceCell.BackColor = _clWorkingColumnBackColour
                End If
                'Set the column width and edit permission
                oGridCol.Width = lColWidth
                oGridCol.MinWidth = 40
                ' Working columns are read-only; columns from the file stay editable.
                oGridCol.OptionsColumn.ReadOnly = bIsWorkingColumn
            Next

            grdImportedData.DataSource = New DataView(ImportedTable, "", GetSortOrderString, DataViewRowState.CurrentRows)

            ' -1 means no error row was recorded and focus is left alone. For an error at row 5
            ' focus ends on row 4; for an error at row 0 it ends on row 1.
            If _lFirstRowIndexWithError > -1 Then
                If _lFirstRowIndexWithError > 0 Then
                    gdvImportedData.FocusedRowHandle = _lFirstRowIndexWithError
                    gdvImportedData.FocusedRowHandle = _lFirstRowIndexWithError - 1
                Else
                    gdvImportedData.FocusedRowHandle = _lFirstRowIndexWithError + 1
                End If
            End If
            'Hide all the columns not required in the display
            ViewAllFileColumns(gdvImportedData) = bShowAllFileColumns
            ViewWorkingColumns(gdvImportedData) = bShowWorkingColumns

            grdImportedData.EndUpdate()
            grdImportedData.Refresh()

            'Auto resize columns to look nice
            grdImportedData.BeginUpdate()
            ' BestFitColumns widths hold only with ColumnAutoWidth off; with it on, the grid
            ' stretches the columns to fill its width.
            gdvImportedData.OptionsView.ColumnAutoWidth = False
            gdvImportedData.BestFitColumns()
            grdImportedData.EndUpdate()
            clsGridInitialisation.SetAutoResize(gdvImportedData)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public ReadOnly Property GetFilterStringForErrors As String
        Get
            ' This matches rows whose error-description column holds text, which are the rows that
            ' will not import.
            Return _sErrDescColumnName & " <> ''"
        End Get
    End Property

    Private Sub SetFormatConditionsAndLegend(gdvImportedData As XtraDBGridView)

        Dim fcCondition As DevExpress.XtraGrid.StyleFormatCondition
        Dim fntRowFont As System.Drawing.Font

        Try

            If gdvImportedData Is Nothing Then Exit Try

            'All this formats is to fill in the appropriate colours on the columns etc.... 
            'and this is to highlight to user if there are errors at all...

            fcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            fntRowFont = gdvImportedData.PaintAppearance.Row.Font

            'Clear out the legend and the format conditions
            gdvImportedData.FormatConditions.Clear()
            ' Both collections are cleared first so repeated calls do not stack duplicate
            ' conditions or legend entries.
            LegendItems.Clear()
            For Each dcCol As DataColumn In _dtImportedData.Columns
                'Only highlight columns that are not working or essential columns, otherwise no matter what it is always highlighted 
                If Not (_lstWorkingColumns.Contains(dcCol.ColumnName) Or dcCol.ColumnName.Equals(_sErrDescColumnName)) Then
                    'Get the column
                    Dim oCol As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(dcCol.ColumnName)
                    If oCol IsNot Nothing Then
                        'Work out if this is an essential column or not (if not it is shaded if anything in it)
                        If Not _lstEssentialColumns.Contains(dcCol.ColumnName) Then
                            oCol.AppearanceCell.BackColor = _clColumnNotInTemplateBackColour
                        Else
                            oCol.AppearanceCell.BackColor = Color.Empty
                        End If
                    End If
                End If
            Next

            'Set the error column width to best
            gdvImportedData.Columns(_sErrDescColumnName).Width = gdvImportedData.Columns(_sErrDescColumnName).GetBestWidth

            'Format the error condition ON the colour for the row
            fcCondition = clsCommonFunctions.GetExpressionCondition(_sErrDescColumnName & " <>'' ", _clErrorRowBackColour, Color.Empty, _typConnection, True)
            'Add any format conditions (at the moment only ONE is being set...  error row flag
            gdvImportedData.FormatConditions.Add(fcCondition)
            'Add condition to the legend
            LegendItems.Add(New LegendItem(_clErrorRowBackColour, "Errors in the row, unable to import row", ""))
            'Add the "error column" to the legend with it's colour specified
            LegendItems.Add(New LegendItem(_clWorkingColumnBackColour, "Column with Error description (if any)", ""))

            'Check Product Tables for rows that will be updates only, not Inserts, these are shaded in a legend colour too...
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.ProductData, enumImportGenDestinationType.LiveProductData
                    If _TemplateMaps.Any(Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.ProductCode) Then
                        Dim sProductCodeWorkingColName As String = _TemplateMaps.Where(
                        Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.ProductCode).First.ColumnType.WorkingFieldName

                        If sProductCodeWorkingColName <> "" Then
                            ' A row counts as an existing product when it has no error text and
                            ' its product-code working column is non-zero. Only the first
                            ' ProductCode template map is used. An empty working name adds neither
                            ' this condition nor its legend.
                            fcCondition = clsCommonFunctions.GetExpressionCondition(_sErrDescColumnName & " ='' AND " & sProductCodeWorkingColName & " <> 0 ", _clRecordInRowExistsColour, Color.Empty, _typConnection, True)
                            'Add the "record exists" format condition
                            gdvImportedData.FormatConditions.Add(fcCondition)
                            'Add condition to the legend
                            LegendItems.Add(New LegendItem(_clRecordInRowExistsColour, "Product code already exists, data will be updated", ""))
                        End If

                    End If

            End Select
            'Add the other legends for other conditions
            With LegendItems
                'Set legend for "Non-mapped" columns as non-working but necessary columns
                If _bViewAllColumnsInFile Then _
                       .Add(New LegendItem(_clColumnNotInTemplateBackColour, "Column in the input file, but not matched to a column in the template", ""))

                ' This entry, like the unmapped-column entry above, is added only when those
                ' columns are set to be shown.
                If _bViewWorkingColumns Then _
                           .Add(New LegendItem(_clWorkingColumnBackColour, "Column used for storing working/temporary/validation values or information. ", ""))
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Function AppendErrorDescColumn(ByRef drRow As DataRow, sDescText As String)
        Try
            If sDescText = "" Then Exit Try
            ' Messages are joined with ", ", so appending "Bad code" then "No period" gives "Bad
            ' code, No period". Empty text is skipped so no stray separator appears.
            If drRow(_sErrDescColumnName).ToString <> "" Then drRow(_sErrDescColumnName) &= ", "
            drRow(_sErrDescColumnName) &= sDescText
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' To get the default setting for incoming data in the template, map the incoming column name to the template name
    ''' </summary>
    ''' <param name="sColName"></param>
    ''' <returns></returns>
    Private Function GetColumnForcedDataType(sColName As String) As enumDataType

        Dim eReturnVal As enumDataType

        Try

            ' With no template selected this returns the enum's zero value, as it also does when
            ' no mapping matches.
            If TemplateID <= 0 Then Exit Try

            'A template has been selected, now map the column name...
            Dim cifTemp As New IncomingField

            If FindColumnImMapMatrix(sColName, cifTemp, False, False, False) Then
                If cifTemp.MapMatrix IsNot Nothing Then
                    eReturnVal = cifTemp.MapMatrix.OrderType
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eReturnVal

    End Function

    Public Function DeleteSelectedRows(gdvImportedData As XtraDBGridView)

        Dim bReturnVal As Boolean = False

        Try

            'Check that there is indeed a line selected
            If gdvImportedData.SelectedRowsCount < 1 Then Exit Try

            gdvImportedData.DeleteSelectedRows()
            ' AcceptChanges detaches the rows the grid marked as deleted, so they leave
            ' _dtImportedData for good and RejectChanges cannot bring them back. It also commits
            ' any other pending edits in the table.
            _dtImportedData.AcceptChanges()
            bReturnVal = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnVal
    End Function

    ''' <summary>
    ''' This is for parsing in a date that may or may not have known......
    '''  So enter the sText to be parsed and, if found, will return the parses date
    ''' </summary>
    ''' <param name="sTextToParse">Input string that the date is to be extracted from</param>
    ''' <param name="dtDateFound">Return portion that holds the date once successfully parsed from text </param>
    ''' <param name="DateFormats">
    ''' list/array of strings that are the formats to be attempted, 
    ''' IF none of them match (or none are given) the default format "d/M/yyyy hh:mm" is attempted
    ''' </param>
    ''' <returns></returns>
    Private Function ParseDate(sTextToParse As String, ByRef dtDateFound As Date, ParamArray DateFormats() As String) As Boolean
        Dim bExplicitStylesSuccess As Boolean = False
        Try
            For Each sFormat As String In DateFormats
                ' Formats are tried in the order given and the first match wins. InvariantCulture
                ' keeps the result independent of the machine's regional settings.
                If (Date.TryParseExact(sTextToParse, sFormat, Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeLocal, dtDateFound)) Then
                    bExplicitStylesSuccess = True
                    Exit For
                End If
            Next

            If Not bExplicitStylesSuccess Then
                ' This is the only format tried when DateFormats is empty. "hh" is the 12-hour
                ' field, so a time such as 13:30 does not match here. On failure TryParseExact
                ' leaves dtDateFound as Date.MinValue.
                If Date.TryParseExact(sTextToParse, "d/M/yyyy hh:mm", Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeLocal, dtDateFound) Then
                    bExplicitStylesSuccess = True
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bExplicitStylesSuccess

    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag turns a second call into a no-op for everything inside this block.
        If Not Me._bDisposedValue Then
            If disposing Then
                'Class clean up 
                If Me.ImportedClass IsNot Nothing Then
                    Me.ImportedClass = Nothing
                End If
                If _dtImportedData IsNot Nothing Then _dtImportedData.Dispose()
                If _lstEssentialColumns IsNot Nothing Then _lstEssentialColumns.Clear()
                If _lstWorkingColumns IsNot Nothing Then _lstWorkingColumns.Clear()

                'Dispose off, the DVs
                If _dtvGLLocation IsNot Nothing Then _dtvGLLocation.Dispose()
                If _dtvGLAccount IsNot Nothing Then _dtvGLAccount.Dispose()
                If _dtvGLPeriod IsNot Nothing Then _dtvGLPeriod.Dispose()
                If _dtvFleet IsNot Nothing Then _dtvFleet.Dispose()
                If _dtvCreditor IsNot Nothing Then _dtvCreditor.Dispose()

                If _TemplateMaps IsNot Nothing Then _TemplateMaps.Clear()
                If _lstInFields IsNot Nothing Then _lstInFields.Clear()

            End If
        End If
        _bDisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)

        ' These views and the progress bar are released only by the public Dispose, after
        ' Dispose(True) and outside the disposed flag. A repeated Dispose reaches them again.
        If Me._dtvTemplateNames IsNot Nothing Then Me._dtvTemplateNames.Dispose()
        If Me._dtvGeneralType IsNot Nothing Then Me._dtvGeneralType.Dispose()
        If Me._dtvTemplateFields IsNot Nothing Then Me._dtvTemplateFields.Dispose()
        If Me._dtvColumnType IsNot Nothing Then Me._dtvColumnType.Dispose()
        If Me._dtvDataType IsNot Nothing Then Me._dtvDataType.Dispose()
        If Me._dtvPricingLink IsNot Nothing Then Me._dtvPricingLink.Dispose()
        If Me._dtvOrder IsNot Nothing Then Me._dtvOrder.Dispose()
        If Me._dtvDirectValues IsNot Nothing Then Me._dtvDirectValues.Dispose()
        If Me._dtvPricingTTypeEnum IsNot Nothing Then Me._dtvPricingTTypeEnum.Dispose()

        If _dtvParamTaxCode IsNot Nothing Then _dtvParamTaxCode.Dispose()
        If _dtvParamBASCategory IsNot Nothing Then _dtvParamBASCategory.Dispose()
        If _dtvMAPPricingCode IsNot Nothing Then _dtvMAPPricingCode.Dispose()

        If _prgProgress IsNot Nothing Then _prgProgress.Dispose()

    End Sub
#End Region

End Class
