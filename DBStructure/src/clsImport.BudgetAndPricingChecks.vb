' Maps imported budget rows and validates imported pricing rows for the import class, sharing the
' working table _dtImportedData, the template maps in _TemplateMaps, the row counters and the
' per-row error text written through AppendErrorDescColumn. For budgets,
' PrepareBudgetImportColumns must run before ProcessBudgetImportData, because it adds the Long ID
' columns that the later per-row matching fills from cached DataViews over the location, account
' and calendar tables. For pricing, WasMainPricingCodeMatched raises a per-row flag that
' ProcessPricingCodeMatches reads. ProcessSpecialCasesForPricing calls IsRequiredByPricingCode and
' resolves run-rate categories. ValidateQuantityBreakFields compares each row's price parcel with
' the previous row's.
Option Explicit On

Imports System.Data.OleDb
Imports LANTAVIA.Interfaces
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.BaseList
Imports System.Runtime.CompilerServices

Partial Public Class clsImport
    Implements IDisposable

#Region "Global Vars"

#End Region

#Region "Budgeting"
    ''' <summary>
    ''' Syncs Location, Account and Year fields back to the grid.
    ''' ByRef _dtImportedData: Received from the front end and early-bound DT extension class, The ExcelIntoGrid table twin
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ProcessBudgetImportData() As Boolean
        ' Stays False if anything throws, since the Catch only reports through Err_Handler and
        ' execution falls through to the Return.
        Dim bReturn As Boolean = False
        Try
            ' Collects each distinct calendar YearID matched across all rows; the final check
            ' accepts the import only when exactly one year was hit.
            Dim lYears As New List(Of Long)
            ' Despite its name, this counts header captions that parse as month columns, and it
            ' becomes the number of period matches each row must reach.
            Dim iNumberOfYearsImported As Integer = 0
            ' Counters restart on every call, but _lFirstRowIndexWithError is not reset here, so
            ' it keeps any value set earlier.
            _lValidRows = 0
            _lProblemRows = 0
            Dim i As Integer
            Dim dtImportedDate As DateTime
            For i = 0 To _dtImportedData.Columns.Count - 1
                ' Prefixing "1 " turns a month-year caption in "MMM-yy" or "MMM yy" form into a
                ' full day-month-year string that ParseDate can try against both formats.
                If ParseDate("1 " & _dtImportedData.Columns(i).Caption, dtImportedDate, {"d MMM-yy", "d MMM yy"}) Then
                    If dtImportedDate.Year > 1900 Then
                        iNumberOfYearsImported += 1
                    End If
                End If
            Next

            'Map Locations.
            If _dtvGLLocation Is Nothing Then _dtvGLLocation = _typConnection.dbcConnector.GetDataView("SELECT ID,Description FROM FMS_GL_Location")
            'Map GL Accounts.
            If _dtvGLAccount Is Nothing Then _dtvGLAccount = _typConnection.dbcConnector.GetDataView("SELECT ID,GL_AccountNo FROM FMS_GL_Account")
            ' Each lookup view is cached in a field and queried only while it is Nothing, so later
            ' calls reuse the same rows and just change RowFilter.
            If _dtvGLPeriod Is Nothing Then _dtvGLPeriod = _typConnection.dbcConnector.GetDataView("SELECT ID,[YearID],[PeriodShortName] FROM [FMS_GL_Calendar]")

            ' Sized to the row count, because ProgressIncrement runs once per row at the bottom of
            ' the loop.
            ProgressReset(_dtImportedData.Rows.Count)

            For Each dr As DataRow In _dtImportedData.Rows
                Dim iThisRowMatchCount As Integer = 0
                ' Clears earlier error text so rerunning the validation reports only this pass's
                ' problems.
                dr.Item(_sErrDescColumnName) = ""

                ' First attempt is an exact text match on the account number, with the cell value
                ' escaped for RowFilter syntax.
                _dtvGLAccount.RowFilter = " GL_AccountNo = " & _typConnection.dbcConnector.Str2RowFilter(dr.Item("GL Account"))
                If _dtvGLAccount.Count = 0 Then
                    'Tryparse is for excel and formula situations.
                    Dim decDummy As Decimal
                    ' Numeric fallback for cells that Excel or a formula turned into numbers, e.g.
                    ' 1000 or "1000.00" in the cell then matches an account stored as "1000". If
                    ' TryParse fails, the text filter stays and the count remains 0.
                    If Decimal.TryParse(dr.Item("GL Account"), decDummy) Then
                        _dtvGLAccount.RowFilter = " CONVERT(GL_AccountNo,'System.Decimal') = " & decDummy.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
                ' Exactly one hit is required, so both an unknown account and a duplicated account
                ' number give the same "not matched" error.
                If _dtvGLAccount.Count = 1 Then
                    dr.Item("_GLAccountID_") = _dtvGLAccount(0).Item("ID")
                    iThisRowMatchCount += 1
                Else
                    AppendErrorDescColumn(dr, "GL Account '" & dr.Item("GL Account") & "' not matched")
                End If

                ' Locations are matched only by exact Description text, with no numeric fallback.
                _dtvGLLocation.RowFilter = " Description = " & _typConnection.dbcConnector.Str2RowFilter(dr.Item("Location"))
                If _dtvGLLocation.Count = 1 Then
                    dr.Item("_GLLocationID_") = _dtvGLLocation(0).Item("ID")
                    iThisRowMatchCount += 1
                Else
                    AppendErrorDescColumn(dr, "Location '" & dr.Item("Location") & "' not matched")
                End If

                ' Numbers the month columns from left to right, so the Nth month column fills
                ' _GLPeriodIDN_, one of the twelve columns created by PrepareBudgetImportColumns.
                Dim lPeriodNum As Integer = 0
                Dim dtImportedDate2 As DateTime
                Dim idxCol As Integer
                For idxCol = 0 To _dtImportedData.Columns.Count - 1
                    If ParseDate("1 " & _dtImportedData.Columns(idxCol).Caption, dtImportedDate2, {"d MMM-yy", "d MMM yy"}) Then
                        If dtImportedDate2.Year > 1900 Then
                            lPeriodNum += 1
                            Dim sPeriodShortName As String = ""
                            ' The date is reformatted to "MMM yy" whichever header form was
                            ' parsed, so hyphenated and spaced captions both match
                            ' PeriodShortName.
                            sPeriodShortName = Format(dtImportedDate2, "MMM yy")
                            _dtvGLPeriod.RowFilter = " PeriodShortName = " & _typConnection.dbcConnector.Str2RowFilter(sPeriodShortName)
                            If _dtvGLPeriod.Count = 1 Then
                                dr.Item("_GLPeriodID" & lPeriodNum.ToString & "_") = _dtvGLPeriod(0)("ID")
                                ' Every matched period overwrites _GLYearID_, so the last month
                                ' column wins; a mix of years is caught through lYears instead.
                                dr.Item("_GLYearID_") = _dtvGLPeriod(0)("YearID")
                                If lYears.Contains(_dtvGLPeriod(0)("YearID")) = False Then lYears.Add(_dtvGLPeriod(0)("YearID"))
                                iThisRowMatchCount += 1
                            Else
                                AppendErrorDescColumn(dr, "GL Period '" & _dtImportedData.Columns(idxCol).Caption & "' not matched")
                            End If
                        End If
                    End If
                Next

                ' A row is valid only if the account, the location and every month column each
                ' matched once, e.g. with 12 month columns it needs 2 + 12 = 14 matches.
                If iThisRowMatchCount = 2 + iNumberOfYearsImported Then
                    _lValidRows += 1
                Else
                    _lProblemRows += 1
                    ' Records only the first failing row, and only while no earlier failure index
                    ' is held.
                    If _lFirstRowIndexWithError = -1 Then _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(dr)
                End If

                ProgressIncrement()
            Next

            ' One year is the only case that can succeed, and it also needs zero problem rows and
            ' at least one valid row.
            If lYears.Count = 1 Then
                'Good to go on this front, check for other duplicates as well.
                bReturn = _lProblemRows = 0 And _lValidRows > 0
            ElseIf lYears.Count > 1 Then
                ' Rows spanning several calendar years trigger the "clsImport_1" exclamation
                ' message, and the import is refused.
                _typConnection.chlHandler.MLMsg_Handler("clsImport_1", MsgBoxStyle.Exclamation)
                bReturn = False
            Else
                ' Reached when no period matched in any row, e.g. the sheet has no month headers
                ' at all.
                bReturn = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Loop through the incoming column headers and add the corresponding working table number columns.
    ''' </summary>
    ''' <returns></returns>
    Private Function PrepareBudgetImportColumns() As Boolean
        Dim bReturn As Boolean = False
        Try
            ' These Long columns hold the IDs written by ProcessBudgetImportData, and they must
            ' exist before it runs.
            _dtImportedData.Columns.Add(New DataColumn("_GLLocationID_", GetType(Long)))
            _dtImportedData.Columns.Add(New DataColumn("_GLAccountID_", GetType(Long)))
            _dtImportedData.Columns.Add(New DataColumn("_GLYearID_", GetType(Long)))
            'Sort out the period/months.
            Dim i As Integer
            Dim dtImportedDate As DateTime
            For i = 0 To _dtImportedData.Columns.Count - 1
                If ParseDate("1 " & _dtImportedData.Columns(i).Caption, dtImportedDate, {"d MMM-yy", "d MMM yy"}) Then
                    If dtImportedDate.Year > 1900 Then
                        ' Month captions become essential columns alongside Location and GL
                        ' Account.
                        _lstEssentialColumns.Add(_dtImportedData.Columns(i).Caption)
                    End If
                End If
            Next
            _lstWorkingColumns.Add("_GLLocationID_")
            _lstWorkingColumns.Add("_GLAccountID_")
            _lstWorkingColumns.Add("_GLYearID_")
            ' Exactly twelve period columns are always added, whatever the number of month columns
            ' in the sheet; unused ones stay DBNull.
            For i = 1 To 12
                Dim sColName As String = "_GLPeriodID" & i.ToString & "_"
                _lstWorkingColumns.Add(sColName)
                _dtImportedData.Columns.Add(New DataColumn(sColName, GetType(Long)))
            Next

            ' These names match the cells that ProcessBudgetImportData reads for account and
            ' location matching.
            _lstEssentialColumns.Add("Location")
            _lstEssentialColumns.Add("GL Account")

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region "Pricing"
    ''' <summary>
    ''' Returns the mapped column name which when derived, this will provide the main pricing code.
    ''' </summary>
    Public Function GetMappedColumnThatLinksPricingCode(ByVal drRow As DataRow) As String
        Dim sReturnMapColName As String = String.Empty
        Try
            ' Sort the list by main pricing code priority
            Dim templateMapsSortedByPricing As List(Of TemplateMap) = _TemplateMaps.Where(Function(x) x.Pricing IsNot Nothing).
                Where(Function(x) x.Pricing.MainPricingCodePriority > 0).
                OrderBy(Function(x) x.Pricing.MainPricingCodePriority).ToList()
            For Each typMap As TemplateMap In templateMapsSortedByPricing
                'Find out the corresponding incoming column.
                If drRow.Table.Columns.Contains(typMap.InColumnName) AndAlso drRow.Item(typMap.InColumnName).ToString.Trim <> "" Then
                    sReturnMapColName = typMap.InColumnName
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnMapColName
    End Function

    Private Function IsRequiredByPricingCode(ByRef typValidationVars As ValidationVars, ByVal typFieldTemplate As TemplateMap) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' Reset first so every early Exit Try leaves the flag False for this field.
            typValidationVars.bColumnUsedInPricingCode = False
            If typFieldTemplate Is Nothing Then Exit Try
            'Not Pricing required here
            If typFieldTemplate.Pricing Is Nothing Then Exit Try
            If typFieldTemplate.Pricing.PricingTableType = enumPricingTableType.None Then Exit Try

            If typValidationVars.typPCVar Is Nothing Then Exit Try

            ' Reset only after the guards pass, so an early exit keeps whatever indirect type the
            ' caller held before.
            typValidationVars.eIndirectlyRequiredTableType = enumPricingTableType.None 'reset
            ' Lists the table types of every code table attached to the row's pricing code.
            Dim lstPricingTableTypes As List(Of enumPricingTableType) = (From ct As cls_PricingTable In typValidationVars.typPCVar.CodeTablesList
                                                                         Select ct.TableTypeEnum).ToList
            bReturn = lstPricingTableTypes.Contains(typFieldTemplate.Pricing.PricingTableType)
            'Possible to be inflation related.
            If bReturn = False AndAlso lstPricingTableTypes.Contains(enumPricingTableType.EscalationAndInflation) Then
                Select Case typFieldTemplate.Pricing.PricingTableType
                    Case enumPricingTableType.Inflation_ItemFromField, enumPricingTableType.Inflation_LookupFromItem
                        bReturn = True
                        typValidationVars.eIndirectlyRequiredTableType = enumPricingTableType.EscalationAndInflation
                End Select
            End If
            typValidationVars.bColumnUsedInPricingCode = bReturn
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Counts the columns used as part of the Main Pricing Code Columns.
    ''' </summary>
    ''' <returns></returns>
    Private Function GetNumberColumnsUsedForMainPricingCode() As Integer
        Dim iCount As Integer = 0
        Try
            'Column is used as part of the Main Pricing Code Columns
            iCount = _TemplateMaps.Where(Function(x) x.Pricing IsNot Nothing).
                                   Where(Function(x) x.Pricing.MainPricingCodePriority > 0).ToList.Count
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iCount
    End Function

    ''' <summary>
    ''' Look at the template, and see if any columns are flagged to be used to derive pricing codes.
    ''' </summary>
    ''' <param name="bMatchedAnyColumnUsedForMainPricingCode"></param>
    ''' <param name="drRow"></param>
    ''' <returns></returns>
    Private Function ProcessPricingCodeMatches(ByVal drRow As DataRow, ByVal bMatchedAnyColumnUsedForMainPricingCode As Boolean)
        Try
            'Current Methodology expects for each destination there's only maximum of 1 set of matching columns.
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.Pricing
                    Dim iNumColumsUsedForMainPricingCode As Integer = GetNumberColumnsUsedForMainPricingCode()
                    ' Columns are configured to derive the main code, but none of this row's
                    ' fields matched, so the error names the columns involved.
                    If bMatchedAnyColumnUsedForMainPricingCode = False And iNumColumsUsedForMainPricingCode > 0 Then
                        'Nothing matched from the mapping setup to derive this main pricing code, so perhaps user assigned a set of pricing codes.
                        AppendErrorDescColumn(drRow, "Main Pricing Code unable to be derived from " & GetMainPricingCodeNotMatchMessage(drRow) & ", or not matched")
                    ElseIf iNumColumsUsedForMainPricingCode = 0 And _typTemplateName._OverallPricingCodeID = 0 Then
                        'No excel column is part of main pricing a mapped column. Overall pricing code not used.
                        AppendErrorDescColumn(drRow, "No Pricing code allocated.")
                    Else
                        'Alls good here so far.
                    End If
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This validation is a separate exercise to get it out of the big addErrorDescColumn loops and also need to consider neighbouring rows.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ValidateQuantityBreakFields()
        Try
            ' Quantity breaks exist only for pricing imports.
            If _eThisImportDestination <> enumImportGenDestinationType.Pricing Then Exit Sub

            Dim typQPV_Temp As INewPricingCodeVariables = Nothing
            Dim clsLastParcel As clsPriceParcel = Nothing
            Dim clsCurrentParcel As clsPriceParcel = Nothing
            Dim lstDiffProperties As List(Of String) = Nothing 'Receives the differing properties, not used further here
            Dim lNewPricingCodeID As Long
            ' Rows are compared only with the immediately preceding row, so breaks for the same
            ' criteria must sit together in ascending order.
            For Each drCurrent As DataRow In _dtImportedData.Rows
                clsCurrentParcel = Nothing
                Dim bProceedWithTheseFieldsValidation As Boolean = True

                'Only relevant (at this time)to Quantity Breaks.
                typQPV_Temp = GetPricingCodeVars(drCurrent)
                If typQPV_Temp IsNot Nothing Then
                    lNewPricingCodeID = typQPV_Temp.prmPricingCode.ID
                End If

                If typQPV_Temp IsNot Nothing Then
                    If typQPV_Temp.IsQuantityBreak = True Then
                        'Do one time for the worksheet - first time
                        For Each typFieldMap As TemplateMap In (From x As TemplateMap In _TemplateMaps
                                                                Where x.Pricing IsNot Nothing AndAlso x.Pricing.PricingTableType = enumPricingTableType.QuantityBreaks).ToList
                            'skip these checks and the building up of the price parcel
                            bProceedWithTheseFieldsValidation = False
                        Next

                        'Do for every line.
                        If bProceedWithTheseFieldsValidation And typQPV_Temp IsNot Nothing Then
                            'Temp replaces for now. Assumes always Qty/Number type.
                            PopulateRowToPricingParcel(drCurrent, clsCurrentParcel, typQPV_Temp)

                            ' When the row's QtyTo resolves to 0 and the parcel holds
                            ' Integer.MaxValue, that value is written back into "Qty To" so the
                            ' open upper bound shows in the grid.
                            If CDec(TryGetDirectValue("PricingQuantityBreak", "QtyTo", drCurrent, typQPV_Temp, "")) = 0 And clsCurrentParcel.typQBList(0).QtyTo = Integer.MaxValue Then
                                drCurrent.Item(drCurrent.Table.Columns("Qty To").Ordinal) = clsCurrentParcel.typQBList(0).QtyTo
                            End If

                            ' Only the first break entry is checked. From 10 with To 10 is an
                            ' error unless a maximum quantity type is set.
                            If clsCurrentParcel.typQBList(0).QtyFrom >= clsCurrentParcel.typQBList(0).QtyTo And clsCurrentParcel.typEffDate.MaximumQtyTypeEnum = enumMaximumValueType.None Then
                                AppendErrorDescColumn(drCurrent, "Qty To must be greater than Qty From")
                            End If

                            'COMPARE TO PRIOR ROW
                            If clsLastParcel IsNot Nothing Then
                                'Is it different only by qty boundaries.
                                If clsCommonFunctions.EqualClassValues(_typConnection, clsLastParcel, clsCurrentParcel, lstDiffProperties,
                                        {"comparer", "typQBList", "QuantityBreak", "Notes", "MinimumValue", "MaximumQty"}) Then

                                    ' Breaks sharing criteria must also share the minimum value
                                    ' and the maximum quantity and its type.
                                    If clsLastParcel.typEffDate.MinimumValue <> clsCurrentParcel.typEffDate.MinimumValue _
                                        Or clsLastParcel.typEffDate.MaximumQty <> clsCurrentParcel.typEffDate.MaximumQty _
                                        Or clsLastParcel.typEffDate.MaximumQtyTypeEnum <> clsCurrentParcel.typEffDate.MaximumQtyTypeEnum Then
                                        AppendErrorDescColumn(drCurrent, "Minimum and Maximum values need to be the same for all Quantity Breaks for same criteria")
                                    ElseIf clsLastParcel.typQBList(0).QtyFrom = clsCurrentParcel.typQBList(0).QtyFrom Then
                                        AppendErrorDescColumn(drCurrent, "Quantity Breaks cannot be duplicated")
                                    ElseIf clsLastParcel.typQBList(0).QtyTo > clsCurrentParcel.typQBList(0).QtyFrom Then
                                        AppendErrorDescColumn(drCurrent, "Quantity Breaks cannot overlap")
                                    ElseIf clsLastParcel.typQBList(0).QtyTo < clsCurrentParcel.typQBList(0).QtyFrom Then
                                        AppendErrorDescColumn(drCurrent, "Gaps between Quantity Breaks are not permitted")
                                    End If
                                End If
                            End If
                        End If
                    End If 'If typQPV_Temp.IsQuantityBreak = True Then
                End If 'If typQPV_Temp IsNot Nothing Then

                ' Also set when the row built no parcel, so a non-quantity-break row breaks the
                ' chain and the next row is not compared.
                clsLastParcel = clsCurrentParcel

            Next drCurrent
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Used to report if one of the main pricing codes hasn't been matched.
    ''' </summary>
    ''' <returns></returns>
    Private Function WasMainPricingCodeMatched(ByVal typFieldTemplateMap As TemplateMap, ByRef bMatchedAnyColumnUsedForMainPricingCode As Boolean)
        Try
            Select Case _eThisImportDestination
                'Only applies to Pricing at this time.
                Case enumImportGenDestinationType.Pricing
                    ' The flag is only ever set True here, so the caller must start it False for
                    ' each row before checking that row's fields.
                    If typFieldTemplateMap IsNot Nothing AndAlso typFieldTemplateMap.Pricing IsNot Nothing Then
                        If typFieldTemplateMap.Pricing.MainPricingCodePriority > 0 Then
                            bMatchedAnyColumnUsedForMainPricingCode = True
                        End If
                    End If
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function ProcessSpecialCasesForPricing(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Try
            Dim lThisCategoryID As Long = 0
            'Populate the new pricing table if the runrate was added to the Cateogry instead.
            IsRequiredByPricingCode(typValidationVars, typFieldMap)

            If typFieldMap Is Nothing OrElse typFieldMap.ColumnType Is Nothing Then Exit Try

            Select Case typFieldMap.ColumnType.Type
                Case enumImportTemplateColumnType.Ratecard_RunRate
                    If drRow.Item(typFieldMap.InColumnName).ToString.Trim <> "" Then

                        ' Val turns blank or non-numeric bounds into 0.
                        Dim decThisFrom As Decimal = Val(GetValueFromColumnType(drRow, enumImportTemplateColumnType.QtyBreakNumericFrom))
                        Dim decThisTo As Decimal = Val(GetValueFromColumnType(drRow, enumImportTemplateColumnType.QtyBreakNumericTo))
                        clsCommonFunctions.DebugWriteline("Matching RUN RATE column")
                        ' The lookup runs only with lookup data present and at least one non-zero
                        ' bound.
                        If typFieldMap.ColumnType.LookupData IsNot Nothing And (decThisFrom <> 0 Or decThisTo <> 0) Then
                            ' Upper bounds of 99999 or more are treated as open-ended and matched
                            ' against lookup rows storing -1, e.g. To 100000 filters Numfield2 =
                            ' -1.
                            If decThisTo >= 99999 Then decThisTo = -1
                            Dim sFilter As String = " Numfield1 = " & decThisFrom & " AND Numfield2 = " & decThisTo
                            sFilter &= " AND Numfield10 = " & GetMatchedValueFromColumnType(drRow, enumImportTemplateColumnType.DebtorCode, True).ToString
                            ' Only lookup rows in the Unchanged state are searched, so added or
                            ' modified rows in the lookup table are ignored.
                            Dim dvTemp As New DataView(typFieldMap.ColumnType.LookupData, sFilter, "", DataViewRowState.Unchanged)
                            ' A single category must match; its ID goes into the working field and
                            ' marks the value matched.
                            If dvTemp.Count = 1 Then
                                lThisCategoryID = dvTemp.Item(0)("ID")
                                UpdateWorkingFieldValue(typFieldMap, drRow, lThisCategoryID)
                                typValidationVars.bThisValueMatched = True
                            End If
                            ' Reports only when no match was made, including a match already
                            ' flagged earlier for this field.
                            If typValidationVars.bThisValueMatched = False Then
                                AppendErrorDescColumn(drRow, typFieldMap.Description & " '" & drRow.Item(typFieldMap.InColumnName) & "' not matched")
                            End If
                        End If
                    Else
                        'If the runrate has not been set then check if main pricing code should be assigned to a ratecard category
                        Dim sRatecardNumber As String = GetValueFromColumnType(drRow, enumImportTemplateColumnType.Ratecard_Number)
                        ' With no run rate, the value is copied from the first other row that has
                        ' the same ratecard number and a run rate set.
                        If sRatecardNumber <> "" Then
                            'Only pull out the properties of the lines matching.
                            If (From x As IncomingField In _lstInFields
                                Where x.MapMatrix IsNot Nothing).
                               Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).
                               Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.Ratecard_Number).FirstOrDefault IsNot Nothing Then
                                ' Searches rows in table order, skipping the current row, and
                                ' takes the first one with a non-blank run rate and an equal
                                ' ratecard number.
                                Dim drMatch As DataRow = (From dr As DataRow In _dtImportedData
                                                          Where dr IsNot drRow AndAlso dr.Item(typFieldMap.InColumnName).ToString.Trim <> "" AndAlso
                                                                GetValueFromColumnType(dr, enumImportTemplateColumnType.Ratecard_Number) = sRatecardNumber).FirstOrDefault
                                If drMatch IsNot Nothing Then
                                    Dim sThisColumnName As String = typFieldMap.InColumnName
                                    'If there's a source populated manually, still pick that over the INColumn
                                    If typFieldMap.ColumnType.WorkingFieldName <> "" Then sThisColumnName = typFieldMap.ColumnType.WorkingFieldName

                                    drRow.Item(sThisColumnName) = drMatch.Item(sThisColumnName)
                                    typValidationVars.bThisValueMatched = True
                                End If
                            End If
                        End If
                    End If


            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
