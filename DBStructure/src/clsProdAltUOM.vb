Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The alternate units of measure of the products ([ProdAltUOM]): for each product and unit
''' (a UNIT_OF_MEASURE parameter, UOMID) its conversion to the product's base quantity, its
''' dimensions, weights, price and barcodes. A product's stock-on-hand unit is the row whose
''' UOMID is the product's SOH_UOMID.
''' </summary>
Public Class clsProdAltUOM

    Private Const SQL_SELECT As String = " SELECT [ProdAltUOM].*, [P_UOM].[Code] AS [UOMCode], [P_UOM].[Description] AS [UOMDescription], [Product].[Code] AS [ProductCode] " &
                                         " FROM [ProdAltUOM] " &
                                         " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProdAltUOM].[UOMID] " &
                                         " LEFT JOIN [Product] ON [Product].[ID] = [ProdAltUOM].[ProductID] "

    ' The text of a column, "" where the row lacks it or holds NULL.

    Public Shared Function Populate_ProdAltUOM(ByVal row As DataRow, ByVal typConnection As IConnectionVars) As cls_ProdAltUOM
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typProdAltUOM
                .ID = CLng(Val(clsCommonFunctions.ColumnValue(row, "ID")))
                .PrincipalID = CLng(Val(clsCommonFunctions.ColumnValue(row, "PrincipalID")))
                .ProductID = CLng(Val(clsCommonFunctions.ColumnValue(row, "ProductID")))
                .UOMID = CLng(Val(clsCommonFunctions.ColumnValue(row, "UOMID")))
                .ConversionQty = Val(clsCommonFunctions.ColumnValue(row, "ConversionQty"))
                .Length = Val(clsCommonFunctions.ColumnValue(row, "Length"))
                .Width = Val(clsCommonFunctions.ColumnValue(row, "Width"))
                .Height = Val(clsCommonFunctions.ColumnValue(row, "Height"))
                .Volume = Val(clsCommonFunctions.ColumnValue(row, "Volume"))
                .Weight = Val(clsCommonFunctions.ColumnValue(row, "Weight"))
                .ListPrice = Val(clsCommonFunctions.ColumnValue(row, "ListPrice"))
                If clsCommonFunctions.ColumnValue(row, "ListPriceDate") <> "" Then .ListPriceDate = CDate(row.Item("ListPriceDate"))
                .Saleable = CType(CInt(Val(clsCommonFunctions.ColumnValue(row, "Saleable"))), YesNoType)
                .CostPrice = Val(clsCommonFunctions.ColumnValue(row, "CostPrice"))
                .MinFillWeight = Val(clsCommonFunctions.ColumnValue(row, "MinFillWeight"))
                .MaxFillWeight = Val(clsCommonFunctions.ColumnValue(row, "MaxFillWeight"))
                .TargetWeight = Val(clsCommonFunctions.ColumnValue(row, "TargetWeight"))
                .DeclaredWeight = Val(clsCommonFunctions.ColumnValue(row, "DeclaredWeight"))
                .Description = clsCommonFunctions.ColumnValue(row, "Description")
                .PrincipalBarcode = clsCommonFunctions.ColumnValue(row, "PrincipalBarcode")
                .GTINBarcode = clsCommonFunctions.ColumnValue(row, "GTINBarcode")
                .SKU = clsCommonFunctions.ColumnValue(row, "SKU")
                .IsAltSalesUOM = CType(CInt(Val(clsCommonFunctions.ColumnValue(row, "IsAltSalesUOM"))), YesNoType)
                If clsCommonFunctions.ColumnValue(row, "Active") <> "" Then .Active = CType(CInt(Val(clsCommonFunctions.ColumnValue(row, "Active"))), YesNoType)
                .CommodityID = CLng(Val(clsCommonFunctions.ColumnValue(row, "CommodityID")))
                ._UOM_Code = clsCommonFunctions.ColumnValue(row, "UOMCode")
                ._UOM_Description = clsCommonFunctions.ColumnValue(row, "UOMDescription")
                ._ProductCode = clsCommonFunctions.ColumnValue(row, "ProductCode")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    ''' <summary>
    ''' The units that sCondition (with its own WHERE, on [ProdAltUOM]'s columns) selects, in
    ''' sOrderBy's order (by conversion quantity when ""). Empty when none or on an error.
    ''' htParameters holds the values of the parameters sCondition and sOrderBy name.
    ''' </summary>
    Public Shared Function GetProductUnitsOfMeasure(ByVal typConnection As IConnectionVars, ByVal sCondition As String, Optional ByVal sOrderBy As String = "", Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_ProdAltUOM)
        Dim lstUnits As New List(Of cls_ProdAltUOM)
        Try
            Dim sSQL As String = " SELECT * FROM ( " & SQL_SELECT & " ) AS [ProdAltUOM] " & sCondition
            sSQL &= " ORDER BY " & If(sOrderBy = "", "[ConversionQty], [ID]", sOrderBy)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        lstUnits.Add(Populate_ProdAltUOM(row, typConnection))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstUnits
    End Function

    ' The first unit sCondition selects, or a blank one (ID 0).
    Private Shared Function GetFirst(ByVal typConnection As IConnectionVars, ByVal sCondition As String, Optional ByVal sOrderBy As String = "", Optional ByVal htParameters As Hashtable = Nothing) As cls_ProdAltUOM
        Dim lstUnits As List(Of cls_ProdAltUOM) = GetProductUnitsOfMeasure(typConnection, sCondition, sOrderBy, htParameters)
        If lstUnits.Count = 0 Then Return New cls_ProdAltUOM
        Return lstUnits(0)
    End Function

    ''' <summary>The unit with this [ProdAltUOM] ID (blank when there is none).</summary>
    Public Shared Function GetProdAltUOM(ByVal lProdAltUOMID As Long, ByVal typConnection As IConnectionVars) As cls_ProdAltUOM
        Return GetFirst(typConnection, " WHERE [ID] = @ProdAltUOMID", "", New Hashtable From {{"@ProdAltUOMID", lProdAltUOMID}})
    End Function

    ''' <summary>
    ''' The product's row for the UNIT_OF_MEASURE parameter lUOMID, the principal's own row first
    ''' where the principal has one (blank when the product has no such unit).
    ''' </summary>
    Public Shared Function GetProdAltUOM(ByVal typConnection As IConnectionVars, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lUOMID As Long) As cls_ProdAltUOM
        Return GetFirst(typConnection, " WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID",
                        " CASE WHEN [PrincipalID] = @PrincipalID THEN 0 ELSE 1 END, [ID] ",
                        New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUOMID}, {"@PrincipalID", lPrincipalID}})
    End Function

    ''' <summary>
    ''' The product's stock-on-hand unit (the row whose UOMID is the product's SOH_UOMID).
    ''' </summary>
    Public Shared Function GetProdAltUOM_SOH(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As cls_ProdAltUOM
        Return GetProdAltUOM(typConnection, lPrincipalID, lProductID, clsProduct.GetProductSOH_UOMID(lProductID, typConnection))
    End Function

    ''' <summary>
    ''' The product's row for the unit lUOMID, or for its stock-on-hand unit when lUOMID is 0.
    ''' </summary>
    Public Shared Function GetProdAltUOM_ProdUOMID(ByVal lProductID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lUOMID As Long = 0) As cls_ProdAltUOM
        If lUOMID = 0 Then lUOMID = clsProduct.GetProductSOH_UOMID(lProductID, typConnection)
        Return GetProdAltUOM(typConnection, -1, lProductID, lUOMID)
    End Function

    ''' <summary>The [ProdAltUOM] ID of the product's stock-on-hand unit (0 when it has none).</summary>
    Public Shared Function GetProductSOH_UOMID(ByVal typConnection As IConnectionVars, ByVal lProductID As Long) As Long
        Return GetProdAltUOM_SOH(-1, lProductID, typConnection).ID
    End Function

    ''' <summary>
    ''' All the units of the product, the principal's own rows and those of no principal (-1 or
    ''' 0); Nothing when it has none.
    ''' </summary>
    Public Shared Function Populate_ProdAltUOM_Cached(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As cls_ProdAltUOM()
        Dim lstUnits As List(Of cls_ProdAltUOM) = GetProductUnitsOfMeasure(typConnection, " WHERE [ProductID] = @ProductID AND [PrincipalID] IN (-1, 0, @PrincipalID) ", "", New Hashtable From {{"@ProductID", lProductID}, {"@PrincipalID", lPrincipalID}})
        If lstUnits.Count = 0 Then Return Nothing
        Return lstUnits.ToArray
    End Function

    ' The SET / VALUES list of a unit: column names and their SQL values.
    Private Shared Function ColumnValues(ByVal typAltUOM As cls_ProdAltUOM, ByVal typConnection As IConnectionVars) As List(Of KeyValuePair(Of String, String))
        Dim lstValues As New List(Of KeyValuePair(Of String, String))
        With typAltUOM
            For Each kvp In {New KeyValuePair(Of String, Object)("PrincipalID", .PrincipalID), New KeyValuePair(Of String, Object)("ProductID", .ProductID),
                             New KeyValuePair(Of String, Object)("UOMID", .UOMID), New KeyValuePair(Of String, Object)("ConversionQty", .ConversionQty),
                             New KeyValuePair(Of String, Object)("Length", .Length), New KeyValuePair(Of String, Object)("Width", .Width),
                             New KeyValuePair(Of String, Object)("Height", .Height), New KeyValuePair(Of String, Object)("Volume", .Volume),
                             New KeyValuePair(Of String, Object)("Weight", .Weight), New KeyValuePair(Of String, Object)("ListPrice", .ListPrice),
                             New KeyValuePair(Of String, Object)("Saleable", CInt(.Saleable)), New KeyValuePair(Of String, Object)("CostPrice", .CostPrice),
                             New KeyValuePair(Of String, Object)("MinFillWeight", .MinFillWeight), New KeyValuePair(Of String, Object)("MaxFillWeight", .MaxFillWeight),
                             New KeyValuePair(Of String, Object)("TargetWeight", .TargetWeight), New KeyValuePair(Of String, Object)("DeclaredWeight", .DeclaredWeight),
                             New KeyValuePair(Of String, Object)("IsAltSalesUOM", CInt(.IsAltSalesUOM)), New KeyValuePair(Of String, Object)("Active", CInt(.Active)),
                             New KeyValuePair(Of String, Object)("CommodityID", .CommodityID)}
                lstValues.Add(New KeyValuePair(Of String, String)(kvp.Key, Str(CDbl(kvp.Value)).Trim))
            Next
            lstValues.Add(New KeyValuePair(Of String, String)("ListPriceDate", typConnection.dbcConnector.Date2SQL(.ListPriceDate)))
            lstValues.Add(New KeyValuePair(Of String, String)("Description", typConnection.dbcConnector.Str2SQL(.Description)))
            lstValues.Add(New KeyValuePair(Of String, String)("PrincipalBarcode", typConnection.dbcConnector.Str2SQL(.PrincipalBarcode)))
            lstValues.Add(New KeyValuePair(Of String, String)("GTINBarcode", typConnection.dbcConnector.Str2SQL(.GTINBarcode)))
            lstValues.Add(New KeyValuePair(Of String, String)("SKU", typConnection.dbcConnector.Str2SQL(.SKU)))
        End With
        Return lstValues
    End Function

    ''' <summary>
    ''' The INSERT of the unit, for a caller's batch; a non-empty sProductIDExpression (a SQL
    ''' variable or value) stands in for its ProductID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProdAltUOM(ByVal typAltUOM As cls_ProdAltUOM, ByVal sProductIDExpression As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lstValues As List(Of KeyValuePair(Of String, String)) = ColumnValues(typAltUOM, typConnection)
            If sProductIDExpression <> "" Then lstValues(1) = New KeyValuePair(Of String, String)("ProductID", sProductIDExpression)
            sSQL = " INSERT INTO [ProdAltUOM] ([" & String.Join("], [", lstValues.Select(Function(kvp) kvp.Key)) & "]) VALUES (" & String.Join(", ", lstValues.Select(Function(kvp) kvp.Value)) & ") "
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The UPDATE of the unit, for a caller's batch; sIDExpression (a SQL variable or value)
    ''' names the row, the unit's own ID when "".
    ''' </summary>
    Public Shared Function GetSQL_Update_ProdAltUOM(ByVal typAltUOM As cls_ProdAltUOM, ByVal typConnection As IConnectionVars, Optional ByVal sIDExpression As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [ProdAltUOM] SET " & String.Join(", ", ColumnValues(typAltUOM, typConnection).Select(Function(kvp) "[" & kvp.Key & "] = " & kvp.Value))
            sSQL &= " WHERE [ID] = " & If(sIDExpression = "", CStr(typAltUOM.ID), sIDExpression)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
