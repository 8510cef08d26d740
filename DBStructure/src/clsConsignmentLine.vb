''' <summary>
''' Loads, saves and builds the SQL for the freight lines of a consignment, stored in
''' TMS_ConsignmentLine (or read from TMS_ConsignmentTemplateLine for templates), and the
''' planning (tracking) records that are created from those lines.
''' </summary>
Public Class clsConsignmentLine

#Region "Get and Populate"

    ''' <summary>
    ''' Reads the lines of the consignment into typConsignment.ConsignmentLines (an empty array when
    ''' there are none) together with their dangerous goods lines. TMS_CNItemLine, InActual or
    ''' bIncludeItemLines also load each line's item lines.
    ''' </summary>
    Public Shared Function GetConsignmentLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars,
                                               Optional ByVal eTable As EnumConsignmentLineTable = EnumConsignmentLineTable.ConsignmentLine,
                                               Optional ByVal bIncludeItemLines As Boolean = False) As Boolean
        ' This overload replaces typConsignment.ConsignmentLines every time it is called. The
        ' array overload always returns an array, so after this call the property is never
        ' Nothing.
        Try
            ' The array overload reports its own query errors and returns an empty array instead
            ' of throwing. A failed read therefore still gives True here, with no lines.
            typConsignment.ConsignmentLines = GetConsignmentLines(typConsignment.ID, typConnection, eTable, bIncludeItemLines)
            ' Template lines have no dangerous goods lines to attach, and an empty line list has
            ' nothing to attach them to, so both skip PopulateLineDGClasses.
            If eTable <> EnumConsignmentLineTable.ConsignmentTemplateLine AndAlso typConsignment.ConsignmentLines.Length > 0 Then
                clsConsignmentLineDG.PopulateLineDGClasses(typConsignment, typConnection)
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' False only when something in this method throws, for example inside
            ' PopulateLineDGClasses.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one consignment in ID order; an empty array when there are none or on
    ''' an error.
    ''' </summary>
    Public Shared Function GetConsignmentLines(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars,
                                               ByVal eTable As EnumConsignmentLineTable, ByVal bIncludeItemLines As Boolean) As cls_TMS_ConsignmentLine()
        Dim lstLines As New List(Of cls_TMS_ConsignmentLine)
        Try
            ' The same Hashtable goes to GetSQL_TMS_ConsignmentLine, which adds @LanguageID, and
            ' then to GetDataSet. Both parameters must be in it when the query runs.
            Dim htParameters As New Hashtable From {{"@ConsignmentID", lConsignmentID}}
            ' The SQL argument is evaluated before GetDataSet runs, so @LanguageID is already in
            ' htParameters by the time it is used.
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_TMS_ConsignmentLine(" WHERE L.[ConsignmentID] = @ConsignmentID", typConnection, htParameters, eTable), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Item lines are loaded when the caller asks, or when the table is
                    ' TMS_CNItemLine or InActual. The test below still keeps template lines from
                    ' ever getting item lines.
                    Dim bItemLines As Boolean = bIncludeItemLines OrElse eTable = EnumConsignmentLineTable.TMS_CNItemLine OrElse eTable = EnumConsignmentLineTable.InActual
                    For Each drwLine As DataRow In dtsLines.Tables(0).Rows
                        Dim typLine As cls_TMS_ConsignmentLine = Populate_TMS_ConsignmentLine(drwLine, typConnection)
                        If bItemLines AndAlso eTable <> EnumConsignmentLineTable.ConsignmentTemplateLine Then
                            ' One extra query per line, so a consignment with 5 lines costs 6
                            ' queries. Each query gets its own Hashtable because the parameter
                            ' value differs per line.
                            typLine.CNItemLines = clsCNItemLine.GetTMS_CNItemLineList(" WHERE [ConsignmentLineID] = @ConsignmentLineID", typConnection, New Hashtable From {{"@ConsignmentLineID", typLine.ID}})
                        End If
                        lstLines.Add(typLine)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On a query error the list is empty. If an exception stops the loop, the lines read
        ' before it are still returned.
        Return lstLines.ToArray
    End Function

    ''' <summary>
    ''' The lines with their commodity code and description in the current language. sCondition is
    ''' appended as it stands and names the line table as L. The language ID goes into htParameters.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentLine(ByVal sCondition As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable,
                                                      Optional ByVal eTable As EnumConsignmentLineTable = EnumConsignmentLineTable.ConsignmentLine) As String
        Dim sSQL As String = ""
        Try
            ' L.* keeps every column of whichever line table is chosen below.
            ' Populate_TMS_ConsignmentLine relies on that for the columns it reads by name.
            sSQL = " SELECT L.*, "
            ' The last argument, CommodityCode, is the column name Populate_TMS_ConsignmentLine
            ' reads the commodity code from.
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "CommodityParam", "CommodityParam_ML", "CommodityCode")
            ' Falls back to the base Param description when there is no translation row for the
            ' current language.
            sSQL &= " ISNULL([CommodityParam_ML].[Description], [CommodityParam].[Description]) AS [CommodityDesc] "
            ' Both tables are given the alias L, so the caller's condition and the ORDER BY work
            ' the same for template and consignment lines.
            If eTable = EnumConsignmentLineTable.ConsignmentTemplateLine Then
                sSQL &= " FROM [TMS_ConsignmentTemplateLine] AS L "
            Else
                sSQL &= " FROM [TMS_ConsignmentLine] AS L "
            End If
            ' LEFT JOINs keep lines that have no commodity. Their code and description come back
            ' NULL and stay at their defaults when populated.
            sSQL &= " LEFT JOIN [Param] AS [CommodityParam] ON L.[CommodityID] = [CommodityParam].[ID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [CommodityParam_ML] ON [CommodityParam_ML].[ParamID] = [CommodityParam].[ID] "
            ' The language test is in the ON clause rather than a WHERE. A missing translation
            ' therefore only empties the translated fields and never drops the line.
            sSQL &= " AND [CommodityParam_ML].[LanguageID] = @LanguageID "
            ' This is written into the caller's Hashtable, so the caller must execute the SQL with
            ' that same table.
            htParameters("@LanguageID") = sysInfo.CurrentLanguageID
            ' The condition comes after the joins and before ORDER BY. It can use L and the
            ' commodity aliases, but must not add its own ORDER BY.
            sSQL &= " " & sCondition
            sSQL &= " ORDER BY L.[ID] "
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this method. A
            ' caller that executes it logs the failure instead of running a partial select.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Fills a line from one row. Columns the row lacks (the template table holds fewer) and NULLs
    ''' leave the property at its default.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentLine(ByVal drwLine As DataRow, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentLine
        ' A line object is always returned. If a column throws partway, the properties after it
        ' keep their defaults.
        Dim typLine As New cls_TMS_ConsignmentLine
        Try
            With typLine
                ' Numeric columns go through Val, which reads the leading number with a full stop
                ' as the decimal separator and gives 0 for an empty string. For example "12.5"
                ' gives 12.5 and "" gives 0.
                .ID = Val(clsCommonFunctions.ColumnValue(drwLine, "ID"))
                .ConsignmentID = Val(clsCommonFunctions.ColumnValue(drwLine, "ConsignmentID"))
                ' Text columns are taken as read, without Val, so an absent or NULL column leaves
                ' whatever ColumnValue returns for it.
                .LineNumber = clsCommonFunctions.ColumnValue(drwLine, "LineNumber")
                .Reference = clsCommonFunctions.ColumnValue(drwLine, "Reference")
                .ProductID = Val(clsCommonFunctions.ColumnValue(drwLine, "ProductID"))
                .Description = clsCommonFunctions.ColumnValue(drwLine, "Description")
                .CommodityID = Val(clsCommonFunctions.ColumnValue(drwLine, "CommodityID"))
                ._CommodityCode = clsCommonFunctions.ColumnValue(drwLine, "CommodityCode")
                ._CommodityDescription = clsCommonFunctions.ColumnValue(drwLine, "CommodityDesc")
                .Items = Val(clsCommonFunctions.ColumnValue(drwLine, "Items"))
                .Pallets = Val(clsCommonFunctions.ColumnValue(drwLine, "Pallets"))
                .PalletTypeID = Val(clsCommonFunctions.ColumnValue(drwLine, "PalletTypeID"))
                .PalletSpaces = Val(clsCommonFunctions.ColumnValue(drwLine, "PalletSpaces"))
                .Weight = Val(clsCommonFunctions.ColumnValue(drwLine, "Weight"))
                .Width = Val(clsCommonFunctions.ColumnValue(drwLine, "Width"))
                .Length = Val(clsCommonFunctions.ColumnValue(drwLine, "Length"))
                .Height = Val(clsCommonFunctions.ColumnValue(drwLine, "Height"))
                .Cubic = Val(clsCommonFunctions.ColumnValue(drwLine, "Cubic"))
                .Density = Val(clsCommonFunctions.ColumnValue(drwLine, "Density"))
                .CubicWeight = Val(clsCommonFunctions.ColumnValue(drwLine, "CubicWeight"))
                .ChargeQuantity = Val(clsCommonFunctions.ColumnValue(drwLine, "ChargeQuantity"))
                .ChargingMethodID = Val(clsCommonFunctions.ColumnValue(drwLine, "ChargingMethodID"))
                .ChargeRate = Val(clsCommonFunctions.ColumnValue(drwLine, "ChargeRate"))
                .ChargeFixedAmt = Val(clsCommonFunctions.ColumnValue(drwLine, "ChargeFixedAmt"))
                .MinChargeAmt = Val(clsCommonFunctions.ColumnValue(drwLine, "MinChargeAmt"))
                .TaxID = Val(clsCommonFunctions.ColumnValue(drwLine, "TaxID"))
                .LineTax = Val(clsCommonFunctions.ColumnValue(drwLine, "LineTax"))
                .LineTotal = Val(clsCommonFunctions.ColumnValue(drwLine, "LineTotal"))
                .Comment = clsCommonFunctions.ColumnValue(drwLine, "Comment")
                .DGClassID = Val(clsCommonFunctions.ColumnValue(drwLine, "DGClassID"))
                .DGSubClassID = Val(clsCommonFunctions.ColumnValue(drwLine, "DGSubClassID"))
                .DGUNIDNumber = clsCommonFunctions.ColumnValue(drwLine, "DGUNIDNumber")
                .DGShippingDesc = clsCommonFunctions.ColumnValue(drwLine, "DGShippingDesc")
                .DGPackGroupID = Val(clsCommonFunctions.ColumnValue(drwLine, "DGPackGroupID"))
                .DGPackTypeDesc = clsCommonFunctions.ColumnValue(drwLine, "DGPackTypeDesc")
                .DGNumberOfPacks = Val(clsCommonFunctions.ColumnValue(drwLine, "DGNumberOfPacks"))
                .DGQty = Val(clsCommonFunctions.ColumnValue(drwLine, "DGQty"))
                .DG_UOMID = Val(clsCommonFunctions.ColumnValue(drwLine, "DG_UOMID"))
                .DGWeightValue = Val(clsCommonFunctions.ColumnValue(drwLine, "DGWeightValue"))
                ' DGWeightType is assigned only when the column holds text. An empty value keeps
                ' the property's own default instead of overwriting it with an empty string.
                If clsCommonFunctions.ColumnValue(drwLine, "DGWeightType") <> "" Then .DGWeightType = clsCommonFunctions.ColumnValue(drwLine, "DGWeightType")
                .FreightTypeID = Val(clsCommonFunctions.ColumnValue(drwLine, "FreightTypeID"))
                ' Flags may be stored as -1 (VB True) or 1; any non-zero value is Yes.
                .DGFreightFlag = If(Val(clsCommonFunctions.ColumnValue(drwLine, "DGFreightFlag")) <> 0, YesNoType.Yes, YesNoType.No)
                ' Same non-zero rule as DGFreightFlag, so both -1 and 1 read as Yes.
                .LimitedDGQuantityFlag = If(Val(clsCommonFunctions.ColumnValue(drwLine, "LimitedDGQuantityFlag")) <> 0, YesNoType.Yes, YesNoType.No)
                .UOMID = Val(clsCommonFunctions.ColumnValue(drwLine, "UOMID"))
                .ProdAltUOMID = Val(clsCommonFunctions.ColumnValue(drwLine, "ProdAltUOMID"))
                .CustomerOrderLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "CustomerOrderLineID"))
                .StockOrderLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "StockOrderLineID"))
                .PackageTypeID = Val(clsCommonFunctions.ColumnValue(drwLine, "PackageTypeID"))
                ' PricedOK and the manual price and varies flags hold the number Val read.
                ' ValueList writes them back as numbers, PricedOK through CInt.
                .PricedOK = Val(clsCommonFunctions.ColumnValue(drwLine, "PricedOK"))
                .ManualPrice = Val(clsCommonFunctions.ColumnValue(drwLine, "ManualPrice"))
                .UseManualPrice = Val(clsCommonFunctions.ColumnValue(drwLine, "UseManualPrice"))
                .HeightVariesFlag = Val(clsCommonFunctions.ColumnValue(drwLine, "HeightVariesFlag"))
                .WidthVariesFlag = Val(clsCommonFunctions.ColumnValue(drwLine, "WidthVariesFlag"))
                .LengthVariesFlag = Val(clsCommonFunctions.ColumnValue(drwLine, "LengthVariesFlag"))
                ' Appended rather than assigned. These two properties are text builders on the
                ' line, and ValueList stores them with ToString.
                .CommodityDetailDesc.Append(clsCommonFunctions.ColumnValue(drwLine, "CommodityDetailDesc"))
                .CalcDescription.Append(clsCommonFunctions.ColumnValue(drwLine, "CalcDescription"))
                ' Without stored declared values, the declared measures start equal to the actual
                ' ones, as on quote lines.
                If drwLine.Table.Columns.Contains("DeclaredItems") Then
                    ' Decided per row by whether the result set has a DeclaredItems column, not by
                    ' the column's value. A NULL DeclaredItems in a table that has the column
                    ' gives 0, not the actual count.
                    .DeclaredItems = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredItems"))
                    .DeclaredPallets = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredPallets"))
                    .DeclaredWeight = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredWeight"))
                    .DeclaredWidth = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredWidth"))
                    .DeclaredLength = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredLength"))
                    .DeclaredHeight = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredHeight"))
                    .DeclaredCubic = Val(clsCommonFunctions.ColumnValue(drwLine, "DeclaredCubic"))
                Else
                    ' Example: a row with Items 4 and Weight 120 and no declared columns gives
                    ' DeclaredItems 4 and DeclaredWeight 120.
                    .DeclaredItems = .Items
                    .DeclaredPallets = .Pallets
                    .DeclaredWeight = .Weight
                    .DeclaredWidth = .Width
                    .DeclaredLength = .Length
                    .DeclaredHeight = .Height
                    .DeclaredCubic = .Cubic
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' The insert of one line. sConsignmentIDSQL, when given, is placed as SQL text in place of the
    ''' line's ConsignmentID (for example "@ConsignmentID" inside a batch). With htParameters the
    ''' values are taken as parameters, else they are written into the text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As cls_TMS_ConsignmentLine, ByVal typConnection As IConnectionVars, Optional ByVal sConsignmentIDSQL As String = "", Optional ByVal htParameters As Hashtable = Nothing) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ConsignmentLine
                ' ColumnList begins with a comma, so it follows [ConsignmentID] directly. The
                ' value side must start with the consignment ID in the same way.
                sSQL = " INSERT INTO [TMS_ConsignmentLine] ( [ConsignmentID] " & ColumnList() & " ) " & vbNewLine
                sSQL &= " VALUES ( "
                ' The order of precedence is explicit SQL text, then a parameter, then a literal.
                ' SaveConsignmentLines passes "" and a Hashtable, so it takes the parameter
                ' branch.
                If sConsignmentIDSQL.Length > 0 Then
                    sSQL &= " " & sConsignmentIDSQL & " "
                ElseIf htParameters IsNot Nothing Then
                    sSQL &= " @ConsignmentID "
                    ' ValueList names its parameters @Value0, @Value1 and so on, so @ConsignmentID
                    ' does not collide with them in the shared table.
                    htParameters("@ConsignmentID") = .ConsignmentID
                Else
                    sSQL &= " " & .ConsignmentID & " "
                End If
                ' ValueList has no leading separator, unlike ColumnList, so the comma after the
                ' consignment ID is added here.
                sSQL &= ", " & String.Join(", ", ValueList(typTMS_ConsignmentLine, typConnection, htParameters))
                sSQL &= " ) " & vbNewLine
            End With
        Catch ex As Exception
            ' As in the select builder, a failure returns a LogCriticalError call naming this
            ' method instead of a partial insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column of the line, keyed by its ID. ConsignmentID is not changed.
    ''' The values go into htParameters.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As cls_TMS_ConsignmentLine, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As String
        Dim sSQL As String = ""
        Try
            ' Splitting ColumnList on commas gives an empty first piece, from its leading comma,
            ' which the Where drops. For example ", [LineNumber], [Reference]" gives
            ' "[LineNumber]" and "[Reference]".
            Dim arrColumns() As String = ColumnList().Split(","c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToArray
            ' The values come back in ColumnList order, so index iCol pairs each column with its
            ' value.
            Dim lstValues As List(Of String) = ValueList(typTMS_ConsignmentLine, typConnection, htParameters)
            sSQL = " UPDATE [TMS_ConsignmentLine] SET "
            For iCol As Integer = 0 To arrColumns.Length - 1
                ' With parameters the first pass gives " [LineNumber] = @Value0" and the next ",
                ' [Reference] = @Value1".
                sSQL &= If(iCol = 0, " ", ", ") & arrColumns(iCol) & " = " & lstValues(iCol)
            Next
            ' @ID is a separate name from the @Value parameters, so the key cannot be mistaken for
            ' a column value.
            sSQL &= " WHERE [ID] = @ID " & vbNewLine
            htParameters("@ID") = typTMS_ConsignmentLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The stored columns after ConsignmentID, each preceded by a comma. The value list pairs with
    ''' it by position.
    ''' </summary>
    Private Shared Function ColumnList() As String
        ' Order must match ValueList exactly. A column added here needs its value added at the
        ' same position there, or insert and update pair columns with the wrong values.
        Return ", [LineNumber], [Reference], [ProductID], [Description], [CommodityID], [Items], [Pallets], [PalletTypeID], [PalletSpaces]" &
               ", [Weight], [Width], [Length], [Height], [Cubic], [Density], [CubicWeight], [ChargeQuantity], [ChargingMethodID], [ChargeRate]" &
               ", [ChargeFixedAmt], [MinChargeAmt], [TaxID], [LineTax], [LineTotal], [Comment], [DGClassID], [DGSubClassID], [DGUNIDNumber]" &
               ", [DGShippingDesc], [DGPackGroupID], [DGPackTypeDesc], [DGNumberOfPacks], [DGQty], [DG_UOMID], [DGWeightValue], [DGWeightType]" &
               ", [FreightTypeID], [DGFreightFlag], [LimitedDGQuantityFlag], [UOMID], [ProdAltUOMID], [CustomerOrderLineID], [StockOrderLineID]" &
               ", [PackageTypeID], [PricedOK], [ManualPrice], [UseManualPrice], [HeightVariesFlag], [WidthVariesFlag], [LengthVariesFlag]" &
               ", [CommodityDetailDesc], [CalcDescription], [DeclaredItems], [DeclaredPallets], [DeclaredWeight], [DeclaredWidth]" &
               ", [DeclaredLength], [DeclaredHeight], [DeclaredCubic] "
    End Function

    ''' <summary>
    ''' The values as SQL literals in ColumnList order. Numbers are written with a full stop as
    ''' decimal separator. With htParameters the list holds parameter names (@Value0, @Value1, ...)
    ''' and the values go into htParameters.
    ''' </summary>
    Private Shared Function ValueList(ByVal typLine As cls_TMS_ConsignmentLine, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As List(Of String)
        Dim lstValues As New List(Of String)
        ' The name comes from the count before Add, so the stored value and the name in the list
        ' share an index. The first call stores @Value0 and lists "@Value0".
        Dim AddParameter = Sub(oValue As Object)
                               htParameters("@Value" & lstValues.Count) = oValue
                               lstValues.Add("@Value" & lstValues.Count)
                           End Sub
        ' A Nothing string becomes an empty string. Without parameters the text is written through
        ' Str2SQL, otherwise it is passed as a parameter.
        Dim AddText = Sub(sValue As String) If htParameters Is Nothing Then lstValues.Add(typConnection.dbcConnector.Str2SQL(If(sValue, ""))) Else AddParameter(If(sValue, ""))
        ' InvariantCulture writes 12.5 as "12.5" whatever the machine's culture, which matches how
        ' Val reads numbers back.
        Dim AddNum = Sub(oValue As Object) If htParameters Is Nothing Then lstValues.Add(Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)) Else AddParameter(oValue)
        With typLine
            AddText(.LineNumber) : AddText(.Reference) : AddNum(.ProductID) : AddText(.Description) : AddNum(.CommodityID)
            AddNum(.Items) : AddNum(.Pallets) : AddNum(.PalletTypeID) : AddNum(.PalletSpaces)
            AddNum(.Weight) : AddNum(.Width) : AddNum(.Length) : AddNum(.Height) : AddNum(.Cubic) : AddNum(.Density) : AddNum(.CubicWeight)
            AddNum(.ChargeQuantity) : AddNum(.ChargingMethodID) : AddNum(.ChargeRate)
            AddNum(.ChargeFixedAmt) : AddNum(.MinChargeAmt) : AddNum(.TaxID) : AddNum(.LineTax) : AddNum(.LineTotal) : AddText(.Comment)
            AddNum(.DGClassID) : AddNum(.DGSubClassID) : AddText(.DGUNIDNumber)
            AddText(.DGShippingDesc) : AddNum(.DGPackGroupID) : AddText(.DGPackTypeDesc) : AddNum(.DGNumberOfPacks) : AddNum(.DGQty) : AddNum(.DG_UOMID)
            AddNum(.DGWeightValue) : AddText(.DGWeightType)
            ' The enum flags are converted to Integer so they are stored as numbers.
            AddNum(.FreightTypeID) : AddNum(CInt(.DGFreightFlag)) : AddNum(CInt(.LimitedDGQuantityFlag)) : AddNum(.UOMID) : AddNum(.ProdAltUOMID)
            AddNum(.CustomerOrderLineID) : AddNum(.StockOrderLineID)
            AddNum(.PackageTypeID) : AddNum(CInt(.PricedOK)) : AddNum(.ManualPrice) : AddNum(.UseManualPrice)
            AddNum(.HeightVariesFlag) : AddNum(.WidthVariesFlag) : AddNum(.LengthVariesFlag)
            ' The two text builders are stored as their current text.
            AddText(.CommodityDetailDesc.ToString) : AddText(.CalcDescription.ToString)
            AddNum(.DeclaredItems) : AddNum(.DeclaredPallets) : AddNum(.DeclaredWeight) : AddNum(.DeclaredWidth)
            AddNum(.DeclaredLength) : AddNum(.DeclaredHeight) : AddNum(.DeclaredCubic)
        End With
        Return lstValues
    End Function

    Public Shared Function GetSQL_Delete_TMS_ConsignmentLine(ByVal lConsignmentLineID As Long, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As String
        ' One parameter serves both statements. The dangerous goods rows of the line are deleted
        ' before the line itself, in one batch.
        htParameters("@ConsignmentLineID") = lConsignmentLineID
        Return " DELETE FROM [TMS_ConsignmentLineDG] WHERE [ConsignmentLineID] = @ConsignmentLineID " & vbNewLine &
               " DELETE FROM [TMS_ConsignmentLine] WHERE [ID] = @ConsignmentLineID " & vbNewLine
    End Function
#End Region

#Region "Save"

    ''' <summary>
    ''' Saves the consignment's lines under typConsignment.ID: new lines are inserted and take their
    ''' new ID, stored lines are updated, DeletedLines are removed, and each line's dangerous goods
    ''' lines are saved after it. Statements run through ExecTransaction, inside the caller's
    ''' transaction when one is open. Nothing to save is success.
    ''' </summary>
    Public Shared Function SaveConsignmentLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Deletions run before any insert or update, each as its own ExecTransaction. IDs of 0
            ' or less are skipped because such lines were never stored.
            If typConsignment.DeletedLines IsNot Nothing Then
                For Each lDeletedID As Long In typConsignment.DeletedLines
                    Dim htParameters As New Hashtable
                    ' Returns False at the first failed delete. The remaining deletes and all line
                    ' saves are then skipped.
                    If lDeletedID > 0 AndAlso Not typConnection.dbcConnector.ExecTransaction(GetSQL_Delete_TMS_ConsignmentLine(lDeletedID, typConnection, htParameters), htParameters) Then Return False
                Next
            End If

            ' With no lines left to save, the deletions already done count as success.
            If typConsignment.ConsignmentLines Is Nothing Then Return True

            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' Every line is pointed at the header's ID, so the lines of a newly inserted
                ' consignment carry its new ID.
                typLine.ConsignmentID = typConsignment.ID
                ' A fresh Hashtable for each statement keeps one line's parameters from leaking
                ' into the next.
                Dim htParameters As New Hashtable
                ' An ID above 0 means the line is already stored. 0 or a negative ID means it is
                ' new.
                If typLine.ID > 0 Then
                    If Not typConnection.dbcConnector.ExecTransaction(GetSQL_Update_TMS_ConsignmentLine(typLine, typConnection, htParameters), htParameters) Then Return False
                Else
                    If Not typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_TMS_ConsignmentLine(typLine, typConnection, "", htParameters), htParameters) Then Return False
                    ' Read straight after its own insert, before any other statement runs.
                    typLine.ID = typConnection.dbcConnector.Identity()
                End If
                ' Dangerous goods lines are saved after their line, so a new line already has its
                ' ID from Identity.
                If Not clsConsignmentLineDG.SaveConsignmentLineDGs(typLine, typConsignment.ID, typConnection) Then Return False
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception part-way leaves the lines handled so far as they are, and returns
            ' False.
            Return False
        End Try
    End Function
#End Region

#Region "Planning records"

    ''' <summary>
    ''' A proposed planning record at the consignment's delivery depot (location type Depot). For a
    ''' split consignment one record per item line (of typLine only when its ID is set), otherwise
    ''' one record for the whole consignment. bProposed marks the record proposed in; otherwise it
    ''' is recorded as actually in.
    ''' </summary>
    Public Shared Function GetSQL_CreateDepotRecord(ByVal typConsignment As cls_TMS_Consignment, ByVal typLine As cls_TMS_ConsignmentLine,
                                                    ByVal typConnection As IConnectionVars, ByVal bIsSplit As Boolean, ByVal bProposed As Boolean) As String
        Dim sSQL As String = ""
        Try
            ' The location type and status are looked up as PARAM IDs from their enum values. The
            ' rows store those IDs, not the enum numbers.
            Dim lLocationTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Depot), ReturnTypes.NumField1, False)
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(If(bProposed, e_TrackingStatus.Proposed, e_TrackingStatus.eAtDepot)), ReturnTypes.NumField1, False)
            ' These fill InProposedFlag and InActualFlag: proposed gives 1, 0 and actual gives 0,
            ' 1. Both out flags are always 0.
            Dim sFlags As String = If(bProposed, "1, 0", "0, 1")

            sSQL = " INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID]"
            sSQL &= ", [InProposedFlag], [InActualFlag], [OutProposedFlag], [OutActualFlag], [LastMovementDate] ) " & vbNewLine
            ' In the split case an INSERT ... SELECT writes one row per item line found in the
            ' database, so the item lines must already be saved.
            If bIsSplit Then
                sSQL &= " SELECT L.[ConsignmentID], I.[ID], " & lLocationTypeID & ", " & typConsignment.DeliveryDepotID & ", " & lStatusID
                sSQL &= ", " & sFlags & ", 0, 0, GetDate() " & vbNewLine
                sSQL &= " FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] " & vbNewLine
                sSQL &= " WHERE L.[ConsignmentID] = " & typConsignment.ID
                ' Limits the rows to one consignment line only when typLine has a stored ID.
                ' Otherwise every line of the consignment is covered.
                If typLine IsNot Nothing AndAlso typLine.ID > 0 Then sSQL &= " AND L.[ID] = " & typLine.ID
                sSQL &= vbNewLine
            Else
                ' In the case that is not split, CNItemLineID 0 marks the one record for the whole
                ' consignment.
                sSQL &= " VALUES ( " & typConsignment.ID & ", 0, " & lLocationTypeID & ", " & typConsignment.DeliveryDepotID & ", " & lStatusID
                sSQL &= ", " & sFlags & ", 0, 0, GetDate() ) " & vbNewLine
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Records the consignment as arrived at its destination depot (typConsignment.DeliveryDepotID,
    ''' location type Depot, status AtDepot): one actual record per item line ID given, or one
    ''' for the whole consignment when the list is empty.
    ''' </summary>
    Public Shared Function GetSQL_CreateDestinationRecord(ByVal typConsignment As cls_TMS_Consignment, ByVal lstCNItemLineIDs As List(Of Long), ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lLocationTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Depot), ReturnTypes.NumField1, False)
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.eAtDepot), ReturnTypes.NumField1, False)
            Dim lstIDs As New List(Of Long)
            ' The IDs are copied so that adding the 0 below never changes the caller's list.
            If lstCNItemLineIDs IsNot Nothing Then lstIDs.AddRange(lstCNItemLineIDs)
            ' An empty or Nothing list becomes a single 0, the whole-consignment record. The list
            ' {15, 16} gives two inserts, one per item line.
            If lstIDs.Count = 0 Then lstIDs.Add(0)

            ' One INSERT per ID, joined into a single text for the caller to run as one batch.
            For Each lCNItemLineID As Long In lstIDs
                sSQL &= " INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID]"
                sSQL &= ", [InProposedFlag], [InActualFlag], [OutProposedFlag], [OutActualFlag], [LastMovementDate] ) "
                sSQL &= " VALUES ( " & typConsignment.ID & ", " & lCNItemLineID & ", " & lLocationTypeID & ", " & typConsignment.DeliveryDepotID
                ' The flags 0, 1, 0, 0 mean actually in at the depot, with nothing proposed and
                ' nothing out.
                sSQL &= ", " & lStatusID & ", 0, 1, 0, 0, GetDate() ) " & vbNewLine
            Next
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The first planning records of a container booking: for each container line of the
    ''' consignment (of typLine's item lines only, when typLine has an ID) a proposed record at the
    ''' pickup depot and one at the delivery depot, keyed by the container's item line.
    ''' </summary>
    Public Shared Function GetSQL_InsertInitialPlanning(ByVal typConsignment As cls_TMS_Consignment, ByVal typLine As cls_TMS_ConsignmentLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lDepotTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_LocationReferenceType.Depot), ReturnTypes.NumField1, False)
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Proposed), ReturnTypes.NumField1, False)
            Dim lstItemLineIDs As New List(Of Long)
            ' When typLine has an ID, its CNItemLines must be loaded. If it is Nothing the Select
            ' throws and the method returns the LogCriticalError text.
            If typLine IsNot Nothing AndAlso typLine.ID > 0 Then
                lstItemLineIDs.AddRange(typLine.CNItemLines.Select(Function(x) x.ID))
            End If

            ' With no container lines the result is an empty string.
            If typConsignment.ContainerLines IsNot Nothing Then
                For Each typContainer As cls_TMS_ConsignmentContainer In typConsignment.ContainerLines
                    ' An empty filter list lets every container through. That includes a typLine
                    ' whose item line list is empty, so then all containers are planned.
                    If lstItemLineIDs.Count > 0 AndAlso Not lstItemLineIDs.Contains(typContainer.CNItemLineID) Then Continue For
                    ' Two location pairs, pickup then delivery, both of type Depot. Three matching
                    ' containers give six inserts.
                    For Each lLocation() As Long In {New Long() {lDepotTypeID, typConsignment.PickupDepotID}, New Long() {lDepotTypeID, typConsignment.DeliveryDepotID}}
                        sSQL &= " INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID]"
                        sSQL &= ", [InProposedFlag], [InActualFlag], [OutProposedFlag], [OutActualFlag], [LastMovementDate] ) "
                        sSQL &= " VALUES ( " & typConsignment.ID & ", " & typContainer.CNItemLineID & ", " & lLocation(0) & ", " & lLocation(1)
                        ' The flags 1, 0, 0, 0 mean proposed in only, matching the Proposed status
                        ' looked up above.
                        sSQL &= ", " & lStatusID & ", 1, 0, 0, 0, GetDate() ) " & vbNewLine
                    Next
                Next
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

End Class
