''' <summary>
''' Moves consignment quote lines between the TMS_CNQuoteLine table and the consignment entity's
''' line arrays. Loading runs GetCNQuoteLines, then GetSQL_TMS_CNQuoteLine for the query, then
''' PopulateLines, which turns each non-blank row into an entity line through
''' Populate_TMS_CNQuoteLine and records the IDs of blank rows as DeletedLines. Saving runs the
''' other way: SaveQuoteLines reads those same two arrays and joins UPDATE, INSERT and DELETE
''' statements into one script that the caller executes. Every method reports exceptions to the
''' connection's chlHandler and returns an empty or partial result instead of throwing.
''' </summary>
Public Class clsCNQuoteLine
    Public Shared Function SaveQuoteLines(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            ' With no ConsignmentLines array the whole save is skipped, including any
            ' DeletedLines, and an empty string tells the caller there is nothing to run.
            If typConsignment.ConsignmentLines Is Nothing Then
                Return ""
            End If

            ' The declaration always opens the script, so an empty but non-null ConsignmentLines
            ' array still yields this line, followed by any deletes.
            sSQL &= "DECLARE @ConsignmentLineID as Bigint " & vbCrLf

            ' Each statement ends with vbCrLf, so the pieces stay separate statements when the
            ' script is run as one batch.
            For i = 0 To typConsignment.ConsignmentLines.Length - 1
                If typConsignment.ConsignmentLines(i).ID > 0 Then
                    sSQL &= clsCNQuoteLine.GetSQL_Update_TMS_CNQuoteLine(typConsignment.ConsignmentLines(i), typConnection) & vbCrLf
                Else
                    ' The ID-based split means a line whose ID is 0 or negative is always
                    ' inserted, never updated.
                    sSQL &= clsCNQuoteLine.GetSQL_Insert_TMS_CNQuoteLine(typConnection, typConsignment.ConsignmentLines(i)) & vbCrLf
                End If
                ' The ID is cleared only after its statement has been built. After this call,
                ' every line on the object has ID 0, so calling SaveQuoteLines again on the same
                ' object would produce INSERTs for all lines.
                typConsignment.ConsignmentLines(i).ID = 0
            Next

            If Not typConsignment.DeletedLines Is Nothing Then
                For i = 0 To typConsignment.DeletedLines.Length - 1
                    ' Only positive IDs are deleted, so blank rows that were never stored (ID 0)
                    ' are dropped without producing any SQL.
                    If typConsignment.DeletedLines(i) > 0 Then
                        sSQL &= clsCNQuoteLine.GetSQL_Delete_TMS_CNQuoteLine(typConsignment.DeletedLines(i), typConnection) & vbCrLf
                    End If
                Next
            End If

            Return sSQL

        Catch ex As Exception
            ' On any failure the caller gets an empty script, the same result as the no-lines case
            ' at the top of the method.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds both of the consignment's arrays from the view. A row is kept as a line unless both
    ''' Reference and Description are blank, in which case its ID is queued for deletion. Returns
    ''' True on success, including when the view is empty, and False only after reporting an
    ''' exception.
    ''' </summary>
    Public Shared Function PopulateLines(ByVal dtvLines As DataView, ByVal typTMS_Consignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim i As Integer
            Dim iItemNo As Integer

            ' ReDim to -1 leaves zero-length arrays rather than Nothing. SaveQuoteLines and the
            ' Length-based growth below both depend on that.
            ReDim typTMS_Consignment.ConsignmentLines(-1)
            ReDim typTMS_Consignment.DeletedLines(-1)

            ' An empty view still leaves both arrays empty, so a later save deletes nothing.
            If dtvLines.Count = 0 Then Return True
            For i = 0 To dtvLines.Count - 1

                With dtvLines.Item(i)
                    ' ToString turns a DBNull column into "", so a null Reference or Description
                    ' counts as blank. Both tests are evaluated because the operator is And.
                    If .Item("Reference").ToString = "" And .Item("Description").ToString = "" Then
                        ' Grows the array by one: with Length 2, ReDim Preserve (2) gives indices
                        ' 0 to 2, and the next line fills index 2.
                        ReDim Preserve typTMS_Consignment.DeletedLines(typTMS_Consignment.DeletedLines.Length)
                        typTMS_Consignment.DeletedLines(typTMS_Consignment.DeletedLines.Length - 1) = .Item("ID")
                    Else
                        ' The current Length is the index of the slot about to be added. For
                        ' example, with 3 lines already present, iItemNo is 3 and the array grows
                        ' to indices 0 to 3.
                        iItemNo = typTMS_Consignment.ConsignmentLines.Length
                        ReDim Preserve typTMS_Consignment.ConsignmentLines(iItemNo)
                        ' The row index i is passed as lRow, so the new entity is built from the
                        ' same row that was tested above.
                        typTMS_Consignment.ConsignmentLines(iItemNo) = clsCNQuoteLine.Populate_TMS_CNQuoteLine(dtvLines, typConnection, i)
                    End If
                End With
            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Always returns a new entity. It is left at its defaults when the view or its table is
    ''' Nothing or lRow is past the last row, and it is partly filled if a column assignment throws
    ''' partway through. Callers cannot tell these outcomes apart from the return value.
    ''' </summary>
    Public Shared Function Populate_TMS_CNQuoteLine(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_TMS_ConsignmentLine
        Dim typTMS_CNQuoteLine As New LANTAVIA.Entities.cls_TMS_ConsignmentLine

        Try

            ' OrElse stops at a Nothing view before .Table is read. The error passed on is the
            ' connector's last stored exception, not one raised here.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf lRow <= dtvLines.Count - 1 Then
                With dtvLines.Item(CInt(lRow))

                    ' Numeric columns are assigned directly from the row object, so a DBNull in
                    ' any of them raises a conversion error that lands in the Catch. Columns read
                    ' through ToString instead become "".
                    typTMS_CNQuoteLine.ID = .Item("ID")
                    typTMS_CNQuoteLine.ConsignmentID = .Item("ConsignmentID")
                    typTMS_CNQuoteLine.LineNumber = .Item("LineNumber").ToString
                    typTMS_CNQuoteLine.Reference = .Item("Reference").ToString
                    typTMS_CNQuoteLine.ProductID = .Item("ProductID")
                    typTMS_CNQuoteLine.Description = .Item("Description").ToString
                    typTMS_CNQuoteLine.CommodityID = .Item("CommodityID")
                    ' CommodityCode and CommodityDesc are the aliases produced by the
                    ' language-specific lookups in GetSQL_TMS_CNQuoteLine, not stored columns of
                    ' the line table.
                    typTMS_CNQuoteLine._CommodityCode = .Item("CommodityCode").ToString
                    typTMS_CNQuoteLine._CommodityDescription = .Item("CommodityDesc").ToString
                    typTMS_CNQuoteLine.Items = .Item("Items")
                    typTMS_CNQuoteLine.Pallets = .Item("Pallets")
                    typTMS_CNQuoteLine.PalletTypeID = .Item("PalletTypeID")
                    typTMS_CNQuoteLine.PalletSpaces = .Item("PalletSpaces")
                    typTMS_CNQuoteLine.Weight = .Item("Weight")
                    typTMS_CNQuoteLine.Width = .Item("Width")
                    typTMS_CNQuoteLine.Length = .Item("Length")
                    typTMS_CNQuoteLine.Height = .Item("Height")
                    typTMS_CNQuoteLine.Cubic = .Item("Cubic")
                    typTMS_CNQuoteLine.StartAmount = .Item("StartAmount")
                    typTMS_CNQuoteLine.EndAmount = .Item("EndAmount")
                    typTMS_CNQuoteLine.NetAmount = .Item("NetAmount")
                    typTMS_CNQuoteLine.Density = .Item("Density")
                    typTMS_CNQuoteLine.ChargeQuantity = .Item("ChargeQuantity")
                    typTMS_CNQuoteLine.ChargingMethodID = .Item("ChargingMethodID")
                    typTMS_CNQuoteLine.ChargeRate = .Item("ChargeRate")
                    typTMS_CNQuoteLine.ChargeFixedAmt = .Item("ChargeFixedAmt")
                    typTMS_CNQuoteLine.MinChargeAmt = .Item("MinChargeAmt")
                    typTMS_CNQuoteLine.TaxID = .Item("TaxID")
                    typTMS_CNQuoteLine.LineTax = .Item("LineTax")
                    typTMS_CNQuoteLine.LineTotal = .Item("LineTotal")
                    typTMS_CNQuoteLine.Comment = .Item("Comment").ToString
                    typTMS_CNQuoteLine.QtItems = .Item("QtItems")
                    typTMS_CNQuoteLine.QtPallets = .Item("QtPallets")
                    typTMS_CNQuoteLine.QtPalletTypeID = .Item("QtPalletTypeID")
                    typTMS_CNQuoteLine.QtPalletSpaces = .Item("QtPalletSpaces")
                    typTMS_CNQuoteLine.QtWeight = .Item("QtWeight")
                    typTMS_CNQuoteLine.QtWidth = .Item("QtWidth")
                    typTMS_CNQuoteLine.QtLength = .Item("QtLength")
                    typTMS_CNQuoteLine.QtHeight = .Item("QtHeight")
                    typTMS_CNQuoteLine.QtCubic = .Item("QtCubic")
                    typTMS_CNQuoteLine.QtDensity = .Item("QtDensity")
                    typTMS_CNQuoteLine.FreightTypeID = .Item("FreightTypeID")
                    typTMS_CNQuoteLine.DGFreightFlag = .Item("DGFreightFlag")
                    typTMS_CNQuoteLine.DGClassID = .Item("DGClassID")
                    typTMS_CNQuoteLine.DGSubClassID = .Item("DGSubClassID")
                    typTMS_CNQuoteLine.DGUNIDNumber = .Item("DGUNIDNumber").ToString
                    typTMS_CNQuoteLine.DGShippingDesc = .Item("DGShippingDesc").ToString
                    typTMS_CNQuoteLine.DGPackGroupID = .Item("DGPackGroupID")
                    typTMS_CNQuoteLine.DGPackTypeDesc = .Item("DGPackTypeDesc").ToString
                    typTMS_CNQuoteLine.DGNumberOfPacks = .Item("DGNumberOfPacks")
                    typTMS_CNQuoteLine.DGQty = .Item("DGQty")
                    typTMS_CNQuoteLine.DG_UOMID = .Item("DG_UOMID")
                    typTMS_CNQuoteLine.DGWeightValue = .Item("DGWeightValue")
                    typTMS_CNQuoteLine.DGWeightType = .Item("DGWeightType")
                    ' These two descriptions are appended to the builders that the new entity
                    ' already holds, not assigned.
                    typTMS_CNQuoteLine.CommodityDetailDesc.Append(.Item("CommodityDetailDesc").ToString)
                    typTMS_CNQuoteLine.CalcDescription.Append(.Item("CalcDescription").ToString)
                    ' Val of an empty string is 0, so a null PricedOK or CubicWeight loads as zero
                    ' instead of throwing.
                    typTMS_CNQuoteLine.PricedOK = Val(.Item("PricedOK").ToString)
                    typTMS_CNQuoteLine.CubicWeight = Val(.Item("CubicWeight").ToString)
                    typTMS_CNQuoteLine.ManualPrice = Val(.Item("ManualPrice"))
                    typTMS_CNQuoteLine.UseManualPrice = Val(.Item("UseManualPrice"))
                    ' The Declared* fields take a copy of the quantities and dimensions exactly as
                    ' loaded. Later edits to Items, Weight and the others leave these copies
                    ' unchanged.
                    typTMS_CNQuoteLine.DeclaredItems = typTMS_CNQuoteLine.Items
                    typTMS_CNQuoteLine.DeclaredPallets = typTMS_CNQuoteLine.Pallets
                    typTMS_CNQuoteLine.DeclaredWeight = typTMS_CNQuoteLine.Weight
                    typTMS_CNQuoteLine.DeclaredWidth = typTMS_CNQuoteLine.Width
                    typTMS_CNQuoteLine.DeclaredLength = typTMS_CNQuoteLine.Length
                    typTMS_CNQuoteLine.DeclaredHeight = typTMS_CNQuoteLine.Height
                    typTMS_CNQuoteLine.DeclaredCubic = typTMS_CNQuoteLine.Cubic

                End With
            End If

        Catch ex As Exception
            ' The entity is still returned below, with whatever fields were set before the
            ' failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNQuoteLine

    End Function
    ''' <summary>
    ''' Builds an empty table, named "Table" like the first table a data adapter fills, with typed
    ''' columns. Code that binds to the line columns by name then finds them even when the query
    ''' returned nothing. The table has no rows, so PopulateLines returns at its Count = 0 check
    ''' before reading any column.
    ''' </summary>
    Private Shared Function InitialiseCNQuoteLinesDataset() As DataSet
        Dim objDS As New DataSet

        objDS.Tables.Add(New DataTable("Table"))

        ' The column names match the aliases in GetSQL_TMS_CNQuoteLine, so this table and a
        ' queried one look alike to code that uses these columns.
        objDS.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("LineNumber", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("Reference", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("ProductID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("Description", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("CommodityID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("CommodityCode", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("FreightTypeID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("FreightType", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("Items", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("Pallets", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("PalletTypeID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("PalletType", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("PalletSpaces", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("Weight", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Width", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Height", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Length", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Cubic", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("StartAmount", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("EndAmount", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("NetAmount", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Density", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtItems", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtPallets", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtPalletTypeID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtPalletType", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtPalletSpaces", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtWeight", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtWidth", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtHeight", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtLength", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtCubic", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("QtDensity", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("ChargeQuantity", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("ChargingMethodID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("ChargeRate", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("TaxID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("LineTax", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("LineTotal", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("Comment", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("CubicWeight", GetType(Double)))
        ' DGWeight is text, matching the computed column in the query that combines the weight
        ' value and its type, while DGWeightValue and DGWeightType hold the parts.
        objDS.Tables(0).Columns.Add(New DataColumn("DGWeight", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGWeightValue", GetType(Decimal)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGWeightType", GetType(Char)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGClassID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGClass", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGSubClassID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGSubClass", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGUNIDNumber", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGShippingDesc", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGPackGroupID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGPackGroup", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGPackTypeDesc", GetType(String)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGNumberOfPacks", GetType(Integer)))
        objDS.Tables(0).Columns.Add(New DataColumn("DGQty", GetType(Double)))
        objDS.Tables(0).Columns.Add(New DataColumn("DG_UOMID", GetType(Long)))
        objDS.Tables(0).Columns.Add(New DataColumn("DG_UOM", GetType(String)))

        Return objDS
    End Function
    ''' <summary>
    ''' Loads the lines for one consignment and, as a side effect, rebuilds that consignment's
    ''' ConsignmentLines and DeletedLines arrays through PopulateLines. Returns the view over the
    ''' loaded table, or a new DataView with no table after an exception.
    ''' </summary>
    Public Shared Function GetCNQuoteLines(ByVal typTMS_Consignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Try
            Dim objDS As DataSet
            Dim sSQL As String = ""

            ' The condition starts with a space and WHERE because GetSQL_TMS_CNQuoteLine appends
            ' it directly after its last JOIN. The consignment ID is a number, so it is
            ' concatenated without quotes.
            sSQL = clsCNQuoteLine.GetSQL_TMS_CNQuoteLine(typConnection, " WHERE ConsignmentID = " & typTMS_Consignment.ID)
            objDS = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is replaced by the schema-only table and is also passed to the error
            ' handler with the connector's last exception, so the view below always has a table
            ' with the expected columns.
            If typConnection.dbcConnector.DatasetIsEmpty(objDS) = True Then
                objDS = InitialiseCNQuoteLinesDataset()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


            ' Runs on both a real result and the schema-only table, before the view is created.
            gcmlFunction.SetDefault(objDS)

            ' The view wraps the table itself, so edits made through the returned view change the
            ' table that PopulateLines reads.
            Dim dtvQuoteLines As New DataView(objDS.Tables(0))

            ' The Boolean result is not checked. A failure has already been reported by
            ' PopulateLines, and the view is still returned.
            PopulateLines(dtvQuoteLines, typTMS_Consignment, typConnection)

            Return dtvQuoteLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New DataView
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT for quote lines, with commodity, pallet, charging method and quoted pallet
    ''' codes looked up in the current language. sCondition is inserted verbatim between the joins
    ''' and ORDER BY. With the default "", every line in the table is returned. If the build throws,
    ''' the partly built text is returned.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNQuoteLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            ' ID, ConsignmentID and Description carry the table prefix because the joined Param
            ' tables have an ID column too, as the join conditions show.
            sSQL &= "  [TMS_CNQuoteLine].[ID] "
            sSQL &= ", [TMS_CNQuoteLine].[ConsignmentID] "
            sSQL &= ", [LineNumber] "
            sSQL &= ", [Reference] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [TMS_CNQuoteLine].[Description] "
            ' The literal ends with a comma and the next literal begins without one, so each
            ' fragment from GenerateMLFieldStatement must supply its own trailing comma for the
            ' column list to stay valid.
            sSQL &= ", [CommodityID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "CommodityParam", "CommodityParam_ML", "CommodityCode")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Description", "CommodityParam", "CommodityParam_ML", "CommodityDesc")
            sSQL &= "  [Items] "
            sSQL &= ", [Pallets] "
            sSQL &= ", [PalletTypeID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "PalletParam", "PalletParam_ML", "PalletType")
            sSQL &= "  [PalletSpaces] "
            sSQL &= ", [Weight] "
            sSQL &= ", [Width] "
            sSQL &= ", [Length] "
            sSQL &= ", [Height] "
            sSQL &= ", [Cubic] "
            sSQL &= ", [StartAmount] "
            sSQL &= ", [EndAmount] "
            sSQL &= ", [NetAmount] "
            sSQL &= ", [Density] "
            sSQL &= ", [ChargeQuantity] "
            sSQL &= ", [ChargingMethodID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "ChrgMethodParam", "ChrgMethodParam_ML", "ChargingMethod")
            sSQL &= "  [ChargeRate] "
            sSQL &= ", [ChargeFixedAmt] "
            sSQL &= ", [MinChargeAmt] "
            sSQL &= ", [TaxID] "
            sSQL &= ", [LineTax] "
            sSQL &= ", [LineTotal] "
            sSQL &= ", [Comment] "
            sSQL &= ", [QtItems] "
            sSQL &= ", [QtPallets] "
            sSQL &= ", [QtPalletTypeID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "QtPalletParam", "QtPalletParam_ML", "QtPalletType")
            sSQL &= "  [QtPalletSpaces] "
            sSQL &= ", [QtWeight] "
            sSQL &= ", [QtWidth] "
            sSQL &= ", [QtLength] "
            sSQL &= ", [QtHeight] "
            sSQL &= ", [QtCubic] "
            sSQL &= ", [QtDensity] "
            sSQL &= ", [FreightTypeID] "
            sSQL &= ", [DGFreightFlag] "

            ' FreightTypeParam is joined only to Param, with no language table, so the freight
            ' type code is the untranslated one. FlagField1 is exposed under the DGFreightFlag
            ' name.
            sSQL &= ", [FreightTypeParam].[Code] as [FreightType]"
            sSQL &= ", [FreightTypeParam].[FlagField1] as [DGFreightFlag]"
            sSQL &= ", [DGClassID] "
            sSQL &= ", [DGSubClassID] "
            sSQL &= ", [DGUNIDNumber] "
            sSQL &= ", [DGShippingDesc]"
            sSQL &= ", [DGPackGroupID] "
            sSQL &= ", [DGPackTypeDesc] "
            sSQL &= ", [DGNumberOfPacks] "
            sSQL &= ", [DGQty] "
            sSQL &= ", [DG_UOMID] "
            ' A non-zero weight is shown as its text followed immediately by the DGWeightType
            ' character. A zero weight gives an empty string rather than, for example, a 0 with a
            ' unit.
            sSQL &= ", Case When [DGWeightValue] <> 0 "
            sSQL &= "       Then CONVERT(VARCHAR(100), [DGWeightValue]) + [DGWeightType] "
            sSQL &= "  Else '' END AS [DGWeight]"
            sSQL &= ", [DGWeightValue] "
            sSQL &= ", [DGWeightType] "
            sSQL &= ", [CommodityDetailDesc] "
            sSQL &= ", [CalcDescription] "
            sSQL &= ", [PricedOK] "
            sSQL &= ", [CubicWeight] "
            sSQL &= ", [ManualPrice] "
            sSQL &= ", [UseManualPrice] "

            sSQL &= " FROM [TMS_CNQuoteLine] "
            ' LEFT JOINs keep a line even when its lookup ID matches no Param row. The looked-up
            ' columns are then null, which Populate_TMS_CNQuoteLine turns into "".
            sSQL &= " LEFT JOIN [Param] AS [CommodityParam] ON [TMS_CNQuoteLine].[CommodityID]  = [CommodityParam].[ID]"
            sSQL &= " LEFT JOIN [Param_ML] AS [CommodityParam_ML] ON [CommodityParam_ML].[ParamID] = [CommodityParam].[ID] "
            ' Each Param_ML join filters by language in its ON clause, not in WHERE, so a missing
            ' translation leaves that column null instead of removing the line.
            sSQL &= " AND [CommodityParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [Param] AS [PalletParam] ON [TMS_CNQuoteLine].[PalletTypeID]  = [PalletParam].[ID]"
            sSQL &= " LEFT JOIN [Param_ML] AS [PalletParam_ML] ON [PalletParam_ML].[ParamID] = [PalletParam].[ID] "
            sSQL &= " AND [PalletParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [Param] AS [ChrgMethodParam] ON [TMS_CNQuoteLine].[ChargingMethodID]  = [ChrgMethodParam].[ID]"
            sSQL &= " LEFT JOIN [Param_ML] AS [ChrgMethodParam_ML] ON [ChrgMethodParam_ML].[ParamID] = [ChrgMethodParam].[ID] "
            sSQL &= " AND [ChrgMethodParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [Param] AS [QtPalletParam] ON [TMS_CNQuoteLine].[QtPalletTypeID]  = [QtPalletParam].[ID]"
            sSQL &= " LEFT JOIN [Param_ML] AS [QtPalletParam_ML] ON [QtPalletParam_ML].[ParamID] = [QtPalletParam].[ID] "
            sSQL &= " AND [QtPalletParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [Param] AS [FreightTypeParam] ON [TMS_CNQuoteLine].[FreightTypeID]  = [FreightTypeParam].[ID]"
            ' The condition must be a complete WHERE clause, or empty, because ORDER BY follows it
            ' directly.
            sSQL &= sCondition

            ' Ordering by ID makes a view's row positions follow insertion order. PopulateLines
            ' adds lines to the array in that same order.
            sSQL &= " ORDER BY [TMS_CNQuoteLine].[ID] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds one UPDATE that rewrites every editable column of the line identified by its ID.
    ''' String fields go through the connector's Str2SQL, and numeric fields are concatenated as
    ''' they are. ConsignmentID is not in the SET list, so a line keeps the consignment it belongs
    ''' to.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNQuoteLine(ByVal typTMS_CNQuoteLine As LANTAVIA.Entities.cls_TMS_ConsignmentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CNQuoteLine

                sSQL = " UPDATE [TMS_CNQuoteLine] "
                sSQL &= " SET "

                sSQL &= "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [CommodityID] = " & .CommodityID
                sSQL &= ", [Items] = " & .Items
                sSQL &= ", [Pallets] = " & .Pallets
                sSQL &= ", [PalletTypeID] = " & .PalletTypeID
                sSQL &= ", [PalletSpaces] = " & .PalletSpaces
                sSQL &= ", [Weight] = " & .Weight
                sSQL &= ", [Width] = " & .Width
                sSQL &= ", [Length] = " & .Length
                sSQL &= ", [Height] = " & .Height
                sSQL &= ", [Cubic] = " & .Cubic
                sSQL &= ", [StartAmount] = " & .StartAmount
                sSQL &= ", [EndAmount] = " & .EndAmount
                sSQL &= ", [NetAmount] = " & .NetAmount
                sSQL &= ", [Density] = " & .Density
                sSQL &= ", [ChargeQuantity] = " & .ChargeQuantity
                sSQL &= ", [ChargingMethodID] = " & .ChargingMethodID
                sSQL &= ", [ChargeRate] = " & .ChargeRate
                sSQL &= ", [ChargeFixedAmt] = " & .ChargeFixedAmt
                sSQL &= ", [MinChargeAmt] = " & .MinChargeAmt
                sSQL &= ", [TaxID] = " & .TaxID
                sSQL &= ", [LineTax] = " & .LineTax
                sSQL &= ", [LineTotal] = " & .LineTotal
                sSQL &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", [QtItems] = " & .QtItems
                sSQL &= ", [QtPallets] = " & .QtPallets
                sSQL &= ", [QtPalletTypeID] = " & .QtPalletTypeID
                sSQL &= ", [QtPalletSpaces] = " & .QtPalletSpaces
                sSQL &= ", [QtWeight] = " & .QtWeight
                sSQL &= ", [QtWidth] = " & .QtWidth
                sSQL &= ", [QtLength] = " & .QtLength
                sSQL &= ", [QtHeight] = " & .QtHeight
                sSQL &= ", [QtCubic] = " & .QtCubic
                sSQL &= ", [QtDensity] = " & .QtDensity
                sSQL &= ", [FreightTypeID] = " & .FreightTypeID
                sSQL &= ", [DGFreightFlag] = " & .DGFreightFlag
                sSQL &= ", [DGClassID] = " & .DGClassID
                sSQL &= ", [DGSubClassID] = " & .DGSubClassID
                sSQL &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL &= ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL &= ", [DGPackGroupID] = " & .DGPackGroupID
                sSQL &= " ,[DGPackTypeDesc] = " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                sSQL &= ", [DGNumberOfPacks] = " & .DGNumberOfPacks
                sSQL &= ", [DGQty] = " & .DGQty
                sSQL &= ", [DG_UOMID] = " & .DG_UOMID
                sSQL &= ", [DGWeightValue] = " & .DGWeightValue
                sSQL &= " ,[DGWeightType] = " & typConnection.dbcConnector.Str2SQL(.DGWeightType)
                ' The builder fields are written as their current full text.
                sSQL &= ", [CommodityDetailDesc] = " & typConnection.dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                sSQL &= ", [CalcDescription] = " & typConnection.dbcConnector.Str2SQL(.CalcDescription.ToString)
                sSQL &= ", [PricedOK] = " & .PricedOK
                sSQL &= ", [CubicWeight] = " & .CubicWeight
                sSQL &= ", [ManualPrice] = " & .ManualPrice
                sSQL &= ", [UseManualPrice] = " & .UseManualPrice
                ' The WHERE uses only the line's ID. SaveQuoteLines calls this only when that ID
                ' is positive.
                sSQL &= " WHERE [ID] = " & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_TMS_CNQuoteLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typTMS_CNQuoteLine As LANTAVIA.Entities.cls_TMS_ConsignmentLine, Optional ByVal sConsignmentIDSQL As String = "") As String
        Dim sSQL As String = ""

        Try
            With typTMS_CNQuoteLine
                sSQL = " INSERT INTO [TMS_CNQuoteLine] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ConsignmentID] "
                sSQL = sSQL & ", [LineNumber] "
                sSQL = sSQL & ", [Reference] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [CommodityID] "
                sSQL = sSQL & ", [Items] "
                sSQL = sSQL & ", [Pallets] "
                sSQL = sSQL & ", [PalletTypeID] "
                sSQL = sSQL & ", [PalletSpaces] "
                sSQL = sSQL & ", [Weight] "
                sSQL = sSQL & ", [Width] "
                sSQL = sSQL & ", [Length] "
                sSQL = sSQL & ", [Height] "
                sSQL = sSQL & ", [Cubic] "
                sSQL = sSQL & ", [StartAmount] "
                sSQL = sSQL & ", [EndAmount] "
                sSQL = sSQL & ", [NetAmount] "
                sSQL = sSQL & ", [Density] "
                sSQL = sSQL & ", [ChargeQuantity] "
                sSQL = sSQL & ", [ChargingMethodID] "
                sSQL = sSQL & ", [ChargeRate] "
                sSQL = sSQL & ", [ChargeFixedAmt] "
                sSQL = sSQL & ", [MinChargeAmt] "
                sSQL = sSQL & ", [TaxID] "
                sSQL = sSQL & ", [LineTax] "
                sSQL = sSQL & ", [LineTotal] "
                sSQL = sSQL & ", [Comment] "
                sSQL = sSQL & ", [QtItems] "
                sSQL = sSQL & ", [QtPallets] "
                sSQL = sSQL & ", [QtPalletTypeID] "
                sSQL = sSQL & ", [QtPalletSpaces] "
                sSQL = sSQL & ", [QtWeight] "
                sSQL = sSQL & ", [QtWidth] "
                sSQL = sSQL & ", [QtLength] "
                sSQL = sSQL & ", [QtHeight] "
                sSQL = sSQL & ", [QtCubic] "
                sSQL = sSQL & ", [QtDensity] "
                sSQL = sSQL & ", [FreightTypeID] "
                sSQL = sSQL & ", [DGFreightFlag] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGSubClassID] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGPackGroupID] "
                sSQL = sSQL & ", [DGPackTypeDesc] "
                sSQL = sSQL & ", [DGNumberOfPacks] "
                sSQL = sSQL & ", [DGQty] "
                sSQL = sSQL & ", [DG_UOMID] "
                sSQL = sSQL & ", [DGWeightValue] "
                sSQL = sSQL & ", [DGWeightType] "
                sSQL = sSQL & ", [CommodityDetailDesc] "
                sSQL = sSQL & ", [CalcDescription] "
                sSQL = sSQL & ", [PricedOK] "
                sSQL = sSQL & ", [CubicWeight] "
                sSQL = sSQL & ", [ManualPrice] "
                sSQL = sSQL & ", [UseManualPrice] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' A non-empty argument, such as a literal ID or any SQL expression, replaces the
                ' variable. SaveQuoteLines passes nothing, so its INSERTs always use
                ' @ConsignmentID.
                If sConsignmentIDSQL.Length > 0 Then
                    sSQL &= " " & sConsignmentIDSQL & " "
                Else
                    ' @ConsignmentID is not declared here or in SaveQuoteLines, so the batch that
                    ' runs this INSERT must declare and set it.
                    sSQL = sSQL & "  @ConsignmentID "
                End If

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .CommodityID
                sSQL = sSQL & ", " & .Items
                sSQL = sSQL & ", " & .Pallets
                sSQL = sSQL & ", " & .PalletTypeID
                sSQL = sSQL & ", " & .PalletSpaces
                sSQL = sSQL & ", " & .Weight
                sSQL = sSQL & ", " & .Width
                sSQL = sSQL & ", " & .Length
                sSQL = sSQL & ", " & .Height
                sSQL = sSQL & ", " & .Cubic
                sSQL = sSQL & ", " & .StartAmount
                sSQL = sSQL & ", " & .EndAmount
                sSQL = sSQL & ", " & .NetAmount
                sSQL = sSQL & ", " & .Density
                sSQL = sSQL & ", " & .ChargeQuantity
                sSQL = sSQL & ", " & .ChargingMethodID
                sSQL = sSQL & ", " & .ChargeRate
                sSQL = sSQL & ", " & .ChargeFixedAmt
                sSQL = sSQL & ", " & .MinChargeAmt
                sSQL = sSQL & ", " & .TaxID
                sSQL = sSQL & ", " & .LineTax
                sSQL = sSQL & ", " & .LineTotal
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL = sSQL & ", " & .QtItems
                sSQL = sSQL & ", " & .QtPallets
                sSQL = sSQL & ", " & .QtPalletTypeID
                sSQL = sSQL & ", " & .QtPalletSpaces
                sSQL = sSQL & ", " & .QtWeight
                sSQL = sSQL & ", " & .QtWidth
                sSQL = sSQL & ", " & .QtLength
                sSQL = sSQL & ", " & .QtHeight
                sSQL = sSQL & ", " & .QtCubic
                sSQL = sSQL & ", " & .QtDensity
                sSQL = sSQL & ", " & .FreightTypeID
                sSQL = sSQL & ", " & .DGFreightFlag
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & .DGPackGroupID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                sSQL = sSQL & ", " & .DGNumberOfPacks
                sSQL = sSQL & ", " & .DGQty
                sSQL = sSQL & ", " & .DG_UOMID
                sSQL = sSQL & ", " & .DGWeightValue
                ' A DGWeightType equal to its type's default is stored as 'K'. The UPDATE writes
                ' the value through Str2SQL without this substitution.
                If .DGWeightType = Nothing Then
                    sSQL = sSQL & ", 'K'"
                Else
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGWeightType)
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CalcDescription.ToString)
                sSQL = sSQL & ", " & .PricedOK
                sSQL = sSQL & ", " & .CubicWeight
                sSQL = sSQL & ", " & .ManualPrice
                sSQL = sSQL & ", " & .UseManualPrice
                ' Closing the VALUES list here leaves the statement complete, so SaveQuoteLines
                ' can append vbCrLf and the next statement.
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a single-row DELETE by line ID. SaveQuoteLines calls it only for IDs greater than 0
    ''' taken from DeletedLines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNQuoteLine(ByVal lConsignmentLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' The ID is a Long, so it is concatenated without quotes. Any value, including 0 or a
            ' negative, produces a statement.
            sSQL = "DELETE FROM TMS_CNQuoteLine WHERE ID = " & lConsignmentLineID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
End Class
