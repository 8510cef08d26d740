' Reads, builds and writes rows of the CustomerOrderExtraCharges table and maps them to
' cls_CustomerOrderExtraCharges objects. Reads go through GetSQL_CustomerOrderExtraCharges, which
' wraps a joined SELECT in a derived table so callers can append a WHERE clause on its output
' columns. Populate_CustomerOrderExtraCharges then turns one row into an object, either for a
' single charge or for every charge of an order, which fills the order's CustomerOrderExtraCharges
' array. Writes build INSERT or UPDATE text from an object's properties. Saving an order deletes
' all of its charge rows and then inserts the array contents as one batch.
Imports CentralHandlerLibrary
Imports CentralHandlerLibrary.clsLanguageSupport
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Data.OleDb
Imports DBConnector.DBConnector

''' <summary>
''' Holds only Shared functions and no fields, so calls share no state beyond the connection object
''' passed in each time.
''' </summary>
Public Class clsCustomerOrderExtraCharges

    ''' <summary>
    ''' Copies row lRow of the view into a new object. If lRow is not below Count, the object comes
    ''' back with its defaults: with Count 3 and lRow 3, nothing is copied. Every column read here
    ''' must exist in the view, as produced by GetSQL_CustomerOrderExtraCharges. A missing column,
    ''' or DBNull in a field without ToString, throws. The exception is reported and the partly
    ''' filled object is returned.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderExtraCharges(ByVal dtvCharges As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0 _
                    ) As cls_CustomerOrderExtraCharges

        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try
            If dtvCharges.Count > lRow Then
                With dtvCharges(lRow)
                    typCustomerOrderExtraCharges.ID = .Item("ID")
                    typCustomerOrderExtraCharges.CustomerOrderID = .Item("CustomerOrderID")
                    typCustomerOrderExtraCharges.ChargeID = .Item("ChargeID")
                    typCustomerOrderExtraCharges.ChargePriority = .Item("ChargePriority")
                    typCustomerOrderExtraCharges.ChargeQuantity = .Item("ChargeQuantity")
                    typCustomerOrderExtraCharges.ChargeRate = .Item("ChargeRate")
                    typCustomerOrderExtraCharges.ChargeUOMID = .Item("ChargeUOMID")
                    typCustomerOrderExtraCharges.ChargeTaxID = .Item("ChargeTaxID")
                    typCustomerOrderExtraCharges.TaxRate = .Item("TaxRate")
                    typCustomerOrderExtraCharges.Tax = .Item("Tax")
                    typCustomerOrderExtraCharges.ChargeTotal = .Item("ChargeTotal")
                    ' ToString turns a DBNull comment into an empty string instead of throwing on
                    ' the assignment.
                    typCustomerOrderExtraCharges.Comment = .Item("Comment").ToString()
                    typCustomerOrderExtraCharges.ManualOverride = .Item("ManualOverride")
                    typCustomerOrderExtraCharges.ProductGroupID = .Item("ProductGroupID")
                    typCustomerOrderExtraCharges.AutoPopulated = .Item("AutoPopulated")
                    typCustomerOrderExtraCharges.AutoPopulatedByContext = .Item("AutoPopulatedByContext")
                    typCustomerOrderExtraCharges.AutoPopulatedLinkID = .Item("AutoPopulatedLinkID")
                    typCustomerOrderExtraCharges._ChargeCode = .Item("ChargeCode").ToString()
                    typCustomerOrderExtraCharges._ChargeDesc = .Item("ChargeDesc").ToString()
                    typCustomerOrderExtraCharges._PricingCodeID = .Item("PricingCodeID")
                    typCustomerOrderExtraCharges._PricingCodeEnumValue = .Item("PricingCodeEnumValue")
                    ' This column is checked for both presence and DBNull, so views from queries
                    ' without it still load. Val turns non-numeric text into 0.
                    If dtvCharges.Table.Columns.Contains("ServiceCodeTypeEnum") AndAlso Not IsDBNull(.Item("ServiceCodeTypeEnum")) Then
                        typCustomerOrderExtraCharges._ServiceCodeTypeEnum = Val(.Item("ServiceCodeTypeEnum").ToString())
                    End If

                End With
            End If
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        Finally
        End Try

        Return typCustomerOrderExtraCharges

    End Function

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_CustomerOrderExtraCharges and runs it as a single
    ''' ExecSQL call. The result is True only when ExecSQL succeeds; on failure the connector's last
    ''' error is reported.
    ''' </summary>
    Public Shared Function UpdateCustomerOrderExtraCharges(ByVal typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges _
                    , ByVal typConnection As IConnectionVars) As Boolean

        ' Assigning the function name sets the value returned when the Catch path falls through to
        ' End Function, so an exception yields False.
        UpdateCustomerOrderExtraCharges = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_CustomerOrderExtraCharges(typCustomerOrderExtraCharges, typConnection)
            ' If the SQL build failed, sSQL holds the LogCriticalError call. ExecSQL then runs
            ' that instead of an update.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return False

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the update, for one new row. SaveCustomerOrderExtraCharges does not use this
    ''' method; it batches its inserts itself.
    ''' </summary>
    Public Shared Function InsertCustomerOrderExtraCharges(ByVal typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges _
                    , ByVal typConnection As IConnectionVars) As Boolean

        ' Return value for the exception path, as in the update.
        InsertCustomerOrderExtraCharges = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_CustomerOrderExtraCharges(typCustomerOrderExtraCharges, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return False
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order, entry for entry. ID is not
    ''' listed, so the database supplies it. Numeric properties are concatenated as they are and
    ''' text goes through Str2SQL. For example, CustomerOrderID 12 and ChargeID 5 give "VALUES (
    ''' 12, 5, ...". The statement ends in ") " with no separator, which lets
    ''' SaveCustomerOrderExtraCharges join several into one batch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrderExtraCharges(ByVal typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges _
                    , ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typCustomerOrderExtraCharges
                sSQL = " INSERT INTO [CustomerOrderExtraCharges] "
                sSQL += " ( "
                sSQL += "  [CustomerOrderID] "
                sSQL += ", [ChargeID] "
                sSQL += ", [ChargePriority] "
                sSQL += ", [ChargeQuantity] "
                sSQL += ", [ChargeRate] "
                sSQL += ", [ChargeUOMID] "
                sSQL += ", [ChargeTaxID] "
                sSQL += ", [TaxRate] "
                sSQL += ", [Tax] "
                sSQL += ", [ChargeTotal] "

                sSQL += ", [Comment] "
                sSQL += ", [ManualOverride] "
                sSQL += ", [ProductGroupID] "
                sSQL += ", [Description] "
                sSQL += ", [AutoPopulated] "
                sSQL += ", [AutoPopulatedByContext] "
                sSQL += ", [AutoPopulatedLinkID] "

                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .CustomerOrderID
                sSQL += ", " & .ChargeID
                sSQL += ", " & .ChargePriority
                sSQL += ", " & .ChargeQuantity
                sSQL += ", " & .ChargeRate
                sSQL += ", " & .ChargeUOMID
                sSQL += ", " & .ChargeTaxID
                sSQL += ", " & .TaxRate
                sSQL += ", " & .Tax
                sSQL += ", " & .ChargeTotal

                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL += ", " & .ManualOverride
                sSQL += ", " & .ProductGroupID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & .AutoPopulated
                sSQL += ", " & .AutoPopulatedByContext
                sSQL += ", " & .AutoPopulatedLinkID

                sSQL += " ) "

            End With

        Catch objException As Exception
            ' On failure, this returns a call to LogCriticalError with this method's name rather
            ' than partial INSERT text. A caller that runs the result therefore logs the failure
            ' instead of sending broken SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets every column except ID, and the row is chosen by ID. Each item is a name = value pair,
    ''' so its order need not match the insert method's order. The property values are used exactly
    ''' as the insert method uses them.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderExtraCharges(ByVal typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges _
                    , ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typCustomerOrderExtraCharges
                sSQL = " UPDATE [CustomerOrderExtraCharges] "
                sSQL += " SET "
                sSQL += "   [CustomerOrderID] = " & .CustomerOrderID
                sSQL += ", [ChargeID] = " & .ChargeID
                sSQL += ", [ChargePriority] = " & .ChargePriority
                sSQL += ", [ChargeQuantity] = " & .ChargeQuantity
                sSQL += ", [ChargeUOMID] = " & .ChargeUOMID
                sSQL += ", [ChargeTaxID] = " & .ChargeTaxID
                sSQL += ", [TaxRate] = " & .TaxRate
                sSQL += ", [Tax] = " & .Tax
                sSQL += ", [ChargeTotal] = " & .ChargeTotal
                sSQL += ", [ChargeRate] = " & .ChargeRate

                sSQL += ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL += ", [ManualOverride] = " & .ManualOverride
                sSQL += ", [ProductGroupID] = " & .ProductGroupID
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [AutoPopulated] = " & .AutoPopulated
                sSQL += ", [AutoPopulatedByContext] = " & .AutoPopulatedByContext
                sSQL += ", [AutoPopulatedLinkID] = " & .AutoPopulatedLinkID

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch objException As Exception
            ' Same fallback statement as the insert builder, so callers always receive runnable
            ' text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The inner SELECT joins Param and Param_ML several times to resolve codes, descriptions and
    ''' pricing values. The result is wrapped as a derived table named CustomerOrderExtraCharges.
    ''' Because of that, sCondition, which is appended verbatim, can filter on output columns such
    ''' as ID, CustomerOrderID or ChargeDesc without table prefixes. sCondition must therefore begin
    ''' with WHERE (or ORDER BY), or be empty to return all rows.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderExtraCharges(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL += " SELECT * FROM ( "
            sSQL += " SELECT "
            ' ID is qualified here because every joined Param table also has an ID column.
            sSQL += "  [CustomerOrderExtraCharges].[ID] "
            sSQL += ", [CustomerOrderID] "
            sSQL += ", [ChargeID] "
            ' The ChargeCode column comes from the expression that GetSQL_MLField builds over the
            ' ChargeParam and ChargeParam_ML aliases. The UOM and tax codes below follow the same
            ' pattern.
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            ' ChargeDesc takes the charge row's own Description unless it is an empty string. If
            ' it is empty, the current-language Param_ML description is used when a translation
            ' row joined, otherwise the base Param description. For example, an empty Description
            ' with no translation gives ChargeParam.Description. A NULL Description fails the = ''
            ' test and is returned as NULL.
            sSQL += ", CASE WHEN [CustomerOrderExtraCharges].[Description] = '' THEN "
            sSQL += "       CASE WHEN [ChargeParam_ML].ID IS NULL THEN "
            sSQL += "           [ChargeParam].[Description]"
            sSQL += "       ELSE "
            sSQL += "           [ChargeParam_ML].[Description]"
            sSQL += "       END"
            sSQL += " ELSE "
            sSQL += "       [CustomerOrderExtraCharges].[Description]"
            sSQL += " END AS [ChargeDesc] "
            sSQL += ", CustomerOrderExtraCharges.[ChargePriority] "
            sSQL += ", CustomerOrderExtraCharges.[ChargeQuantity] "
            sSQL += ", CustomerOrderExtraCharges.[ChargeRate] "
            sSQL += ", CustomerOrderExtraCharges.[ChargeUOMID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "UOMParam", "UOMParam_ML", "ChargeUOMCode")
            sSQL += ", CustomerOrderExtraCharges.[ChargeTaxID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            sSQL += ", CustomerOrderExtraCharges.[TaxRate] "
            sSQL += ", CustomerOrderExtraCharges.[Tax] "
            sSQL += ", CustomerOrderExtraCharges.[ChargeTotal] "
            sSQL += ", CustomerOrderExtraCharges.[Comment] "
            sSQL += ", CustomerOrderExtraCharges.[ManualOverride] "
            sSQL += ", PG.Code AS [ProductGroupCode] "
            sSQL += ", CustomerOrderExtraCharges.ProductGroupID "
            sSQL += ", CustomerOrderExtraCharges.AutoPopulated "
            sSQL += ", CustomerOrderExtraCharges.AutoPopulatedByContext "
            sSQL += ", CustomerOrderExtraCharges.AutoPopulatedLinkID "
            ' ISNULL gives 0 when a link in the chain is missing, so the Populate step never meets
            ' DBNull in these columns. The chain is ChargeParam.Numfield5 to PCODE, then
            ' PCODE.Numfield10 to PENUM, then PENUM.Numfield1 as the enum value.
            sSQL += ", ISNULL(PCODE.ID,0) AS PricingCodeID "
            sSQL += ", ISNULL(PENUM.Numfield1,0) AS PricingCodeEnumValue "
            sSQL += ", ISNULL(SERVICECODETYPE.Numfield1,0) AS ServiceCodeTypeEnum "
            ' Rows whose service code type value equals 3 get a colour text as a quoted literal;
            ' all other rows get ''. clsParamVar.GetValue is called once while the SQL is built,
            ' so every matching row carries the same value. vbNewLine only breaks the generated
            ' text into lines.
            sSQL += ", CASE WHEN ISNULL(SERVICECODETYPE.Numfield1,0) = " & 3 & " THEN " & vbNewLine
            sSQL += "      " & typConnection.dbcConnector.Str2SQL(clsParamVar.GetValue(typConnection, "LANTAVIA_SYSTEM_COLOUR", ReturnTypes.Code, "CUSTOMER_ORDER_FREIGHT_COST", ReturnTypes.TextField1, False, False)) & vbNewLine
            sSQL += "ELSE " & vbNewLine
            sSQL += "      ''" & vbNewLine
            sSQL += " END AS RowBackColour "
            sSQL += " FROM [CustomerOrderExtraCharges] "
            sSQL += "   LEFT JOIN [Param] AS [ChargeParam] "
            sSQL += "     ON [ChargeParam].[ID] = [CustomerOrderExtraCharges].[ChargeID] "
            sSQL += "   LEFT JOIN [Param_ML] AS [ChargeParam_ML] "
            ' The language filter sits in the ON clause. That way a charge without a translation
            ' still appears with NULL Param_ML columns; the same test in a WHERE clause would drop
            ' such charges.
            sSQL += "     ON ( [ChargeParam_ML].[ParamID] = [ChargeParam].[ID] AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += "   LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [CustomerOrderExtraCharges].[ChargeTaxID] "
            sSQL += "   LEFT JOIN [Param_ML] AS [TaxParam_ML] "
            sSQL += "     ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += "   LEFT JOIN Param AS UOMParam ON UOMParam.ID = CustomerOrderExtraCharges.ChargeUOMID "
            sSQL += "   LEFT JOIN Param_ML AS UOMParam_ML ON UOMParam_ML.ParamID = UOMParam.ID AND UOMParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += "   LEFT JOIN Param AS PG ON PG.ID = CustomerOrderExtraCharges.ProductGroupID "
            sSQL += "   LEFT JOIN Param_ML AS PG_ML ON (PG_ML.ParamID = PG.ID AND PG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            ' These three joins resolve the pricing code, its enum and the service code type from
            ' numeric fields of the charge's Param row. GetExtraChargeServiceCode walks the
            ' pricing code and enum links in reverse.
            sSQL += "   LEFT JOIN Param PCODE ON PCODE.ID = [ChargeParam].Numfield5 "
            sSQL += "   LEFT JOIN Param PENUM ON PENUM.ID = PCODE.Numfield10 "
            sSQL += "   LEFT JOIN Param SERVICECODETYPE ON SERVICECODETYPE.ID = ChargeParam.Numfield2 "
            ' The derived table reuses the base table's name, so callers' conditions read as if
            ' written against the table itself.
            sSQL += " ) AS [CustomerOrderExtraCharges] "
            sSQL += sCondition

        Catch objException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Delegates to the search-clause overload. An ID with no matching row gives an object with
    ''' default values, not Nothing.
    ''' </summary>
    Public Shared Function GetCustomerOrderExtraCharges(ByVal lCustomerOrderExtraChargesID As Long, ByVal typConnection As IConnectionVars) As cls_CustomerOrderExtraCharges

        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try
            typCustomerOrderExtraCharges = GetCustomerOrderExtraCharges(" WHERE [ID] = " & lCustomerOrderExtraChargesID, typConnection)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderExtraCharges
    End Function

    ''' <summary>
    ''' Finds active SERVICE_CODE parameters whose pricing code (Numfield5) points through
    ''' Numfield10 to a Param whose Numfield1 equals eMatchingEnumValue. From the match it builds an
    ''' unsaved charge, marked auto-populated and not manually overridden. If several parameters
    ''' match, each pass of the loop overwrites the same object, so the last row of the default view
    ''' wins. If none match, the defaults are returned.
    ''' </summary>
    Public Shared Function GetExtraChargeServiceCode(ByVal eMatchingEnumValue As Integer, ByVal typConnection As IConnectionVars) As cls_CustomerOrderExtraCharges
        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try

            Dim dtsService As DataSet
            Dim sCriteria As String = ""
            sCriteria = " Active = 1 "
            sCriteria += " AND Numfield5 IN ("
            sCriteria += " SELECT ID FROM [Param] WHERE NumField10 IN ("
            sCriteria += " SELECT ID FROM [Param] WHERE NumField1 = " & eMatchingEnumValue
            sCriteria += " )) "
            dtsService = typConnection.prmParameters.GetParamDataset("SERVICE_CODE", True, False, sCriteria)
            ' DatasetIsEmpty has three outcomes. Only Is_False, meaning rows exist, fills the
            ' object; an empty result falls through unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsService)

                Case Is = LANTAVIA.Enums.TrueFalseErrorType.Is_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Is = LANTAVIA.Enums.TrueFalseErrorType.Is_False
                    For Each dtvSelectedItem As DataRowView In dtsService.Tables(0).DefaultView
                        typCustomerOrderExtraCharges.ChargeID = CLng(dtvSelectedItem.Item("ID"))
                        typCustomerOrderExtraCharges._ChargeDesc = dtvSelectedItem("Description")
                        typCustomerOrderExtraCharges._ChargeCode = dtvSelectedItem("Code")
                        typCustomerOrderExtraCharges.AutoPopulated = LANTAVIA.Enums.YesNoType.Is_Yes
                        typCustomerOrderExtraCharges.ManualOverride = LANTAVIA.Enums.YesNoType.Is_No
                        typCustomerOrderExtraCharges.ProductGroupID = dtvSelectedItem("Numfield3")
                        typCustomerOrderExtraCharges.ChargeUOMID = dtvSelectedItem("Numfield4")
                        typCustomerOrderExtraCharges.Description = dtvSelectedItem("Description")
                        typCustomerOrderExtraCharges._PricingCodeEnumValue = eMatchingEnumValue
                        typCustomerOrderExtraCharges._PricingCodeID = dtvSelectedItem("Numfield5")
                        ' This stores the service code type's parameter ID. Rows loaded by
                        ' Populate_CustomerOrderExtraCharges instead carry the resolved Numfield1
                        ' value in _ServiceCodeTypeEnum.
                        typCustomerOrderExtraCharges._ServiceCodeTypeID = dtvSelectedItem("Numfield2")
                    Next
            End Select

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderExtraCharges
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, and any further matches are ignored. An empty
    ''' result still reaches Populate_CustomerOrderExtraCharges, which returns defaults because
    ''' Count 0 is not greater than row 0.
    ''' </summary>
    Public Shared Function GetCustomerOrderExtraCharges(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_CustomerOrderExtraCharges

        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderExtraCharges(typConnection, sSearchClause)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case Is = LANTAVIA.Enums.TrueFalseErrorType.Is_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Else
                    typCustomerOrderExtraCharges = clsCustomerOrderExtraCharges.Populate_CustomerOrderExtraCharges(New DataView(ds.Tables(0)), typConnection, 0)

            End Select

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderExtraCharges

    End Function

    ''' <summary>
    ''' Loads every charge of the order and applies gcmlFunction.SetDefault to the dataset. It then
    ''' rebuilds the order's CustomerOrderExtraCharges array from the same dataset before returning
    ''' it, so the array and the returned rows match. On an exception no Return is reached and the
    ''' caller receives Nothing.
    ''' </summary>
    Public Shared Function GetCustomerExtraChargesDataset(typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As DataSet

        Dim dtsCharges As DataSet

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderExtraCharges(typConnection, "WHERE CustomerOrderID = " & typCustomerOrder.ID)
            dtsCharges = typConnection.dbcConnector.GetDataSet(sSQL)
            gcmlFunction.SetDefault(dtsCharges, "")

            PopulateCustomerExtraCharges(dtsCharges, typCustomerOrder, typConnection)
            Return dtsCharges

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the order's charge array from the first table of the dataset. Returns False only on
    ''' a dataset error or an exception.
    ''' </summary>
    Public Shared Function PopulateCustomerExtraCharges(ByVal dtsDataset As DataSet, typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Boolean

        Try
            ' ReDim to -1 leaves a zero-length array rather than Nothing. An empty dataset, or an
            ' error, therefore still leaves the order with an empty array.
            ReDim typCustomerOrder.CustomerOrderExtraCharges(-1)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case Is = LANTAVIA.Enums.TrueFalseErrorType.Is_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

            End Select

            gcmlFunction.MakeDefault(dtsDataset, "")

            Dim typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges
            Dim dtvCustomerOrder As New DataView(dtsDataset.Tables(0))
            Dim lCount As Integer = 0

            ' The array grows by one slot per row with ReDim Preserve. For example, three rows end
            ' as indices 0 to 2, each holding that row's object.
            For lCount = 0 To dtvCustomerOrder.Count - 1
                ReDim Preserve typCustomerOrder.CustomerOrderExtraCharges(lCount)

                typCustomerOrderExtraCharges = clsCustomerOrderExtraCharges.Populate_CustomerOrderExtraCharges(dtvCustomerOrder, typConnection, lCount)
                ' Each loaded charge is tied to this order's ID whatever the row held, matching
                ' how the save method links charges.
                typCustomerOrderExtraCharges.CustomerOrderID = typCustomerOrder.ID
                typCustomerOrder.CustomerOrderExtraCharges(lCount) = typCustomerOrderExtraCharges
            Next

            Return True

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Replaces all of an order's charges: first every existing row for the order is deleted, then
    ''' the array is inserted again. The delete and the inserts go through two separate
    ''' ExecTransaction calls. If the delete fails, nothing is inserted and False is returned.
    ''' </summary>
    Public Shared Function SaveCustomerOrderExtraCharges(typCustomerOrder As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "DELETE FROM CustomerOrderExtraCharges WHERE CustomerOrderID = " & typCustomerOrder.ID
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            sSQL = ""
            If Not bSuccess Then
                Return False
            End If

            ' A Nothing array means the order keeps no charges, so the delete alone counts as
            ' success.
            If typCustomerOrder.CustomerOrderExtraCharges Is Nothing Then
                Return True
            End If

            For iCount As Integer = 0 To typCustomerOrder.CustomerOrderExtraCharges.Length - 1
                With typCustomerOrder
                    ' Sets each charge's CustomerOrderID on the caller's own objects, so every
                    ' inserted row belongs to this order.
                    .CustomerOrderExtraCharges(iCount).CustomerOrderID = .ID
                    ' Joining relies on each INSERT ending in ") " and the next one starting with
                    ' a space. Two charges give "INSERT ... ( ... )  INSERT ... ( ... ) ". A
                    ' charge whose SQL build failed adds its LogCriticalError call to the batch
                    ' instead.
                    sSQL &= GetSQL_Insert_CustomerOrderExtraCharges(.CustomerOrderExtraCharges(iCount), typConnection)
                End With
            Next

            ' An empty string here comes from a zero-length array, because the loop did not run.
            If sSQL.Length = 0 Then
                'Nothing to Save
                bSuccess = True
            Else
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess

    End Function

End Class
