' Maps the MFG_RoutingOperation table to and from cls_MFG_RoutingOperation objects, and builds the
' SQL text for reading, inserting, updating, deleting and copying its rows. Reading works in three
' steps: GetSQL_MFG_RoutingOperation builds a joined SELECT, GetRoutingOperationLines or
' GetRoutingOperationLine runs it into a DataView, and Populate_MFG_RoutingOperation copies one
' row of that view into an entity. Populate reads the lookup aliases that the SELECT produces,
' such as WorkCentreCode and ReferenceCode, so the two must change together. Saving replaces all
' of a routing detail's lines: it deletes them first and then inserts each one again. On failure,
' each GetSQL_* builder returns an EXEC LogCriticalError statement instead of an empty string.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Globalization

''' <summary>
''' Every member is Shared and the class keeps no state; each method takes the connection so that
''' errors can be routed through its chlHandler.
''' </summary>
Public Class clsRoutingOperation



#Region "Routing Operation Lines"
    ''' <summary>
    ''' Copies row lRow of the view into a new entity, using the column names and aliases produced
    ''' by GetSQL_MFG_RoutingOperation. If the view is Nothing, the handler receives the connector's
    ''' last error and a blank entity is returned. If a conversion throws, for example CLng on a
    ''' DBNull, the exception is handled and the partly filled entity is still returned, with fields
    ''' after the failing one left at their defaults.
    ''' </summary>
    Public Shared Function Populate_MFG_RoutingOperation(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_RoutingOperation
        Dim tempOperationLine As New cls_MFG_RoutingOperation

        Try

            If dtvView Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else
                With dtvView.Item(lRow)
                    tempOperationLine.ID = CLng(.Item("ID"))
                    ' The SELECT casts OperationNo to Decimal(18,6), and CInt rounds any fraction
                    ' with banker's rounding, so 10.5 becomes 10 and 11.5 becomes 12.
                    tempOperationLine.OperationNo = CInt(.Item("OperationNo"))
                    tempOperationLine.WorkCentreID = CLng(.Item("WorkCentreID"))
                    tempOperationLine.OperationDesc = .Item("OperationDesc").ToString
                    tempOperationLine.SetupHours = CDbl(.Item("SetupHours"))
                    tempOperationLine.FabricationHours = CDbl(.Item("FabricationHours"))
                    tempOperationLine.RoutingDetailID = CLng(.Item("RoutingDetailID"))
                    tempOperationLine.BOMNodeID = CLng(.Item("BOMNodeID"))
                    tempOperationLine.ProductID = CLng(.Item("ProductID"))
                    tempOperationLine.Quantity = CDbl(.Item("Quantity"))
                    tempOperationLine.ProductDesc = .Item("ProductDesc").ToString
                    tempOperationLine.ProcessUnitCost = CDbl(.Item("ProcessUnitCost"))
                    tempOperationLine.ProcessTotalCost = CDbl(.Item("ProcessTotalCost"))
                    tempOperationLine.DrawingReference = .Item("DrawingReference")
                    tempOperationLine.UnitLength = CDec(.Item("UnitLength"))
                    tempOperationLine.UnitWidth = CDec(.Item("UnitWidth"))
                    tempOperationLine.UnitCount = CDec(.Item("UnitCount"))
                    tempOperationLine.OperationTypeID = CLng(.Item("OperationTypeID"))
                    tempOperationLine.CommentID = CLng(.Item("CommentID"))
                    tempOperationLine.BlockText = .Item("BlockText").ToString
                    tempOperationLine.MoveTo = .Item("MoveTo").ToString

                    ' Direct hour and overhead come through a LEFT JOIN to MFG_WorkCentre, so they
                    ' are NULL when the work centre is missing; 0 is stored first and is
                    ' overwritten only when a value exists.
                    tempOperationLine._WorkCentreDirectHour = 0D
                    If Not IsDBNull(.Item("WorkCentreDirectHour")) Then
                        tempOperationLine._WorkCentreDirectHour = CDec(.Item("WorkCentreDirectHour"))
                    End If
                    tempOperationLine._WorkCentreOverHead = 0D
                    If Not IsDBNull(.Item("WorkCentreOverHead")) Then
                        tempOperationLine._WorkCentreOverHead = CDec(.Item("WorkCentreOverHead"))
                    End If
                    tempOperationLine._ProductCode = .Item("ProductCode").ToString
                    tempOperationLine._WorkCentreCode = .Item("WorkCentreCode").ToString
                    tempOperationLine._OperationType = .Item("OperationTypeCode").ToString

                    ' ReferenceCode is read only for lines that point to a comment; otherwise the
                    ' field keeps its default. If the CASE matched no type, the value is DBNull
                    ' and ToString gives an empty string.
                    If tempOperationLine.CommentID > 0 Then
                        tempOperationLine._ReferenceCode = .Item("ReferenceCode").ToString
                    End If
                    ' No DBNull guard is needed here, because the SELECT wraps Product.Wastage in
                    ' isnull(..., 0).
                    tempOperationLine._ProductWastagePercent = CDec(.Item("ProductWastagePercent"))


                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return tempOperationLine
    End Function

    ''' <summary>
    ''' Builds a single INSERT for one entity. ID is not listed, so the database has to supply it.
    ''' The column list and the VALUES list must stay in the same order, 20 entries each, because
    ''' values are matched by position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_RoutingOperation(ByVal typMFG_RoutingOperation As cls_MFG_RoutingOperation, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMFG_RoutingOperation
                sSQL = " INSERT INTO [MFG_RoutingOperation] "
                sSQL &= " ( "
                sSQL &= "  [OperationNo] "
                sSQL &= ", [WorkCentreID] "
                sSQL &= ", [OperationDesc] "
                sSQL &= ", [SetupHours] "
                sSQL &= ", [FabricationHours] "
                sSQL &= ", [RoutingDetailID] "
                sSQL &= ", [BOMNodeID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [ProductDesc] "
                sSQL &= ", [ProcessUnitCost] "
                sSQL &= ", [ProcessTotalCost] "
                sSQL &= ", [DrawingReference] "
                sSQL &= ", [UnitLength] "
                sSQL &= ", [UnitWidth] "
                sSQL &= ", [UnitCount] "
                sSQL &= ", [OperationTypeID] "
                sSQL &= ", [CommentID] "
                sSQL &= ", [BlockText] "
                sSQL &= ", [MoveTo] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Integer and Long fields are joined without formatting, since their text contains
                ' only digits and an optional sign.
                sSQL &= "  " & .OperationNo
                sSQL &= ", " & .WorkCentreID
                ' String fields go through the connector's Str2SQL and are never joined directly
                ' into the statement.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OperationDesc)
                ' InvariantCulture keeps '.' as the decimal separator whatever the user's culture
                ' is. Under a comma culture, 1.5 would otherwise print as "1,5" and be read as two
                ' separate values.
                sSQL &= ", " & .SetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .FabricationHours.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .RoutingDetailID
                sSQL &= ", " & .BOMNodeID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .Quantity.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", " & .ProcessUnitCost.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .ProcessTotalCost.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                sSQL &= ", " & .UnitLength.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .UnitWidth.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .UnitCount.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", " & .OperationTypeID
                sSQL &= ", " & .CommentID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BlockText)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MoveTo)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' The caller still gets a statement it can run, which logs the method name, so a
            ' failure never comes back as an empty string.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID equals the entity's ID. An entity whose
    ''' ID matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_RoutingOperation(ByVal typMFG_RoutingOperation As cls_MFG_RoutingOperation, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMFG_RoutingOperation
                sSQL = " UPDATE [MFG_RoutingOperation] "
                sSQL &= " SET "
                sSQL &= "  [OperationNo] = " & .OperationNo
                sSQL &= ", [WorkCentreID] = " & .WorkCentreID
                sSQL &= ", [OperationDesc] = " & typConnection.dbcConnector.Str2SQL(.OperationDesc)
                sSQL &= ", [SetupHours] = " & .SetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [FabricationHours] = " & .FabricationHours.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [RoutingDetailID] = " & .RoutingDetailID
                sSQL &= ", [BOMNodeID] = " & .BOMNodeID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [Quantity] = " & .Quantity.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", [ProcessUnitCost] = " & .ProcessUnitCost.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [ProcessTotalCost] = " & .ProcessTotalCost.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [DrawingReference] = " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                sSQL &= ", [UnitLength] = " & .UnitLength.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [UnitWidth] = " & .UnitWidth.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [UnitCount] = " & .UnitCount.ToString(CultureInfo.InvariantCulture)
                sSQL &= ", [OperationTypeID] =" & .OperationTypeID
                sSQL &= ", [CommentID] = " & .CommentID
                sSQL &= ", [BlockText] = " & typConnection.dbcConnector.Str2SQL(.BlockText)
                sSQL &= ", [MoveTo] = " & typConnection.dbcConnector.Str2SQL(.MoveTo)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Filters on RoutingDetailID, not on the line's ID, so it removes every operation line of that
    ''' routing detail at once. SaveRoutingOperations depends on this to replace the whole set.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_RoutingOperation(ByVal lRoutingDetailID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE FROM [MFG_RoutingOperation] "
            sSQL &= " WHERE "
            sSQL &= " [RoutingDetailID] = " & lRoutingDetailID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the joined SELECT that both readers use. sCondition is appended word for word after
    ''' the last JOIN, so it must begin with WHERE and/or ORDER BY; an empty condition returns every
    ''' line. All joins are LEFT JOINs, so a line is kept even when its work centre, product,
    ''' comment or type row is missing, and those columns then come back NULL.
    ''' </summary>
    Public Shared Function GetSQL_MFG_RoutingOperation(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [MFG_RoutingOperation].[ID] "
            ' The cast fixes OperationNo's type in the result, and both readers then sort on it.
            sSQL &= ", CAST([MFG_RoutingOperation].[OperationNo] AS Decimal(18,6)) AS OperationNo "
            sSQL &= ", [MFG_RoutingOperation].[OperationTypeID] "
            sSQL &= ", [MFG_RoutingOperation].[CommentID] "
            sSQL &= ", [MFG_RoutingOperation].[BlockText] "
            sSQL &= ", [MFG_RoutingOperation].[WorkCentreID] "
            sSQL &= ", [MFG_RoutingOperation].[OperationDesc] "
            sSQL &= ", [MFG_RoutingOperation].[SetupHours] "
            sSQL &= ", [MFG_RoutingOperation].[FabricationHours] "
            sSQL &= ", [MFG_RoutingOperation].[RoutingDetailID] "
            sSQL &= ", [MFG_RoutingOperation].[BOMNodeID] "
            sSQL &= ", [MFG_RoutingOperation].[ProductID] "
            sSQL &= ", [MFG_RoutingOperation].[Quantity] "
            sSQL &= ", [MFG_RoutingOperation].[ProductDesc] "
            sSQL &= ", [MFG_RoutingOperation].[ProcessUnitCost] "
            sSQL &= ", [MFG_RoutingOperation].[ProcessTotalCost] "
            sSQL &= ", [MFG_RoutingOperation].[DrawingReference] "
            sSQL &= ", [MFG_RoutingOperation].[UnitLength] "
            sSQL &= ", [MFG_RoutingOperation].[UnitWidth] "
            sSQL &= ", [MFG_RoutingOperation].[UnitCount] "
            ' isNull turns a product with no stock unit of measure into an empty UOMCode rather
            ' than NULL.
            sSQL &= ", isNull(PUOM.Code, '') as UOMCode "
            ' The table names passed as the second and third arguments are the same names and
            ' aliases that the FROM clause below declares. Renaming a join or alias alone would
            ' leave these fields pointing at names that no longer exist.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", isnull(Product.Wastage, 0) as ProductWastagePercent "
            ' This is a constant placeholder so the result table has a WastagePercentApplied
            ' column. GetRoutingOperationLines fills it only for rows where it adds wastage.
            sSQL &= ", 0.0 as WastagePercentApplied "
            sSQL &= ", [MFG_WorkCentre].[DirectHour] AS WorkCentreDirectHour "
            sSQL &= ", [MFG_WorkCentre].[OverheadPerc] AS WorkCentreOverhead "
            sSQL &= ", [MFG_WorkCentre].[Offsite] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "R_OperationType", "R_OperationType_ML", "OperationTypeCode")
            ' A constant label that is the same on every row of this query.
            sSQL &= ", 'Operation' AS GridType "
            ' Each WHEN value is an ID looked up at build time through clsParamVar for the
            ' Product, STDComment and FreeComment operation types. An OperationTypeID that matches
            ' none of them gives NULL, because the CASE has no ELSE.
            sSQL &= ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.Product, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "")
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.STDComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       [MFG_StdComment].[Code] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.FreeComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       '' " & vbNewLine                                                                'Non standard comment
            sSQL &= "  END AS ReferenceCode " & vbNewLine
            sSQL &= ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.Product, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "")
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.STDComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       [MFG_StdComment].[Description] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.FreeComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       [MFG_RoutingOperation].[OperationDesc] " & vbNewLine                            'Non standard comment
            sSQL &= "  END AS ReferenceDesc "
            'Blocktext
            sSQL &= ", CASE [MFG_RoutingOperation].[OperationTypeID] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.Product, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "     '' "
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.STDComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       [MFG_StdComment].[BlockText] " & vbNewLine
            sSQL &= "   WHEN " & clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.FreeComment, ReturnTypes.NumField1, False) & " THEN " & vbNewLine
            sSQL &= "       [MFG_RoutingOperation].[BlockText] " & vbNewLine                                'Non standard comment
            sSQL &= "  END AS DisplayBlockText "                                                            'For Standard comment its blocktext of Stdcomment, so we need a column to know whether its custom or std text
            sSQL &= ", [MFG_RoutingOperation].[MoveTo] "
            sSQL &= " FROM [MFG_RoutingOperation] "
            sSQL &= " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_RoutingOperation.WorkCentreID "
            ' The language filter sits in the ON clause, not in WHERE. A missing translation in
            ' the current language therefore leaves the ML columns NULL instead of dropping the
            ' line.
            sSQL &= " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            sSQL &= " AND MFG_WorkCentre_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN Product ON Product.ID = MFG_RoutingOperation.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = "
            sSQL &= typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN [MFG_StdComment] ON [MFG_StdComment].[ID] = [MFG_RoutingOperation].[CommentID] "
            sSQL &= " LEFT JOIN [MFG_StdComment_ML] ON ([MFG_StdComment_ML].[StdCommentID] = [MFG_StdComment].[ID] "
            sSQL &= " AND [MFG_StdComment_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            ' Param is joined twice under different aliases, once for the operation type and once
            ' as PUOM for the unit of measure, so the two lookups do not collide.
            sSQL &= " LEFT JOIN [Param] AS [R_OperationType] ON [R_OperationType].[ID] = [MFG_RoutingOperation].[OperationTypeID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [R_OperationType_ML] ON ([R_OperationType_ML].[ParamID] = [R_OperationType].[ID] "
            sSQL &= " AND [R_OperationType_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            sSQL &= " LEFT JOIN [Param] AS [PUOM] ON [PUOM].[ID] = Product.SOH_UOMID "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_CopyRoutingOperation(ByVal lRoutingID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' The leading newline separates this fragment from whatever statement the caller
            ' placed before it.
            sSQL &= vbNewLine & " SET @RoutingID = @@IDENTITY " & vbNewLine
            sSQL &= "INSERT INTO MFG_RoutingOperation(  "
            sSQL &= "  [OperationNo] "
            sSQL &= ", [WorkCentreID] "
            sSQL &= ", [OperationDesc] "
            sSQL &= ", [SetupHours] "
            sSQL &= ", [FabricationHours] "
            sSQL &= ", [RoutingDetailID] "
            sSQL &= ", [BOMNodeID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [Quantity] "
            sSQL &= ", [ProductDesc] "
            sSQL &= ", [ProcessUnitCost] "
            sSQL &= ", [ProcessTotalCost] "
            sSQL &= ", [DrawingReference] "
            sSQL &= ", [UnitLength] "
            sSQL &= ", [UnitWidth] "
            sSQL &= ", [UnitCount] "
            sSQL &= ", [OperationTypeID] "
            sSQL &= ", [CommentID] "
            sSQL &= ", [BlockText] "
            sSQL &= ", [MoveTo] "
            sSQL &= " )" & vbNewLine
            sSQL &= " SELECT "
            sSQL &= "  [OperationNo] "
            sSQL &= ", [WorkCentreID] "
            sSQL &= ", [OperationDesc] "
            sSQL &= ", [SetupHours] "
            sSQL &= ", [FabricationHours] "
            ' The source line's RoutingDetailID is replaced by the new parent's ID. All other
            ' columns are copied unchanged, and ID is not listed, so the database has to supply
            ' new line IDs.
            sSQL &= ", @RoutingID "
            sSQL &= ", [BOMNodeID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [Quantity] "
            sSQL &= ", [ProductDesc] "
            sSQL &= ", [ProcessUnitCost] "
            sSQL &= ", [ProcessTotalCost] "
            sSQL &= ", [DrawingReference] "
            sSQL &= ", [UnitLength] "
            sSQL &= ", [UnitWidth] "
            sSQL &= ", [UnitCount] "
            sSQL &= ", [OperationTypeID] "
            sSQL &= ", [CommentID] "
            sSQL &= ", [BlockText] "
            sSQL &= ", [MoveTo] "
            sSQL &= " FROM MFG_RoutingOperation " & "WHERE RoutingDetailID = " & lRoutingID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the operation lines of one routing detail as a view sorted by OperationNo. An empty
    ''' result is reported through the handler, and both an empty result and an exception return
    ''' Nothing. When bApplyWastage is set, the quantities are raised by each product's wastage
    ''' percent in memory only; nothing is written back to the database.
    ''' </summary>
    Public Shared Function GetRoutingOperationLines(ByVal lRoutingDetailID As Long, ByVal typConnection As IConnectionVars, ByVal bApplyWastage As Boolean) As DataView
        Dim sSQL As String = ""
        Dim dtsOperationLines As DataSet
        Dim OperationLineDataView As DataView = Nothing
        Dim decOperationQty As Decimal = 0D
        Dim decWastagePercent As Decimal = 0D

        Try

            sSQL = GetSQL_MFG_RoutingOperation(typConnection, "WHERE MFG_RoutingOperation.RoutingDetailID = " & lRoutingDetailID & " ORDER BY OperationNo")


            ' The condition is built from a Long, so only a number is added to the query text.
            dtsOperationLines = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsOperationLines) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsOperationLines, "")
                ' This runs after SetDefault, so whatever SetDefault applies, OperationNo's
                ' DefaultValue ends up as Nothing.
                dtsOperationLines.Tables(0).Columns.Item("OperationNo").DefaultValue = Nothing


                'Wastage logic
                If bApplyWastage Then
                    For Each row As DataRow In dtsOperationLines.Tables(0).Rows
                        decWastagePercent = Val(row("ProductWastagePercent"))
                        decOperationQty = Val(row("Quantity"))

                        ' Rows whose wastage is 0 keep their quantity unchanged and keep
                        ' WastagePercentApplied at 0.0.
                        If row("ProductWastagePercent") > 0 Then
                            ' Example: quantity 3.333 with 10 percent wastage gives 3.333 × 1.10 =
                            ' 3.6663, which is rounded to 3.666 on the next line.
                            decOperationQty = decOperationQty * (1 + decWastagePercent * 0.01)

                            decOperationQty = Math.Round(decOperationQty, 3)

                            row("Quantity") = decOperationQty
                            row("WastagePercentApplied") = decWastagePercent
                        End If
                    Next
                End If


                ' The view's sort keeps the lines in OperationNo order even after rows are added
                ' or edited through the view.
                OperationLineDataView = New DataView(dtsOperationLines.Tables(0))
                OperationLineDataView.Sort = "OperationNo"
            End If

            Return OperationLineDataView

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Loads one operation line by its ID through the shared SELECT and
    ''' Populate_MFG_RoutingOperation. When nothing is found, or an error occurs, it returns a new
    ''' blank entity rather than Nothing, so callers can test a field such as ID to tell the cases
    ''' apart.
    ''' </summary>
    Public Shared Function GetRoutingOperationLine(ByVal lRoutingOperationID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_RoutingOperation

        Dim typRoutingOperation As New cls_MFG_RoutingOperation
        Dim sSQL As String = ""
        Dim dtsOperationLine As DataSet
        Dim OperationLineDataView As DataView = Nothing

        Try

            sSQL = GetSQL_MFG_RoutingOperation(typConnection, "WHERE MFG_RoutingOperation.ID = " & lRoutingOperationID & " ORDER BY OperationNo")
            dtsOperationLine = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsOperationLine) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typRoutingOperation
            End If

            ' This is a second early exit, taken when the emptiness check returns the
            ' TrueFalseErrorType.Error value.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsOperationLine) = TrueFalseErrorType.Error Then
                Return typRoutingOperation
            End If

            gcmlFunction.SetDefault(dtsOperationLine, "")
            dtsOperationLine.Tables(0).Columns.Item("OperationNo").DefaultValue = Nothing
            OperationLineDataView = New DataView(dtsOperationLine.Tables(0))
            OperationLineDataView.Sort = "OperationNo"

            ' Only row 0 is read; the ID filter selects at most one row.
            typRoutingOperation = Populate_MFG_RoutingOperation(OperationLineDataView, typConnection, 0)
            Return typRoutingOperation

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typRoutingOperation
    End Function

    ''' <summary>
    ''' Replaces the stored lines of a routing detail with the ones in its OperationLines array: it
    ''' deletes every existing line first, then inserts each line in array order. If OperationLines
    ''' is Nothing or empty, the call just clears the detail and returns True. Each statement goes
    ''' through its own ExecTransaction call, so when an insert fails, the loop stops and returns
    ''' False after the delete and the earlier inserts have already been run.
    ''' </summary>
    Public Shared Function SaveRoutingOperations(ByVal typRoutingDetails As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean
        Dim sSQL As String = ""

        Try

            sSQL = clsRoutingOperation.GetSQL_Delete_MFG_RoutingOperation(typRoutingDetails.ID, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK = False Then
                Return False
            End If

            If typRoutingDetails.OperationLines Is Nothing Then
                Return True
            End If
            If typRoutingDetails.OperationLines.Length = 0 Then
                Return True
            End If

            For i As Integer = 0 To typRoutingDetails.OperationLines.Length - 1
                ' Each line is stamped with the parent's ID before its INSERT is built. This
                ' changes the caller's array entries, and lines that were created without a parent
                ' get one here.
                typRoutingDetails.OperationLines(i).RoutingDetailID = typRoutingDetails.ID
                sSQL = clsRoutingOperation.GetSQL_Insert_MFG_RoutingOperation(typRoutingDetails.OperationLines(i), typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' bOK starts as False, so an exception thrown before the first ExecTransaction finishes
        ' makes the method return False.
        Return bOK
    End Function
#End Region

End Class
