' Builds, for each configured pricing code table, the list of SQL select expressions and grid
' column settings that show that table's ID, code and description, and copies a stock order's
' identifiers into the per-table value dictionary used when searching for a price.
' GetSQL_TableColumns drives the first path: it names the table's SQL aliases from its line number
' and works out an occurrence suffix so repeated tables get distinct column names. It then passes
' names and captions through two small formatting helpers and stores the finished list on the
' table. AssignValuesToPricingCode drives the second path through AssignPricingTableValues, which
' walks every key of _dicAllTableValues and sets the ones it knows from the order or the chosen
' order line, after which a freshly reset pricing search is returned. Errors in every method are
' passed to the connection's Err_Handler instead of being rethrown.
Imports DBConnector.clsDBConnector
Imports DBConnector.clsDBConnector.enumSearchTables
Imports System.Reflection.MethodBase
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports DBStructure.clsCommonFunctions
Imports LANTAVIA.Interfaces

Partial Public Class clsNewPricingCodeVariables : Implements INewPricingCodeVariables

#Region "Declarations"

#End Region

#Region "SQL Methods"

    ''' <summary>
    ''' Replaces typTable.SQLColumns with a new list chosen by the table's type. Most groups get an
    ''' ID column plus optional code and description columns, with each text value read from the
    ''' multi-language alias first and the base alias as fallback. It also writes SQLTableAlias and
    ''' SQLMLTableAlias onto the table, and the column expressions only resolve when the query joins
    ''' the tables under those same alias names.
    ''' </summary>
    Private Sub GetSQL_TableColumns(ByRef typTable As cls_PricingTable)
        'Ascertain which columns to display based on TextFields being completed
        Dim blnDisplayTextColumn1 As Boolean, blnDisplayTextColumn2 As Boolean, blnDisplayExtraTextColumns As Boolean
        ' If anything in this block throws, the catch reports it and SQLColumns keeps whatever it
        ' held before, because the assignment at the end is skipped.
        Try
            'For the passed Pricing Table, assigns a list of SQL columns to the SQLColumns object passed to this procedure
            Dim lstColumnList As New List(Of cls_TableSQLInfo)
            Dim typColumnInfo As New cls_TableSQLInfo
            ' The suffix is empty for a table type that occurs once and for the first of several;
            ' otherwise it is the occurrence number, appended directly after names such as
            ' "_Code", so the second table of a type gets a column name ending in _Code2.
            Dim strOccurenceSuffix As String = GetOccurenceSuffix(typTable)

            ' Aliases are keyed on the line number so two tables of the same type never share an
            ' alias; line number 3 gives _TABLE3_ and _TABLE_ML3_.
            typTable.SQLTableAlias = "_TABLE" & typTable.PricingTableLineNumber.ToString & "_"
            typTable.SQLMLTableAlias = "_TABLE_ML" & typTable.PricingTableLineNumber.ToString & "_"
            ' The description comes from DescribePricingTableEnum using the type and the parameter
            ' description; it feeds the default captions, and with spaces removed it feeds the
            ' column names.
            Dim strTableDesc As String = DescribePricingTableEnum(typTable.TableTypeEnum, typTable.TableParamClass.Description)
            ' Spaces are stripped to build column names, so a description of "Charge Zone" becomes
            ' ChargeZone and its code column ChargeZone_Code.
            Dim strTableName As String = Replace(strTableDesc, " ", "")

            ' The three flags start False and are handed to DetermineColumnsToDisplay; below, each
            ' code or description column is added when its own flag or the extra-columns flag is
            ' True, so with all three False a group adds only its ID column or nothing at all.
            DetermineColumnsToDisplay(typTable, blnDisplayTextColumn1, blnDisplayTextColumn2, blnDisplayExtraTextColumns)

            'Do different things depending on the table
            Select Case typTable.TableTypeEnum
                ' These types add no ID column, only the code and description, each read from the
                ' multi-language alias with the base alias as fallback.
                Case enumPricingTableType._Action, enumPricingTableType._PriceGroupBuy, enumPricingTableType._PriceGroupSell,
                    enumPricingTableType._PriceGroupTransportBuy, enumPricingTableType.ProductGroup, enumPricingTableType._BuyMarkup,
                    enumPricingTableType._BuySell, enumPricingTableType._BuySellAccount, enumPricingTableType._SellMarkupAccount,
                    enumPricingTableType._SellMarkupBusinessType, enumPricingTableType._ServiceUOM, enumPricingTableType._SellMarkupBuy,
                    enumPricingTableType._BuyMarkupBuy, enumPricingTableType.ServiceLocationOccurance, enumPricingTableType._BuySellBuy,
                    enumPricingTableType._BuySellAccountBuy, enumPricingTableType.VehicleType, enumPricingTableType._MetroBBP

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for all tables except ShippingPoints and ShippingPointGroups
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        ' The caption comes from the parameter's TextField1 when it is not empty,
                        ' otherwise from the table description plus " Code" and the suffix.
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        ' ISNULL returns its first argument unless it is NULL, so a row with no
                        ' multi-language value shows the base table's Code.
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    ' Same rule as the code column above, but driven by the description flag and
                    ' TextField2.
                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for all tables except ShippingPoints and ShippingPointGroups
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strOccurenceSuffix)
                        ' This group reads Description; other groups read Name, LongDescription or
                        ' DebtorName for the same description role.
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' Debtor and Principal both read DebtorNo and DebtorName from their aliases, and
                ' they always add the ID column whatever the display flags say.
                Case enumPricingTableType.Debtor, enumPricingTableType.Principal
                    'Handle the columns for a specific/non-specific table
                    'Code 1 (ID)
                    typColumnInfo = New cls_TableSQLInfo
                    typColumnInfo.GeneralType = enumGeneralFieldType.NotSpecified
                    typColumnInfo.GridCaption = ""
                    ' ID column names do not go through GetSQL_TableColumnInternalName, so they
                    ' carry no brackets; a table name Debtor with suffix 2 gives DebtorID2.
                    typColumnInfo.ColumnName = strTableName & "ID" & strOccurenceSuffix
                    typColumnInfo.ColumnSQL = " " & typTable.SQLTableAlias & ".ID AS " & typColumnInfo.ColumnName
                    ' The ID column gets an empty caption and 0 as its only grid setting, where
                    ' the text columns pass 100 together with alignment and field type.
                    typColumnInfo.SetGridColInfo(0)
                    lstColumnList.Add(typColumnInfo)

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        'Text Description 1 (DebtorNo)
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " No" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_No" & strOccurenceSuffix)
                        ' The nested ISNULL falls back to the literal '(non specific)' when both
                        ' aliases give NULL, which is how a row not tied to one debtor or
                        ' principal is shown.
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".DebtorNo, ISNULL(" & typTable.SQLTableAlias & ".DebtorNo,'(non specific)')) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        'Text Description 2 (DebtorName)
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".DebtorName, ISNULL(" & typTable.SQLTableAlias & ".DebtorName,'(non specific)')) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' Same shape as the Debtor case, with an ID column always added, but the text
                ' columns read Code and Name.
                Case enumPricingTableType.ProductType, enumPricingTableType._Servicelocation, enumPricingTableType._ContentGroup,
                    enumPricingTableType._Supplier, enumPricingTableType._VehicleMakeModel, enumPricingTableType._TimesActive,
                    enumPricingTableType._VehicleClass, enumPricingTableType.TransportContractor
                    'Code 1
                    typColumnInfo = New cls_TableSQLInfo
                    typColumnInfo.GeneralType = enumGeneralFieldType.NotSpecified
                    typColumnInfo.GridCaption = ""
                    typColumnInfo.ColumnName = strTableName & "ID" & strOccurenceSuffix
                    typColumnInfo.ColumnSQL = " " & typTable.SQLTableAlias & ".ID AS " & typColumnInfo.ColumnName
                    typColumnInfo.SetGridColInfo(0)
                    lstColumnList.Add(typColumnInfo)

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    'Text Description 2
                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Name, " & typTable.SQLTableAlias & ".Name) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' Units of measure and products share the ID and code columns; only the
                ' description source differs, as chosen below.
                Case enumPricingTableType.UnitOfMeasure, enumPricingTableType.Product
                    ' A product reads the same Code and LongDescription as its join gives them.
                    'Code 1 (UOM ID)
                    typColumnInfo = New cls_TableSQLInfo
                    typColumnInfo.GeneralType = enumGeneralFieldType.NotSpecified
                    typColumnInfo.GridCaption = ""
                    typColumnInfo.ColumnName = strTableName & "ID" & strOccurenceSuffix
                    typColumnInfo.ColumnSQL = " " & typTable.SQLTableAlias & ".ID AS " & typColumnInfo.ColumnName
                    typColumnInfo.SetGridColInfo(0)
                    lstColumnList.Add(typColumnInfo)

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        'Text Description 1 (UOM Code)
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        'Text Description 2 (UOM Desc)
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strOccurenceSuffix)
                        ' A unit of measure is joined as its [Param] row, which names it in Description.
                        Dim sDescColumn As String = If(typTable.TableTypeEnum = enumPricingTableType.UnitOfMeasure, ".Description", ".LongDescription")
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & sDescColumn & ", " & typTable.SQLTableAlias & sDescColumn & ") AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' These types use the plain ID, Code and Description layout with the
                ' multi-language fallback.
                Case enumPricingTableType.ChargeZone, enumPricingTableType._Frequency, enumPricingTableType._Client,
                    enumPricingTableType._DateFromToActive, enumPricingTableType._DaysActive, enumPricingTableType.Warehouse
                    'Code 1
                    typColumnInfo = New cls_TableSQLInfo
                    typColumnInfo.GeneralType = enumGeneralFieldType.NotSpecified
                    typColumnInfo.GridCaption = ""
                    typColumnInfo.ColumnName = strTableName & "ID" & strOccurenceSuffix
                    typColumnInfo.ColumnSQL = " " & typTable.SQLTableAlias & ".ID AS " & typColumnInfo.ColumnName
                    typColumnInfo.SetGridColInfo(0)
                    lstColumnList.Add(typColumnInfo)

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                Case enumPricingTableType._VATCode, enumPricingTableType._Territory, enumPricingTableType._Zone, enumPricingTableType._ZoneType,
                    enumPricingTableType._ScheduledStockOrder, enumPricingTableType._SharedTimes, enumPricingTableType._SharedDays, enumPricingTableType._FixedTime
                    'Handle the columns for a specific/non-specific table
                    typTable.SQLMLTableAlias = ""
                    ' SQLMLTableAlias has just been cleared on the table itself, so for these
                    ' types the expressions read only the base alias, with no ISNULL fallback and
                    ' no ID column.
                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for all tables except ShippingPoints 
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = typTable.SQLTableAlias & ".Code AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for all tables except ShippingPoints 
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = typTable.SQLTableAlias & ".Description AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' Personnel has no ID column and reads EmployeeNo and Name rather than Code and
                ' Description.
                Case enumPricingTableType._Personnel
                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for Employee No
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Employee No" & strOccurenceSuffix)
                        ' The space in "_Employee No" is removed by
                        ' GetSQL_TableColumnInternalName, so the column name ends in _EmployeeNo
                        ' while the default caption keeps the space.
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Employee No" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".EmployeeNo, " & typTable.SQLTableAlias & ".EmployeeNo) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        'Column for Name
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Name, " & typTable.SQLTableAlias & ".Name) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' Warehouse type follows the first group's layout: code and description with
                ' fallback, and no ID column.
                Case enumPricingTableType._WarehouseType
                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                    If blnDisplayTextColumn2 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextDescription2
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableDesc & " Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' These types show a single code column only, at width 60 instead of 100.
                Case enumPricingTableType._MetroContainerHire, enumPricingTableType._ZoneToZoneTAT, enumPricingTableType._MetroBBPCapacity,
                    enumPricingTableType._TransportCostMetro, enumPricingTableType.ChargeType, enumPricingTableType._TransportCostMetroTotalItems

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then
                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1, strTableDesc & strOccurenceSuffix)
                        ' The column name here is just the table name and suffix, with no "_Code"
                        ' part; a description of "Charge Type" gives [ChargeType], or
                        ' [ChargeType2] for the second such table.
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(60, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If

                ' POD type adds only a code column, at the usual width of 100.
                Case enumPricingTableType._PODType

                    If blnDisplayTextColumn1 = True Or blnDisplayExtraTextColumns = True Then

                        typColumnInfo = New cls_TableSQLInfo
                        typColumnInfo.GeneralType = enumGeneralFieldType.TextCode1
                        typColumnInfo.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1 & strOccurenceSuffix, strTableDesc & " Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strOccurenceSuffix)
                        typColumnInfo.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumnInfo.ColumnName
                        typColumnInfo.SetGridColInfo(100, HorizontalAlignment.Near, enumFieldType._SearchCode)
                        lstColumnList.Add(typColumnInfo)
                    End If
                ' Any type not listed above falls here and adds no columns.
                Case Else
                    ' Super users get an exception naming the unlisted type; it is caught by the
                    ' Catch below and reported, so SQLColumns is left unassigned for that table.
                    If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                        Throw New Exception("Enum description missing in GetSQL_TableColumns for Enum value: " & typTable.TableTypeEnum.ToString & vbCrLf & "This will probably result in many more errors and should be reported to Support")
                    Else
                        ' Other users only get a debug line with the enum's numeric value, and the
                        ' table then receives an empty column list at the assignment that follows.
                        DebugWriteline(CStr(typTable.TableTypeEnum) & "")
                    End If
            End Select

            ' The new list replaces any columns set on the table earlier, so calling this twice
            ' for one table does not duplicate columns.
            typTable.SQLColumns = lstColumnList

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the name in square brackets with every space removed; on an error it returns
    ''' whatever had been built so far, which may be empty.
    ''' </summary>
    Private Function GetSQL_TableColumnInternalName(DefaultInternalName As String) As String
        Dim strSQL As String = String.Empty
        Try
            strSQL = "[" & DefaultInternalName & "]"
            ' All spaces are removed, including those inside the name, so "Employee No" becomes
            ' EmployeeNo.
            strSQL = strSQL.Replace(" ", "")
            ' Collapses doubled brackets for a name that already came bracketed: "[A B]" becomes
            ' "[[A B]]", then "[[AB]]", then "[AB]".
            strSQL = strSQL.Replace("[[", "[")
            strSQL = strSQL.Replace("]]", "]")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Chooses the caption shown on the grid: the parameter's configured text field name wins
    ''' whenever it is not empty.
    ''' </summary>
    Private Function GetSQL_TableColumnGridCaption(ParamTextColumnName As String, DefaultGridColumnName As String) As String
        Dim strColumnName As String = String.Empty
        Try
            ' In VB a Nothing string compares equal to "", so an absent text field name also falls
            ' back to the default caption.
            If ParamTextColumnName = "" Then
                strColumnName = DefaultGridColumnName
            Else
                strColumnName = ParamTextColumnName
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
        Return strColumnName
    End Function

    ''' <summary>
    ''' Returns the occurrence number as text for the second and later tables of a repeated type, or
    ''' an empty string otherwise; the number is the table's position among tables of its type in
    ''' CodeTablesList order.
    ''' </summary>
    Private Function GetOccurenceSuffix(ByRef typTable As cls_PricingTable) As String
        Dim strOccurenceSuffix As String = String.Empty
        Try
            ' A None table gets no suffix without scanning the list.
            If typTable.TableTypeEnum = enumPricingTableType.None Then Return ""
            'We need a way to determine whether to show the occurence suffix in caption (ie _1) as well as in the SQL for alias (in the case of _1 its 1) :)

            'First checks if we have more than 1 of the table (We do not want to put a number suffix next to one of a kind)
            Dim lngTableCount As Integer = 0
            ' First pass counts how many tables in CodeTablesList share this type.
            For Each typCodeTable As cls_PricingTable In CodeTablesList
                If typCodeTable.TableTypeEnum = typTable.TableTypeEnum Then
                    lngTableCount += 1
                End If
            Next
            ' A type that appears once, or not at all in the list, gets no suffix.
            If lngTableCount <= 1 Then Return "" 'No need to add a number to a table that is unique

            'Now - Get the number of occurences - Again comparing against table line numbers
            lngTableCount = 0
            For Each typCodeTable As cls_PricingTable In CodeTablesList
                If typCodeTable.TableTypeEnum = typTable.TableTypeEnum Then
                    lngTableCount += 1
                    If typCodeTable.PricingTableLineNumber = typTable.PricingTableLineNumber And lngTableCount > 1 Then
                        Return lngTableCount.ToString
                    End If
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
        ' Also reached when the table's line number is not found in the list, or after an error,
        ' and the suffix is then empty.
        Return strOccurenceSuffix
    End Function

#End Region

#Region " "

    ''' <summary>
    ''' Writes values into the existing keys of _dicAllTableValues from the stock order, and from
    ''' its line at lOrderLineIndex for per-line types; it never adds keys, and keys of types not
    ''' handled here keep their current values. ResetFeedbackCriteria runs for every key after its
    ''' Select, including keys whose value was not changed.
    ''' </summary>
    Private Sub AssignPricingTableValues(typStockOrder As cls_StockOrder, Optional lOrderLineIndex As Long = 0)
        Try
            ' The keys are copied to a list so the dictionary's values can be overwritten inside
            ' the loop without enumerating its live key collection.
            For Each key In _dicAllTableValues.Keys.ToList
                Select Case key
                    'Set these values which will not change once the Stock Order is loaded 
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(key) = typStockOrder._DebtorID

                        'Allways set these values to 0, they will be reset by the calling code
                    Case enumPricingTableType._DateFromToActive
                        _dicAllTableValues(key) = 0
                    Case enumPricingTableType._DaysActive
                        _dicAllTableValues(key) = 0

                        'These values can change when the Stock Order changes
                    Case enumPricingTableType.ChargeZone
                        ' When a reciprocal charge zone is in use, its ID is stored instead of the
                        ' order's own charge zone.
                        If UsingReciprocalChargeZone Then
                            _dicAllTableValues(key) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(key) = typStockOrder.ChargeZoneID
                        End If

                    Case enumPricingTableType._Action
                        ' Action and times-active values are reset to 0 on every call, like the
                        ' date and day types above.
                        _dicAllTableValues(key) = 0

                    Case enumPricingTableType._TimesActive
                        _dicAllTableValues(key) = 0

                    Case enumPricingTableType.Principal
                        _dicAllTableValues(key) = typStockOrder.PrincipalID

                    Case enumPricingTableType.ProductGroup
                        ' With no lines, or an index past the last line, the product group value
                        ' is left as it was rather than cleared; the service UOM and service
                        ' location cases below follow the same rule.
                        If typStockOrder.StockOrderLines Is Nothing OrElse lOrderLineIndex >= typStockOrder.StockOrderLines.Count Then Exit Select
                        _dicAllTableValues(key) = typStockOrder.StockOrderLines(lOrderLineIndex)._ProductGroupID

                    Case enumPricingTableType._ServiceUOM
                        If typStockOrder.StockOrderLines IsNot Nothing AndAlso lOrderLineIndex < typStockOrder.StockOrderLines.Count Then
                            _dicAllTableValues(key) = typStockOrder.StockOrderLines(lOrderLineIndex).ServiceUOMID
                        End If
                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(key) = typStockOrder.WarehouseID

                        ' The parent warehouse is also recorded through AssignParentTableValue
                        ' under the same key.
                        AssignParentTableValue(key, typStockOrder._ParentWarehouseID)

                    Case enumPricingTableType._TransportCostMetro
                        ' The order's total cubic is converted by clsTransportPricingCommon into a
                        ' parameter ID for the debtor, and that ID, not the cubic figure, is
                        ' stored.
                        Dim decCubic As Decimal = typStockOrder.GetTotalCubic
                        _dicAllTableValues(key) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, decCubic, typStockOrder._DebtorID)

                    Case enumPricingTableType._TransportCostMetroTotalItems
                        ' A new clsStockOrder instance is created only to count the order's items;
                        ' the count is then mapped to a parameter ID using the debtor and charge
                        ' type.
                        Dim clsStockOrder As New clsStockOrder
                        Dim lTotalItems As Integer = clsStockOrder.GetTotalItems(typStockOrder, _typConnection)
                        _dicAllTableValues(key) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, lTotalItems, typStockOrder._DebtorID, typStockOrder.ChargeTypeID)

                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(key) = typStockOrder.ChargeTypeID
                    Case enumPricingTableType.ServiceLocationOccurance
                        If typStockOrder.StockOrderLines Is Nothing OrElse lOrderLineIndex >= typStockOrder.StockOrderLines.Count Then Exit Select
                        _dicAllTableValues(key) = typStockOrder.StockOrderLines(lOrderLineIndex).ServiceID
                    ' These types are listed with no action, so their values stay as they were and
                    ' only their feedback criteria are reset.
                    Case enumPricingTableType._Personnel, enumPricingTableType._SellMarkupBusinessType, enumPricingTableType.UnitOfMeasure, enumPricingTableType._MetroBBPTotalCBM

                End Select
                'Reset the feedback criteria
                ResetFeedbackCriteria(key)
            Next
        Catch ex As Exception
            ' An error stops the loop, so keys after the failing one keep their old values and
            ' feedback criteria.
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the order's values into the table dictionary, then returns a new pricing search reset
    ''' for the order's date, with the time part dropped by .Date; on an error it still returns the
    ''' new search object, possibly without that reset.
    ''' </summary>
    Public Function AssignValuesToPricingCode(typStockOrder As cls_StockOrder, Optional lOrderLineIndex As Long = 0) As cls_PricingSearch Implements INewPricingCodeVariables.AssignValuesToPricingCode
        Dim typPricingSearch As New cls_PricingSearch
        Try
            ' Values are assigned before the reset, and lOrderLineIndex passes straight through,
            ' defaulting to the first line.
            AssignPricingTableValues(typStockOrder, lOrderLineIndex)
            'Reset the codes
            ResetPricingSearch(typPricingSearch, typStockOrder.OrderDate.Date)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex)
        End Try
        Return typPricingSearch
    End Function

#End Region

End Class
