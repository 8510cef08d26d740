Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsFormulaLine
    ''' <summary>
    ''' Caches the QA master property ID for country of origin, shared across all callers. It is
    ''' filled by GetFormulaLines on first need and stays zero until a matching property row is
    ''' found, so the lookup repeats on each call that asks for country of origin.
    ''' </summary>
    Private Shared _lCountryOriginMasterID As Long

    Public Shared Function Populate_VALLATRO_FormulaLine(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal iRow As Integer = 0) As cls_VALLATRO_FormulaLine
    ' Populates a FormulaLine entity class
    ''' ===============================================================================
    '''   Routine:      Populate_VALLATRO_FormulaLine
    '''
    '''   Description:  Populates the FormulaLine class with values from the
    '''                 database, and returns it.
    '''
    '''   Parameters:   typConnection: Connection variables (database etc)
    '''                 dtvView:       DataView containing the required FormulaLine data
    '''                 iRow:          Optional row number of the dataview (defaults to 0)
    '''
    '''   Returns:      A class containing the data
    ''' ===============================================================================

        ' Dimension the class
        Dim typVALLATRO_FormulaLine As New cls_VALLATRO_FormulaLine()

        Try

            ' Check that the dataview contains a valid dataset and table
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException(), vbCritical)
                GoTo ExitProcedure
            End If

            ' Check that the row does actually exist (If the dataview has no data then the count will be 0)
            If dtvView.Count <= iRow Then GoTo ExitProcedure

            ' iRow indexes the view, so it follows the view's sort and filter, not the table
            ' order.
            With dtvView.Item(iRow)

                ' These columns use direct conversions, so a NULL here throws. The exception is
                ' logged and a partly filled entity is returned.
                typVALLATRO_FormulaLine.ID =                 CLng(.Item("ID"))
                typVALLATRO_FormulaLine.FormulaID =          CLng(.Item("FormulaID"))
                typVALLATRO_FormulaLine.ParentID =           CLng(.Item("ParentID"))
                typVALLATRO_FormulaLine.TopLevel =           CLng(.Item("TopLevel"))
                typVALLATRO_FormulaLine.SortingPosition =    CInt(.Item("SortingPosition"))
                ' The stored integer is cast to YesNoType without checking it is a defined member.
                typVALLATRO_FormulaLine.MixHeading =         CType(CInt(.Item("MixHeading")), YesNoType)
                typVALLATRO_FormulaLine.MixName =            .Item("MixName").ToString
                typVALLATRO_FormulaLine.ProductID =          CLng(.Item("ProductID"))
                typVALLATRO_FormulaLine.Quantity =           CDec(.Item("Quantity"))
                typVALLATRO_FormulaLine.UOMID =              CLng(.Item("UOMID"))
                typVALLATRO_FormulaLine.Level =              CInt(.Item("Level"))
                typVALLATRO_FormulaLine.OtherFormulaID =     CLng(.Item("OtherFormulaID"))
                typVALLATRO_FormulaLine.IsPackaging =        CType(CInt(.Item("IsPackaging")), YesNoType)
                typVALLATRO_FormulaLine.IsPrePack =          CType(CInt(.Item("IsPrePack")), YesNoType)
                typVALLATRO_FormulaLine.ParentProductID =    CLng(.Item("ParentProductID"))

                typVALLATRO_FormulaLine._UOMCode =               .Item("UOMCode").ToString
                typVALLATRO_FormulaLine._UOMDesc =               .Item("UOMDescription").ToString
                typVALLATRO_FormulaLine._ProductCode =           .Item("ProductCode").ToString
                typVALLATRO_FormulaLine._ProductDesc =           .Item("ProductDesc").ToString
                typVALLATRO_FormulaLine._DGClassDesc =           .Item("DGClassDesc").ToString
                typVALLATRO_FormulaLine._UNIDNumber =            .Item("UNIDNumber").ToString
                typVALLATRO_FormulaLine._EPGNumber =             .Item("EPGNumber").ToString
                typVALLATRO_FormulaLine._HazChem =               .Item("HazChem").ToString
                typVALLATRO_FormulaLine._PackGroupDesc =         .Item("PackGroupDesc").ToString
                typVALLATRO_FormulaLine._SpecificGravity =       gcmlFunction.GetValue(.Item("SpecificGravity").ToString, 6)

                ' From here, Val on ToString turns NULL or empty values into 0 instead of failing.
                typVALLATRO_FormulaLine._NonInventory =          CType(CInt(Val(.Item("NonInventory").ToString)), YesNoType)
                typVALLATRO_FormulaLine._Wastage =               gcmlFunction.GetValue(.Item("Wastage").ToString, 6)
                typVALLATRO_FormulaLine._SOH_UOMID =             CLng(Val(.Item("SOH_UOMID").ToString))
                typVALLATRO_FormulaLine._TraceabilityID =        CLng(Val(.Item("TraceabilityID").ToString))
                typVALLATRO_FormulaLine._ProductShortDesc =      .Item("ProductShortDesc").ToString
                ' True only when the value is exactly 1.
                typVALLATRO_FormulaLine._IsAddedFormula =       (Val(.Item("IsAddedFormula").ToString) = 1)
                typVALLATRO_FormulaLine._OtherFormulaVersion =   CInt(Val(.Item("OtherFormulaVersion").ToString))
                typVALLATRO_FormulaLine._OtherFormulaCode =      .Item("OtherFormulaCode").ToString
                typVALLATRO_FormulaLine._OtherFormulaDesc =      .Item("OtherFormulaDesc").ToString
                ' Keeps the quantity as loaded, so later edits to Quantity can be compared against
                ' it.
                typVALLATRO_FormulaLine._OrigQuantity =          typVALLATRO_FormulaLine.Quantity
                typVALLATRO_FormulaLine._Storage_UOMID =         CLng(Val(.Item("Storage_UOMID").ToString))
                typVALLATRO_FormulaLine._IsMakeItem =           (Val(.Item("MakeItem").ToString) = 1)
                typVALLATRO_FormulaLine._DefaultFormulaID =      CLng(Val(.Item("DefaultFormulaID").ToString))
                ' OrigID exists only in views built by GetSQL_VALLATRO_FormulaLine. For any other view,
                ' the current ID stands in for it.
                If dtvView.Table.Columns.Contains("OrigID") Then
                    typVALLATRO_FormulaLine._OrigID =    CLng(Val(.Item("OrigID").ToString))
                Else
                    typVALLATRO_FormulaLine._OrigID =    typVALLATRO_FormulaLine.ID
                End If
                typVALLATRO_FormulaLine._IsConsumable =         (Val(.Item("IsConsumable").ToString) = 1)
                typVALLATRO_FormulaLine._UnitCost =              gcmlFunction.GetValue(.Item("UnitCost").ToString, 6)
                typVALLATRO_FormulaLine._FormulaCode =           .Item("FormulaCode").ToString
                typVALLATRO_FormulaLine._CountryOfOrigin =       .Item("CountryOfOrigin").ToString
                typVALLATRO_FormulaLine._IsPrototypeFlag =       CType(CInt(Val(.Item("IsPrototypeFlag").ToString)), YesNoType)
            End With

' GoTo targets land here, skipping all assignments, so the entity is returned with its default
' values.
ExitProcedure:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
        End Try
        Return typVALLATRO_FormulaLine

    End Function

    Public Shared Function GetSQL_Insert_VALLATRO_FormulaLine(ByVal typVALLATRO_FormulaLine As cls_VALLATRO_FormulaLine, _
                                                         ByVal typConnection As IConnectionVars) As String

    ' Generates an SQL insert string for a FormulaLine entity class
    ''' ===============================================================================
    '''   Routine:      GetSQL_Insert_VALLATRO_FormulaLine
    '''
    '''   Description:  Generates an SQL insert string which will insert the values
    '''                 into the FormulaLine table and returns it
    '''
    '''   Parameters:   FormulaLine class containing the values to insert into
    '''                 the database, connection variables.
    '''
    '''   Returns:      An SQL insert string
    ''' ===============================================================================

        Dim strSQL    As String
        Dim typTemp   As cls_VALLATRO_FormulaLine

        ' Initialise to null so that if the routine fails the return
        ' value won't contain a partial SQL string
        strSQL = ""

        Try

            ' Extract the data into the structure and use it locally for ease of reference
            typTemp = typVALLATRO_FormulaLine

            ' Build the SQL string
            strSQL =            " INSERT INTO [VALLATRO_FormulaLine] "
            strSQL = strSQL &   " ( "
            ' ID is not in the column list, so the new row's ID is left to the database.
            strSQL = strSQL &   "  [FormulaID] "
            strSQL = strSQL &   ", [ParentID] "
            strSQL = strSQL &   ", [TopLevel] "
            strSQL = strSQL &   ", [SortingPosition] "
            strSQL = strSQL &   ", [MixHeading] "
            strSQL = strSQL &   ", [MixName] "
            strSQL = strSQL &   ", [ProductID] "
            strSQL = strSQL &   ", [Quantity] "
            strSQL = strSQL &   ", [UOMID] "
            strSQL = strSQL &   ", [Level] "
            strSQL = strSQL &   ", [OtherFormulaID] "
            strSQL = strSQL &   ", [IsPackaging] "
            strSQL = strSQL &   ", [IsPrePack] "
            strSQL = strSQL &   ", [ParentProductID] "
            strSQL = strSQL &   " ) "
            strSQL = strSQL &   " VALUES "
            strSQL = strSQL &   " ( "
            strSQL = strSQL &   "  " & typTemp.FormulaID
            strSQL = strSQL &   ", " & typTemp.ParentID
            strSQL = strSQL &   ", " & typTemp.TopLevel
            strSQL = strSQL &   ", " & typTemp.SortingPosition
            strSQL = strSQL &   ", " & typTemp.MixHeading
            ' MixName is the only text value and goes through Str2SQL. The other values are
            ' numbers or enums and are appended unquoted.
            strSQL = strSQL &   ", " & typConnection.dbcConnector.Str2SQL(typTemp.MixName)
            strSQL = strSQL &   ", " & typTemp.ProductID
            strSQL = strSQL &   ", " & typTemp.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL &   ", " & typTemp.UOMID
            strSQL = strSQL &   ", " & typTemp.Level
            strSQL = strSQL &   ", " & typTemp.OtherFormulaID
            strSQL = strSQL &   ", " & typTemp.IsPackaging
            strSQL = strSQL &   ", " & typTemp.IsPrePack
            strSQL = strSQL &   ", " & typTemp.ParentProductID
            strSQL = strSQL &   " ) "

ExitProcedure:

        Catch ex As Exception

            ' On failure the caller gets a statement that logs the error instead of an empty
            ' string, so executing the result still runs something valid.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)

        End Try

        ' Return the SQL
        Return strSQL

    End Function

    Public Shared Function GetSQL_Update_VALLATRO_FormulaLine(ByVal typVALLATRO_FormulaLine As cls_VALLATRO_FormulaLine, _
                                                         ByVal typConnection As IConnectionVars) As String

    ' Generates an SQL update string for a FormulaLine entity class
    ''' ===============================================================================
    '''   Routine:      GetSQL_Update_VALLATRO_FormulaLine
    '''
    '''   Description:  Generates an SQL update string which will update the record
    '''                 in the database to the values in the class
    '''
    '''   Parameters:   FormulaLine class containing the values to update into
    '''                 the database, connection variables.
    '''
    '''   Returns:      An SQL update string
    ''' ===============================================================================

        Dim strSQL    As String
        Dim typTemp   As cls_VALLATRO_FormulaLine

        ' Initialise to null so that if the routine fails the return
        ' value won't contain a partial SQL string
        strSQL = ""

        Try

            ' Extract the data into the structure and use it locally for ease of reference
            typTemp = typVALLATRO_FormulaLine

            ' Build the SQL string
            strSQL =            " UPDATE [VALLATRO_FormulaLine] "
            strSQL = strSQL &   " SET "
            strSQL = strSQL &   "  [FormulaID] = " & typTemp.FormulaID
            strSQL = strSQL &   ", [ParentID] = " & typTemp.ParentID
            strSQL = strSQL &   ", [TopLevel] = " & typTemp.TopLevel
            strSQL = strSQL &   ", [SortingPosition] = " & typTemp.SortingPosition
            strSQL = strSQL &   ", [MixHeading] = " & typTemp.MixHeading
            strSQL = strSQL &   ", [MixName] = " & typConnection.dbcConnector.Str2SQL(typTemp.MixName)
            strSQL = strSQL &   ", [ProductID] = " & typTemp.ProductID
            strSQL = strSQL &   ", [Quantity] = " & typTemp.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL &   ", [UOMID] = " & typTemp.UOMID
            strSQL = strSQL &   ", [Level] = " & typTemp.Level
            strSQL = strSQL &   ", [OtherFormulaID] = " & typTemp.OtherFormulaID
            strSQL = strSQL &   ", [IsPackaging] = " & typTemp.IsPackaging
            strSQL = strSQL &   ", [IsPrePack] = " & typTemp.IsPrePack
            strSQL = strSQL &   ", [ParentProductID] = " & typTemp.ParentProductID
            strSQL = strSQL &   " WHERE "
            strSQL = strSQL &   " [ID] "
            strSQL = strSQL &   " = "
            ' ID must be the stored row ID. For lines loaded as an added formula that value is in
            ' OrigID, and ID holds a temporary number.
            strSQL = strSQL &   typTemp.ID

ExitProcedure:

        Catch ex As Exception

            ' Same failure behaviour as the insert: a logging statement is returned rather than an
            ' empty string.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)

        End Try

        ' Return the SQL
        Return strSQL

    End Function

    Public Shared Function GetSQL_Delete_VALLATRO_FormulaLine(ByVal typVALLATRO_FormulaLine As cls_VALLATRO_FormulaLine, _
                                                         ByVal typConnection As IConnectionVars) As String

    ' Generates an SQL delete string for a FormulaLine entity class
    ''' ===============================================================================
    '''   Routine:      GetSQL_Delete_VALLATRO_FormulaLine
    '''
    '''   Description:  Generates an SQL delete string which will delete the record
    '''                 which matches the values in the class from the database.
    '''                 Note that most tables do not need this routine as they do
    '''                 do not allow records to be deleted, only updated. Check the
    '''                 functional requirements for the table.
    '''
    '''   Parameters:   FormulaLine class containing the values to delete from
    '''                 the database, connection variables.
    '''
    '''   Returns:      An SQL delete string
    ''' ===============================================================================

        Dim strSQL      As String

        ' Initialise to null so that if the routine fails the return value won't contain
        ' a partial SQL string
        strSQL = ""

        Try

            ' Build the SQL string
            strSQL =            " DELETE [VALLATRO_FormulaLine] "
            strSQL = strSQL &   " WHERE "
            ' Same rule as the update: ID must be the stored row ID, not a temporary one from
            ' GetFormulaLines.
            strSQL = strSQL &   " [ID] = " & typVALLATRO_FormulaLine.ID

ExitProcedure:

        Catch ex As Exception
            ' Same failure behaviour as the insert: a logging statement is returned rather than an
            ' empty string.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
        End Try

        ' Return the SQL
        Return strSQL
    End Function

    Public Shared Function GetSQL_VALLATRO_FormulaLine(ByVal typConnection As IConnectionVars, _
                                                  Optional ByVal sCondition As String = "", _
                                                  Optional ByVal bIsAddedFormula As Boolean = False, _
                                                  Optional ByVal bGetCountryOrigin As Boolean = False) As String
        ''' ===============================================================================
        '''   Routine:      GetSQL_VALLATRO_FormulaLine
        '''
        '''   Description:  Generates an SQL string for this table and returns it
        '''
        '''   Parameters:   ByVal typConnection   Connection variables (database etc)
        '''                 Optional ByVal sCondition Optional SQL string to add to
        '''                           end of query
        '''
        '''   Returns:      SQL string
        ''' ===============================================================================

        ' Dimension variables
        Dim strSQL As String

        ' Initialise to null so that if the routine fails the return
        ' value won't contain a partial SQL string
        strSQL = ""

        Try

            ' Build the SQL string
            strSQL =                        " SELECT "
            ' Check that all required fields appear here, duplicate any added
            ' from a join table with an appropriate title.

            strSQL = strSQL & "  [VALLATRO_FormulaLine].[ID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[FormulaID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[ParentID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[TopLevel] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[SortingPosition] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[MixHeading] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[MixName] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[ProductID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[Quantity] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[UOMID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[Level] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[OtherFormulaID] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[IsPackaging] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[IsPrePack] "
            strSQL = strSQL & ", [VALLATRO_FormulaLine].[ParentProductID] "

            If bIsAddedFormula Then
                ' A constant column, so every row of one query has the same IsAddedFormula value.
                strSQL = strSQL & ", " & 1 & " AS IsAddedFormula"
            Else
                strSQL = strSQL & ", " & 0 & " AS IsAddedFormula"
            End If

            strSQL = strSQL & ", OtherFormula.Code AS OtherFormulaCode"
            strSQL = strSQL & ", OtherFormula.Description AS OtherFormulaDesc"
            ' Lines without another formula report version 0 rather than NULL.
            strSQL = strSQL & ", ISNULL(OtherFormula.Version,0) OtherFormulaVersion "

            strSQL = strSQL & ", Product.Code AS ProductCode"
            strSQL = strSQL & ", Product.LongDescription AS ProductDesc "
            strSQL = strSQL & ", Product.NonInventoryItem "
            strSQL = strSQL & ", Product.Wastage "

            strSQL = strSQL & ", P_UOM.Code AS UOMCode "
            strSQL = strSQL & ", P_UOM.Description AS UOMDescription "

            strSQL = strSQL & ", P_DGClass.Description AS DGClassDesc "

            strSQL = strSQL & ", Product.DGUNIDNumber AS UNIDNumber "
            strSQL = strSQL & ", Product.DGEPGNumber AS EPGNumber "

            strSQL = strSQL & ", P_PackGroup.Description AS PackGroupDesc "

            strSQL = strSQL & ", Product.HazChem "
            strSQL = strSQL & ", Product.SpecificGravity "

            ' NonInventoryItem is selected twice. Populate_VALLATRO_FormulaLine reads it through the
            ' NonInventory alias.
            strSQL = strSQL & ", Product.NonInventoryItem AS NonInventory "
            strSQL = strSQL & ", Product.SOH_UOMID "
            strSQL = strSQL & ", Product.TraceabilityID "
            strSQL = strSQL & ", Product.ShortDescription AS ProductShortDesc "

            strSQL = strSQL & ", Product.Storage_UOMID "
            strSQL = strSQL & ", Product.MakeItem "

            strSQL = strSQL & ", Product.FormulaID AS DefaultFormulaID "

            ' Duplicates the stored ID as OrigID because GetFormulaLines overwrites ID with a
            ' temporary number for added formulas. Populate_VALLATRO_FormulaLine reads OrigID back.
            strSQL = strSQL & ", VALLATRO_FormulaLine.ID AS OrigID "
            strSQL = strSQL & ", ISNULL(P_ProdGroup.FlagField5,0) AS IsConsumable "
            ' A placeholder that GetFormulaLines fills in only for added formulas. Otherwise it
            ' stays empty.
            strSQL = strSQL & ", '' AS FormulaCode "

            ' Cost is evaluated for the current server date each time the query runs.
            strSQL = strSQL & ", dbo.GetProductCost(VALLATRO_FormulaLine.ProductID, GetDate()) AS UnitCost "

            ' Show the CountryOfOrigin depending on the supplier field parameter
            If bGetCountryOrigin Then
                ' Lines with no product (ProductID 0) and lines with TopLevel = 1 always get a
                ' blank country.
                strSQL = strSQL & ", CASE WHEN VALLATRO_FormulaLine.ProductID = 0 OR VALLATRO_FormulaLine.TopLevel = 1 THEN "
                strSQL = strSQL & "     '' "
                strSQL = strSQL & " ELSE "
                ' Used as a single value, so this must return at most one row per product. No
                ' match gives NULL, which Populate_VALLATRO_FormulaLine turns into an empty string.
                strSQL = strSQL & "    ( SELECT [PropertyValueLine].[ValueText] "
                strSQL = strSQL & "     FROM [QA_PropertyValueLine] AS [PropertyValueLine] "
                strSQL = strSQL & "     INNER JOIN [QA_PropertyValue] [PropertyValue] "
                strSQL = strSQL & "             ON [PropertyValuelINE].[PropertyValueID]  = [PropertyValue].[ID] "
                'This is to get the country of origin of the primary supplier
                strSQL = strSQL & "             AND [PropertyValue].[SupplierID] = (SELECT TOP 1 [SupplierID] "
                strSQL = strSQL & "                                  FROM   [WMS_SupplierProduct]  "
                strSQL = strSQL & "                                  WHERE  [ProductID] = [PropertyValue].[ProductID] "
                strSQL = strSQL & "                                  AND    [Ranking]   = (SELECT MIN([Ranking]) "
                strSQL = strSQL & "                                                        FROM   [WMS_SupplierProduct]  "
                strSQL = strSQL & "                                                        WHERE  [ProductID] = [PropertyValue].[ProductID] "
                strSQL = strSQL & "                                                        AND    [Active]    = 1)) "
                ' This relies on _lCountryOriginMasterID being set beforehand by GetFormulaLines.
                ' If this is called while the cache is still zero, the filter compares against 0.
                strSQL = strSQL & "     WHERE [PropertyValueLine].[MasterPropertyID] = " & _lCountryOriginMasterID
                strSQL = strSQL & "     AND   [PropertyValue].[ProductID] = [VALLATRO_FormulaLine].[ProductID]) "
                strSQL = strSQL & " END AS CountryOfOrigin "

            Else
                strSQL = strSQL & ", '' AS CountryOfOrigin "
            End If
            strSQL = strSQL & " , ISNULL(OtherFormula.IsPrototypeFlag,0) AS IsPrototypeFlag "

            strSQL = strSQL & " FROM [VALLATRO_FormulaLine] "
            ' LEFT JOINs keep lines with no product, unit or other formula. Their joined columns
            ' come back NULL, and Populate_VALLATRO_FormulaLine converts those to empty strings or
            ' zero.
            strSQL = strSQL & " LEFT JOIN Product ON Product.ID = VALLATRO_FormulaLine.ProductID "
            strSQL = strSQL & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = VALLATRO_FormulaLine.UOMID "
            strSQL = strSQL & " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            strSQL = strSQL & " LEFT JOIN Param AS P_ProdGroup ON P_ProdGroup.ID = Product.ProductGroupID "
            strSQL = strSQL & " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "

            strSQL = strSQL & " LEFT JOIN VALLATRO_Formula  AS OtherFormula ON OtherFormula.ID = VALLATRO_FormulaLine.OtherFormulaID "
            ' sCondition is appended raw after the last join, so it must be complete SQL such as a
            ' WHERE and/or ORDER BY clause.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            ' Same failure behaviour as the insert: a logging statement is returned rather than an
            ' empty string.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Loads the lines of one formula, ordered by SortingPosition. When bIsAddedFormula is set,
    ''' every ID and positive ParentID is replaced by a temporary number counted on from lMaxID.
    ''' lMaxID is ByRef, so the caller gets the last number used and the next added formula
    ''' continues from it, keeping IDs unique within one tree. The database ID survives in the
    ''' OrigID column.
    ''' </summary>
    Public Shared Function GetFormulaLines(ByVal lFormulaID As Long, ByRef lMaxID As Long, _
                                           ByVal bIsAddedFormula As Boolean, ByVal bGetCountryOrigin As Boolean, _
                                           ByVal typConnection As IConnectionVars) As DataView

        Dim typResultView As New DataView
        Try
            Dim strSQL As String = ""
            Dim strWhereSQL As String = ""
            Dim dsResults As DataSet
            Dim lParentID As Long
            Dim deUsed As New System.Collections.Hashtable
            Dim Ctr As Integer
            Dim typForm As New clsFormula()
            Dim _strFormulaCode As String = ""
            ' The master property lookup runs only when country of origin is wanted and the shared
            ' cache is still zero.
            If bGetCountryOrigin = True And _lCountryOriginMasterID = 0 Then
                'get the QA property master id, to use in GetSQL_VALLATRO_FormulaLine
                strSQL = "SELECT [MasterProperties].[ID] "
                strSQL &= " FROM [QA_MasterProperties] [MasterProperties] "
                strSQL &= " WHERE [MasterProperties].[CategoryPID] = " & clsParamVar.GetID(typConnection, "QA_PROPERTY_CATEGORY_GROUP", clsQAPropertyCategoryGroup.enumQAPropertyCategoryGroup.ProductCode, ReturnTypes.NumField1, False)
                strSQL &= " AND [MasterProperties].[Property] = 'CountryOfOrigin' "
                dsResults = typConnection.dbcConnector.GetDataSet(strSQL)
                ' Check for problems, carry on when no data is returned
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsResults)
                    Case TrueFalseErrorType.Null
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException(), vbCritical)

                    Case TrueFalseErrorType.True
                        ' Do nothing {No Rows}

                    Case TrueFalseErrorType.False
                        ' The first returned row wins if more than one master property matches.
                        _lCountryOriginMasterID = CLng(dsResults.Tables(0).Rows(0)("ID"))

                End Select
            End If
            strWhereSQL = "WHERE VALLATRO_FormulaLine.FormulaID = " & lFormulaID
            ' This ordering is what the temporary-ID loop below depends on.
            strWhereSQL &= " ORDER BY [SortingPosition] "
            strSQL = GetSQL_VALLATRO_FormulaLine(typConnection, strWhereSQL, bIsAddedFormula, bGetCountryOrigin)
            dsResults = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsResults)
                Case TrueFalseErrorType.Null
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException(), vbCritical)
                    ' A failed query returns a DataView with no table. A query that returns no
                    ' rows falls to Case Else and gives a view over an empty table.
                    Exit Try

                Case Else
                    typResultView = New DataView(dsResults.Tables(0))

                    ' Loop through each record and assign a temporary id which is 
                    ' used to identify and build the parent/child relationships in
                    ' the product tree
                    For Ctr = 0 To dsResults.Tables(0).Rows.Count - 1

                        If bIsAddedFormula = True Then

                            lMaxID = lMaxID + 1

                            lParentID = CLng(dsResults.Tables(0).Rows(Ctr).Item("ParentID"))

                            If lParentID > 0 Then
                                ' Only positive ParentIDs are remapped, so top-level rows keep
                                ' their ParentID and stay roots of the tree.
                                dsResults.Tables(0).Rows(Ctr).Item("ParentID") = deUsed.Item(lParentID)
                            End If
                            deUsed.Item(dsResults.Tables(0).Rows(Ctr).Item("ID")) = lMaxID
                            dsResults.Tables(0).Rows(Ctr).Item("ID") = lMaxID
                        End If
                    Next Ctr
                    ' The formula code is copied into every row, so lines merged from several
                    ' formulas show which one they came from.
                    If (bIsAddedFormula = True) Then
                        typForm.GetDetails(lFormulaID, _strFormulaCode, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                        For Ctr = 0 To dsResults.Tables(0).Rows.Count - 1
                            dsResults.Tables(0).Rows(Ctr).Item("FormulaCode") = _strFormulaCode
                        Next
                    End If

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
        End Try
ExitProcedure:
        Return typResultView
    End Function

    ''' <summary>
    ''' Builds an empty table for the parts grid, with the column names and types the grid expects.
    ''' On failure it returns a view with no table.
    ''' </summary>
    Public Shared Function InitialisePartsDataview(ByVal typConnection As IConnectionVars) As DataView

        Dim dtvView As New DataView()
        Dim dtsData As DataSet
        Dim dttNew As DataTable

        Try
            dtsData = New DataSet()
            dttNew = New DataTable("Table")

            dttNew.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dttNew.Columns.Add(New DataColumn("TargetAmount", GetType(String)))
            dttNew.Columns.Add(New DataColumn("TargetUOMID", GetType(String)))
            dttNew.Columns.Add(New DataColumn("TUOMCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("TUOMDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("SpecificGravity", GetType(Double)))
            dttNew.Columns.Add(New DataColumn("MixName", GetType(String)))
            dttNew.Columns.Add(New DataColumn("MixID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("ProcessID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("Wastage", GetType(Decimal)))

            dttNew.Columns.Add(New DataColumn("FormulaCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("CountryOrig", GetType(String)))
            dttNew.Columns.Add(New DataColumn("UnitCost", GetType(Decimal)))
            dttNew.Columns.Add(New DataColumn("CostPerCase", GetType(Decimal)))
            dttNew.Columns.Add(New DataColumn("IsAddedFormula", GetType(Integer)))

            dtvView = New DataView(dttNew)

            ' Add the dataset to the final dataset collection 
            dtsData.Tables.Add(dttNew)

            ' Set the default values on the dataset 
            gcmlFunction.SetDefault(dtsData, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)

        End Try

        ' And return it
        Return dtvView

    End Function

    ''' <summary>
    ''' Builds an empty table for the dangerous-goods grid. Unlike the parts view, it is not placed
    ''' in a DataSet and no defaults are set. On failure it returns a view with no table.
    ''' </summary>
    Public Shared Function InitialiseDGDetailDataView(ByVal typConnection As IConnectionVars) As System.Data.DataView
        Dim dtvView As New DataView()
        Dim dttNew As DataTable
        Try
            dttNew = New DataTable("Table")
            dttNew.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("DGClassDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("UNIDNumber", GetType(String)))
            dttNew.Columns.Add(New DataColumn("PackGroupDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("EPGNumber", GetType(String)))
            dttNew.Columns.Add(New DataColumn("HazChem", GetType(String)))
            dttNew.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dttNew.Columns.Add(New DataColumn("UOMID", GetType(Long)))
            dttNew.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dttNew.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dttNew.Columns.Add(New DataColumn("Wastage", GetType(String)))
            dtvView = New DataView(dttNew)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name(), ex, vbCritical)
        End Try
        Return dtvView
    End Function

End Class

'- END OF FILE --
