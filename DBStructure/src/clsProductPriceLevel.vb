''' <summary>
''' The [ProductPriceLevel] table: the price of a product in one unit of measure at one price level
''' from an effective date. frmProductPriceLevels lists and saves it; Inventory_Pricing reads it.
''' </summary>
Public Class clsProductPriceLevel

    ''' <summary>
    ''' A sub-query with one row per product and UOM: ProductID, UOMID, EffectiveDate (the latest
    ''' one used) and one column per price level, named by the level's ID, holding the price in force
    ''' on dteEffectiveDate (0 where the level has none).
    ''' </summary>
    Public Shared Function GetSQL_ProductPriceLevels(ByVal typPriceLevel() As cls_PriceLevel, ByVal dteEffectiveDate As Date, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As New System.Text.StringBuilder
        Try
            sSQL.AppendLine(" SELECT [PPL_Cur].[ProductID], [PPL_Cur].[UOMID], MAX([PPL_Cur].[EffectiveDate]) AS [EffectiveDate] ")
            For Each typLevel As cls_PriceLevel In typPriceLevel
                sSQL.AppendLine("  , ISNULL(MAX(CASE WHEN [PPL_Cur].[PriceLevelID] = " & typLevel.ID & " THEN [PPL_Cur].[Price] END), 0) AS [" & typLevel.ID & "] ")
            Next
            sSQL.AppendLine(" FROM [ProductPriceLevel] AS [PPL_Cur] ")
            sSQL.AppendLine(" WHERE [PPL_Cur].[EffectiveDate] = (SELECT MAX([PPL_In].[EffectiveDate]) FROM [ProductPriceLevel] AS [PPL_In] ")
            sSQL.AppendLine("        WHERE [PPL_In].[ProductID] = [PPL_Cur].[ProductID] AND [PPL_In].[UOMID] = [PPL_Cur].[UOMID] ")
            sSQL.AppendLine("          AND [PPL_In].[PriceLevelID] = [PPL_Cur].[PriceLevelID] ")
            sSQL.AppendLine("          AND [PPL_In].[EffectiveDate] <= " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & ") ")
            sSQL.AppendLine(" GROUP BY [PPL_Cur].[ProductID], [PPL_Cur].[UOMID] ")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Sets the price of one product and UOM at one level from sEffectiveDate (a date already in
    ''' SQL form): the row of that date is replaced.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductPriceLevel(ByVal lProductID As Long, ByVal lUOMID As Long, ByVal lPriceLevelID As Long, ByVal sEffectiveDate As String, ByVal decPrice As Decimal, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE FROM [ProductPriceLevel] WHERE [ProductID] = " & lProductID & " AND [UOMID] = " & lUOMID &
                   " AND [PriceLevelID] = " & lPriceLevelID & " AND [EffectiveDate] = " & sEffectiveDate & vbNewLine
            sSQL &= " INSERT INTO [ProductPriceLevel] ([ProductID], [UOMID], [EffectiveDate], [PriceLevelID], [Price], [LastUpdated], [UserID], [ProductGroupID]) " &
                    " SELECT [ID], " & lUOMID & ", " & sEffectiveDate & ", " & lPriceLevelID & ", " & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    ", GETDATE(), " & typConnection.chlHandler.UserID & ", [ProductGroupID] FROM [Product] WHERE [ID] = " & lProductID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the price at one level from sEffectiveDate for every product of style lProductStyleID
    ''' that has the UOM lUOMID.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductStylePriceLevels(ByVal lProductStyleID As Long, ByVal lUOMID As Long, ByVal lPriceLevelID As Long, ByVal sEffectiveDate As String, ByVal decPrice As Decimal, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim sStyleProducts As String = " SELECT [P].[ID] FROM [Product] AS [P] INNER JOIN [ProdAltUOM] AS [PAU] ON ([PAU].[ProductID] = [P].[ID] AND [PAU].[UOMID] = " & lUOMID & ") " &
                                           " WHERE [P].[ProductStyleID] = " & lProductStyleID
            sSQL = " DELETE FROM [ProductPriceLevel] WHERE [ProductID] IN (" & sStyleProducts & ") AND [UOMID] = " & lUOMID &
                   " AND [PriceLevelID] = " & lPriceLevelID & " AND [EffectiveDate] = " & sEffectiveDate & vbNewLine
            sSQL &= " INSERT INTO [ProductPriceLevel] ([ProductID], [UOMID], [EffectiveDate], [PriceLevelID], [Price], [LastUpdated], [UserID], [ProductGroupID]) " &
                    " SELECT [ID], " & lUOMID & ", " & sEffectiveDate & ", " & lPriceLevelID & ", " & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    ", GETDATE(), " & typConnection.chlHandler.UserID & ", [ProductGroupID] FROM [Product] WHERE [ID] IN (" & sStyleProducts & ")"
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
