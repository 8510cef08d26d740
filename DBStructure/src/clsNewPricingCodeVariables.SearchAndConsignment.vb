' Partial class code that turns a transport consignment into a pricing search, runs it against the
' effective dates of one loaded pricing code, and reads back the matched row. LoadPricingCode
' fills CodeTablesList, one entry per table slot the code uses. AssignPricingTableValues then
' writes the consignment's IDs into _dicAllTableValues, keyed by table type. ResetPricingSearch
' and AssignToPricingSearch copy those values into the search's slot fields before
' SearchPricingValues scores the returned rows. _drMatchedRow and LastPricingSearch keep the
' outcome for GetMatchedTableID and GetFeedBackEnum, so those calls only make sense after a
' search.
Imports CentralHandlerLibrary

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Logging
Imports LANTAVIAGeneral
Imports System.Drawing

Imports System.Text.RegularExpressions

Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables


#Region " Module Variables "

#End Region

#Region "Connection Variable"
#End Region


#Region " Private Functions "

    ''' <summary>
    ''' Builds a header from row lRow of the first table; an empty or failed dataset returns a
    ''' header with default values.
    ''' </summary>
    Private Function Populate_PricingHeader(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_PricingHeader
        Dim typRetPricingHeader As New cls_PricingHeader
        Dim typTrueFalseError As TrueFalseErrorType
        ' A DBNull in any column other than LastUpdated makes its CType raise; the Catch reports
        ' it, and the header is returned holding only the fields set before that column.
        Try
            ' Check if SP return 0 values
            typTrueFalseError = _typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
            If typTrueFalseError = TrueFalseErrorType.Err Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf typTrueFalseError = TrueFalseErrorType.False Then
                ' Index 0 reads the first row; an lRow beyond the row count raises and goes to the
                ' handler.
                With dtsDataset.Tables(0).Rows(lRow)
                    typRetPricingHeader.ID = CType(.Item("ID"), Long)
                    typRetPricingHeader.PricingCodeID = CType(.Item("PricingCodeID"), Long)
                    typRetPricingHeader.PricingTableTypeID_1 = CType(.Item("PricingTableTypeID_1"), Long)
                    typRetPricingHeader.PricingTableID_1 = CType(.Item("PricingTableID_1"), Long)
                    typRetPricingHeader.PricingTableTypeID_2 = CType(.Item("PricingTableTypeID_2"), Long)
                    typRetPricingHeader.PricingTableID_2 = CType(.Item("PricingTableID_2"), Long)
                    typRetPricingHeader.PricingTableTypeID_3 = CType(.Item("PricingTableTypeID_3"), Long)
                    typRetPricingHeader.PricingTableID_3 = CType(.Item("PricingTableID_3"), Long)
                    typRetPricingHeader.PricingTableTypeID_4 = CType(.Item("PricingTableTypeID_4"), Long)
                    typRetPricingHeader.PricingTableID_4 = CType(.Item("PricingTableID_4"), Long)
                    typRetPricingHeader.PricingTableTypeID_5 = CType(.Item("PricingTableTypeID_5"), Long)
                    typRetPricingHeader.PricingTableID_5 = CType(.Item("PricingTableID_5"), Long)
                    typRetPricingHeader.PricingTableTypeID_6 = CType(.Item("PricingTableTypeID_6"), Long)
                    typRetPricingHeader.PricingTableID_6 = CType(.Item("PricingTableID_6"), Long)
                    typRetPricingHeader.PricingTableTypeID_7 = CType(.Item("PricingTableTypeID_7"), Long)
                    typRetPricingHeader.PricingTableID_7 = CType(.Item("PricingTableID_7"), Long)
                    typRetPricingHeader.PricingTableTypeID_8 = CType(.Item("PricingTableTypeID_8"), Long)
                    typRetPricingHeader.PricingTableID_8 = CType(.Item("PricingTableID_8"), Long)
                    typRetPricingHeader.PricingTableTypeID_9 = CType(.Item("PricingTableTypeID_9"), Long)
                    typRetPricingHeader.PricingTableID_9 = CType(.Item("PricingTableID_9"), Long)
                    typRetPricingHeader.PricingTableTypeID_10 = CType(.Item("PricingTableTypeID_10"), Long)
                    typRetPricingHeader.PricingTableID_10 = CType(.Item("PricingTableID_10"), Long)
                    typRetPricingHeader.PricingTableTypeID_11 = CType(.Item("PricingTableTypeID_11"), Long)
                    typRetPricingHeader.PricingTableID_11 = CType(.Item("PricingTableID_11"), Long)
                    typRetPricingHeader.PricingTableTypeID_12 = CType(.Item("PricingTableTypeID_12"), Long)
                    typRetPricingHeader.PricingTableID_12 = CType(.Item("PricingTableID_12"), Long)
                    ' LastUpdated is the only column checked for DBNull, so a null here leaves the
                    ' property at its default.
                    If Not IsDBNull(.Item("LastUpdated")) Then typRetPricingHeader.LastUpdated = CType(.Item("LastUpdated"), Date)
                    typRetPricingHeader.PricingTypeID = CType(.Item("PricingTypeID"), Long)
                    ' Val of the text turns a blank or non-numeric value into 0 instead of
                    ' raising.
                    typRetPricingHeader._PricingCodeEnum = CInt(Val(.Item("PricingCodeEnum").ToString))
                    ' Any value above 0 counts as true; for example "1" gives True, while "0" or a
                    ' blank gives False.
                    typRetPricingHeader._CanBeExtraCharge = Val(.Item("PossibleExtraCharge").ToString) > 0
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRetPricingHeader
    End Function

    ''' <summary>
    ''' Prepares a fresh search: it pushes the current table values into the code's tables, clears
    ''' the parent-match flags left by an earlier search, then fills the search's header fields and
    ''' slots.
    ''' </summary>
    Private Sub ResetPricingSearch(ByRef typPricingSearch As cls_PricingSearch, ByVal SearchDate As Date)
        Try
            ' Reset all the Pricing Code Variables
            For Each typTableValue As cls_PricingTable In CodeTablesList
                ' Only table types that already have an entry in _dicAllTableValues are
                ' overwritten; any other table keeps the TableID it held before.
                If _dicAllTableValues.Keys.Contains(typTableValue.TableTypeEnum) Then
                    typTableValue.TableID = _dicAllTableValues(typTableValue.TableTypeEnum)
                End If
            Next
            ' These flags belong to the parent values stored by AssignParentTableValue, and
            ' clearing them stops a new search from seeing match results from the last one.
            For Each typTableValue As cls_TableParentInfo In _dicAllParentTableValues.Values
                typTableValue.MatchedUsingChildExact = False
                typTableValue.MatchedUsingParentExact = False
                typTableValue.SearchAttempted = False
            Next
            With typPricingSearch
                .SearchDate = SearchDate
                ' FlagField1 of the PRICING_CODE parameter decides whether the search uses
                ' quantity bands.
                .IsQuantityBreak = prmPricingCode.FlagField1
                .PricingCodeID = prmPricingCode.ID
                ' The slot fields are filled last, after the date and code ID, from the TableIDs
                ' just refreshed above.
                AssignToPricingSearch(typPricingSearch, 0)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the value the search uses for one table type of the code.
    ''' </summary>
    Public Sub SetPricingTableID(ByVal eTableType As enumPricingTableType, ByVal lTableID As Long)
        Try
            ' The Dictionary indexer adds the key if it is missing and replaces the value if it is
            ' present, so calling this twice for one type keeps only the last value.
            _dicAllTableValues(eTableType) = lTableID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the values set for the code's tables into the search's PricingTableID_n fields (n being
    ''' the table's line on the code): every table with None, else only the tables of eTableType.
    ''' </summary>
    Public Sub AssignToPricingSearch(ByRef typPricingSearch As cls_PricingSearch, Optional ByVal eTableType As enumPricingTableType = enumPricingTableType.None)
        Try
            ' Tables are visited in CodeTablesList order, which is slot order as LoadPricingCode
            ' builds it.
            For Each typTable As cls_PricingTable In CodeTablesList
                If eTableType = enumPricingTableType.None OrElse typTable.TableTypeEnum = eTableType Then
                    ' When no value is set for the type, the table's existing TableID is still
                    ' written into the slot rather than 0.
                    If _dicAllTableValues.ContainsKey(typTable.TableTypeEnum) Then typTable.TableID = _dicAllTableValues(typTable.TableTypeEnum)
                    ' The slot number is the table's line on the code; for example a table loaded
                    ' from slot 10 writes PricingTableID_10.
                    typPricingSearch.SetPricingTable(typTable.PricingTableLineNumber, typTable.TableID)
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' As above, for a search of this code on dteSearchDate.
    ''' </summary>
    Public Sub AssignToPricingSearch(ByRef typPricingSearch As cls_PricingSearch, ByVal dteSearchDate As Date, Optional ByVal eTableType As enumPricingTableType = enumPricingTableType.None)
        ' This overload stamps the date and this code's ID on the search, then delegates the slot
        ' copy to the other overload.
        Try
            typPricingSearch.SearchDate = dteSearchDate
            typPricingSearch.PricingCodeID = prmPricingCode.ID
            AssignToPricingSearch(typPricingSearch, eTableType)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads pricing code lPricingCodeID (a PRICING_CODE parameter): its internal pricing code
    ''' (NumField10), its main pricing type (TextField3) and its tables. Slots 1 to 9 of the code
    ''' name their PRICING_TABLE parameter in NumField1 to NumField9, slots 10 to 12 in NumField11 to
    ''' NumField13; a table's PRICING_TABLE_TYPE_ENUM parameter (its NumField1) gives the table type,
    ''' its PRICING_CODE_TABLE_FEATURES row whether the table may be left blank.
    ''' </summary>
    Private Sub LoadPricingCode(ByVal lPricingCodeID As Long)
        ' Any failure along the way goes to the handler, which can leave CodeTablesList holding
        ' only the tables loaded before the failure.
        Try
            prmPricingCode = _typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID)
            ' The INTERNAL_PRICING_CODE parameter named by NumField10 supplies the enum value in
            ' its NumField1.
            _eInternalPricingEnum = CType(clsParamVar.GetEnum(_typConnection, "INTERNAL_PRICING_CODE", CLng(prmPricingCode.NumField10), ReturnTypes.NumField1, False), enumInternalPricingCode)
            ' TextField3 holds the type as text; Val turns a blank into 0.
            _eMainPricingType = CType(CInt(Val(prmPricingCode.TextField3)), enumPricingType)
            ' The list is cleared so that loading a second code replaces the first code's tables
            ' instead of adding to them.
            CodeTablesList.Clear()
            With prmPricingCode
                ' NumField10 is left out because it holds the internal pricing code, so array
                ' index 9 (slot 10) takes NumField11.
                Dim aTableIDs() As Double = { .NumField1, .NumField2, .NumField3, .NumField4, .NumField5, .NumField6, .NumField7, .NumField8, .NumField9, .NumField11, .NumField12, .NumField13}
                For iLine As Integer = 1 To 12
                    ' The index is iLine - 1; for example slot 12 reads aTableIDs(11), which is
                    ' NumField13. CLng rounds the Double.
                    Dim lTableParamID As Long = CLng(aTableIDs(iLine - 1))
                    ' A slot with 0 or a negative value is empty and is skipped, so table line
                    ' numbers can have gaps.
                    If lTableParamID > 0 Then
                        Dim typTable As New cls_PricingTable
                        typTable.PricingTableLineNumber = iLine
                        typTable.TableTypeID = lTableParamID
                        typTable.TableParamClass = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", lTableParamID)
                        ' The table's type comes in two steps: NumField1 of the PRICING_TABLE row
                        ' names a PRICING_TABLE_TYPE_ENUM row, and that row's NumField1 is the
                        ' enum value.
                        typTable.TableEnumParamClass = _typConnection.prmParameters.GetParamClass("PRICING_TABLE_TYPE_ENUM", CLng(typTable.TableParamClass.NumField1))
                        typTable.TableTypeEnum = CType(CInt(typTable.TableEnumParamClass.NumField1), enumPricingTableType)
                        ' The AllowBlanks flag is kept per code and table, so one table can differ
                        ' between codes.
                        typTable.AllowBlanks = clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, lPricingCodeID, lTableParamID, clsPricingCode.enumPricingTableFeature.AllowBlanks)
                        CodeTablesList.Add(typTable)
                    End If
                Next
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The row of FullMatchingEffDates that the last search of this code took its values from.
    ''' </summary>
    Private _drMatchedRow As DataRow = Nothing

    ''' <summary>
    ''' Searches this code's effective dates for typPricingSearch (its table values, date and
    ''' quantity) under the code's table search settings. Of the matching rows the most specific
    ''' (most tables with a value), then the latest, is taken; with quantity breaks only the band
    ''' holding the search quantity. Its values go into the search, which becomes LastPricingSearch.
    ''' When nothing is found and bAllowReciprocal, the reciprocal search (the from/to pairs
    ''' swapped) is tried. True when found.
    ''' </summary>
    Public Function SearchPricingValues(ByRef typPricingSearch As cls_PricingSearch, Optional ByVal bAllowReciprocal As Boolean = True, Optional ByVal bIsReciprocalSearch As Boolean = False,
                                        Optional ByVal bIncludeCalcMethod As Boolean = False) As TrueFalseErrorType
        ' The result stays False when the dataset has rows but none passes the quantity filter.
        Dim eResult As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            ' Cleared first so that GetMatchedTableID cannot read a row from an earlier search
            ' when this one finds nothing.
            _drMatchedRow = Nothing
            typPricingSearch.PricingCodeID = prmPricingCode.ID
            ' The search's table values and search settings shape this SQL; the flags ask for
            ' prices, table codes and hidden fields, without sorting.
            Dim sSQL As String = GetSQL_PricingCode(typPricingSearch, eGridContents.General_Price Or eGridContents.TableCodes Or eGridContents.HiddenFields Or eGridContents.NoSort)
            ' An empty SQL returns Error right away, so LastPricingSearch is not updated and no
            ' reciprocal search runs.
            If sSQL = "" Then Return TrueFalseErrorType.Error
            _dtsMatchingEffDates = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' Error means the query failed. False means rows came back. A True, meaning an empty
            ' result, falls through with eResult still False.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsMatchingEffDates)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                Case TrueFalseErrorType.False
                    ' Starting below 0 means the first row that passes the filter is always taken,
                    ' even when it has no table values.
                    Dim iBestScore As Integer = -1
                    Dim dteBest As Date = Date.MinValue
                    For Each drRow As DataRow In _dtsMatchingEffDates.Tables(0).Rows
                        ' The band test only runs when the code uses quantity breaks and the
                        ' result has a QtyFrom column; rows with a null QtyFrom are left out.
                        If IsQuantityBreak AndAlso drRow.Table.Columns.Contains("QtyFrom") Then
                            If IsDBNull(drRow("QtyFrom")) Then Continue For
                            ' QtyFrom is inclusive and QtyTo exclusive. With bands 0–10 and 10–50,
                            ' a quantity of 10 falls only in the second band and 9.5 only in the
                            ' first.
                            If Not (Val(drRow("QtyFrom").ToString) <= typPricingSearch.SearchQuantity AndAlso typPricingSearch.SearchQuantity < Val(drRow("QtyTo").ToString)) Then Continue For
                        End If
                        Dim iScore As Integer = 0
                        ' The score counts the slots with a non-zero value, so a row that names
                        ' more tables is more specific; for example a row with a debtor and a zone
                        ' scores 2, and a zone-only row scores 1.
                        For iLine As Integer = 1 To 12
                            If drRow.Table.Columns.Contains("PricingTableID_" & iLine) AndAlso Val(drRow("PricingTableID_" & iLine).ToString) <> 0 Then iScore += 1
                        Next
                        ' A null EffectiveDate counts as Date.MinValue, so that row loses any tie
                        ' with a dated row.
                        Dim dteEffective As Date = If(IsDBNull(drRow("EffectiveDate")), Date.MinValue, CDate(drRow("EffectiveDate")))
                        ' A higher score always wins. On equal scores the later effective date
                        ' wins, and a later row with the same score and date does not replace the
                        ' first.
                        If iScore > iBestScore OrElse (iScore = iBestScore AndAlso dteEffective > dteBest) Then
                            _drMatchedRow = drRow
                            iBestScore = iScore
                            dteBest = dteEffective
                        End If
                    Next
                    If _drMatchedRow IsNot Nothing Then
                        With typPricingSearch
                            ' Val with CLng gives 0 when the column is blank.
                            .PricingEffectiveID = CLng(Val(_drMatchedRow("PricingEffectiveDateID").ToString))
                            ' When the FixedValue column is missing, the search keeps whatever
                            ' FixedValue it already held.
                            If _drMatchedRow.Table.Columns.Contains("FixedValue") Then .FixedValue = Val(_drMatchedRow("FixedValue").ToString)
                            ' Without a ValuePerUnit column, the variable value copies FixedValue,
                            ' so both end up the same.
                            .VariableValue = If(_drMatchedRow.Table.Columns.Contains("ValuePerUnit"), Val(_drMatchedRow("ValuePerUnit").ToString), .FixedValue)
                            If _drMatchedRow.Table.Columns.Contains("MinimumValue") Then .MinimumValue = Val(_drMatchedRow("MinimumValue").ToString)
                            If _drMatchedRow.Table.Columns.Contains("MaximumQty") Then .MaximumQty = Val(_drMatchedRow("MaximumQty").ToString)
                            ' MaximumQtyTypeEnum is read without a column check, so the query has
                            ' to return this column.
                            .MaximumQtyTypeEnum = CType(CInt(Val(_drMatchedRow("MaximumQtyTypeEnum").ToString)), enumMaximumValueType)
                            If _drMatchedRow.Table.Columns.Contains("QtyFrom") Then
                                .QtyFrom = Val(_drMatchedRow("QtyFrom").ToString)
                                .QtyTo = Val(_drMatchedRow("QtyTo").ToString)
                                ' The band's full break table is loaded by the effective-date ID
                                ' just set on the search.
                                .QtyBreaks = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(.PricingEffectiveID, _typConnection)
                            End If
                        End With
                        eResult = TrueFalseErrorType.True
                    End If
            End Select
            ' Set whether or not a row matched, so callers of GetMatchedTableID and
            ' GetFeedBackEnum read this search next.
            LastPricingSearch = typPricingSearch
            ' _bInRecursiveSearch and bIsReciprocalSearch stop the reciprocal search from starting
            ' another reciprocal search in turn.
            If eResult <> TrueFalseErrorType.True AndAlso bAllowReciprocal AndAlso Not _bInRecursiveSearch AndAlso Not bIsReciprocalSearch Then
                Dim eReciprocal As TrueFalseErrorType = ReciprocalSearch(typPricingSearch, bIncludeCalcMethod)
                ' A reciprocal result other than True leaves the original False in place.
                If eReciprocal = TrueFalseErrorType.True Then eResult = eReciprocal
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception in the search reports through the handler and returns Error.
            eResult = TrueFalseErrorType.Error
        End Try
        Return eResult
    End Function

    ''' <summary>
    ''' The value of table eTableType in the header the last search matched (its own value in
    ''' typPricingSearch when the search matched nothing). True when the code holds the table and
    ''' the value is not 0.
    ''' </summary>
    Public Function GetMatchedTableID(ByVal eTableType As enumPricingTableType, ByVal typPricingSearch As cls_PricingSearch, ByRef lMatchedID As Long) As Boolean
        ' Cleared first, so a False result always leaves 0 in lMatchedID.
        lMatchedID = 0
        Try
            ' Only the first table of that type on the code is used.
            Dim typTable As cls_PricingTable = CodeTablesList.FirstOrDefault(Function(x) x.TableTypeEnum = eTableType)
            If typTable Is Nothing Then Return False
            Dim sColumn As String = "PricingTableID_" & typTable.PricingTableLineNumber
            If _drMatchedRow IsNot Nothing AndAlso _drMatchedRow.Table.Columns.Contains(sColumn) Then
                lMatchedID = CLng(Val(_drMatchedRow(sColumn).ToString))
            ElseIf typPricingSearch IsNot Nothing Then
                ' CallByName reads the search property of the same name by late binding, giving
                ' the value the search was made with.
                lMatchedID = CLng(CallByName(typPricingSearch, sColumn, CallType.Get))
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' A table found with a value of 0 also returns False.
        Return lMatchedID <> 0
    End Function

    ''' <summary>
    ''' The enumeration value (NumField1 of its parameter row) of the value the last search matched
    ''' for table eTableType, a parameter table such as the calculation method; 0 when none.
    ''' </summary>
    Public Function GetFeedBackEnum(ByVal eTableType As enumPricingTableType) As Integer
        Try
            Dim lMatchedID As Long
            ' Reads from LastPricingSearch, so this is only meaningful after SearchPricingValues
            ' has run for this code.
            If Not GetMatchedTableID(eTableType, LastPricingSearch, lMatchedID) Then Return 0
            ' First cannot fail here, because GetMatchedTableID has just returned True only when
            ' the code holds this table.
            Dim typTable As cls_PricingTable = CodeTablesList.First(Function(x) x.TableTypeEnum = eTableType)
            ' TextField2 of the table's PRICING_TABLE parameter names the parameter type whose
            ' rows the table's values are IDs of.
            Dim sParam As String = typTable.TableParamClass.TextField2
            If sParam = "" Then Return 0
            Return CInt(_typConnection.prmParameters.GetParamClass(sParam, lMatchedID).NumField1)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The code and description of this pricing code, for messages.
    ''' </summary>
    Public Function DescribePricingCode() As String
        ' Trim strips spaces and hyphens from both ends; for example code "AB" with a blank
        ' description gives "AB - " and then "AB". It also strips a hyphen that ends the code
        ' itself.
        Return (prmPricingCode.Code & " - " & prmPricingCode.Description).Trim(" "c, "-"c)
    End Function

    ''' <summary>
    ''' The value set for table eTableType into lTableID; True when the code holds the table.
    ''' </summary>
    Public Function GetPricingTableID(ByVal eTableType As enumPricingTableType, ByRef lTableID As Long) As Boolean
        ' Cleared first, so a table held with no value set returns True with 0.
        lTableID = 0
        Try
            ' Contains is checked first, so a value stored for a type the code does not hold still
            ' returns False.
            If Not Contains(eTableType) Then Return False
            If _dicAllTableValues.ContainsKey(eTableType) Then lTableID = _dicAllTableValues(eTableType)
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The pricing codes of the extra charges this code gives for the search: the headers of this
    ''' code that match the search (its table search settings; the ExtraCharge table must hold a
    ''' charge; the product-specific table, when the code has one, one of lstProductIDs, or 0 too
    ''' with bIncludeNonSpecific) name extra charges, and each active charge links to its pricing
    ''' code (ExtraCharge.PricingCodePID). eReciprocalType, the three flags and lMainCriteriaID
    ''' are the callers' options of the search; this search does not apply them.
    ''' </summary>
    Private Function GetExtraChargePricingHeaders(ByRef typPricingSearch As cls_PricingSearch, ByVal lstProductIDs As List(Of Long), ByVal eReciprocalType As eReciprocalTypes,
                                                  ByVal bOption1 As Boolean, ByVal bOption2 As Boolean, ByVal bOption3 As Boolean, ByVal bIncludeNonSpecific As Boolean,
                                                  ByVal lMainCriteriaID As Long) As List(Of Long)
        ' Each exit returns this list, empty unless the final lookup finds codes.
        Dim lstReturn As New List(Of Long)
        ' ToArray takes a copy, so the Finally block can write the original settings back after
        ' they are changed below.
        Dim aSavedSettings() As EnumSearchSettings = TableSearchSettings.ToArray
        ' A new dictionary over the same entries, so replacing a slot's list below does not change
        ' the saved copy.
        Dim dicSavedValues As New Dictionary(Of Integer, List(Of Long))(typPricingSearch.MultiplePricingValues)
        Try
            Dim typChargeTable As cls_PricingTable = CodeTablesList.FirstOrDefault(Function(x) x.TableTypeEnum = enumPricingTableType.ExtraCharge)
            ' A code with no ExtraCharge table gives no charges.
            If typChargeTable Is Nothing Then Return lstReturn
            ' Setting indexes are zero-based while slot lines start at 1, hence the -1.
            TableSearchSettings(typChargeTable.PricingTableLineNumber - 1) = EnumSearchSettings.MustExist
            Dim typProductTable As cls_PricingTable = CodeTablesList.FirstOrDefault(Function(x) x.TableTypeEnum = enumPricingTableType.PricingTable_ProductSpecific)
            If typProductTable IsNot Nothing AndAlso lstProductIDs IsNot Nothing AndAlso lstProductIDs.Count > 0 Then
                Dim lstValues As New List(Of Long)(lstProductIDs)
                ' For example product IDs {5, 7} with bIncludeNonSpecific become {5, 7, 0}, so
                ' headers with no product also match.
                If bIncludeNonSpecific Then lstValues.Add(0)
                typPricingSearch.MultiplePricingValues(typProductTable.PricingTableLineNumber) = lstValues
                TableSearchSettings(typProductTable.PricingTableLineNumber - 1) = EnumSearchSettings.SearchMultipleValuesAlways
            End If
            typPricingSearch.PricingCodeID = prmPricingCode.ID
            ' Price columns are not requested; only the table codes are needed to find the
            ' charges.
            Dim dtsHeaders As DataSet = _typConnection.dbcConnector.GetDataSet(GetSQL_PricingCode(typPricingSearch, eGridContents.TableCodes Or eGridContents.HiddenFields Or eGridContents.NoSort))
            ' An empty result and a failed query both end here with an empty list.
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsHeaders) <> TrueFalseErrorType.False Then Return lstReturn
            Dim lstChargeIDs As New List(Of Long)
            For Each drRow As DataRow In dtsHeaders.Tables(0).Rows
                Dim lChargeID As Long = CLng(Val(drRow("PricingTableID_" & typChargeTable.PricingTableLineNumber).ToString))
                ' Each charge ID is kept once, however many headers name it.
                If lChargeID > 0 AndAlso Not lstChargeIDs.Contains(lChargeID) Then lstChargeIDs.Add(lChargeID)
            Next
            If lstChargeIDs.Count = 0 Then Return lstReturn
            Dim htParameters As New Hashtable
            For i As Integer = 0 To lstChargeIDs.Count - 1
                ' Parameters are named @ID0, @ID1 and so on. The Hashtable's key order can differ
                ' from the insert order, which an IN list does not mind.
                htParameters.Add("@ID" & i, lstChargeIDs(i))
            Next
            ' Inactive charges and charges with no linked pricing code are left out, and DISTINCT
            ' removes codes shared by several charges.
            Dim dtsCodes As DataSet = _typConnection.dbcConnector.GetDataSet("SELECT DISTINCT [PricingCodePID] FROM [ExtraCharge] WHERE [Active] = 1 AND [PricingCodePID] > 0 AND [ID] IN (" & String.Join(", ", htParameters.Keys.Cast(Of String)) & ")", "Table", htParameters)
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsCodes) = TrueFalseErrorType.False Then
                For Each drRow As DataRow In dtsCodes.Tables(0).Rows
                    lstReturn.Add(CLng(drRow("PricingCodePID")))
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' The Finally runs on every exit, including the early returns, so the changed search
            ' settings and product values never outlive this call.
            aSavedSettings.CopyTo(TableSearchSettings, 0)
            typPricingSearch.MultiplePricingValues = dicSavedValues
        End Try
        Return lstReturn
    End Function

    ''' <summary>
    ''' Records a parent value for a table type next to the type's current value; a value of 0 or
    ''' less changes nothing and returns False.
    ''' </summary>
    Private Function AssignParentTableValue(ByVal eForParent As enumPricingTableType, ByVal lValue As Long) As Boolean
        Dim blnRetVal As Boolean = False
        Try
            ' Exit Function returns blnRetVal, which is still False.
            If lValue <= 0 Then Exit Function

            Dim typTableValue As cls_TableParentInfo
            ' An existing record is reused, so its match flags stay until ResetPricingSearch
            ' clears them.
            If _dicAllParentTableValues.ContainsKey(eForParent) Then
                typTableValue = _dicAllParentTableValues(eForParent)
                ' eForParent must be a key of _dicAllTableValues; otherwise this lookup raises,
                ' the handler reports it, and False is returned.
                typTableValue.ChildValueID = _dicAllTableValues(eForParent)
                typTableValue.ValueID = lValue
            Else
                typTableValue = New cls_TableParentInfo
                typTableValue.ValueID = lValue
                ' The child value is taken before the record is added, so a failed lookup adds no
                ' record.
                typTableValue.ChildValueID = _dicAllTableValues(eForParent)
                _dicAllParentTableValues.Add(eForParent, typTableValue)
            End If

            blnRetVal = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRetVal
    End Function
#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Picks the caption shown for a table: the auto-text description first, then the code caption
    ''' (TextField1), else the description caption (TextField2).
    ''' </summary>
    Public Function GetDominantDisplayCaption(ByVal typTable As cls_PricingTable) As String Implements INewPricingCodeVariables.GetDominantDisplayCaption
        Dim strDominantCaption As String = ""
        Try
            Dim blnOnCodeGrid As Boolean
            Dim blnOnDescriptionGrid As Boolean
            Dim blnOnAutoTextGrid As Boolean
            ' The three flags come back ByRef from DetermineColumnsToDisplay.
            DetermineColumnsToDisplay(typTable, blnOnCodeGrid, blnOnDescriptionGrid, blnOnAutoTextGrid)

            If blnOnAutoTextGrid Then
                ' The auto-text grid wins even when the table also shows on the code grid.
                strDominantCaption = DescribePricingTableEnum(typTable.TableTypeEnum, typTable.TableParamClass.Description)
            ElseIf blnOnCodeGrid Then
                strDominantCaption = typTable.TableEnumParamClass.TextField1
            Else
                strDominantCaption = typTable.TableEnumParamClass.TextField2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strDominantCaption
    End Function

#Region " Feedback Query functions "

    ''' <summary>
    ''' Collects the distinct values of one table's slot column across all result rows, in the order
    ''' they first appear.
    ''' </summary>
    Public Function GetTableValuesFromDataset(ByVal dtsSearchResults As DataSet, ByVal eTableEnum As enumPricingTableType) As Generic.List(Of Long) Implements INewPricingCodeVariables.GetTableValuesFromDataset
        Dim lstRetValue As New Generic.List(Of Long)
        Try
            If dtsSearchResults Is Nothing Then Exit Try
            ' A table type the code does not hold gives an empty list.
            If Not Contains(eTableEnum) Then Exit Try

            Dim typPricingTable As cls_PricingTable = Nothing
            For Each typTable As cls_PricingTable In CodeTablesList
                If typTable.TableTypeEnum = eTableEnum Then
                    typPricingTable = typTable
                    Exit For
                End If
            Next
            If typPricingTable Is Nothing Then Exit Try

            For Each drwRow As DataRow In dtsSearchResults.Tables(0).Rows
                ' CLng on a DBNull raises; the handler reports it and the list built so far is
                ' returned.
                Dim lFeedbackTableID As Long = CLng(drwRow.Item("PricingTableID_" & typPricingTable.PricingTableLineNumber))

                If Not lstRetValue.Contains(lFeedbackTableID) Then
                    lstRetValue.Add(lFeedbackTableID)
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstRetValue
    End Function

    ''' <summary>
    ''' Finds, for a document, every value of eTableValuesToReturn found together with a match on
    ''' eTableMustFind; lstServiceCodes is only assigned when True is returned.
    ''' </summary>
    Public Function GetAllMatchedCriteria(ByVal typDocument As Object, ByVal eTableMustFind As enumPricingTableType, _
                            ByVal eTableValuesToReturn As enumPricingTableType, ByRef lstServiceCodes As List(Of Long)) As Boolean Implements INewPricingCodeVariables.GetAllMatchedCriteria
        Dim blnRetVal As Boolean = False
        Try
            ' Only customer orders, stock orders and WMS pricing details are accepted. Later
            ' members are reached by late binding on Object.
            If Not TypeOf typDocument Is cls_CustomerOrder AndAlso Not TypeOf typDocument Is cls_StockOrder AndAlso Not TypeOf typDocument Is WMS_PricingDetail Then Exit Function
            If typDocument.ChargeTypeID = 0 Then Exit Function
            If typDocument.WarehouseID = 0 Then Exit Function
            ' Both table types must be on the code, or no search is made.
            If Not (Contains(eTableMustFind) And Contains(eTableValuesToReturn)) Then Exit Function

            ' Need to store the previous settings to disable on the tables
            Dim aSearchSetting() As EnumSearchSettings = SetPricingTableSearchSetting(EnumSearchSettings.TransmittedFromDocument)
            ' For the table values need to find on, need to find a match
            SetPricingTableSearchSetting(eTableMustFind, EnumSearchSettings.MUST_FIND)
            ' For the table values to display, need to disable
            SetPricingTableSearchSetting(eTableValuesToReturn, EnumSearchSettings.DISABLED)
            ' These two tables are also disabled, so their values do not narrow the match.
            SetPricingTableSearchSetting(enumPricingTableType.ExternalServiceType, EnumSearchSettings.DISABLED)
            SetPricingTableSearchSetting(enumPricingTableType.CarrierInfoProvider, EnumSearchSettings.DISABLED)

            ' The document's values fill the table values and a new search, which then runs with
            ' the reciprocal search turned off.
            Dim typPricingSearch As cls_PricingSearch = AssignValuesToPricingCode(typDocument)
            If SearchPricingValues(typPricingSearch, False, False, False) = LANTAVIA.Enums.TrueFalseErrorType.True Then
                ' Is True When Found a match
                If FullMatchingEffDates IsNot Nothing Then
                    ' Every matching row counts here, not only the best one, so all values of the
                    ' returned table are collected.
                    lstServiceCodes = GetTableValuesFromDataset(FullMatchingEffDates, eTableValuesToReturn)
                    blnRetVal = True
                End If
            End If
            ' Writes back the settings saved before the changes above.
            SetPricingTableSearchSetting(aSearchSetting)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRetVal
    End Function

#End Region

#Region " Assign Pricing Values "

    ''' <summary>
    ''' Gives the text shown for a table's value on a consignment: the code when the table shows on
    ''' the code or auto-text grid, else the description.
    ''' </summary>
    Private Function GetTableValueCode(ByVal typTable As cls_PricingTable, ByVal typConsignment As cls_TMS_Consignment) As String
        Dim strRetValue As String = ""
        Try
            Dim blnOnCodeGrid As Boolean
            Dim blnOnDescriptionGrid As Boolean
            Dim blnOnAutoTextGrid As Boolean
            DetermineColumnsToDisplay(typTable, blnOnCodeGrid, blnOnDescriptionGrid, blnOnAutoTextGrid)

            With typConsignment
                Select Case typTable.TableTypeEnum
                    Case enumPricingTableType.Debtor
                        ' The auto-text grid and the code grid both show the code.
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = .Customer.DebtorNo
                        Else
                            strRetValue = .Customer.DebtorName
                        End If
                    Case enumPricingTableType.FromDeliveryZone
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            ' The delivery zones return the zone code on either grid.
                            strRetValue = ._FromDeliveryZoneCode
                        Else
                            strRetValue = ._FromDeliveryZoneCode
                        End If
                    Case enumPricingTableType.ToDeliveryZone
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = ._ToDeliveryZoneCode
                        Else
                            strRetValue = ._ToDeliveryZoneCode
                        End If
                    Case enumPricingTableType.TotalCubicRange
                        ' The total cubic is first turned into the TOTAL_CUBIC_RANGE parameter ID
                        ' for the consignment's debtor, then that row's code or description is
                        ' read.
                        Dim lTotalCubicParamID As Long = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typConsignment.GetTotalCubic(-1), typConsignment.DebtorID)
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = clsParamVar.GetValue(_typConnection, "TOTAL_CUBIC_RANGE", ReturnTypes.ID, lTotalCubicParamID, ReturnTypes.Code, False, False)
                        Else
                            strRetValue = clsParamVar.GetValue(_typConnection, "TOTAL_CUBIC_RANGE", ReturnTypes.ID, lTotalCubicParamID, ReturnTypes.Description, False, False)
                        End If
                    Case enumPricingTableType.TotalItemRange
                        ' The item range also takes the charge type into account when picking its
                        ' parameter.
                        Dim lTotalItemsParamID As Long = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typConsignment.GetTotalItems(), typConsignment.DebtorID, typConsignment.ChargeTypeID)
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = clsParamVar.GetValue(_typConnection, "TOTAL_ITEM_RANGE", ReturnTypes.ID, lTotalItemsParamID, ReturnTypes.Code, False, False)
                        Else
                            strRetValue = clsParamVar.GetValue(_typConnection, "TOTAL_ITEM_RANGE", ReturnTypes.ID, lTotalItemsParamID, ReturnTypes.Description, False, False)
                        End If
                    Case enumPricingTableType.FromDepot
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = ._FromDepotCode
                        Else
                            strRetValue = ._FromDepotDesc
                        End If
                    Case enumPricingTableType.ToDepot
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = ._ToDepotCode
                        Else
                            strRetValue = ._ToDepotDesc
                        End If
                    Case enumPricingTableType.TransportMode
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            ' Transport mode and charge zone show their code on either grid.
                            strRetValue = ._TransportModeCode
                        Else
                            strRetValue = ._TransportModeCode
                        End If
                    Case enumPricingTableType.ChargeZone
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = ._ChargeZoneCode
                        Else
                            strRetValue = ._ChargeZoneCode
                        End If
                    Case enumPricingTableType.ChargeType
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            strRetValue = clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ReturnTypes.ID, .ChargeTypeID, ReturnTypes.Code, False, False)
                        Else
                            strRetValue = clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ReturnTypes.ID, .ChargeTypeID, ReturnTypes.Description, False, False)
                        End If
                    Case enumPricingTableType.CarrierService
                        If blnOnAutoTextGrid Or blnOnCodeGrid Then
                            ' The carrier service always gives an empty text.
                            strRetValue = ""
                        Else
                            strRetValue = ""
                        End If
                    ' These types are matched but set nothing, so they return an empty string.
                    Case enumPricingTableType.Service, enumPricingTableType.Product, enumPricingTableType.SenderArea, enumPricingTableType.ReceiverArea, _
                         enumPricingTableType.Commodity, enumPricingTableType.FreightType, enumPricingTableType.PalletType
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strRetValue
    End Function

    ''' <summary>
    ''' Zeroes the weight, quantity, distance and time range values; any other type is left alone.
    ''' </summary>
    Private Sub ResetFeedbackCriteria(ByVal eTableEnum As enumPricingTableType)
        Try
            Select Case eTableEnum
                Case enumPricingTableType.WeightRange
                    _dicAllTableValues(eTableEnum) = 0
                Case enumPricingTableType.QuantityRange
                    _dicAllTableValues(eTableEnum) = 0
                Case enumPricingTableType.DistanceRange
                    _dicAllTableValues(eTableEnum) = 0
                Case enumPricingTableType.TimeRange
                    _dicAllTableValues(eTableEnum) = 0
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites each table type already in _dicAllTableValues with the matching consignment
    ''' value; types that have no key are never added.
    ''' </summary>
    Private Sub AssignPricingTableValues(ByVal typConsignment As cls_TMS_Consignment, Optional ByVal lConLineIndex As Long = 0)
        Try
            ' ToList takes a copy of the keys, because the loop writes into the dictionary while
            ' it runs.
            For Each eTableType As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTableType
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eTableType) = typConsignment.DebtorID
                        ' Besides the debtor itself, the customer's parent is stored as the
                        ' debtor's parent value.
                        AssignParentTableValue(eTableType, typConsignment.Customer.ParentID)
                    Case enumPricingTableType.FromDeliveryZone
                        ' With reciprocal delivery zones the from and to zones swap; for example a
                        ' consignment from zone A to zone B is searched as from B to A.
                        If UsingReciprocalDeliveryZones Then
                            _dicAllTableValues(eTableType) = typConsignment._ToDeliveryZoneID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment._FromDeliveryZoneID
                        End If
                    Case enumPricingTableType.ToDeliveryZone
                        If UsingReciprocalDeliveryZones Then
                            _dicAllTableValues(eTableType) = typConsignment._FromDeliveryZoneID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment._ToDeliveryZoneID
                        End If
                    Case enumPricingTableType.ChargeZone
                        If UsingReciprocalChargeZone Then
                            ' Reciprocal charge zones use the separate ReciprocalChargeZoneID
                            ' instead of the consignment's own zone.
                            _dicAllTableValues(eTableType) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment.ChargeZoneID
                        End If
                    Case enumPricingTableType.Commodity
                        ' An index past the last consignment line gives 0 and no error.
                        If lConLineIndex < typConsignment.ConsignmentLines.Length Then
                            Dim lCommodityID As Long = typConsignment.ConsignmentLines(lConLineIndex).CommodityID
                            If lCommodityID > 0 Then
                                Dim strCommodityCode As String = typConsignment.ConsignmentLines(lConLineIndex)._CommodityCode
                                Dim typChargeDetail As cls_ConsignmentLineCommodityChargeDetail = clsCommodityFunction.GetChargeableCommodity(lCommodityID, strCommodityCode, _typConnection, Nothing)
                                ' A chargeable commodity, when one exists, replaces the line's own
                                ' commodity; otherwise the line's own commodity ID is kept.
                                If typChargeDetail.ChargeableCommodityID > 0 Then
                                    lCommodityID = typChargeDetail.ChargeableCommodityID
                                End If
                            End If
                            _dicAllTableValues(eTableType) = lCommodityID
                        Else
                            _dicAllTableValues(eTableType) = 0
                        End If
                    Case enumPricingTableType.TransportMode
                        _dicAllTableValues(eTableType) = typConsignment.TransportModeID
                    Case enumPricingTableType.SenderArea
                        If UsingReciprocalAreas Then
                            _dicAllTableValues(eTableType) = typConsignment.ReceiverAreaID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment.SenderAreaID
                        End If
                    Case enumPricingTableType.ReceiverArea
                        If UsingReciprocalAreas Then
                            _dicAllTableValues(eTableType) = typConsignment.SenderAreaID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment.ReceiverAreaID
                        End If
                    Case enumPricingTableType.FromDepot
                        If UsingReciprocalDepots Then
                            _dicAllTableValues(eTableType) = typConsignment.DeliveryDepotID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment.PickupDepotID
                        End If
                    Case enumPricingTableType.ToDepot
                        If UsingReciprocalDepots Then
                            _dicAllTableValues(eTableType) = typConsignment.PickupDepotID
                        Else
                            _dicAllTableValues(eTableType) = typConsignment.DeliveryDepotID
                        End If
                    Case enumPricingTableType.TransportContractor
                        ' A contractor already set above 0 is kept, so a value set beforehand
                        ' through SetPricingTableID wins over the consignment's subcontractor.
                        If _dicAllTableValues(eTableType) <= 0 Then
                            _dicAllTableValues(eTableType) = typConsignment.SubcontractorID
                        End If
                    Case enumPricingTableType.Sender
                        _dicAllTableValues(eTableType) = typConsignment.SenderID
                    Case enumPricingTableType.Receiver
                        _dicAllTableValues(eTableType) = typConsignment.ReceiverID
                    Case enumPricingTableType.FreightType
                        _dicAllTableValues(eTableType) = typConsignment.FreightTypeID
                    Case enumPricingTableType.CustomGroup
                        _dicAllTableValues(eTableType) = typConsignment.Customer.CustomGroupID
                    Case enumPricingTableType.TotalCubicRange
                        ' Both range tables store a parameter ID worked out from the consignment
                        ' totals, not the totals themselves.
                        _dicAllTableValues(eTableType) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typConsignment.GetTotalCubic(-1), typConsignment.DebtorID)
                    Case enumPricingTableType.TotalItemRange
                        _dicAllTableValues(eTableType) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typConsignment.GetTotalItems(), typConsignment.DebtorID, typConsignment.ChargeTypeID)
                    Case enumPricingTableType.Priority
                        ' Priority and carrier service are always searched with 0.
                        _dicAllTableValues(eTableType) = 0
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(eTableType) = typConsignment.ChargeTypeID
                    Case enumPricingTableType.CarrierService
                        _dicAllTableValues(eTableType) = 0
                    ' These types are listed with no action, so they keep their current values.
                    Case enumPricingTableType.Service, enumPricingTableType.Product, enumPricingTableType.WeightRange, enumPricingTableType.QuantityRange, _
                         enumPricingTableType.DistanceRange, enumPricingTableType.VehicleType, enumPricingTableType.Driver, enumPricingTableType.Route, _
                         enumPricingTableType.ExternalServiceType, enumPricingTableType.ExtraChargeType, enumPricingTableType.TimeRange, _
                         enumPricingTableType.Container, enumPricingTableType.PackageType, enumPricingTableType.Warehouse, _
                         enumPricingTableType.StorageType, enumPricingTableType.CarrierInfoProvider, enumPricingTableType.PalletType
                End Select
                ' Runs for every key after its case, so the four range types always end at 0.
                ResetFeedbackCriteria(eTableType)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a search for one consignment line: table values first, then the search itself, then
    ''' the delivery area values.
    ''' </summary>
    Public Function AssignValuesToPricingCode(ByVal typConsignment As cls_TMS_Consignment, Optional ByVal lConLineIndex As Long = 0) As cls_PricingSearch
        Dim typRetPricingSearch As New cls_PricingSearch
        Try
            ' The date is taken before any values change, from the consignment's pricing date.
            Dim dteSearchDate As Date = clsTransportPricingCommon.GetConsignmentPricingDate(typConsignment, _typConnection)
            AssignPricingTableValues(typConsignment, lConLineIndex)
            ' Must follow AssignPricingTableValues, because it copies the values just stored into
            ' the code's tables and the search slots.
            ResetPricingSearch(typRetPricingSearch, dteSearchDate)
            AssignDeliveryAreaVariables(typConsignment)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRetPricingSearch
    End Function

    Public Function AssignExtraChargeValuesToPricingCode(ByVal typConsignment As cls_TMS_Consignment, Optional ByVal iChargeLineIndex As Integer = 0) As cls_PricingSearch
        Dim typRetPricingSearch As New cls_PricingSearch
        Try
            AssignPricingTableValues(typConsignment, 0)
            ' Runs after the general values, so a table set by both takes the extra-charge value.
            AssignPricingTableExtraChargeValues(typConsignment, iChargeLineIndex)
            ResetPricingSearch(typRetPricingSearch, typConsignment.Consignment_Date.Date)
            AssignDeliveryAreaVariables(typConsignment)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRetPricingSearch
    End Function

#End Region

#End Region

#Region " Variables to store for generating description of Pricing Code "
#End Region

End Class
