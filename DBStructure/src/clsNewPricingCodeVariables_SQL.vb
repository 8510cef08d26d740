' Builds the SQL text behind a pricing-code grid: one SELECT over PricingHeader and
' PricingEffectiveDate, optional quantity-break rows, and one joined source per entry in
' CodeTablesList, wrapped in a derived table so it can be sorted by its column aliases.
' GetSQL_PricingCode drives the flow. It picks columns from the eGridContents flags, then calls
' GetSQL_TableColumns and GetSQL_TableJoins for each code table, then adds filters from
' clsPricingEffectiveDate and finally the GetSQL_OrderBy clause. The methods share
' IsQuantityBreak, CodeTablesList, TableSearchSettings and the current language ID from
' _typConnection. Each code table's columns must be generated before the ORDER BY list is read
' from them.
Option Strict On
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables

#Region "Private Vars"

#End Region


    ''' <summary>
    ''' Returns the full grid query, or an empty string if any step throws. The same IsQuantityBreak
    ''' and General_Price test decides both the _PQB_ columns and the _PQB_ join, so the two must be
    ''' changed together.
    ''' </summary>
    Public Function GetSQL_PricingCode(typPricingSearch As cls_PricingSearch,
                                       eGridOptions As eGridContents) As String Implements INewPricingCodeVariables.GetSQL_PricingCode

        Dim sResult As String = String.Empty

        Try

            ' The first column is added without a separator; from the next line on, every column
            ' piece starts with a comma. Any column inserted before the switch would break the
            ' select list.
            Dim crlf As String = vbCrLf & vbTab


            ' A value of zero means no flags were passed, so the basic grid is used. eGridOptions
            ' is passed by value, so only this call sees the change.
            If eGridOptions = 0 Then
                eGridOptions = eGridContents.Basic_Grid
            End If

            '******************************
            'Pricing Grid intro
            '************************************
            sResult = " SELECT * FROM ("

            ' The inner SELECT is closed later as "AS SQLPricingCode". This lets the ORDER BY
            ' refer to aliases such as QtyFrom and the code-table column names.
            sResult &= vbCrLf & " SELECT "
            sResult &= crlf & " _PH_.PricingCodeID AS PricingCodeID "
            crlf = vbCrLf & vbTab & ","
            sResult &= crlf & " _PED_.ID AS PricingEffectiveDateID "
            sResult &= crlf & " _PH_.ID AS PricingHeaderID "
            sResult &= crlf & " _PED_.EffectiveDate "
            ' The end date is shown one day earlier than the stored value. A row stored with an
            ' EndDate of day N appears with day N-1.
            sResult &= crlf & " DATEADD(DAY,-1,_PED_.EndDate) AS EndDate "
            sResult &= crlf & " _PED_.ReviewDate "
            sResult &= crlf & " _PED_.DateCreated "
            sResult &= crlf & " _PED_.CreatedByID "
            sResult &= crlf & " _PED_.DateUpdated "
            sResult &= crlf & " _PED_.UpdatedByID "
            sResult &= crlf & " _PED_.Notes "
            sResult &= crlf & " _PED_.MaximumQtyTypeEnum "
            sResult &= crlf & " _PED_.Active "
            sResult &= crlf & " _PED_.Comments "


            If eGridOptions.HasFlag(eGridContents.General_Price) Then

                ' _PQB_ is joined only under this same combined condition further down. Adding a
                ' _PQB_ column outside this branch would reference an alias that is not in the
                ' FROM clause.
                If IsQuantityBreak Then
                    sResult &= crlf & " _PQB_.ID AS PricingQuantityBreakID "
                    ' The translated Param_ML text wins when one exists for the current language;
                    ' otherwise the base Param text is used.
                    sResult &= crlf & " ISNULL(PMAXTYPE_ML.Code,PMAXTYPE.Code) AS MaximumQtyTypeCode "
                    sResult &= crlf & " ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc "
                    sResult &= crlf & " ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) AS MaximumQtyTypeText "

                    '*********
                    'Qty From/To info
                    '****************************************
                    sResult &= crlf & " _PQB_.[QtyFrom] "
                    sResult &= crlf & " _PQB_.[QtyTo] "

                    ' Builds a text QtyToDesc. A QtyTo of 25 is cast to DECIMAL(18,2), giving
                    ' '25.00', and REPLACE strips '.00' to give '25', while 12.5 stays '12.50'. A
                    ' QtyTo equal to Integer.MaxValue (2147483647) shows the max-type TextField1
                    ' instead when MaximumQtyTypeEnum is 0.
                    If eGridOptions.HasFlag(eGridContents.DisplayCommunications) Then
                        sResult &= crlf
                        sResult &= "      CASE WHEN _PED_.MaximumQtyTypeEnum =0 THEN  " & vbCrLf
                        sResult &= "			CASE WHEN _PQB_.QtyTo = 2147483647 THEN " & vbCrLf
                        sResult &= "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbCrLf
                        sResult &= "			ELSE " & vbCrLf
                        sResult &= "				REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyTo] AS DECIMAL(18,2)),0) ,'.00','') " & vbCrLf
                        sResult &= "			END " & vbCrLf
                        sResult &= "       ELSE  " & vbCrLf
                        ' For a non-zero max type, the break that starts exactly at a positive
                        ' MaximumQty shows the max-type text instead of a number.
                        sResult &= "			CASE WHEN _PQB_.QtyFrom = _PED_.MaximumQty AND _PED_.MaximumQty > 0 THEN " & vbCrLf
                        sResult &= "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbCrLf
                        sResult &= "	        ELSE " & vbCrLf
                        sResult &= "				REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyTo] AS DECIMAL(18,2)),0) ,'.00','')	 " & vbCrLf
                        sResult &= "			END " & vbCrLf
                        sResult &= "       END AS QtyToDesc " & vbCrLf
                    Else
                        ' Without the communications flag, QtyToDesc is the raw QtyTo value, so
                        ' the column name exists in both cases.
                        sResult &= crlf & " _PQB_.[QtyTo] AS QtyToDesc "
                    End If


                    sResult &= crlf & " _PED_.[MinimumValue] "
                    sResult &= crlf & " _PED_.[MaximumQty] "

                    sResult &= crlf & " _PQB_.[FixedValue] "
                    sResult &= crlf & " _PQB_.[ValuePerUnit] "

                    ' QtyFromDesc for a break starting at 10: when QtyTo is Integer.MaxValue and
                    ' the max type is 0, the result is '10+'. With another max type it is '10 '
                    ' followed by the type text. Any other QtyTo gives just '10'.
                    sResult &= crlf & " CASE WHEN _PQB_.QtyTo = 2147483647 THEN "
                    sResult &= vbCrLf & "        CASE WHEN _PED_.MaximumQtyTypeEnum =0 THEN  "
                    sResult &= vbCrLf & "             REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + '+' "
                    sResult &= vbCrLf & "        ELSE "
                    sResult &= vbCrLf & "             REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + ' ' + ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) "
                    sResult &= vbCrLf & "        END "
                    sResult &= vbCrLf & "   ELSE "
                    sResult &= vbCrLf & "        REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') "
                    sResult &= vbCrLf & "   END AS QtyFromDesc "

                Else

                    ' Without quantity breaks, the price values come from the effective-date row
                    ' itself rather than from _PQB_.
                    sResult &= crlf & " _PED_.[FixedValue] "
                    sResult &= crlf & " _PED_.[MinimumValue] "
                    sResult &= crlf & " _PED_.[MaximumQty] "
                    sResult &= crlf & " ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc "
                    sResult &= crlf & " ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) AS MaximumQtyTypeText "


                End If

            End If

            'Table Ids
            If eGridOptions.HasFlag(eGridContents.TableCodes) Then

                ' Adds the twelve PricingTableID/PricingTableTypeID pairs stored on the header
                ' row, numbered 1 to 12.
                sResult &= crlf & " _PH_.[PricingTableID_1] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_1] "

                sResult &= crlf & " _PH_.[PricingTableID_2] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_2] "

                sResult &= crlf & " _PH_.[PricingTableID_3] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_3] "

                sResult &= crlf & " _PH_.[PricingTableID_4] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_4] "

                sResult &= crlf & " _PH_.[PricingTableID_5] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_5] "

                sResult &= crlf & " _PH_.[PricingTableID_6] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_6] "

                sResult &= crlf & " _PH_.[PricingTableID_7] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_7] "

                sResult &= crlf & " _PH_.[PricingTableID_8] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_8] "

                sResult &= crlf & " _PH_.[PricingTableID_9] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_9] "

                sResult &= crlf & " _PH_.[PricingTableID_10] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_10] "

                sResult &= crlf & " _PH_.[PricingTableID_11] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_11] "

                sResult &= crlf & " _PH_.[PricingTableID_12] "
                sResult &= crlf & " _PH_.[PricingTableTypeID_12] "

            End If 'TableIDs

            ' Each preview flag adds a constant 0.0 column, so the result set carries a PREVIEW_
            ' field that this query never fills.
            If eGridOptions.HasFlag(eGridContents.PreviewFIXEDVALUE) Then
                sResult &= crlf & "0.0 AS PREVIEW_FIXEDVALUE "
            End If

            If eGridOptions.HasFlag(eGridContents.PreviewPerUnit) Then
                sResult &= crlf & "0.0 AS PREVIEW_PERUNIT "
            End If

            If eGridOptions.HasFlag(eGridContents.PreviewMinimum) Then
                sResult &= crlf & "0.0 AS PREVIEW_MINIMUM "
            End If

            'add codes and descriptions for each table
            For Each TableItem In CodeTablesList

                ' GetSQL_TableColumns fills TableItem.SQLColumns, which is read right after. It
                ' must run first, and GetSQL_OrderBy later reads the same list.
                GetSQL_TableColumns(TableItem)
                For Each Sqlitem In TableItem.SQLColumns
                    sResult &= crlf & Sqlitem.ColumnSQL
                Next
                ' A code row that the LEFT JOIN does not find has a NULL Active value, which
                ' ISNULL reports as 1 (active). The column is named after the table alias, as in
                ' <alias>Active.
                sResult &= crlf & " ISNULL(" & TableItem.GetAlias & ".Active,1) AS " & TableItem.GetAlias & "Active"

            Next

            '**************
            'Get table joins
            sResult &= vbCrLf
            ' PricingHeader drives the query. All other sources are LEFT JOINs, so a header with
            ' no effective date still returns a row, with NULL date and price columns.
            sResult &= vbCrLf & "	 FROM [PricingHeader] _PH_ "
            sResult &= vbCrLf & "	 LEFT JOIN [PricingEffectiveDate] _PED_ ON _PED_.PricingHeaderID = _PH_.ID "
            ' The max-quantity type is a Param row picked by its group name and matched on
            ' NumField1 to the enum value stored on _PED_.
            sResult &= vbCrLf & "	 LEFT JOIN Param PMAXTYPE ON PMAXTYPE.Param = 'PRICING_MAX_VALUE_TYPE' AND PMAXTYPE.NumField1 = _PED_.MaximumQtyTypeEnum "

            ' The language ID is concatenated as a number. The same current-language value is used
            ' in every _ML join built in this file.
            sResult &= vbCrLf & "	 LEFT JOIN Param_ML PMAXTYPE_ML ON PMAXTYPE_ML.ParamID = PMAXTYPE .ID AND PMAXTYPE_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID.ToString

            ' This must stay identical to the condition that added the _PQB_ columns, or the
            ' select list and the joins will disagree.
            If IsQuantityBreak And eGridOptions.HasFlag(eGridContents.General_Price) Then
                sResult &= vbCrLf & "	 LEFT JOIN [PricingQuantityBreak] _PQB_ ON _PQB_.PricingEffectiveDateID = _PED_.ID "
            End If

            ' The joins are produced in the same list order as the columns. GetSQL_TableJoins uses
            ' GetAlias, so the aliases the columns refer to are the ones it declares.
            For Each TableItem In CodeTablesList

                sResult &= GetSQL_TableJoins(TableItem)

            Next


            sResult &= vbCrLf

            '************
            'Add the filters
            If eGridOptions.HasFlag(eGridContents.HiddenFields) Then
                ' With HiddenFields, the condition builder gets True as its first flag and no
                ' Active filters are added, so rows for inactive code-table entries stay in the
                ' result.
                sResult &= vbCrLf & vbTab & clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearch, CType(TableSearchSettings, clsPricingEffectiveDate.EnumSearchSettings()),
                                                                                                                            True, True)

            Else
                sResult &= vbCrLf & vbTab & clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearch, CType(TableSearchSettings, clsPricingEffectiveDate.EnumSearchSettings()),
                                                                                              False, True)
                'add the NOT tables if active only requested
                For Each ctlPricingCodeTable In CodeTablesList.Where(Function(x) x.HideInactive).ToList()
                    ' ISNULL(...,1) = 1 removes only rows whose joined code entry is explicitly
                    ' inactive. Rows with no matching entry are kept.
                    sResult &= vbCrLf & vbTab & " AND ISNULL(" & ctlPricingCodeTable.GetAlias & ".Active,1) = 1 "
                Next


            End If


            ' Closes the derived table. Any ORDER BY is appended after this point, so it sorts the
            ' outer query by alias names.
            sResult &= " ) AS SQLPricingCode "

            'Add order by
            If Not eGridOptions.HasFlag(eGridContents.NoSort) Then
                sResult &= GetSQL_OrderBy(eGridOptions, True)
            End If


        Catch ex As Exception
            ' Clearing sResult hands callers an empty string instead of half-built SQL.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sResult = String.Empty
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Builds the sort clause. It lists the ColumnName of every generated code-table column that
    ''' has a GridCaption, but only when TableNames is set, then adds QtyFrom in quantity-break
    ''' mode. For two captioned columns A and B with breaks, the result is " ORDER BY A, B,QtyFrom".
    ''' If there is nothing to sort by, it returns an empty string.
    ''' </summary>
    Public Function GetSQL_OrderBy _
        (
        eGridOptions As eGridContents,
        bAddORDERBY As Boolean
        ) As String

        Dim sResult As String = ""

        Try

            Dim sTabList As String = ""
            Dim sOrderBy As String = ""

            ' When bAddORDERBY is False, only the column list is returned, so a caller can place
            ' it inside its own clause.
            If bAddORDERBY Then sOrderBy = " ORDER BY "


            If eGridOptions.HasFlag(eGridContents.TableNames) Then
                For Each TableItem In CodeTablesList
                    ' This reads SQLColumns as they were left by GetSQL_TableColumns, so it gives
                    ' the expected list only after the columns have been generated.
                    For Each sqlpricingTable In TableItem.SQLColumns
                        If sqlpricingTable.GridCaption <> "" Then
                            If sTabList <> "" Then sTabList &= ", "
                            sTabList &= sqlpricingTable.ColumnName
                        End If
                    Next
                Next
            End If


            ' The QtyFrom column exists only when the quantity-break columns were selected, so the
            ' same combined test guards it here.
            If IsQuantityBreak And eGridOptions.HasFlag(eGridContents.General_Price) Then

                If sTabList = "" Then
                    sResult &= vbCrLf & vbTab & sOrderBy & " QtyFrom "
                Else
                    sResult &= vbCrLf & vbTab & sOrderBy & sTabList & ",QtyFrom "
                End If

            Else
                If sTabList <> "" Then
                    sResult &= vbCrLf & vbTab & sOrderBy & sTabList
                End If
            End If

        Catch ex As Exception
            ' On error the method reports the exception and still returns whatever was built so
            ' far.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Produces two LEFT JOINs: one to Param under sAlias, matched on ID to sFieldName, and one to
    ''' Param_ML under sMLAlias for the current language. A non-empty sParamName is quoted through
    ''' Str2SQL and also restricts the Param group. An empty name joins by ID alone.
    ''' </summary>
    Private Function GetSQL_ParamJoin(sParamName As String, sAlias As String, sMLAlias As String, sFieldName As String) As String

        Dim sResult As String = String.Empty
        Try

            sResult &= vbCrLf & vbTab & " LEFT JOIN [Param] " & sAlias & " ON "

            If sParamName <> "" Then
                sResult &= sAlias & ".[Param] = " & _typConnection.dbcConnector.Str2SQL(sParamName) & " AND "
            End If
            sResult &= sAlias & ".ID = " & sFieldName


            sResult &= vbCrLf & vbTab & " LEFT JOIN [Param_ML] " & sMLAlias & " ON "
            sResult &= sMLAlias & ".ParamID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID.ToString & " "

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Appends the joins for one code table, chosen by TableTypeEnum, and then records the aliases
    ''' it used on typTable. Most types join a base table and its _ML translation table. Some types
    ''' join only the base table, so no translation alias is bound for them.
    ''' </summary>
    Private Function GetSQL_TableJoins(ByRef typTable As cls_PricingTable) As String

        Dim sResult As String = String.Empty

        Try

            Dim sAlias = typTable.GetAlias
            Dim sMLAlias = typTable.GetMLAlias
            Dim sMLTemp = typTable.GetMLTemp
            Dim sPHFieldName As String = typTable.GetPHFieldName

            Dim lLanguageID As Long = _typConnection.chlHandler.Language.CurrentLanguageID

            Select Case typTable.TableTypeEnum

                Case enumPricingTableType.RunSheetCode, enumPricingTableType.MovementVehicleType,
                          enumPricingTableType.POTYPE,
                          enumPricingTableType.TurnAroundTimeCode,
                          enumPricingTableType.SaleType,
                          enumPricingTableType.TermsOfPayment,
                          enumPricingTableType.ContractType,
                          enumPricingTableType.ServiceType,
                          enumPricingTableType.ServiceGroup,
                          enumPricingTableType.AccountingRow,
                          enumPricingTableType.DocumentType,
                          enumPricingTableType.CurrencyType,
                          enumPricingTableType.BalanceDocumentType,
                          enumPricingTableType.CreditorType,
                          enumPricingTableType.MovementVehicleParamValueList,
                          enumPricingTableType.PODeliveryMethod,
                          enumPricingTableType.LocationType,
                          enumPricingTableType.DOType,
                          enumPricingTableType.LostDamageSeverityType,
                          enumPricingTableType.DelType, enumPricingTableType.PickupPriority,
                          enumPricingTableType.JobStatusType,
                          enumPricingTableType.ACCOUNTING_ROW_2,
                          enumPricingTableType.ImportStatusOverride,
                          enumPricingTableType.TMS_CU_TYPE_IDS,
                          enumPricingTableType.IDProofType,
                          enumPricingTableType.PersonBasis,
                          enumPricingTableType.PO_Task_LIST,
                          enumPricingTableType.TaxCode,
                          enumPricingTableType.PackageType,
                          enumPricingTableType.ServiceLevel,
                          enumPricingTableType.ProductGroup, enumPricingTableType.UnitOfMeasure
                    ' All of these types live in the shared Param table. The group name to filter
                    ' on comes from TextField2 of the table's TableParamClass.
                    sResult &= GetSQL_ParamJoin(typTable.TableParamClass.TextField2, sAlias, sMLAlias, sPHFieldName)


                Case enumPricingTableType.Debtor
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Debtor] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Debtor_ML] " & sMLAlias & " ON " & sMLAlias & ".DebtorID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.Creditor, enumPricingTableType.CreditorExpense
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Creditor] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Creditor_ML] " & sMLAlias & " ON " & sMLAlias & ".CreditorID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.ChargeZone
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [ChargeZone] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [ChargeZone_ML] " & sMLAlias & " ON " & sMLAlias & ".ChargeZoneID = " & sAlias & ".ID  AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.DeliveryRoute
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [RouteHeader] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName

                Case enumPricingTableType.CollectingDepot, enumPricingTableType.DeliveryDepot
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_Depot] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_Depot_ML] " & sMLAlias & " ON " & sMLAlias & ".DepotID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.PickupDeliveryArea, enumPricingTableType.PickupDeliverySubZone
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [PickupDeliveryArea] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [PickupDeliveryArea_ML] " & sMLAlias & " ON " & sMLAlias & ".PickupDeliveryAreaID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.FromSenderReceiver, enumPricingTableType.ToSenderReceiver
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [SenderReceiver] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [SenderReceiver_ML] " & sMLAlias & " ON " & sMLAlias & ".SenderReceiverID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID


                Case enumPricingTableType.Principal
                    ' A principal is reached through WMS_Principal under the temporary alias. That
                    ' row's CustomerID then leads to the Debtor and Debtor_ML rows that supply the
                    ' columns.
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [WMS_Principal] " & sMLTemp & " ON " & sMLTemp & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Debtor] " & sAlias & " ON " & sAlias & ".ID = " & sMLTemp & ".CustomerID "
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Debtor_ML] " & sMLAlias & " ON " & sMLAlias & ".DebtorID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.TransportContractor
                    ' The same two-step pattern as for principals: TMS_Subcontractor under the
                    ' temporary alias, then its CreditorID to Creditor and Creditor_ML.
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_Subcontractor] " & sMLTemp & " ON " & sMLTemp & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Creditor] " & sAlias & " ON " & sAlias & ".ID = " & sMLTemp & ".CreditorID "
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Creditor_ML] " & sMLAlias & " ON " & sMLAlias & ".CreditorID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.SubContractorZone
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_SubcontractorZone] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName

                Case enumPricingTableType.Driver
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_Driver] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_Driver_ML] " & sMLAlias & " ON " & sMLAlias & ".DriverID = " & sAlias & ".ID  AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.Warehouse
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [WMS_Warehouse] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [WMS_Warehouse_ML] " & sMLAlias & " ON " & sMLAlias & ".WMS_WarehouseID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.Product
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Product] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [Product_ML] " & sMLAlias & " ON " & sMLAlias & ".ProductID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.MovementVehicleTypeID
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_VehicleType] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [TMS_VehicleType_ML] " & sMLAlias & " ON " & sMLAlias & ".VehicleTypeID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & lLanguageID

                Case enumPricingTableType.BinClass
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [WMS_BinClass] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName


                Case enumPricingTableType.ProductStyle
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [ProductStyle] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                Case enumPricingTableType.ExtraCharge
                    sResult &= vbCrLf & vbTab & " LEFT JOIN [ExtraCharge] " & sAlias & " ON " & sAlias & ".ID = " & sPHFieldName
                Case Else
                    ' For an unhandled type, a super user (read late-bound through CallByName)
                    ' gets an exception. It is caught below and reported through Err_Handler,
                    ' which also skips the alias assignments. Other users only get a debug line,
                    ' and no join is added.
                    If CBool(CallByName(_typConnection.chlHandler.SecurityObject, "IsSuperUser", CallType.Get)) Then
                        Throw New Exception("Enum description missing in GetSQL_TableJoins for Enum value: " &
                                            typTable.TableTypeEnum.ToString & vbCrLf & "This will probably result in many more errors and should be reported to Support")
                    Else
                        clsCommonFunctions.DebugWriteline("Missing " & CInt(typTable.TableTypeEnum))
                    End If

            End Select

            ' The aliases are stored even when no join was produced, as in the non-super-user Case
            ' Else path.
            typTable.SQLTableAlias = sAlias
            typTable.SQLMLTableAlias = sMLAlias


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function


    ''' <summary>
    ''' Sets the ByRef flags from the two text fields of TableEnumParamClass. When both fields are
    ''' empty, bDisplayManually is True and the code and description flags keep the values the
    ''' caller passed in. Otherwise, the code is shown when TextField1 is not empty and the
    ''' description when TextField2 is not empty.
    ''' </summary>
    Private Sub DetermineColumnsToDisplay(ByRef typTable As cls_PricingTable,
                                           ByRef bDisplayCode As Boolean,
                                           ByRef bDisplayDesc As Boolean,
                                           ByRef bDisplayManually As Boolean)

        Try

            bDisplayManually = typTable.TableEnumParamClass.TextField1 = "" And typTable.TableEnumParamClass.TextField2 = ""

            If Not bDisplayManually Then
                bDisplayCode = (typTable.TableEnumParamClass.TextField1 <> "")
                bDisplayDesc = (typTable.TableEnumParamClass.TextField2 <> "")
            End If

        Catch ex As Exception
            ' On error the flags keep whatever had been assigned before the exception.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
