' Maps rows of the AMS_Product table to and from cls_AMS_Product objects: Shared methods build
' T-SQL text by string concatenation, run it through the connector on IConnectionVars, and copy
' result rows into entities via Populate_AMS_Product. Reads go through GetSQL_AMS_Product, which
' joins the AMS_Product_ML row for the current language and wraps the result in a derived table
' named AMS_Product, so callers' WHERE clauses can use the resolved column names. Updates choose
' between a full and a reduced UPDATE depending on the language setting, and in the reduced case
' also write the translation table before the commit. Errors are not rethrown: each method reports
' through Err_Handler and returns a default value (an empty entity, False, an empty string, or a
' LogCriticalError call in place of SQL). GetDetails implements iGetDetails for lookup boxes,
' resolving an ID, Code or Description to a single matching row.
Imports LANTAVIA.Entities
Imports LANTAVIA.DBStructure
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox

''' <summary>
''' DBStructure class for object AMS_Product
''' </summary>
''' <remarks></remarks>
Public Class clsAMS_Product
    Implements iGetDetails
#Region "AMS_Product Scructure"
    ''' <summary>
    ''' Populate cls_AMS_Product entity with data from a dataset
    ''' </summary>
    ''' <param name="dtsDataset">the dataset to read from</param>
    ''' <param name="typConnection">connection object</param>
    ''' <param name="lRow">Row to read the data from (usually 0)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_AMS_Product(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_AMS_Product
        ' Returned even when the dataset is empty or reading fails, so callers always get an
        ' object; when no row is read, its fields keep the values a new cls_AMS_Product starts
        ' with.
        Dim typReturn As New cls_AMS_Product
        Try

            ' DatasetIsEmpty gives three outcomes: Other means the dataset could not be examined
            ' and the connector's stored exception is reported, True means there are no rows, and
            ' False means there is at least one row to read.
            Select Case typConnection.dbcConnector().DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Other
                    typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector().GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'there are no rows to read from
                    Exit Try
                Case TrueFalseErrorType.False
                    ' Only the first table is read, and lRow must be inside its row range; an
                    ' out-of-range index throws before any field is set, so the Catch returns the
                    ' default object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typReturn.ID = .Item("ID")
                        ' Text columns go through ToString, so a DBNull becomes an empty string;
                        ' the ID, numeric and flag columns are assigned without any DBNull check.
                        typReturn.Code = .Item("Code").ToString
                        typReturn.Description = .Item("Description").ToString
                        typReturn.CategoryID = .Item("CategoryID")
                        typReturn.GLAccountID = .Item("GLAccountID")
                        typReturn.BookDeprMethodID = .Item("BookDeprMethodID")
                        typReturn.BookDeprRate = .Item("BookDeprRate")
                        typReturn.BookDeprYears = .Item("BookDeprYears")
                        typReturn.TaxDeprMethodID = .Item("TaxDeprMethodID")
                        typReturn.TaxDeprRate = .Item("TaxDeprRate")
                        typReturn.TaxDeprYears = .Item("TaxDeprYears")
                        typReturn.TaxSameAsBook = .Item("TaxSameAsBook")
                        typReturn.SupplierID = .Item("SupplierID")
                        typReturn.Manufacturer = .Item("Manufacturer").ToString
                        typReturn.Brand = .Item("Brand").ToString
                        typReturn.Model = .Item("Model").ToString
                        ' The two date columns are the only non-text ones guarded against DBNull;
                        ' a null date leaves the entity's starting date in place.
                        If Not IsDBNull(.Item("CreatedDate")) Then typReturn.CreatedDate = .Item("CreatedDate")
                        If Not IsDBNull(.Item("LastUpdated")) Then typReturn.LastUpdated = .Item("LastUpdated")
                        typReturn.LastUserID = .Item("LastUserID")
                        typReturn.Active = .Item("Active")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Update AMS_Product object to database
    ''' </summary>
    ''' <param name="typAMS_Product">cls_AMS_Product to update</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>Boolean - success / failure</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateAMS_Product(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As Boolean
        ' Stays False unless every step succeeds, including the commit.
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is opened first so that the base-table statement and the optional
            ' translation update are committed or rolled back together at the end of this method.
            typConnection.dbcConnector.BeginTransaction()

            'ML changes
            If sysInfo.MultiLingualDisplayOnly Or (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                sSQL = GetSQL_Update_AMS_Product(typAMS_Product, typConnection)
            Else
                sSQL = GetSQL_Update_AMS_Product_NonML(typAMS_Product, typConnection)
            End If
            ' ExecTransaction runs the statement inside the open transaction; if the SQL builder
            ' failed, the text executed here is the LogCriticalError call that it returned
            ' instead.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            'update multi-lingual table - only when required
            If bReturn AndAlso Not sysInfo.MultiLingualDisplayOnly And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then bReturn = clsAMS_Product_ML.Update_AMS_Product_ML(typAMS_Product, typConnection)

            ' The commit result becomes the final result, so a failed commit also falls through to
            ' the rollback below.
            If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
            ' Any False, whether from the statement, the translation update or the commit,
            ' triggers a rollback and reports the connector's stored exception.
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector().GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Insert cls_AMS_Product object to database
    ''' </summary>
    ''' <param name="typAMS_Product">cls_AMS_Product to insert</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>Boolean - success / failure</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertAMS_Product(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As Boolean
        ' Unlike the update, the insert runs outside a transaction and writes no translation row,
        ' so the new product's text exists only in the base table.
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_AMS_Product(typAMS_Product, typConnection)
            ' A False from ExecSQL is reported with the connector's last exception; the new row's
            ' ID is not read back, so the passed object's ID is unchanged.
            If typConnection.dbcConnector().ExecSQL(sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector().GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns the SQL to insert AMS_Product to table - non-ML
    ''' </summary>
    ''' <param name="typAMS_Product">object to insert</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAMS_Product
                ' The column list and the VALUES list must stay in the same order. GLAccountID
                ' sits after TaxSameAsBook here, unlike the order in Populate_AMS_Product, so a
                ' new column must go at the matching position in both lists.
                sSQL = " INSERT INTO [AMS_Product] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [CategoryID] "
                sSQL &= ", [BookDeprMethodID] "
                sSQL &= ", [BookDeprRate] "
                sSQL &= ", [BookDeprYears] "
                sSQL &= ", [TaxDeprMethodID] "
                sSQL &= ", [TaxDeprRate] "
                sSQL &= ", [TaxDeprYears] "
                sSQL &= ", [TaxSameAsBook] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [SupplierID] "
                sSQL &= ", [Manufacturer] "
                sSQL &= ", [Brand] "
                sSQL &= ", [Model] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' String fields go through Str2SQL, while IDs are concatenated in their default
                ' string form.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .CategoryID
                sSQL &= ", " & .BookDeprMethodID
                ' InvariantCulture keeps the decimal separator a point: a rate of 12.5 becomes
                ' "12.5", whereas under a comma-decimal culture it would become "12,5" and split
                ' into two values in the VALUES list.
                sSQL &= ", " & Convert.ToString(.BookDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.BookDeprYears, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TaxDeprMethodID
                sSQL &= ", " & Convert.ToString(.TaxDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.TaxDeprYears, Globalization.CultureInfo.InvariantCulture)
                ' In VB, CInt of a Boolean gives -1 for True and 0 for False, so the flag is sent
                ' as -1 or 0.
                sSQL &= ", " & CInt(.TaxSameAsBook)
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & .SupplierID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Brand)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Model)
                ' Both dates come from the database server's clock through getdate(); any dates
                ' set on the entity are ignored.
                sSQL &= ", getdate() "
                sSQL &= ", getdate() "
                ' The last user is taken from the handler's current UserID, not from the entity's
                ' LastUserID.
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & CInt(.Active)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the caller receives this LogCriticalError call, carrying the method name,
            ' in place of the insert, so executing the result logs the error instead of running a
            ' partial statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the SQL to update AMS_Product to table
    ''' </summary>
    ''' <param name="typAMS_Product">object to update</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        ' Writes every editable base-table column, including the five text fields; CreatedDate is
        ' never changed by an update.
        Dim sSQL As String = ""
        Try
            With typAMS_Product
                sSQL = " UPDATE [AMS_Product] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [BookDeprMethodID] = " & .BookDeprMethodID
                sSQL &= ", [BookDeprRate] = " & Convert.ToString(.BookDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [BookDeprYears] = " & Convert.ToString(.BookDeprYears, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxDeprMethodID] = " & .TaxDeprMethodID
                sSQL &= ", [TaxDeprRate] = " & Convert.ToString(.TaxDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxDeprYears] = " & Convert.ToString(.TaxDeprYears, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxSameAsBook] = " & CInt(.TaxSameAsBook)
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [SupplierID] = " & .SupplierID
                sSQL &= ", [Manufacturer] = " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sSQL &= ", [Brand] = " & typConnection.dbcConnector.Str2SQL(.Brand)
                sSQL &= ", [Model] = " & typConnection.dbcConnector.Str2SQL(.Model)
                ' LastUpdated is refreshed on the server, and the entity's LastUpdated value is
                ' ignored.
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [Active] = " & CInt(.Active)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the SQL to update AMS_Product to table - non-ML
    ''' </summary>
    ''' <param name="typAMS_Product">object to update</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_AMS_Product_NonML(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        ' Matches the full update minus Code, Description, Manufacturer, Brand and Model. These
        ' are the five columns that GetSQL_AMS_Product reads through GetSQL_MLField, and in this
        ' mode their edited values are left to clsAMS_Product_ML.Update_AMS_Product_ML.
        Dim sSQL As String = ""
        Try
            With typAMS_Product
                sSQL = " UPDATE [AMS_Product] "
                sSQL &= " SET "
                sSQL &= "  [CategoryID] = " & .CategoryID
                sSQL &= ", [BookDeprMethodID] = " & .BookDeprMethodID
                sSQL &= ", [BookDeprRate] = " & Convert.ToString(.BookDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [BookDeprYears] = " & Convert.ToString(.BookDeprYears, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxDeprMethodID] = " & .TaxDeprMethodID
                sSQL &= ", [TaxDeprRate] = " & Convert.ToString(.TaxDeprRate, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxDeprYears] = " & Convert.ToString(.TaxDeprYears, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxSameAsBook] = " & CInt(.TaxSameAsBook)
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [SupplierID] = " & .SupplierID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [Active] = " & CInt(.Active)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the SQL to delete AMS_Product from table
    ''' </summary>
    ''' <param name="typAMS_Product">object to delete</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        ' Only builds the statement; nothing here executes it. It targets the base row alone and
        ' has no statement for AMS_Product_ML rows.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [AMS_Product] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typAMS_Product.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the SQL to read AMS_Product from database
    ''' </summary>
    ''' <param name="sCondition">The where section of the SQL</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_AMS_Product(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended verbatim after the derived table, so it must supply its own
        ' leading keyword, for example " WHERE [ID] = 5"; the empty default returns every product.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= " * "
            sSQL &= " FROM "
            sSQL &= " ( "
            sSQL &= " SELECT "
            ' ID is qualified with the table name because both joined tables are in scope inside
            ' the inner query.
            sSQL &= "  AMS_Product.[ID] "
            ' GetSQL_MLField produces the five text columns from the base and translation tables.
            ' Outer conditions refer to them as Code, Description, Manufacturer, Brand and Model,
            ' as IsExist_AMS_Product does with [Code].
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "AMS_Product", "AMS_Product_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "AMS_Product", "AMS_Product_ML", "Description")
            sSQL &= ", AMS_Product.[CategoryID] "
            sSQL &= ", AMS_Product.[BookDeprMethodID] "
            sSQL &= ", AMS_Product.[BookDeprRate] "
            sSQL &= ", AMS_Product.[BookDeprYears] "
            sSQL &= ", AMS_Product.[TaxDeprMethodID] "
            sSQL &= ", AMS_Product.[TaxDeprRate] "
            sSQL &= ", AMS_Product.[TaxDeprYears] "
            sSQL &= ", AMS_Product.[TaxSameAsBook] "
            sSQL &= ", AMS_Product.[GLAccountID] "
            sSQL &= ", AMS_Product.[SupplierID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Manufacturer", "AMS_Product", "AMS_Product_ML", "Manufacturer")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Brand", "AMS_Product", "AMS_Product_ML", "Brand")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Model", "AMS_Product", "AMS_Product_ML", "Model")
            sSQL &= ", AMS_Product.[CreatedDate] "
            sSQL &= ", AMS_Product.[LastUpdated] "
            sSQL &= ", AMS_Product.[LastUserID] "
            sSQL &= ", AMS_Product.[Active] "
            sSQL &= " FROM [AMS_Product] "
            ' LEFT JOIN keeps products that have no translation row for the language, and putting
            ' the language filter in the ON clause instead of a WHERE keeps those products from
            ' being dropped. Each product appears once only if there is at most one translation
            ' row per product and language.
            sSQL &= "      LEFT JOIN [AMS_Product_ML] ON ( [AMS_Product].ID = [AMS_Product_ML].AMS_ProductID AND [AMS_Product_ML].LanguageID = " & sysInfo.CurrentLanguageID & " )"
            ' Aliasing the derived table as AMS_Product lets callers' conditions use either [ID]
            ' or [AMS_Product].[ID] against the resolved columns.
            sSQL &= " ) AS [AMS_Product] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Read AMS_Product from database
    ''' </summary>
    ''' <param name="lAMS_ProductID">ID to read</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>cls_AMS_Product</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAMS_Product(ByVal lAMS_ProductID As Long, ByVal typConnection As IConnectionVars) As cls_AMS_Product
        Dim typReturn As New cls_AMS_Product
        Try
            ' Delegates to the String overload with a WHERE on ID; for a missing ID that overload
            ' returns the default entity.
            typReturn = GetAMS_Product(" WHERE [ID] = " & lAMS_ProductID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Read AMS_Product from database
    ''' </summary>
    ''' <param name="sSearchClause">Condition to select by</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>cls_AMS_Product</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAMS_Product(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_AMS_Product
        Dim typReturn As New cls_AMS_Product
        Try
            ' When several rows match, Populate_AMS_Product reads only the first row of the
            ' result, and this SQL does not fix the order of that result.
            Dim sSQL As String = GetSQL_AMS_Product(typConnection, sSearchClause)
            typReturn = Populate_AMS_Product(typConnection.dbcConnector().GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Checks if AMS_Product already exists
    ''' </summary>
    ''' <param name="sCode">unique text field</param>
    ''' <param name="lExceptID">ID of record to exclude (if checking an existing ID, otherwise set to 0)</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_AMS_Product(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' The Code compared is the derived table's Code column, meaning the value resolved for
            ' the current language. For example, sCode "PC01" and lExceptID 12 give WHERE [Code] =
            ' the Str2SQL form of "PC01" AND [AMS_Product].[ID] <> 12, so record 12 may keep its
            ' own code; with the default 0, no row is excluded as long as IDs are positive.
            Dim typTemp As cls_AMS_Product = GetAMS_Product(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [AMS_Product].[ID] <> " & lExceptID, typConnection)
            ' A match is recognised only by a positive ID, so an empty result, which leaves the
            ' default entity, counts as no match.
            If typTemp.ID > 0 Then bReturn = True
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Get details / search for AMS_Product by ID or Text Field
    ''' </summary>
    ''' <param name="lID">returns the ID</param>
    ''' <param name="sCode">the Code value to find / returns the code</param>
    ''' <param name="sDescription">the Description value to find / returns the description</param>
    ''' <param name="sSearch1">the first search text</param>
    ''' <param name="sSearch2">the second search text</param>
    ''' <param name="eSearch">the field type to search by</param>
    ''' <param name="chlHandler">handler object to interact with database / errors, etc.</param>
    ''' <returns>True if a valid code is returned</returns>
    ''' <remarks></remarks>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' An instance method used through iGetDetails; it works from chlHandler's DatabaseObject
        ' instead of an IConnectionVars.
        Try
            Dim sSQL As String = ""

            ' For Code or Description searches the query is wrapped so that the outer WHERE can
            ' filter on the language-resolved Code and Description. TOP 2 is enough to tell one
            ' match from several without reading them all.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [AMS_Product].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "AMS_Product", "AMS_Product_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "AMS_Product", "AMS_Product_ML", "Description")

            sSQL &= " FROM [AMS_Product] "
            sSQL &= " LEFT JOIN [AMS_Product_ML] "
            sSQL &= " ON [AMS_Product_ML].[AMS_ProductID] = [AMS_Product].[ID]"
            ' The language filter sits in the ON clause, so a product without a translation row
            ' still appears.
            sSQL &= " AND [AMS_Product_ML].[LanguageID] = " & sysInfo.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' ID searches need no wrapper; they filter the base table's ID directly.
                sSQL &= " WHERE [AMS_Product].[ID] = " & lID

            Else
                ' Closes the derived table, whose alias lets the outer WHERE name the inner Code
                ' and Description columns.
                sSQL &= " ) As [AMS_Product] "
                sSQL &= " WHERE "
                ' Only Code and Description add a condition. They take the search value from sCode
                ' or sDescription; sSearch1 and sSearch2 are not used by this method.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dts As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Other reports the connector error and gives False, True (no row) gives False, and
            ' False goes on to the row-count check.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Other
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    'success but more than 1 row returned
                    If dts.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    'we should be at the first row
                    sCode = dts.Tables(0).Rows(0).Item("Code")
                    sDescription = dts.Tables(0).Rows(0).Item("Description")
                    lID = dts.Tables(0).Rows(0).Item("ID")
                    Return True

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after a handled exception, because each of the three outcomes above returns on
        ' its own.
        Return False
    End Function
    ''' <summary>
    ''' Gets AMS_Product prefix corresponding to AMS_ProductID
    ''' </summary>
    ''' <param name="lAMS_ProductID">the ID to get the prefix</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAssetNoPrefix(ByVal lAMS_ProductID As Long, ByVal typConnection As IConnectionVars) As String
        ' An empty string is returned when the product is not found and on any error.
        Dim sReturn As String = ""
        Try
            Dim sSQL As String = ""
            ' The prefix is found by following the product's CategoryID to a Param row, whose
            ' TextField1 holds the prefix.
            sSQL = GetSQL_AssetNoPrefix(lAMS_ProductID, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector().DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Other
                    typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector().GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.False
                    ' The LEFT JOIN keeps a row even when no Param row matches. Prefix is then
                    ' DBNull, which ToString turns into an empty string, the same result as a
                    ' missing product.
                    sReturn = dtsDataset.Tables(0).Rows(0).Item("Prefix").ToString
            End Select
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Gets SQL to AMS_Product prefix corresponding to AMS_ProductID
    ''' </summary>
    ''' <param name="lAMS_ProductID">the ID to get the prefix</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_AssetNoPrefix(ByVal lAMS_ProductID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The Prefix alias is the column name that GetAssetNoPrefix reads.
            sSQL &= " SELECT Param.TextField1 AS Prefix "
            sSQL &= " FROM AMS_Product "
            ' Param is joined by its ID against CategoryID, so a prefix is found only when the
            ' product's category ID is a Param row ID.
            sSQL &= " LEFT JOIN Param ON Param.ID = AMS_Product.CategoryID "
            sSQL &= " WHERE AMS_Product.ID = " & lAMS_ProductID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler().Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

End Class
