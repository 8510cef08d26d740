''' <summary>
''' The [PricingEffectiveDate] table: the dated values (fixed value, minimum, maximum quantity,
''' end and review dates) of a pricing header, with their quantity breaks; and the conditions that
''' find the effective dates in force for a pricing search.
''' </summary>
Public Class clsPricingEffectiveDate

    ''' <summary>
    ''' How a search treats one of the 12 tables of a pricing code; the values are those of
    ''' LANTAVIA.Enums.EnumSearchSettings, which the pricing code variables hold.
    ''' </summary>
    Public Enum EnumSearchSettings
        OmitFromSearch = LANTAVIA.Enums.EnumSearchSettings.OmitFromSearch
        ''' <summary>
        ''' An alias of OmitFromSearch with the same value, so the two compare equal and either one
        ''' adds no condition in GetPricingEffectiveDateConditions.
        ''' </summary>
        eDoNotSearch = LANTAVIA.Enums.EnumSearchSettings.OmitFromSearch
        SearchOnlyWhenNonZero = LANTAVIA.Enums.EnumSearchSettings.SearchOnlyWhenNonZero
        SearchAlsoForZero = LANTAVIA.Enums.EnumSearchSettings.SearchAlsoForZero
        SearchAlways = LANTAVIA.Enums.EnumSearchSettings.SearchAlways
        SearchMultipleValuesAlways = LANTAVIA.Enums.EnumSearchSettings.SearchMultipleValuesAlways
    End Enum

    ''' <summary>
    ''' Numbers the SQL variables of the inserted effective dates, so one batch may insert several.
    ''' </summary>
    Private Shared _iSQLVariable As Integer = 0

    ''' <summary>
    ''' The column list of GetSQL_PricingEffectiveDate; Populate_PricingEffectiveDate reads the same
    ''' names, and any it finds missing keep the entity's defaults.
    ''' </summary>
    Private Const SQL_COLUMNS As String = " [ID], [PricingHeaderID], [EffectiveDate], [EndDate], [ReviewDate], [FixedValue], [MinimumValue], [Active], [Notes], [CreatedByID], [DateCreated], " &
                                          " [UpdatedByID], [DateUpdated], [SupplierID], [ClaimAmount], [MaximumQtyTypeEnum], [MaximumQty], [Comments] "

    ''' <summary>
    ''' sWhere is appended verbatim after the table name, so it must be empty (every row) or start
    ''' with WHERE, and may end with ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_PricingEffectiveDate(ByVal typConnection As IConnectionVars, ByVal sWhere As String) As String
        Return " SELECT " & SQL_COLUMNS & " FROM [PricingEffectiveDate] " & sWhere & " "
    End Function


    ''' <summary>
    ''' Row iRow of the first table; an entity with ID 0 when there is none. Columns a query does
    ''' not hold keep their defaults.
    ''' </summary>
    Public Shared Function Populate_PricingEffectiveDate(ByVal dtsData As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PricingEffectiveDate
        ' Returned on every path, also when nothing was filled or the query failed, so callers
        ' test ID = 0 rather than Nothing.
        Dim typReturn As New cls_PricingEffectiveDate
        Try
            ' Only the None result fills the entity; any result other than None or
            ' ErrorEncountered matches no Case and leaves the defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.None
                    ' An iRow past the last row raises here; the Catch reports it and the default
                    ' entity comes back.
                    Dim drRow As DataRow = dtsData.Tables(0).Rows(iRow)
                    ' Has is true only when the query selected the column and its value is not
                    ' DBNull, so a partial select or a NULL date keeps the default; ID alone is
                    ' read unguarded and must be selected.
                    Dim Has = Function(sColumn As String) drRow.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(drRow(sColumn))
                    With typReturn
                        ' Val gives 0 for non-numeric text instead of raising; the other numeric
                        ' columns use the same pattern.
                        .ID = CLng(Val(drRow("ID").ToString))
                        If Has("PricingHeaderID") Then .PricingHeaderID = CLng(Val(drRow("PricingHeaderID").ToString))
                        If Has("EffectiveDate") Then .EffectiveDate = clsCommonFunctions.ColumnDate(drRow("EffectiveDate"))
                        If Has("EndDate") Then .EndDate = clsCommonFunctions.ColumnDate(drRow("EndDate"))
                        If Has("ReviewDate") Then .ReviewDate = clsCommonFunctions.ColumnDate(drRow("ReviewDate"))
                        If Has("FixedValue") Then .FixedValue = Val(drRow("FixedValue").ToString)
                        If Has("MinimumValue") Then .MinimumValue = Val(drRow("MinimumValue").ToString)
                        If Has("Active") Then .Active = CType(CInt(Val(drRow("Active").ToString)), YesNoType)
                        If Has("Notes") Then .Notes = drRow("Notes").ToString
                        If Has("CreatedByID") Then .CreatedByID = CLng(Val(drRow("CreatedByID").ToString))
                        If Has("DateCreated") Then .DateCreated = clsCommonFunctions.ColumnDate(drRow("DateCreated"))
                        If Has("UpdatedByID") Then .UpdatedByID = CLng(Val(drRow("UpdatedByID").ToString))
                        If Has("DateUpdated") Then .DateUpdated = clsCommonFunctions.ColumnDate(drRow("DateUpdated"))
                        If Has("SupplierID") Then .SupplierID = CLng(Val(drRow("SupplierID").ToString))
                        If Has("ClaimAmount") Then .ClaimAmount = CDec(Val(drRow("ClaimAmount").ToString))
                        ' Cast without a range check, so a stored number outside
                        ' enumMaximumValueType becomes an unnamed enum value.
                        If Has("MaximumQtyTypeEnum") Then .MaximumQtyTypeEnum = CType(CInt(Val(drRow("MaximumQtyTypeEnum").ToString)), enumMaximumValueType)
                        If Has("MaximumQty") Then .MaximumQty = CDec(Val(drRow("MaximumQty").ToString))
                        If Has("Comments") Then .Comments = drRow("Comments").ToString
                    End With
                ' A failed query is reported with the connector's stored exception, and the
                ' default entity is returned.
                Case TrueFalseErrorType.ErrorEncountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' The first effective date that sWhere ("WHERE ... [ORDER BY ...]") selects.
    ''' </summary>
    Public Shared Function GetPricingEffectiveDate(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As cls_PricingEffectiveDate
        ' Only row 0 is read, so with several matches the ORDER BY in sWhere decides which one
        ' comes back.
        Return Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(GetSQL_PricingEffectiveDate(typConnection, sWhere)), typConnection, 0)
    End Function

    ''' <summary>
    ''' The active effective date in force on the search date for the search's pricing code and
    ''' its 12 table values (the latest that started on or before that date).
    ''' </summary>
    Public Shared Function GetPricingEffectiveDate(ByVal typPricingSearch As cls_PricingSearch, ByVal typConnection As IConnectionVars) As cls_PricingEffectiveDate
        Dim typReturn As New cls_PricingEffectiveDate
        Try
            ' Every one of the 12 tables is set to SearchAlways, so each PricingTableID_n of the
            ' header must equal the search's value exactly, a 0 included.
            Dim aSettings(11) As EnumSearchSettings
            For i As Integer = 0 To 11
                aSettings(i) = EnumSearchSettings.SearchAlways
            Next
            ' _PED_.* brings all columns for Populate_PricingEffectiveDate; the ORDER BY puts the
            ' latest EffectiveDate first and, between equal dates, the highest ID, so row 0 is the
            ' one in force. No match gives ID 0.
            Dim sSQL As String = " SELECT _PED_.* FROM [PricingHeader] _PH_ INNER JOIN [PricingEffectiveDate] _PED_ ON _PED_.PricingHeaderID = _PH_.ID " &
                                 GetPricingEffectiveDateConditions(typConnection, typPricingSearch, aSettings) &
                                 " ORDER BY _PED_.EffectiveDate DESC, _PED_.ID DESC "
            typReturn = Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' The WHERE clause over PricingHeader _PH_ and PricingEffectiveDate _PED_ for a search: the
    ''' pricing code, each table i (1 to 12) as aSettings(i - 1) says, and (unless the search has no
    ''' date) the effective dates in force on the search date; active ones only unless
    ''' bIncludeInactive. Without bStartWithWhere it starts with AND.
    ''' </summary>
    Public Shared Function GetPricingEffectiveDateConditions(ByVal typConnection As IConnectionVars, ByVal typPricingSearch As cls_PricingSearch, ByVal aSettings() As EnumSearchSettings,
                                                             Optional ByVal bIncludeInactive As Boolean = False, Optional ByVal bStartWithWhere As Boolean = True) As String
        ' On an exception the text appended so far is returned after the error is reported, so a
        ' caller can get a partial clause.
        Dim sbSQL As New System.Text.StringBuilder
        Try
            With typPricingSearch
                ' The pricing code test always comes first, so the result is never empty; with
                ' bStartWithWhere False it continues a WHERE the caller already wrote.
                sbSQL.Append(If(bStartWithWhere, " WHERE ", " AND ") & " _PH_.PricingCodeID = " & .PricingCodeID & " ")
                Dim aValues() As Long = { .PricingTableID_1, .PricingTableID_2, .PricingTableID_3, .PricingTableID_4, .PricingTableID_5, .PricingTableID_6,
                                          .PricingTableID_7, .PricingTableID_8, .PricingTableID_9, .PricingTableID_10, .PricingTableID_11, .PricingTableID_12}
                For i As Integer = 1 To 12
                    ' The settings come as LANTAVIA.Enums.EnumSearchSettings values (the pricing code
                    ' variables hold those); any other value puts no condition on the table.
                    Dim eSetting As LANTAVIA.Enums.EnumSearchSettings = LANTAVIA.Enums.EnumSearchSettings.OmitFromSearch
                    ' A missing or shorter aSettings leaves the remaining tables at
                    ' OmitFromSearch, e.g. a 3-element array puts conditions only on tables 1 to
                    ' 3; the CInt cast carries this class's enum values across to the LANTAVIA
                    ' enum they mirror.
                    If aSettings IsNot Nothing AndAlso aSettings.Length >= i Then eSetting = CType(CInt(aSettings(i - 1)), LANTAVIA.Enums.EnumSearchSettings)
                    Dim lValue As Long = aValues(i - 1)
                    Dim sField As String = " AND _PH_.PricingTableID_" & i
                    Select Case eSetting
                        ' A 0 value adds nothing, so headers with any entry in that table still
                        ' match; e.g. value 0 gives no test, value 42 gives PricingTableID_i = 42.
                        Case LANTAVIA.Enums.EnumSearchSettings.SearchOnlyWhenNonZero, LANTAVIA.Enums.EnumSearchSettings.SearchByIDOne
                            If lValue <> 0 Then sbSQL.Append(sField & " = " & lValue & " ")
                        ' Matches the exact entry or a header's general 0; with lValue 0 this
                        ' becomes IN (0, 0), so only general headers qualify.
                        Case LANTAVIA.Enums.EnumSearchSettings.SearchAlsoForZero, LANTAVIA.Enums.EnumSearchSettings.AllowNonSpecific,
                             LANTAVIA.Enums.EnumSearchSettings.SearchSetting_SearchForNotTypedOrDefault
                            sbSQL.Append(sField & " IN (" & lValue & ", 0) ")
                        ' Exact match even for 0, so a zero value finds only headers that leave
                        ' that table empty.
                        Case LANTAVIA.Enums.EnumSearchSettings.SearchAlways, LANTAVIA.Enums.EnumSearchSettings.MUST_FIND,
                             LANTAVIA.Enums.EnumSearchSettings.TransmittedFromDocument, LANTAVIA.Enums.EnumSearchSettings.SearchSetting_SearchForAllTypes
                            sbSQL.Append(sField & " = " & lValue & " ")
                        Case LANTAVIA.Enums.EnumSearchSettings.SearchMultipleValuesAlways
                            ' The list is keyed by table number 1 to 12, not by array index; e.g.
                            ' entries 5 and 7 for table 2 give PricingTableID_2 IN (5, 7), while
                            ' an empty or absent list falls back to the single value.
                            If .MultiplePricingValues IsNot Nothing AndAlso .MultiplePricingValues.ContainsKey(i) AndAlso .MultiplePricingValues(i).Count > 0 Then
                                sbSQL.Append(sField & " IN (" & String.Join(", ", .MultiplePricingValues(i)) & ") ")
                            Else
                                sbSQL.Append(sField & " = " & lValue & " ")
                            End If
                        ' MustExist and CannotExist ignore the search's value and test only
                        ' whether the header fills the table.
                        Case LANTAVIA.Enums.EnumSearchSettings.MustExist
                            sbSQL.Append(sField & " <> 0 ")
                        Case LANTAVIA.Enums.EnumSearchSettings.CannotExist
                            sbSQL.Append(sField & " = 0 ")
                    End Select
                Next
                ' Date.MinValue means the search has no date: no date test is added and every
                ' effective date of the matching headers qualifies.
                If .SearchDate <> Date.MinValue Then
                    Dim sDate As String = typConnection.dbcConnector.Date2SQL(.SearchDate)
                    ' EndDate is exclusive: a date ending on the search date no longer applies,
                    ' and a NULL EndDate never ends.
                    sbSQL.Append(" AND _PED_.EffectiveDate <= " & sDate & " AND (_PED_.EndDate IS NULL OR _PED_.EndDate > " & sDate & ") ")
                End If
                ' The Active test is on the effective date row; the header's own state is not
                ' checked.
                If Not bIncludeInactive Then sbSQL.Append(" AND _PED_.Active = " & CInt(YesNoType.Yes) & " ")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' The UPDATE of an effective date's own row.
    ''' </summary>
    Public Shared Function GetSQL_Update_PricingEffectiveDate(ByVal typPED As cls_PricingEffectiveDate, ByVal typConnection As IConnectionVars) As String
        ' Numbers are written with the invariant culture so a decimal comma in the user's culture
        ' cannot reach the SQL, e.g. 1.5, never 1,5.
        Dim ciInvariant As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        With typPED
            ' CreatedByID and DateCreated are left as stored; UpdatedByID is the handler's user
            ' and DateUpdated the server clock. The trailing vbNewLine lets further statements
            ' follow in the same batch.
            Return " UPDATE [PricingEffectiveDate] SET " &
                   "  [EffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate) &
                   ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate) &
                   ", [ReviewDate] = " & typConnection.dbcConnector.Date2SQL(.ReviewDate) &
                   ", [FixedValue] = " & .FixedValue.ToString(ciInvariant) &
                   ", [MinimumValue] = " & .MinimumValue.ToString(ciInvariant) &
                   ", [Active] = " & CInt(.Active) &
                   ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) &
                   ", [UpdatedByID] = " & typConnection.chlHandler.UserID &
                   ", [DateUpdated] = GETDATE() " &
                   ", [SupplierID] = " & .SupplierID &
                   ", [ClaimAmount] = " & .ClaimAmount.ToString(ciInvariant) &
                   ", [MaximumQtyTypeEnum] = " & CInt(.MaximumQtyTypeEnum) &
                   ", [MaximumQty] = " & .MaximumQty.ToString(ciInvariant) &
                   ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments) &
                   " WHERE [ID] = " & .ID & vbNewLine
        End With
    End Function

    ''' <summary>
    ''' The SQL that saves an effective date and its quantity breaks: an UPDATE (breaks replaced)
    ''' when it has an ID, else an INSERT under its header (_SQL_ReferenceID, the SQL variable that
    ''' holds a header inserted in the same batch, else PricingHeaderID).
    ''' </summary>
    Public Shared Function SavePricingEffectiveDate(ByVal typPED As cls_PricingEffectiveDate, ByVal typConnection As IConnectionVars) As String
        ' Only builds the batch; the caller executes it. On an exception the text built so far is
        ' returned after the report.
        Dim sbSQL As New System.Text.StringBuilder
        Try
            Dim ciInvariant As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            Dim sPEDID As String
            With typPED
                ' An ID above 0 is an existing row; 0 or below is treated as new.
                If .ID > 0 Then
                    sbSQL.Append(GetSQL_Update_PricingEffectiveDate(typPED, typConnection))
                    ' Every stored break is deleted and those in QuantityBreak re-inserted below,
                    ' so removed breaks vanish; with QuantityBreak Nothing the date is left with
                    ' none.
                    sbSQL.AppendLine(" DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & .ID)
                    sPEDID = .ID.ToString
                Else
                    ' A real header ID wins; _SQL_ReferenceID is used only when PricingHeaderID is
                    ' 0 or below and the reference is set, and that variable must be declared
                    ' earlier in the same batch. With neither, 0 is written.
                    Dim sHeaderID As String = If(.PricingHeaderID > 0 OrElse String.IsNullOrEmpty(._SQL_ReferenceID), .PricingHeaderID.ToString, ._SQL_ReferenceID)
                    ' Interlocked.Increment gives each insert in the process its own name (_1,
                    ' then _2, ...), so several new dates in one batch never DECLARE the same
                    ' variable.
                    sPEDID = "@PricingEffectiveDateID_" & System.Threading.Interlocked.Increment(_iSQLVariable)
                    sbSQL.AppendLine(" DECLARE " & sPEDID & " AS Bigint ")
                    sbSQL.AppendLine(" INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [EndDate], [ReviewDate], [FixedValue], [MinimumValue], [Active], [Notes], " &
                                     " [CreatedByID], [DateCreated], [UpdatedByID], [DateUpdated], [SupplierID], [ClaimAmount], [MaximumQtyTypeEnum], [MaximumQty], [Comments]) VALUES (" &
                                     sHeaderID & ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDate) & ", " & typConnection.dbcConnector.Date2SQL(.EndDate) & ", " & typConnection.dbcConnector.Date2SQL(.ReviewDate) & ", " &
                                     .FixedValue.ToString(ciInvariant) & ", " & .MinimumValue.ToString(ciInvariant) & ", " & CInt(.Active) & ", " & typConnection.dbcConnector.Str2SQL(.Notes) & ", " &
                                     typConnection.chlHandler.UserID & ", GETDATE(), " & typConnection.chlHandler.UserID & ", GETDATE(), " & .SupplierID & ", " &
                                     .ClaimAmount.ToString(ciInvariant) & ", " & CInt(.MaximumQtyTypeEnum) & ", " & .MaximumQty.ToString(ciInvariant) & ", " & typConnection.dbcConnector.Str2SQL(.Comments) & ") ")
                    ' Captured right after the INSERT, since @@IDENTITY holds the last identity
                    ' generated; the break inserts below then refer to the variable.
                    sbSQL.AppendLine(" SET " & sPEDID & " = @@IDENTITY ")
                End If
                ' Breaks go in in the SortedList's key order (QtyFrom), each tied to the numeric
                ' ID or the SQL variable in sPEDID.
                If .QuantityBreak IsNot Nothing Then
                    For Each typBreak As cls_PricingQuantityBreak In .QuantityBreak.Values
                        sbSQL.Append(clsPricingQuantityBreak.GetSQL_Insert_PricingQuantityBreak(typBreak, sPEDID, typConnection))
                    Next
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL.ToString
    End Function

End Class
