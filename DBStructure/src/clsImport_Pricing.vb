' Turns imported data rows into pricing parcels (a pricing header, an effective-date record and
' quantity breaks) and merges them into the list that is written to the database.
' GetPricingCodeVars works out the pricing code for a row. PopulateRowToPricingParcel uses that
' code and the template maps to build one parcel from the row. ProcessPricingParcels sorts the
' parcels and passes each one to AddOrMergePricingParcel. That method folds a parcel into the one
' before it when the two differ only in quantity breaks and notes. The methods share
' _typConnection, _TemplateMaps, _lstInFields and the RowFilter on _dtvMAPPricingCode, and they
' report exceptions to the connection's handler instead of rethrowing them.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters
Imports System.Reflection.MethodBase

Partial Public Class clsImport

    ''' <summary>
    ''' Sorting by every header ID, then effective date, then the first break's QtyFrom puts parcels
    ''' that can merge next to each other, with their breaks in rising order. A parcel with no
    ''' breaks sorts as if its QtyFrom were 0. On any exception the function returns Nothing, so
    ''' callers must check for it.
    ''' </summary>
    Private Function ProcessPricingParcels(ByVal lstPricingParcels As List(Of clsPriceParcel)) As List(Of clsPriceParcel)

        Try
            Dim lstReadyForDB As New List(Of clsPriceParcel)

            'first order the list! (so job number is in the correct order, etc.)
            Dim lstOrderedParcels = (From pp In lstPricingParcels
                                     Order By pp.typPricingHeader.PricingTypeID,
                                              pp.typPricingHeader.PricingCodeID,
                                              pp.typPricingHeader.PricingTableID_1,
                                              pp.typPricingHeader.PricingTableID_2,
                                              pp.typPricingHeader.PricingTableID_3,
                                              pp.typPricingHeader.PricingTableID_4,
                                              pp.typPricingHeader.PricingTableID_5,
                                              pp.typPricingHeader.PricingTableID_6,
                                              pp.typPricingHeader.PricingTableID_7,
                                              pp.typPricingHeader.PricingTableID_8,
                                              pp.typPricingHeader.PricingTableID_9,
                                              pp.typPricingHeader.PricingTableID_10,
                                              pp.typPricingHeader.PricingTableID_11,
                                              pp.typPricingHeader.PricingTableID_12,
                                              pp.typEffDate.EffectiveDate,
                                              If(pp.typQBList Is Nothing OrElse pp.typQBList.Count = 0, 0D, pp.typQBList.First.QtyFrom)).ToList

            ' Holds the parcel most recently added to lstReadyForDB. That object stays inside the
            ' list, so merges through this reference change the list entry in place.
            Dim typLastPP As clsPriceParcel = Nothing
            For Each typThisPP As clsPriceParcel In lstOrderedParcels
                ' Parcels with PricingCodeID 0 are skipped without resetting typLastPP, so the
                ' parcels on either side of one can still merge.
                If typThisPP.typPricingHeader.PricingCodeID <> 0 Then
                    AddOrMergePricingParcel(typLastPP, typThisPP, lstReadyForDB)
                End If
            Next

            'CHECK
            For Each typPP As clsPriceParcel In lstReadyForDB
                ' These checks only write debug output and never change or drop parcels. The
                ' second one fires for every merged parcel that has more than one break.
                If typPP.typQBList Is Nothing OrElse typPP.typQBList.Count = 0 Then
                    clsCommonFunctions.DebugWriteline("zero qty breaks")
                End If
                If typPP.typQBList Is Nothing OrElse typPP.typQBList.Count > 1 Then
                    clsCommonFunctions.DebugWriteline("check qty breaks")
                    clsCommonFunctions.DebugWriteline(typPP.typEffDate.Notes)
                End If
            Next

            Return lstReadyForDB
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares typThisPP with typLastPP. If they match apart from breaks and notes, the incoming
    ''' breaks and notes are appended to typLastPP. Otherwise a clone of typThisPP becomes the new
    ''' typLastPP and is added to lstReadyForDB.
    ''' </summary>
    Private Sub AddOrMergePricingParcel(ByRef typLastPP As clsPriceParcel, ByRef typThisPP As clsPriceParcel, ByRef lstReadyForDB As List(Of clsPriceParcel))
        Try
            Dim lstDifferences As List(Of String) = New List(Of String)
            Dim bLookDifferent As Boolean = False

            ' Members named comparer, typQBList, QuantityBreak and Notes are excluded from the
            ' comparison, so parcels that differ only in those count as the same row.
            If Not typLastPP Is Nothing AndAlso Not clsCommonFunctions.EqualClassValues(_typConnection, typLastPP, typThisPP, lstDifferences, {"comparer",
                                                                          "typQBList",
                                                                          "QuantityBreak",
                                                                          "Notes"}) Then
                bLookDifferent = True
            End If

            ' Reached only when there is a previous parcel and it matched the incoming one.
            If Not bLookDifferent AndAlso Not typLastPP Is Nothing Then
                'looks the same - now we need to consider the qty break
                If Not typThisPP.typQBList Is Nothing AndAlso typThisPP.typQBList.Count > 0 Then
                    'just add the qty break (if its different)

                    If typLastPP Is Nothing Then
                        typLastPP = DirectCast(typThisPP.Clone, clsPriceParcel)

                        typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)
                    End If

                    If typLastPP.typQBList Is Nothing Then
                        typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)
                    End If

                    ' Clones of the incoming breaks are appended rather than the break objects
                    ' themselves.
                    typLastPP.typQBList.AddRange((From typQB In typThisPP.typQBList Select typQB.Clone).Cast(Of cls_PricingQuantityBreak).ToList)

                    If typLastPP.typQBList.Count > 1 Then

                        ' Walks backwards from the second-to-last break and closes any open-ended
                        ' break (QtyTo = Integer.MaxValue) at the next break's QtyFrom. For
                        ' example, [0..Max, 10..Max] becomes [0..10, 10..Max], so only the last
                        ' break stays open.
                        Dim iCounter As Integer = typLastPP.typQBList.Count - 2
                        Do While iCounter >= 0
                            If typLastPP.typQBList(iCounter).QtyTo = Integer.MaxValue Then
                                typLastPP.typQBList(iCounter).QtyTo = typLastPP.typQBList(iCounter + 1).QtyFrom
                            End If
                            iCounter -= 1
                        Loop

                        iCounter = typLastPP.typQBList.Count - 1
                        ' The second-to-last break's QtyTo is always set to the last break's
                        ' QtyFrom, even when it already held a finite value, so [0..5, 10..Max]
                        ' becomes [0..10, 10..Max]. The enclosing Count > 1 check keeps iCounter -
                        ' 1 in range.
                        typLastPP.typQBList(iCounter - 1).QtyTo = typLastPP.typQBList(iCounter).QtyFrom

                    End If

                    ' The newline separator is added only when both notes are non-empty, so merged
                    ' notes never begin with a blank line.
                    If Not (typThisPP.typEffDate.Notes = "") Then
                        If Not (typLastPP.typEffDate.Notes = "") Then
                            typLastPP.typEffDate.Notes &= vbNewLine & typThisPP.typEffDate.Notes
                        Else
                            typLastPP.typEffDate.Notes &= typThisPP.typEffDate.Notes
                        End If
                    End If

                Else
                    'same as last code, with no qty breaks (e.g. Prices table) - do nothing
                    If typLastPP Is Nothing Then
                        typLastPP = DirectCast(typThisPP.Clone, clsPriceParcel)

                        typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)

                        lstReadyForDB.Add(typLastPP)
                    End If
                End If

            Else
                'start new row

                typLastPP = DirectCast(typThisPP.Clone, clsPriceParcel)


                ' The list receives a clone, and later merges change that clone rather than the
                ' parcel the caller passed in.
                lstReadyForDB.Add(typLastPP)

            End If

        Catch ex As Exception
            ' Exceptions are swallowed, so typLastPP and the list stay in whatever state they had
            ' reached.
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when there are no pricing code variables or an exception occurs. It returns
    ''' True without building a parcel when the row has a run-rate value. Otherwise it replaces
    ''' typPP with a new parcel built from the row and returns True.
    ''' </summary>
    Private Function PopulateRowToPricingParcel(ByVal drRow As DataRow, ByRef typPP As clsPriceParcel, ByRef typPCVar As INewPricingCodeVariables) As Boolean
        '26-Apr-2022; Called by AddRowToDictionary
        '4-Apr-2025; Returning True for Rate cards with rates zero (into Code Container)

        'If no PC Vars, we cannot add a Pricing Parcel
        If typPCVar Is Nothing Then Return False
        Dim bReturn As Boolean = False

        Try
            Dim strNotes As String = ""

            ' Returning early here leaves typPP exactly as the caller passed it.
            If GetValueFromColumnType(drRow, enumImportTemplateColumnType.Ratecard_RunRate) <> "" Then
                Return True
            End If
            typPP = New clsPriceParcel
            ' CLng throws if TextField3 is not numeric. The Catch then leaves the result False.
            typPP.typPricingHeader.PricingTypeID = CLng(typPCVar.prmPricingCode.TextField3)
            typPP.typPricingHeader.PricingCodeID = typPCVar.prmPricingCode.ID
            typPP.typPricingHeader._PricingCodeEnum = typPCVar.eInternalPricingEnum

            If typPCVar.eInternalPricingEnum = enumInternalPricingCode.SsfLocalMileage Then
                clsCommonFunctions.DebugWriteline("Trace")
            End If


            ' Only maps tied to a pricing table type above 0 take part. The column is read by
            ' WorkingFieldName when one is set, otherwise by InColumnName.
            For Each mapIns As TemplateMap In _TemplateMaps
                If Not mapIns.Pricing Is Nothing AndAlso mapIns.Pricing.PricingTableType > 0 Then
                    Dim strField As String = mapIns.InColumnName
                    If mapIns.ColumnType.WorkingFieldName <> "" Then
                        strField = mapIns.ColumnType.WorkingFieldName
                    End If

                    If drRow.Table.Columns.Contains(strField) Then
                        ' Val turns text that is not numeric into 0. When more than one template
                        ' map shares this WorkingFieldName, a 0 from this column is skipped, so
                        ' only non-zero IDs reach InsertPricingHeaderValues from those maps.
                        Dim lID As Long = Val(drRow(strField).ToString)

                        'number fields will always change but strings always = what was already there (when the input table had >1 qty break row per code)
                        If Not (_TemplateMaps.Where(Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.WorkingFieldName = mapIns.ColumnType.WorkingFieldName).ToList.Count > 1 AndAlso lID = 0) Then

                            'populate Pricing Header Table
                            If InsertPricingHeaderValues(typPP.typPricingHeader, typPCVar, mapIns.Pricing.PricingTableType, lID) Then
                                ' Only non-zero IDs that InsertPricingHeaderValues accepted add
                                ' the raw incoming column text to the notes collected for this
                                ' parcel.
                                If lID > 0 Then
                                    Dim strDataValue As String = ""
                                    If drRow.Table.Columns.Contains(mapIns.InColumnName) Then
                                        strDataValue = drRow(mapIns.InColumnName).ToString
                                        strNotes = AppendToSimpleNotes(strNotes, mapIns.InColumnName, strDataValue)
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next


            'PC line contains a QB
            If typPCVar.IsQuantityBreak Then
                'populate QB Object
                Dim typQB As New cls_PricingQuantityBreak

                ' strNotes is passed to every TryGetDirectValue call in this method.
                typQB.FixedValue = TryGetDirectValue("PricingQuantityBreak", "FixedValue", drRow, typPCVar, strNotes)
                typQB.ValuePerUnit = TryGetDirectValue("PricingQuantityBreak", "ValuePerUnit", drRow, typPCVar, strNotes)
                typQB.QtyFrom = TryGetDirectValue("PricingQuantityBreak", "QtyFrom", drRow, typPCVar, strNotes)
                typQB.QtyTo = TryGetDirectValue("PricingQuantityBreak", "QtyTo", drRow, typPCVar, strNotes)

                'R13.8 - added on import of peak loads - 2147483647
                If typQB.QtyTo = 0 Or typQB.QtyTo >= 99999 Then
                    ' A QtyTo of 0, or of 99999 and above, is treated as open-ended (2147483647).
                    ' AddOrMergePricingParcel later closes it when a further break follows.
                    typQB.QtyTo = Integer.MaxValue
                End If

                ' If the new parcel already has a break list, the break is appended to it.
                ' Otherwise a list is created first.
                If Not typPP.typQBList Is Nothing Then
                    clsCommonFunctions.DebugWriteline("adding more")
                Else
                    typPP.typQBList = New List(Of cls_PricingQuantityBreak)
                End If

                typPP.typQBList.Add(typQB.Clone)

            End If


            'Effective Date
            typPP.typEffDate.PricingHeaderID = 0
            typPP.typEffDate.EffectiveDate = TryGetDirectValue("PricingEffectiveDate", "EffectiveDate", drRow, typPCVar, strNotes)
            typPP.typEffDate.EndDate = TryGetDirectValue("PricingEffectiveDate", "EndDate", drRow, typPCVar, strNotes)

            ' When FlagField1 is set for this pricing code, the EndDate from the row is moved one
            ' day later. Otherwise the EndDate from the row is discarded and the end is set 100
            ' years after EffectiveDate.
            If clsParamVar.GetFlag(_typConnection, "PRICING_CODE", ReturnTypes.ID, typPP.typPricingHeader.PricingCodeID, ReturnTypes.FlagField1) Then
                'if Productbundle or BundleValidation applying then add 1 day to ensure that pricing setup less one day
                typPP.typEffDate.EndDate = typPP.typEffDate.EndDate.AddDays(1)
            Else
                typPP.typEffDate.EndDate = typPP.typEffDate.EffectiveDate.AddYears(100)
            End If

            typPP.typEffDate.ReviewDate = TryGetDirectValue("PricingEffectiveDate", "ReviewDate", drRow, typPCVar, strNotes)
            typPP.typEffDate.Notes = TryGetDirectValue("PricingEffectiveDate", "Notes", drRow, typPCVar, strNotes)

            ' When the pricing code hides the minimum value, the MinimumValue column is never read
            ' and 0 is stored.
            If typPCVar.IsHideMinimumValue Then
                typPP.typEffDate.MinimumValue = 0
            Else
                typPP.typEffDate.MinimumValue = TryGetDirectValue("PricingEffectiveDate", "MinimumValue", drRow, typPCVar, strNotes)
            End If
            typPP.typEffDate.FixedValue = TryGetDirectValue("PricingEffectiveDate", "FixedValue", drRow, typPCVar, strNotes)

            typPP.typEffDate.ClaimAmount = TryGetDirectValue("PricingEffectiveDate", "ClaimAmount", drRow, typPCVar, strNotes)
            typPP.typEffDate.MaximumQty = TryGetDirectValue("PricingEffectiveDate", "MaximumQty", drRow, typPCVar, strNotes)


            Dim oVal = TryGetDirectValue("PricingEffectiveDate", "MaximumQtyTypeEnum", drRow, typPCVar, strNotes)

            Dim typTemp As enumMaximumValueType = 0

            ' Only a Decimal result is translated. Its value is looked up in
            ' PRICING_MAX_VALUE_TYPE and NumField1 of that entry becomes the enum. Any other
            ' result leaves the type as 0.
            If Not oVal Is Nothing And TypeOf oVal Is Decimal Then
                Dim lValue As Long = Val(oVal)
                typTemp = CInt(Val(clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.ID, lValue, ReturnTypes.NumField1)))
            End If

            typPP.typEffDate.MaximumQtyTypeEnum = typTemp

            ' Comments are read only when the SHOW_PRICING_COMMENTS client preference equals Yes.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_PRICING_COMMENTS", _typConnection) = clsYesNoVar.Yes(_typConnection) Then
                typPP.typEffDate.Comments = TryGetDirectValue("PricingEffectiveDate", "Comments", drRow, typPCVar, strNotes)
            End If

            typPP.typEffDate.SupplierID = 0
            ' Notes from the row are trimmed and followed by ", " and the collected mapped-column
            ' notes. If the row's notes are empty or whitespace, only the collected notes are
            ' kept.
            If Not typPP.typEffDate.Notes Is Nothing AndAlso typPP.typEffDate.Notes.Trim <> "" Then
                typPP.typEffDate.Notes = typPP.typEffDate.Notes.Trim & ", " & strNotes
            Else
                typPP.typEffDate.Notes = strNotes
            End If

            ' Breaks travel in typQBList, so the effective date's own QuantityBreak is cleared.
            typPP.typEffDate.QuantityBreak = Nothing

            bReturn = True
        Catch ex As Exception
            ' An exception leaves bReturn False, and typPP may be left partly filled.
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex)
        End Try

        Return bReturn
    End Function


    ''' <summary>
    ''' Resolves the pricing code in this order: the template's overall code, then a charge-type
    ''' column looked up in CHARGE_TYPE_FEATURES, then the code text looked up in the pricing code
    ''' map table. Returns Nothing when the import is not for pricing parcels, when no code is
    ''' found, or on an exception.
    ''' </summary>
    Private Function GetPricingCodeVars(ByVal drThisRow As DataRow) As INewPricingCodeVariables
        '26-Apr-2022; Called by AddRowToDictionary

        Dim typPCVar As INewPricingCodeVariables = Nothing

        Try
            If _eThisImportDestination <> enumImportGenDestinationType.PricingParcels Then Return typPCVar 'this code only applies to Pricing!

            'first see if a basic template level Pricing Code is selected
            If _typTemplateName._OverallPricingCodeID > 0 Then
                ' If the template-level code gives no variables, resolution falls through to the
                ' row-based routes.
                typPCVar = clsPricingCode.GetPricingCodeVars(_typTemplateName._OverallPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)
                If Not typPCVar Is Nothing Then
                    Return typPCVar
                End If
            End If

            'first check to see if there's a column mapped to PC ID from File.  If so this overrides anything else
            Dim strColumnName As String = GetMappedColumnThatLinksPricingCode(drThisRow)
            Dim strCode As String = ""
            Dim lngPricingCodeID As Long = 0
            Dim typInField As IncomingField = Nothing

            Dim enumColType As enumImportTemplateColumnType = enumImportTemplateColumnType.Unknown
            If strColumnName <> "" Then
                typInField = GetInField(strColumnName)
            End If
            If Not typInField Is Nothing AndAlso Not typInField.MapMatrix Is Nothing AndAlso Not typInField.MapMatrix.ColumnType Is Nothing Then
                enumColType = typInField.MapMatrix.ColumnType.Type
            End If

            ' The charge-type route is used when no column is mapped to the pricing code, or when
            ' the mapped column is a charge type code. With no mapped column, the first incoming
            ' field of type ChargeTypeCode is used.
            If strColumnName = "" Or enumColType = enumImportTemplateColumnType.ChargeTypeCode Then

                Dim typChargeTypeInField As IncomingField
                If typInField Is Nothing Then 'there can be only one Charge Type!
                    typChargeTypeInField = _lstInFields.Where(Function(x) Not x.MapMatrix Is Nothing AndAlso Not x.MapMatrix.ColumnType Is Nothing AndAlso
                                                          x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ChargeTypeCode).FirstOrDefault
                Else
                    typChargeTypeInField = typInField
                End If


                If Not typChargeTypeInField Is Nothing AndAlso typChargeTypeInField.MapMatrix.ColumnType.WorkingFieldName <> "" Then
                    ' A charge type ID of 0 or one that is not numeric skips the lookup, so
                    ' lngPricingCodeID stays 0.
                    Dim lChargeTypeID As Long = Val(drThisRow(typChargeTypeInField.MapMatrix.ColumnType.WorkingFieldName).ToString)

                    If lChargeTypeID > 0 Then
                        ' The pricing code ID comes from clsParamVar.GetValue on
                        ' CHARGE_TYPE_FEATURES, keyed on NumField1 with the charge type ID,
                        ' returning NumField2.
                        lngPricingCodeID = Val(clsParamVar.GetValue(_typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.NumField1, lChargeTypeID, ReturnTypes.NumField2))
                    End If

                End If

                ' When the charge-type route finds no code, the method returns Nothing without
                ' trying the map table.
                If lngPricingCodeID = 0 Then Return typPCVar 'i.e. Cannot find Pricing Code!

            End If

            'otherwise in Pricing Code MAP TABLE  !!!
            If lngPricingCodeID = 0 Then
                ' The row's mapped column text is the code searched for, escaped for RowFilter by
                ' Str2RowFilter.
                strCode = drThisRow(strColumnName).ToString

                _dtvMAPPricingCode.RowFilter = "Code = " & _typConnection.dbcConnector.Str2RowFilter(strCode)

                ' Exactly one matching map row is required, so no match or duplicate matches
                ' return Nothing. The filter is cleared on both paths so later calls see the whole
                ' view.
                If _dtvMAPPricingCode.Count <> 1 Then
                    clsCommonFunctions.DebugWriteline("Problem finding Pricing Code Mapping for " & strCode)
                    _dtvMAPPricingCode.RowFilter = "" 'R13.8 amendment
                    Return typPCVar
                Else
                    ' The pricing code ID is taken from the Numfield1 column of the single
                    ' matching row.
                    lngPricingCodeID = Val(_dtvMAPPricingCode(0).Item("Numfield1").ToString)
                End If

                _dtvMAPPricingCode.RowFilter = "" 'R13.8 amendment
            End If

            ' Every route that found a non-zero ID ends here.
            typPCVar = clsPricingCode.GetPricingCodeVars(lngPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex)
        End Try

        Return typPCVar

    End Function

End Class
