' Turns the raw cells of one imported DataRow into typed working values and lookup IDs, and reads
' those values back when a pricing code is built. Numeric and date cells are parsed into the
' column type's working field. Code values are matched against lookup data or searched,
' upper-cased, in a template map's FieldMapsDict, and the found ID is written to the working
' field. A Ratecard_Filter column then chains a second search through a special filter map.
' Problems are added to the row with AppendErrorDescColumn rather than thrown, and caught
' exceptions go to the connection's error handler. The ByRef ValidationVars is shared across these
' calls: once bThisValueMatched is set, later matching and mapping steps for that value do no more
' work, and iNumIDFound counts each success.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports DBStructure.CommonLibrary
Imports System.Text.RegularExpressions
Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Partial Public Class clsImport
    Implements IDisposable

#Region "IMPORT Modules"

#Region "Direct Value Processing"
    ''' <summary>
    ''' Decides from the import destination and the column's pricing and column type whether the
    ''' cell is parsed, then parses it. Its results are the row writes, the error notes and the
    ''' ByRef counter, not a return value.
    ''' </summary>
    Private Function ProcessDirectParsing(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Dim dtTestParse As Date
        ' Starts False, so a destination not listed below, or an unmatched case, leaves the row
        ' untouched.
        Dim bParseIt As Boolean

        Try
            ' Set when the empty-required error is already on the row, so the numeric parse does
            ' not report the same cell a second time.
            Dim bErrorIfNotParsed As Boolean = False
            If typFieldMap Is Nothing Then

            Else
                Select Case _eThisImportDestination
                    Case enumImportGenDestinationType.eImportGenCampaignSurvey
                        'PARSING OF ALL MAPPED FIELDS for question?
                        If typFieldMap.Pricing IsNot Nothing AndAlso typFieldMap.Pricing.MainPricingCodePriority > 0 Then
                            'ONLY Set to ignore to allow for the extra charge amounts to be parsed out - There are no other pricing fields
                            bParseIt = False

                            'Clean Pricing should occur where Column Type is linked to Pricing
                        ElseIf typFieldMap.ColumnType IsNot Nothing Then
                            ' Survey columns are parsed only when they carry no pricing setup or a
                            ' None pricing table. A column with a positive MainPricingCodePriority
                            ' is skipped, and a Nothing ColumnType stays unparsed, which keeps the
                            ' ColumnType access below from failing.
                            If typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.None Then
                                bParseIt = True
                            End If
                        End If

                    Case enumImportGenDestinationType.eImportGenCampaignTemplate, enumImportGenDestinationType.eImportGenCampaignLeadDetails

                        ' Without a column type there is no working field to parse into.
                        If typFieldMap.ColumnType Is Nothing Then
                            bParseIt = False
                        Else
                            If typFieldMap.AlwaysRequired Then
                                ' A DBNull cell converts to an empty string, so the empty-string
                                ' test catches both blank and null required cells.
                                If IsDBNull(drRow(typFieldMap.InColumnName).ToString) OrElse drRow(typFieldMap.InColumnName).ToString = "" Then
                                    AppendErrorDescColumn(drRow, typFieldMap.InColumnName.ToString & " cannot be empty")
                                    bErrorIfNotParsed = True
                                End If
                            End If

                            ' Parsing is the default for template and lead-detail columns. The
                            ' lookup and description types below are then excluded.
                            bParseIt = True 'no leads - no code

                            Select Case typFieldMap.ColumnType.Type
                                ' These code, description and lookup column types are not parsed
                                ' here, even when they are mapped and required.
                                Case enumImportTemplateColumnType.Code_Brand, enumImportTemplateColumnType.Code_Area, enumImportTemplateColumnType.Desc_Area, enumImportTemplateColumnType.Code_Client,
                                    enumImportTemplateColumnType.QtyBR_Description, enumImportTemplateColumnType.STDLookupSource, enumImportTemplateColumnType.PriceAttributeDesc
                                    bParseIt = False
                            End Select
                        End If

                End Select

                If bParseIt Then
                    ' WorkingFieldType picks the parse. Text cells stay as imported.
                    Select Case typFieldMap.ColumnType.WorkingFieldType
                        Case enumDataType.eText
                            'Do nothing for text at the moment
                        Case enumDataType.eNumeric
                            ' The parsed decimal is written back to the column type's working
                            ' field. The error flag is dropped when the empty-value error
                            ' was already added, so a blank required cell is reported once.
                            If TryParseDecimal(drRow, typFieldMap.InColumnName.ToString, typFieldMap.ColumnType.WorkingFieldName, typFieldMap.AlwaysRequired And Not bErrorIfNotParsed) Then
                                ' A number that parses counts toward the IDs found for this row.
                                typValidationVars.iNumIDFound += 1
                            End If
                        Case enumDataType.eDate
                            ' Every format passed puts the day before the month, with a slash or
                            ' dash and a two- or four-digit year.
                            If ParseDate(drRow(typFieldMap.InColumnName).ToString, dtTestParse, {"d/M/yyyy", "d-M-yyyy", "d-M-yy", "d/M/yy"}) Then
                                drRow(typFieldMap.ColumnType.WorkingFieldName) = dtTestParse
                            Else
                                If typFieldMap.AlwaysRequired Then
                                    Dim bProcessAnyway As Boolean = False
                                    ' A failed required date is reported only when the column
                                    ' feeds the pricing code or has no pricing table. A required
                                    ' date tied to a pricing table but not used in the pricing
                                    ' code fails silently.
                                    If typValidationVars.bColumnUsedInPricingCode OrElse typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.None Then
                                        bProcessAnyway = True
                                    End If
                                    If bProcessAnyway Then
                                        AppendErrorDescColumn(drRow, typFieldMap.Description.ToString & " '" & drRow(typFieldMap.InColumnName).ToString & "' not parsed")
                                    End If
                                End If
                            End If
                        Case Else
                    End Select
                End If
            End If

        Catch ex As Exception
            ' The exception is reported under this method's name and the caller carries on with
            ' the next step.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Match Value Processing"
    ''' <summary>
    ''' Runs the lookup match only when the value is not already matched, so an earlier match for
    ''' the value is never replaced.
    ''' </summary>
    Private Function ProcessDirectMatching(ByVal drRow As DataRow, ByRef typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Try
            'PARSING OF ALL MAPPED FIELDS for question?
            If typValidationVars.bThisValueMatched Then
                'let's not further check if matched.
            Else

                ' Matches on the "Code" and "Description" lookup fields. The result overwrites the
                ' shared flag, so a hit here makes ProcessSearchMappings skip this value.
                typValidationVars.bThisValueMatched = TryMatchLookupDataGetID(typFieldMap, "Code", drRow,
                                                                              typValidationVars, "Description")

                If typValidationVars.bThisValueMatched Then
                    ' Each successful lookup match adds one to the row's found-ID count.
                    typValidationVars.iNumIDFound += 1
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Search Mapping Values Processing"
    ''' <summary>
    ''' Looks up the upper-cased value in FieldMapsDict, so keys must be stored upper case: "abc"
    ''' only finds the key "ABC". A key hit sets bThisValueMatched and returns that entry's MapToID
    ''' in lFoundID. If the map or dictionary is Nothing, or the value is already matched, both
    ''' ByRef arguments are left as passed in.
    ''' </summary>
    Private Function SearchMappingsForValue(typFieldTemplateMap As TemplateMap, sSearchFor As String, ByRef lFoundID As Long, ByRef bThisValueMatched As Boolean)
        Try
            If typFieldTemplateMap Is Nothing Then

            ElseIf typFieldTemplateMap.FieldMapsDict Is Nothing Then

            ElseIf bThisValueMatched Then
                'already matched
            Else
                Dim bIgnoreThisValue As Boolean = False
                Dim bThisKeyValueFound As Boolean = False
                ' lFoundID is reset only on the search path. On the early exits above, the
                ' caller's value survives.
                lFoundID = 0

                ' A Nothing sSearchFor throws at ToUpper, and the exception goes to the handler.
                If typFieldTemplateMap.FieldMapsDict.ContainsKey(sSearchFor.ToUpper) Then
                    Dim typFieldMap As TemplateMap.FieldMap = typFieldTemplateMap.FieldMapsDict(sSearchFor.ToUpper)
                    bThisKeyValueFound = True
                    bIgnoreThisValue = (typFieldMap.MapToID <> 0)
                    lFoundID = typFieldMap.MapToID
                End If


                ' A key whose MapToID is 0 still counts as matched, even though lFoundID stays 0.
                If bThisKeyValueFound Then
                    bThisValueMatched = True
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Maps the cell text to an ID through the template's FieldMapsDict and stores the ID in the
    ''' working field. For a Ratecard_Filter column, a second, chained search follows.
    ''' </summary>
    Private Function ProcessSearchMappings(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Try

            ' Stays 0 when nothing matches, and 0 is what the working field then receives.
            Dim lFoundID As Long = 0

            If typValidationVars.bThisValueMatched Then
                'let's not further check if matched.
            ElseIf typFieldMap Is Nothing Then

            ElseIf typFieldMap.FieldMapsDict Is Nothing Then

            Else

                Dim sFieldValue As String = drRow(typFieldMap.InColumnName).ToString

                ' Passes the shared flag ByRef, so a hit marks the value as matched for the rest
                ' of the row's processing.
                SearchMappingsForValue(typFieldMap, sFieldValue, lFoundID, typValidationVars.bThisValueMatched)

                ' Written whether or not a key was found, so an unmatched value leaves 0 in the
                ' working field.
                UpdateWorkingFieldValue(typFieldMap, drRow, lFoundID)

                If typFieldMap.ColumnType IsNot Nothing Then
                    Select Case typFieldMap.ColumnType.Type

                        Case enumImportTemplateColumnType.Ratecard_Filter

                            ' The chained filter search runs only when the filter value itself
                            ' mapped to a positive ID.
                            If lFoundID > 0 Then

                                ' A fresh flag is needed because the shared flag was just set by
                                ' the first search, and SearchMappingsForValue would otherwise
                                ' return at once without searching.
                                Dim bThisValueMatched As Boolean = False
                                ' Prefers the map on an incoming field whose map type equals the
                                ' column's SpecialFilterType, and falls back to the first template
                                ' map of that type.
                                Dim typIncomingField = (From x In _lstInFields Where Not x.MapMatrix Is Nothing AndAlso x.MapMatrix.Type = typFieldMap.ColumnType.SpecialFilterType).FirstOrDefault
                                Dim typFieldTemplateMap As TemplateMap
                                If typIncomingField Is Nothing Then
                                    typFieldTemplateMap = (From x In _TemplateMaps Where x.Type = typFieldMap.ColumnType.SpecialFilterType).FirstOrDefault
                                Else
                                    typFieldTemplateMap = typIncomingField.MapMatrix
                                End If

                                If typFieldTemplateMap Is Nothing Then
                                    AppendErrorDescColumn(drRow, "Special Filter column not complete.")
                                Else

                                    ' Looks up the "IMPORT_MAP_SAPPHIRE_FILTER" parameter with the
                                    ' filter cell text as its code and reads NumField1 as a column
                                    ' type number. Val turns a non-numeric result into 0.
                                    Dim lColID As Long = Val(clsParamVar.GetValue(_typConnection, "IMPORT_MAP_SAPPHIRE_FILTER", ReturnTypes.Code, sFieldValue, ReturnTypes.NumField1, False, False).ToString)
                                    ' Finds the template map whose column type has that number.
                                    ' Its cell supplies the value searched in the filter map.
                                    Dim typFieldSpecialFilterValueTemplateMap = (From x In _TemplateMaps Where x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = CType(lColID, enumImportTemplateColumnType)).FirstOrDefault

                                    If typFieldSpecialFilterValueTemplateMap Is Nothing Then
                                        AppendErrorDescColumn(drRow, "Special Filter Value column not complete.")
                                    Else

                                        'Get the sValue...
                                        Dim sSpecialFilterValue As String = GetValueFromColumnType(drRow, typFieldSpecialFilterValueTemplateMap.ColumnType.Type)
                                        ' Reuses lFoundID, which SearchMappingsForValue resets to
                                        ' 0 before searching the filter map.
                                        SearchMappingsForValue(typFieldTemplateMap, sSpecialFilterValue, lFoundID, bThisValueMatched)
                                        ' Covers a missing key and also a key mapped to ID 0.
                                        If lFoundID <= 0 Then
                                            Dim sNotes As String = "Special Filter Value '" & sSpecialFilterValue & "' not matched."
                                            AppendErrorDescColumn(drRow, sNotes)
                                        End If

                                        ' Writes the second ID, or 0, to the filter map's working
                                        ' field, which can be a different column from the first
                                        ' write.
                                        UpdateWorkingFieldValue(typFieldTemplateMap, drRow, lFoundID)

                                    End If

                                End If

                            End If

                    End Select
                End If


            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Writes objValue only when the map, its column type and a non-empty working field name all
    ''' exist. Otherwise it does nothing and reports nothing.
    ''' </summary>
    Private Function UpdateWorkingFieldValue(typFieldTemplateMap As TemplateMap, drRow As DataRow, objValue As Object)
        Try
            If typFieldTemplateMap Is Nothing Then

            ElseIf typFieldTemplateMap.ColumnType Is Nothing Then

            ElseIf typFieldTemplateMap.ColumnType.WorkingFieldName = "" Then

            Else
                drRow(typFieldTemplateMap.ColumnType.WorkingFieldName) = objValue
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds comma-joined "name = value" notes: starting from "", ("Rate","5") gives "Rate = 5",
    ''' and then ("Qty","2") gives "Rate = 5,Qty = 2".
    ''' </summary>
    Private Function AppendToSimpleNotes(sInNotes As String, ColName As String, ColValue As String) As String
        Dim sOutNotes As String = sInNotes
        Try

            If sOutNotes <> "" Then
                sOutNotes &= ","
            End If
            sOutNotes &= ColName & " = " & ColValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOutNotes
    End Function

#End Region

    ''' <summary>
    ''' Reads the working field when one is set, so already-parsed values are used, and the raw
    ''' input column otherwise. It returns a typed value and adds a note labelled with the input
    ''' column name.
    ''' </summary>
    Private Function GetDirectValue(drRow As DataRow, typTemplateMap As TemplateMap, eMatchDataType As enumDataType, Optional ByRef sNotes As String = "") As Object
        Try
            Dim sImportColName As String = typTemplateMap.InColumnName
            If typTemplateMap.ColumnType.WorkingFieldName <> "" Then
                sImportColName = typTemplateMap.ColumnType.WorkingFieldName
            End If

            Select Case eMatchDataType
                Case enumDataType.eDate
                    If IsDBNull(drRow(sImportColName)) Then
                        ' A null date returns the default Date and adds no note.
                        Return New Date
                    Else
                        ' DirectCast needs the cell to hold a Date already. Anything else throws,
                        ' is reported, and the method returns Nothing.
                        Dim xVal As Date = DirectCast(drRow(sImportColName), Date)
                        sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, xVal.ToString("dd/MM/yyyy"))
                        Return xVal
                    End If
                Case enumDataType.eNumeric
                    ' Val reads only a leading number: "12.5kg" gives 12.5 and "abc" gives 0. Zero
                    ' values add no note.
                    Dim decVal As Decimal = CDec(Val(drRow(sImportColName).ToString))
                    If decVal <> 0 Then
                        sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, decVal.ToString)
                    End If
                    Return decVal
                Case enumDataType.eText
                    Dim sSearchImportString As String = ""
                    If IsDBNull(drRow(sImportColName)) Then
                        ' A null text cell returns an empty string and adds no note.
                        Return String.Empty
                    Else
                        sSearchImportString = drRow(sImportColName).ToString
                        If sSearchImportString <> "" Then
                            sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, sSearchImportString)
                        End If
                        Return sSearchImportString
                    End If
            End Select

        Catch ex As Exception
            ' On an exception, or for a data type not handled above, the function returns Nothing.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Finds the incoming field mapped to the given table and field, compared case-insensitively,
    ''' and returns its value through GetDirectValue. A quantity-break block compares against the
    ''' QtyBk table, field and type instead. Fields with extra-charge links are checked first, then
    ''' all mapped fields.
    ''' </summary>
    Private Function TryGetDirectValue(sForTable As String, sForField As String, drRow As DataRow,
                                                ByVal typForPCVar As INewPricingCodeVariables, Optional ByRef sNotes As String = "") As Object
        ' Stays Nothing when no field qualifies in either pass.
        Dim objReturnVal As Object = Nothing

        Try

            Dim sIGTab As String = ""
            Dim sIGFld As String = ""
            Dim eMatchDataType As enumDataType

            For Each typIncomingField In _lstInFields
                If typIncomingField.MapMatrix IsNot Nothing AndAlso typIncomingField.MapMatrix.ValueDirectlyTo IsNot Nothing Then

                    If typIncomingField.MapMatrix.Pricing IsNot Nothing AndAlso typIncomingField.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                        'Lets use the extra charge override instead...
                        If typForPCVar.IsQuantityBreak Then
                            sIGTab = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkTableName.ToUpper
                            sIGFld = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkFieldName.ToUpper
                            eMatchDataType = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkFieldType
                        Else
                            sIGTab = typIncomingField.MapMatrix.ValueDirectlyTo.TableName.ToUpper
                            sIGFld = typIncomingField.MapMatrix.ValueDirectlyTo.FieldName.ToUpper
                            eMatchDataType = typIncomingField.MapMatrix.ValueDirectlyTo.FieldType
                        End If
                        If sIGTab = sForTable.ToUpper And sIGFld = sForField.ToUpper Then
                            'AND ALSO linked to ALL Pricing Fields Selected.
                            If typIncomingField.MapMatrix.Pricing IsNot Nothing AndAlso typIncomingField.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                                ' The first pass skips a field when none of its extra-charge links
                                ' is flagged bOutToNextPCVarsBlock, which includes an empty link
                                ' list (0 = 0). For 3 links with 1 flagged, the count is 2, not 3,
                                ' so the value is returned at once.
                                If (From x In typIncomingField.MapMatrix.Pricing.ExtraChargeLinks Where x.bOutToNextPCVarsBlock = False).ToList.Count = typIncomingField.MapMatrix.Pricing.ExtraChargeLinks.Count Then
                                    'all extra charge links have been used in this first block col pricing code segment
                                    Continue For
                                Else
                                    'though both values linked to the same database field, for this block code we want to pick up
                                    'the non-linked value for the first block code segment.
                                End If
                            End If

                            ' A first-pass hit returns immediately, so the second pass never
                            ' overrides it.
                            objReturnVal = GetDirectValue(drRow, typIncomingField.MapMatrix, eMatchDataType, sNotes)
                            Return objReturnVal

                        End If
                    End If
                End If
            Next

            ' The second pass looks at every mapped field again, including those the first pass
            ' skipped.
            For Each typIncomingField In _lstInFields
                If typIncomingField.MapMatrix IsNot Nothing AndAlso typIncomingField.MapMatrix.ValueDirectlyTo IsNot Nothing Then

                    ' Writes debug output only. It does not affect the result.
                    If typIncomingField.MapMatrix.InColumnName = "Rate" Then
                        clsCommonFunctions.DebugWriteline("")
                    End If

                    If typForPCVar.IsQuantityBreak Then
                        sIGTab = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkTableName.ToUpper
                        sIGFld = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkFieldName.ToUpper
                        eMatchDataType = typIncomingField.MapMatrix.ValueDirectlyTo.QtyBkFieldType
                    Else
                        sIGTab = typIncomingField.MapMatrix.ValueDirectlyTo.TableName.ToUpper
                        sIGFld = typIncomingField.MapMatrix.ValueDirectlyTo.FieldName.ToUpper
                        eMatchDataType = typIncomingField.MapMatrix.ValueDirectlyTo.FieldType
                    End If
                    If sIGTab = sForTable.ToUpper And sIGFld = sForField.ToUpper Then

                        If typIncomingField.MapMatrix.Pricing IsNot Nothing AndAlso typIncomingField.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                            Dim iLinkedCharges As Integer = (From x In typIncomingField.MapMatrix.Pricing.ExtraChargeLinks Where x.bOutToNextPCVarsBlock).ToList.Count
                            'the value is not skipped just because all its charges are linked to the same field
                            If iLinkedCharges = typIncomingField.MapMatrix.Pricing.ExtraChargeLinks.Count Then
                            End If
                        End If

                        ' The column type decides which mapped fields may supply a direct value.
                        ' The ColumnType must be set here, or the exception handler returns
                        ' Nothing.
                        Select Case typIncomingField.MapMatrix.ColumnType.Type
                            ' These types always supply their value.
                            Case enumImportTemplateColumnType.MinimumCharge, enumImportTemplateColumnType.ChargePerEachitem,
                                enumImportTemplateColumnType.EffectiveDate, enumImportTemplateColumnType.ExpiryDate, enumImportTemplateColumnType.ReviewDate

                            Case enumImportTemplateColumnType.QtyBreakTextFrom, enumImportTemplateColumnType.QtyBreakTextTo,
                                enumImportTemplateColumnType.QtyBreakNumericFrom, enumImportTemplateColumnType.QtyBreakNumericTo,
                                enumImportTemplateColumnType.Rate_Per_Unit

                                ' Quantity-break bounds and the per-unit rate supply values only
                                ' to quantity-break blocks.
                                If Not typForPCVar.IsQuantityBreak Then
                                    'Only pass on these values when the block is a Quantity Break.
                                    Continue For
                                End If

                            Case enumImportTemplateColumnType.Rate_Fixed_Price, enumImportTemplateColumnType.MaximumQty,
                                enumImportTemplateColumnType.MaximumQtyType, enumImportTemplateColumnType.Comments

                            ' Any other column type never supplies a direct value.
                            Case Else
                                Continue For

                        End Select

                        objReturnVal = GetDirectValue(drRow, typIncomingField.MapMatrix, eMatchDataType, sNotes)
                        ' The first eligible field wins, so the order of _lstInFields decides
                        ' between duplicates.
                        Exit For

                    End If
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return objReturnVal

    End Function

    ''' <summary>
    ''' Joins the input column names of fields with ImportOrder &gt;= 0 in ascending order, adding "
    ''' DESC " where OrderDescending is set. For example, "Code" (order 0) and "Date" (order 2,
    ''' descending) give "Code,Date DESC ". Names are not bracketed.
    ''' </summary>
    Public Function GetSortOrderString() As String
        ' On an exception, whatever was built up to that point is returned.
        GetSortOrderString = ""
        Try
            Dim lstSortFields As List(Of IncomingField) = CType(((From x In _lstInFields Where Not x.MapMatrix Is Nothing AndAlso x.MapMatrix.ImportOrder >= 0) _
                                                             .OrderBy(Function(x As IncomingField) x.MapMatrix.ImportOrder) _
                                                             .ToList), List(Of IncomingField))
            If lstSortFields.Count > 0 Then
                For Each x As IncomingField In lstSortFields
                    If GetSortOrderString <> "" Then
                        GetSortOrderString &= ","
                    End If
                    GetSortOrderString &= x.MapMatrix.InColumnName
                    If x.MapMatrix.OrderDescending Then
                        GetSortOrderString &= " DESC "
                    End If
                Next
            Else
                GetSortOrderString = ""
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetSortOrderString

    End Function

    ''' <summary>
    ''' Shows the bar with the range 0 to lMax and returns its previous Visible state. It returns
    ''' False when there is no bar.
    ''' </summary>
    Private Function ProgressReset(lMax As Integer) As Boolean
        ProgressReset = False
        Try
            If _prgProgress IsNot Nothing Then
                ProgressReset = _prgProgress.Visible
                _prgProgress.Visible = True
                _prgProgress.Maximum = lMax
                _prgProgress.Minimum = 0
                _prgProgress.Value = 0
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Steps the bar up, but never past Maximum, and repaints only now and then to limit redraws.
    ''' </summary>
    Private Function ProgressIncrement()
        Try
            If _prgProgress IsNot Nothing Then
                If _prgProgress.Value < _prgProgress.Maximum Then
                    _prgProgress.Value += 1
                End If
                ' Below 100 it repaints every step. Otherwise the divisor is at least 1: Maximum
                ' 1000 repaints every 10 steps, and Maximum 250 gives CInt(2.5) = 2, which rounds
                ' to even, so it repaints every 2 steps.
                If _prgProgress.Maximum < 100 OrElse _prgProgress.Value Mod CInt(_prgProgress.Maximum / 100) = 0 Then
                    _prgProgress.Invalidate()
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Parses the cell as a decimal into the working field when a working field name is given. The
    ''' cell keeps its original text either way.
    ''' </summary>
    Private Function TryParseDecimal(drRow As DataRow, sImportedFieldName As String, sWorkingFieldName As String, bErrorIfNotParsed As Boolean) As Boolean

        Try
            Dim decValue As Decimal

            ' This overload uses the current culture's number format. An empty or null cell fails
            ' to parse.
            Dim bParsed As Boolean = Decimal.TryParse(drRow(sImportedFieldName).ToString, decValue)
            If bParsed Then

                If sWorkingFieldName <> "" Then

                    drRow(sWorkingFieldName) = decValue
                End If

            Else
                If bErrorIfNotParsed Then
                    'this value is a pricing value and was required for parsing and was not parsed
                    AppendErrorDescColumn(drRow, sImportedFieldName & " '" & drRow(sImportedFieldName) & "' not parsed")
                End If

            End If
            ' True means the value was parsed. A value that fails Decimal.TryParse returns
            ' False, as does an exception caught below.
            Return bParsed
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception is reported and counts as not parsed.
            Return False
        End Try
    End Function

#End Region


End Class
