' Checks imported spreadsheet rows against the template's column maps before anything is imported,
' writing matched IDs into working columns and collecting problems as text in each row's error
' description column. ProcessTemplateImportDataValidation drives it: three preprocessing passes,
' then a per-row loop that runs each mapped column through special pricing cases, search mappings
' and direct matching. Columns that need the whole row are deferred, and template maps with no
' incoming column are filled in afterwards. Row-level checks follow. Valid and problem rows are
' then counted from the error column. Every method reports exceptions through the connection's
' error handler instead of rethrowing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports DBConnector

Partial Public Class clsImport

    Implements IDisposable

#Region "Variables"

#End Region


#Region "Template to Table functions and sub-functions"

    ''' <summary>
    ''' Returns True only when the whole pass finishes; on a missing template or an exception it
    ''' returns the default False and leaves _bValidToImport untouched.
    ''' </summary>
    Public Function ProcessTemplateImportDataValidation() As Boolean
        Dim bReturn As Boolean = False
        Try

            ' The counters are zeroed first so that an early exit never leaves the counts from an
            ' earlier run.
            _lValidRows = 0
            _lProblemRows = 0

            ' Without a template there are no maps to check against, so nothing runs and the
            ' result is False.
            If TemplateID <= 0 Then
                Exit Function
            End If

            ' One ValidationVars is reused for every row and column, so it must be reset at the
            ' start of each row and each column.
            Dim typValidationVars As New ValidationVars
            Dim bThisPricingMatched As Boolean
            Dim bHasExtraCharges As Boolean

            ' The order matters: pass one prepares the field lookups, pass two clears errors and
            ' working values, and the destination-specific pass may pre-fill values before the
            ' real checks.
            MainPreProcessingPassOne()
            MainPreProcessingPassTwo()
            MainPreProcessingSpecific()


            ProgressReset(_dtImportedData.Rows.Count)

            For Each drRow As DataRow In _dtImportedData.Rows

                bThisPricingMatched = False
                bHasExtraCharges = False

                ' The row is reset before its pricing code variables are read, so typPCVar set on
                ' the next line survives for every column of this row.
                typValidationVars.ResetForRow()

                typValidationVars.typPCVar = GetPricingCodeVars(drRow)

                ' A row without pricing code variables is still validated; the missing value only
                ' changes the flag passed to ProcessPricingCodeMatches later.
                If typValidationVars.typPCVar Is Nothing Then
                    clsCommonFunctions.DebugWriteline("No Pricing code",, 61)
                End If

                For Each incomingColumn As DataColumn In _dtImportedData.Columns

                    Dim typFieldInfo As New IncomingField
                    typValidationVars.ResetForColumn()

                    ' Working columns hold derived IDs rather than imported data, so they are
                    ' never validated as input.
                    If _lstWorkingColumns.Contains(incomingColumn.ColumnName) Then
                        Continue For
                    End If

                    ' Columns with no entry in the template map are ignored.
                    If Not FindColumnImMapMatrix(incomingColumn.ColumnName, typFieldInfo, True, True, False) Then
                        Continue For
                    End If

                    ' Diagnostic output only; nothing here changes the row or the validation
                    ' state.
                    If typFieldInfo.MapMatrix IsNot Nothing Then
                        If typFieldInfo.MapMatrix.ColumnType IsNot Nothing Then
                            Select Case typFieldInfo.MapMatrix.ColumnType.Type
                                Case enumImportTemplateColumnType.DebtorName, enumImportTemplateColumnType.ProdHeight
                                    clsCommonFunctions.DebugWriteline("Debug helper",, 77)
                                Case enumImportTemplateColumnType.ChargeTypeCode
                                    clsCommonFunctions.DebugWriteline("Debug helper",, 79)
                            End Select
                        End If
                    End If

                    If typFieldInfo.MapMatrix IsNot Nothing Then
                        ' For job report and fuel entry imports, pricing-code column types need
                        ' the other columns' results, so they are skipped here and handled by
                        ' ProcessDelayedColumns after the loop.
                        If ProcessDelayValidation(typFieldInfo) = True Then
                            Continue For
                        End If

                        ' The three steps run in a fixed order on the same ValidationVars; each
                        ' can set bThisValueMatched, which decides the branch below.
                        ProcessSpecialCasesForPricing(drRow, typFieldInfo.MapMatrix, typValidationVars)

                        ProcessSearchMappings(drRow, typFieldInfo.MapMatrix, typValidationVars)


                        ProcessDirectMatching(drRow, typFieldInfo.MapMatrix, typValidationVars)

                        ' An unmatched value may get a "not matched" note and is then parsed
                        ' directly; a matched value may instead mark the row's main pricing code
                        ' as matched through the ByRef flag.
                        If typValidationVars.bThisValueMatched = False Then
                            ProcessNotMatchedMessages(drRow, typFieldInfo.MapMatrix, typValidationVars)

                            ProcessDirectParsing(drRow, typFieldInfo.MapMatrix, typValidationVars)
                        Else
                            WasMainPricingCodeMatched(typFieldInfo.MapMatrix, bThisPricingMatched)
                        End If


                        ' A DimType or DimThreshold column with at least one used extra charge
                        ' link marks the row as having extra charges, which skips the pricing code
                        ' match check below.
                        If typFieldInfo.MapMatrix.Pricing?.ExtraChargeLinks IsNot Nothing Then
                            Select Case typFieldInfo.MapMatrix.ColumnType.Type
                                Case enumImportTemplateColumnType.DimType, enumImportTemplateColumnType.DimThreshold
                                    If typFieldInfo.MapMatrix.Pricing.ExtraChargeLinks.Where(Function(x) x.ExtraChargeUsed = True).Count > 0 Then
                                        bHasExtraCharges = True
                                    End If
                            End Select
                        End If

                    End If

                Next

                ' Phantom entries run after the column loop because they read values that other
                ' columns have just written into working fields.
                ProcessPhantomEntries(drRow)

                ' The delayed pricing columns can still set bThisPricingMatched before it is used
                ' below.
                ProcessDelayedColumns(drRow, bThisPricingMatched)

                If bHasExtraCharges = False Then
                    ' The flag passed is True only when a pricing code was matched and the row had
                    ' pricing code variables.
                    ProcessPricingCodeMatches(drRow, bThisPricingMatched And typValidationVars.typPCVar IsNot Nothing)
                End If

                ProcessMaxStringSize(drRow)

                ProcessDuplicatedRecords(drRow)

                ' These lookups are checked only for fuel entry and job report destinations.
                If _eThisImportDestination = enumImportGenDestinationType.FuelEntry Or _eThisImportDestination = enumImportGenDestinationType.JobReport Then
                    CheckUnitsOfMeasure(drRow)
                    CheckScanTypes(drRow)
                    CheckShortDesc(drRow)
                End If

                ' Advances the progress counter once per row, matching the row count set before
                ' the loop.
                ProgressIncrement()

            Next

            ' Runs once after every row has been processed, not per row.
            ValidateQuantityBreakFields()

            ' Rows are counted by their error text; VB string comparison treats a null value as
            ' "", so it counts as valid. For example, 10 rows with 3 notes give 3 problem rows and
            ' 7 valid rows.
            _lProblemRows = (From x In _dtImportedData Where x.Field(Of String)(_sErrDescColumnName) <> "").Count
            _lValidRows = (From x In _dtImportedData Where x.Field(Of String)(_sErrDescColumnName) = "").Count

            _bValidToImport = True


            Return True


        Catch ex As Exception
            ' The exception is reported, and the function then falls through and returns False.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Only the first row is visited, and the Exit For stops the outer loop after it. The pass
    ''' therefore runs one FindColumnImMapMatrix lookup per column, and no lookups happen when the
    ''' table has no rows.
    ''' </summary>
    Private Sub MainPreProcessingPassOne()

        Try

            ' Later per-row steps read _lstInFields, so it is emptied before the per-column
            ' lookups run.
            _lstInFields.Clear()

            ' Progress is sized by columns because the inner loop increments once per column of
            ' that single row.
            ProgressReset(_dtImportedData.Columns.Count)
            For Each wRow As DataRow In _dtImportedData.Rows

                For Each incomingColumn As DataColumn In _dtImportedData.Columns

                    Dim typFieldInfo As New IncomingField
                    FindColumnImMapMatrix(incomingColumn.ColumnName, typFieldInfo, True, True, False)

                    ProgressIncrement()
                Next

                Exit For

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Private Sub MainPreProcessingPassTwo()

        Try

            ProgressReset(_dtImportedData.Rows.Count)
            For Each drRow As DataRow In _dtImportedData.Rows

                ' Clearing the error text lets validation be rerun on the same table without
                ' earlier notes piling up.
                drRow(_sErrDescColumnName) = ""

                For Each incomingColumn As DataColumn In _dtImportedData.Columns
                    If _lstWorkingColumns.Contains(incomingColumn.ColumnName) Then
                        ' Working columns are reset to DBNull so that IDs from a previous run
                        ' cannot look like fresh matches.
                        drRow(incomingColumn.ColumnName) = System.DBNull.Value
                    End If
                Next

                ProgressIncrement()

            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub MainPreProcessingSpecific()

        Try

            ' Only cost imports get this extra pass; other destinations leave the table as pass
            ' two left it.
            Select Case _eThisImportDestination

                Case enumImportGenDestinationType.Cost

                    Dim typValidationVars As New ValidationVars

                    ProgressReset(_dtImportedData.Rows.Count)
                    For Each drRow As DataRow In _dtImportedData.Rows

                        typValidationVars.typPCVar = GetPricingCodeVars(drRow)

                        ' Here the row reset comes after typPCVar is assigned.
                        typValidationVars.ResetForRow()

                        For Each incomingColumn As DataColumn In _dtImportedData.Columns

                            Dim typFieldInfo As New IncomingField

                            If _lstWorkingColumns.Contains(incomingColumn.ColumnName) Then
                                Continue For
                            End If

                            typValidationVars.ResetForColumn()
                            ' Errors are suppressed because this pass only fills values in
                            ' advance; the main loop reports problems later.
                            typValidationVars.bSuppressErrors = True

                            ' Unlike the main loop, the result of the lookup is not checked, so
                            ' the matching steps may receive a map that is Nothing.
                            FindColumnImMapMatrix(incomingColumn.ColumnName, typFieldInfo, True, True, False)

                            ProcessSpecialCasesForPricing(drRow, typFieldInfo.MapMatrix, typValidationVars)

                            ProcessSearchMappings(drRow, typFieldInfo.MapMatrix, typValidationVars)

                            ProcessDirectMatching(drRow, typFieldInfo.MapMatrix, typValidationVars)

                        Next

                        ProgressIncrement()

                    Next

            End Select


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Handles the columns that ProcessDelayValidation held back: for job reports and fuel entries,
    ''' it runs the pricing-code column types through the same matching chain as the main loop,
    ''' after every other column is done. Other destinations return True at once.
    ''' </summary>
    Private Function ProcessDelayedColumns(drRow As DataRow, ByRef bThisPricingMatched As Boolean) As Boolean

        Dim bReturn As Boolean = False

        Try


            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.JobReport, enumImportGenDestinationType.FuelEntry
                    For Each typMap As TemplateMap In _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ColumnType IsNot Nothing).Select(Function(x) x.MapMatrix).ToList

                        ' Each map starts from a new ValidationVars, so no state from the column
                        ' loop carries into it.
                        Dim typValidationVars As New ValidationVars

                        Select Case typMap.ColumnType.Type

                            Case enumImportTemplateColumnType.PricingCodeMatch, enumImportTemplateColumnType.MainPricingCode, enumImportTemplateColumnType.JobAdditionalCharges

                                ProcessSpecialCasesForPricing(drRow, typMap, typValidationVars)

                                ProcessSearchMappings(drRow, typMap, typValidationVars)

                                ProcessDirectMatching(drRow, typMap, typValidationVars)

                                If typValidationVars.bThisValueMatched = False Then
                                    ProcessNotMatchedMessages(drRow, typMap, typValidationVars)
                                    ProcessDirectParsing(drRow, typMap, typValidationVars)
                                Else
                                    ' A match here can still set the row's pricing flag, because
                                    ' it is passed ByRef from the caller.
                                    WasMainPricingCodeMatched(typMap, bThisPricingMatched)
                                End If

                        End Select

                    Next
                    bReturn = True

                Case Else
                    bReturn = True


            End Select


            Return bReturn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Checks each mapped column that has a MaxStringSize above 0; a size of 0 means no limit. For
    ''' example, a limit of 10 and a 12-character value appends "length of 12 exceeds the Max Length
    ''' set to 10". A DBNull value converts to "" and never fails.
    ''' </summary>
    Private Function ProcessMaxStringSize(drRow As DataRow) As Boolean

        Dim bReturn As Boolean = False

        Try

            For Each typMap As TemplateMap In _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.MaxStringSize > 0).Select(Function(x) x.MapMatrix).ToList
                Dim lenThis As Integer = drRow(typMap.InColumnName).ToString.Length
                If lenThis > typMap.MaxStringSize Then
                    AppendErrorDescColumn(drRow, typMap.InColumnName & " - " & typMap.Description & ", length of " & lenThis.ToString & " exceeds the Max Length set to " & typMap.MaxStringSize)
                End If
            Next

            bReturn = True

            Return bReturn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only for job report and fuel entry imports whose column type is
    ''' PricingCodeMatch, MainPricingCode or JobAdditionalCharges. A missing field, map or column
    ''' type gives False, so the column is validated straight away.
    ''' </summary>
    Private Function ProcessDelayValidation(ByRef typFieldInfo As IncomingField) As Boolean

        Dim bReturn As Boolean = False

        Try

            If typFieldInfo Is Nothing Then Exit Function
            If typFieldInfo.MapMatrix Is Nothing Then Exit Function
            If typFieldInfo.MapMatrix.ColumnType Is Nothing Then Exit Function



            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.JobReport, enumImportGenDestinationType.FuelEntry


                    Select Case typFieldInfo.MapMatrix.ColumnType.Type
                        Case enumImportTemplateColumnType.PricingCodeMatch, enumImportTemplateColumnType.MainPricingCode, enumImportTemplateColumnType.JobAdditionalCharges
                            Return True
                    End Select

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills working fields for template maps that no incoming column maps to, where the pricing
    ''' code needs them. The pricing code variables are read once for the row, and then each such
    ''' map is reset, checked and resolved by its pricing table type.
    ''' </summary>
    Private Function ProcessPhantomEntries(drRow As DataRow)

        Try
            Dim typValidationVars As New ValidationVars

            typValidationVars.typPCVar = GetPricingCodeVars(drRow)

            For Each typMap As TemplateMap In _TemplateMaps

                If typMap.ColumnType IsNot Nothing Then

                    ' A map counts as phantom when no incoming field shares its working field
                    ' name; maps with an empty working field name are skipped below.
                    Dim lstMatchedMaps As List(Of IncomingField) = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ColumnType IsNot Nothing AndAlso x.MapMatrix.ColumnType.WorkingFieldName = typMap.ColumnType.WorkingFieldName).ToList
                    If lstMatchedMaps Is Nothing OrElse lstMatchedMaps.Count = 0 Then

                        If typMap.ColumnType.WorkingFieldName <> "" Then

                            typValidationVars.ResetForColumn()


                            IsRequiredByPricingCode(typValidationVars, typMap)

                            ' A phantom map is filled only when the pricing code uses the column
                            ' and the map has pricing settings.
                            If typValidationVars.bColumnUsedInPricingCode = True AndAlso typMap.Pricing IsNot Nothing Then

                                clsCommonFunctions.DebugWriteline("Found Phantom Template entry named " & typMap.InColumnName,, 414)

                                Select Case typMap.Pricing.PricingTableType
                                    Case enumPricingTableType.QuantityBreaks

                                        ' The From and To bounds come from incoming fields whose
                                        ' pricing table types are DBH_From and DBH_To;
                                        ' FirstOrDefault gives Nothing when none exists, and
                                        ' Nothing compares equal to "", so the bound stays 0.
                                        Dim sFromField As String = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.Pricing IsNot Nothing AndAlso x.MapMatrix.Pricing.PricingTableType = enumPricingTableType.DBH_From).Select(Function(x) x.MapMatrix.ColumnType.WorkingFieldName).FirstOrDefault
                                        Dim sToField As String = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.Pricing IsNot Nothing AndAlso x.MapMatrix.Pricing.PricingTableType = enumPricingTableType.DBH_To).Select(Function(x) x.MapMatrix.ColumnType.WorkingFieldName).FirstOrDefault

                                        Dim iFrom As Long = 0
                                        Dim iTo As Long = 0

                                        If sFromField <> "" Then
                                            ' Val reads only the leading number, so blank or
                                            ' non-numeric text gives 0.
                                            iFrom = Val(drRow(sFromField).ToString)
                                        End If
                                        If sToField <> "" Then
                                            iTo = Val(drRow(sToField).ToString)
                                        End If

                                        Dim typThisZone As cls_ChargeZone = clsChargeZone.GetChargeZoneByArea(iFrom, iTo, _typConnection)

                                        ' The zone ID is always written, even when it is 0. The
                                        ' error is raised only if the map is always required, no
                                        ' zone was found, and at least one bound is positive. For
                                        ' example, From 20 and To 0 with zone ID 0 adds the note,
                                        ' while 0 and 0 does not.
                                        drRow(typMap.ColumnType.WorkingFieldName) = typThisZone.ID
                                        If typMap.AlwaysRequired = True AndAlso typThisZone.ID = 0 AndAlso (iTo > 0 Or iFrom > 0) Then
                                            AppendErrorDescColumn(drRow, "Phantom column " & typMap.InColumnName & " not matched")
                                        End If

                                    Case enumPricingTableType.ToWarehouse

                                        Dim vIDTO As Long
                                        ' The depot field is looked up in _TemplateMaps by the
                                        ' DepotFromCode column type, not among the incoming
                                        ' fields.
                                        Dim sDepotFromCode As String = _TemplateMaps.Where(Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.DepotFromCode).Select(Function(x) x.ColumnType.WorkingFieldName).FirstOrDefault
                                        Dim vDepotFromCode As Long
                                        If sDepotFromCode <> "" Then
                                            vDepotFromCode = Val(drRow(sDepotFromCode).ToString)
                                        End If
                                        ' The warehouse ID is written only for a positive depot;
                                        ' otherwise the working field keeps its earlier value.
                                        If vDepotFromCode > 0 Then
                                            vIDTO = clsWarehouse_Cached.GetWarehouse_ByDepot(vDepotFromCode, _typConnection).ID
                                            drRow(typMap.ColumnType.WorkingFieldName) = vIDTO
                                        End If
                                        ' An always-required map fails when either the depot or
                                        ' the warehouse ID is 0.
                                        If typMap.AlwaysRequired = True AndAlso ((vIDTO = 0) Or vDepotFromCode = 0) Then
                                            AppendErrorDescColumn(drRow, "Phantom column " & typMap.InColumnName & " not matched")
                                        End If
                                End Select

                            End If
                        End If
                    End If

                End If

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Job report and fuel entry rows: each given value of a mapped column of one of the column
    ''' types must have found its record (a working field that is still empty or 0 gets a "not
    ''' found" note).
    ''' </summary>
    Private Sub CheckColumnsFound(ByVal drRow As DataRow, ByVal ParamArray eColumnTypes() As enumImportTemplateColumnType)
        Try
            ' Only mapped fields with a column type can be checked; the ParamArray decides which
            ' of their types apply.
            For Each typMap As TemplateMap In _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ColumnType IsNot Nothing).Select(Function(x) x.MapMatrix).ToList
                If Not eColumnTypes.Contains(typMap.ColumnType.Type) Then Continue For
                Dim sWorkingField As String = typMap.ColumnType.WorkingFieldName
                ' The check is skipped when the working field is not configured or is not a column
                ' of the row's table.
                If sWorkingField = "" OrElse Not drRow.Table.Columns.Contains(sWorkingField) Then Continue For
                ' A blank input is not an unfound value, so it gets no note.
                If drRow(typMap.InColumnName).ToString.Trim = "" Then Continue For
                Dim sWorkingValue As String = drRow(sWorkingField).ToString.Trim
                ' An empty or "0" working value means the lookup failed. For example, an input
                ' "KG" whose working field is 0 appends "<Description> 'KG' not found".
                If sWorkingValue = "" OrElse sWorkingValue = "0" Then
                    AppendErrorDescColumn(drRow, typMap.Description & " '" & drRow(typMap.InColumnName).ToString & "' not found")
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub CheckUnitsOfMeasure(ByVal drRow As DataRow)
        ' Checks the three unit of measure column types in one call.
        CheckColumnsFound(drRow, enumImportTemplateColumnType.UnitOfMeasureCode, enumImportTemplateColumnType.UnitOfMeasureDesc, enumImportTemplateColumnType.UnitOfMeasureTypeCode)
    End Sub

    Private Sub CheckScanTypes(ByVal drRow As DataRow)
        ' Checks the In, Mvt, Count and Out scan type columns together.
        CheckColumnsFound(drRow, enumImportTemplateColumnType.ProdScanType_In, enumImportTemplateColumnType.ProdScanType_Mvt, enumImportTemplateColumnType.ProdScanType_Count, enumImportTemplateColumnType.ProdScanType_Out)
    End Sub

    Private Sub CheckShortDesc(ByVal drRow As DataRow)
        CheckColumnsFound(drRow, enumImportTemplateColumnType.UnitOfMeasureShortDesc)
    End Sub

    Private Function ProcessNotMatchedMessages(drRow As DataRow, typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Try

            ' No note is added when a direct lookup was searched.
            If typValidationVars.bSearchedDirectLookup = False Then
                ' Only columns used by the pricing code, or columns with no pricing or pricing
                ' type None, can be reported.
                If typValidationVars.bColumnUsedInPricingCode = True OrElse typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.None Then
                    If typFieldMap.IsMatchAble AndAlso drRow(typFieldMap.InColumnName).ToString.Trim <> "" Then

                        ' With pricing set, the note is added only when MainPricingCodePriority is
                        ' 0 or less and there are no extra charge links; a column with no pricing
                        ' always gets it when the earlier conditions hold.
                        If typFieldMap.Pricing Is Nothing OrElse (typFieldMap.Pricing.MainPricingCodePriority > 0 Or (typFieldMap.Pricing.ExtraChargeLinks IsNot Nothing AndAlso typFieldMap.Pricing.ExtraChargeLinks.Count > 0)) = False Then
                            AppendErrorDescColumn(drRow, typFieldMap.Description & " " & "'" & drRow(typFieldMap.InColumnName) & "' not matched")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
