' Stores and reads two configuration tables: GridInfo, which holds one row per grid column, and
' SQL_Statements, which holds each grid's query text. Shared methods convert dataset rows into
' cls_GridInfo and cls_SQLStatements objects, build INSERT, UPDATE, DELETE and SELECT text, and
' run that text through typConnection.dbcConnector. Failures are reported through
' typConnection.chlHandler.Err_Handler rather than thrown. Saving goes SaveGridInfo →
' InsertGridInfo, UpdateGridInfo or DeleteGridInfo → a GetSQL_ builder → ExecTransaction, and
' updates split by language so translated text reaches the _ML table. Other methods check stored
' grid SQL by compiling it under SET NOEXEC, and write a release script that rebuilds one grid's
' SQL_Statements row and GridInfo rows.
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Every member except GetDetails is Shared and keeps no state. Each call receives an
''' IConnectionVars that supplies the connector, the error handler and the current and default
''' language IDs.
''' </summary>
Public Class clsGridInfo
    Implements AdvancedTextBox.iGetDetails

    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function Populate_GridInfo(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_GridInfo
        '************************************************************************************************
        'Description:       Reads a dataset row containing a GridInfo line and returns a filled structure.
        'Parameters:        dtsDataset - the dataset containing the database access
        '                   lRow - the table row to be converted
        'Returns:           A structure with the GridInfo detail
        '************************************************************************************************
        Dim typGridInfo As New cls_GridInfo

        ' Nothing is thrown to the caller. An empty dataset, a connector error or an exception all
        ' return the default cls_GridInfo created above, so a missing row looks the same as a
        ' failure except for the Err_Handler report.
        Try
            ' DatasetIsEmpty gives a three-way result. Only FALSE (rows present) leads to reading
            ' the row; TRUE leaves the object at its defaults, and ErrorFound reports the
            ' exception the connector kept.
            Dim eEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eEmpty <> TrueFalseErrorType.ErrorFound Then
                If eEmpty = TrueFalseErrorType.FALSE Then
                    ' lRow indexes Tables(0) only. A row number at or past Rows.Count raises, the
                    ' Catch reports it, and the object comes back unfilled.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Fields read without ToString are assigned straight from the row object,
                        ' so those columns must not hold DBNull. A null there raises a cast
                        ' exception part-way, and the object is returned with only the fields set
                        ' before it. Text fields use ToString, which turns DBNull into an empty
                        ' string.
                        typGridInfo.ID = .Item("ID")
                        typGridInfo.Name = .Item("Name").ToString
                        ' DBFieldName is the only text value trimmed, so trailing blanks stored in
                        ' the table do not reach the field name.
                        typGridInfo.DBFieldName = .Item("DBFieldName").ToString.Trim
                        typGridInfo.HeaderText = .Item("HeaderText").ToString
                        typGridInfo.FieldType = .Item("FieldType")
                        typGridInfo.Format = .Item("Format").ToString
                        typGridInfo.Position = .Item("Position")
                        typGridInfo.ColWidth = .Item("ColWidth")
                        ' WebColWidth and WebImageHeight are kept as text. The insert and update
                        ' builders pass them through Str2SQL like the other strings.
                        typGridInfo.WebColWidth = .Item("WebColWidth").ToString
                        typGridInfo.FixedWidth = .Item("FixedWidth")
                        typGridInfo.Alignment = .Item("Alignment")
                        typGridInfo.Search_Type = .Item("Search_Type")
                        typGridInfo.Search_IsDefault = .Item("Search_IsDefault")
                        typGridInfo.Search_Category = .Item("Search_Category")
                        typGridInfo.IsWideColumn = .Item("IsWideColumn")
                        typGridInfo.IsReferenceField = .Item("IsReferenceField")
                        typGridInfo.ParameterName = .Item("ParameterName").ToString
                        typGridInfo.MenuName = .Item("MenuName").ToString
                        typGridInfo.IsDisplayingCode = .Item("IsDisplayingCode")
                        typGridInfo.SummaryType = .Item("SummaryType")
                        typGridInfo.URLFormat = .Item("URLFormat").ToString
                        typGridInfo.URLDataField = .Item("URLDataField").ToString
                        typGridInfo.ReadonlyFlag = .Item("ReadonlyFlag")
                        typGridInfo.Target = .Item("Target").ToString
                        typGridInfo.WebImageHeight = .Item("WebImageHeight").ToString
                        typGridInfo.EditorType = .Item("EditorType")
                        ' ColumnHeaderImageID is the key that GetSQL_GridInfo left-joins to Images
                        ' to return ColumnHeaderImageName.
                        typGridInfo.ColumnHeaderImageID = .Item("ColumnHeaderImageID")
                        typGridInfo.IsAlwaysExport = .Item("IsAlwaysExport")
                        typGridInfo.WebTooltip = .Item("WebTooltip").ToString
                        typGridInfo.GenerateWhereFieldName = .Item("GenerateWhereFieldName").ToString
                    End With
                End If
            Else
                ' The error comes from the connector's stored exception, not from a local one, so
                ' it is reported under this method's name.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typGridInfo

    End Function
    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_GridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String
        '************************************************************************************************
        'Description:       Generates an insert SQL statement with the values from 
        '                   a structure's properties.
        'Parameters:        typGridInfo - the structure containing the details.
        '************************************************************************************************
        Dim sSQL As String = ""

        ' ID is left out of the column list, so the stored ID comes from the table. SaveGridInfo
        ' sends a line here only when its ID is 0.
        Try
            With typGridInfo
                ' Every fragment ends with vbCrLf so the statement stays readable when logged. The
                ' 29 columns listed here and the 29 values after VALUES must stay in the same
                ' order, one for one.
                sSQL = " INSERT INTO [GridInfo] " & vbCrLf
                sSQL += " ( " & vbCrLf
                sSQL += "  [Name] " & vbCrLf
                sSQL += ", [DBFieldName] " & vbCrLf
                sSQL += ", [HeaderText] " & vbCrLf
                sSQL += ", [FieldType] " & vbCrLf
                sSQL += ", [Format] " & vbCrLf
                sSQL += ", [Position] " & vbCrLf
                sSQL += ", [ColWidth] " & vbCrLf
                sSQL += ", [WebColWidth] " & vbCrLf
                sSQL += ", [FixedWidth] " & vbCrLf
                sSQL += ", [Alignment] " & vbCrLf
                sSQL += ", [Search_Type] " & vbCrLf
                sSQL += ", [Search_IsDefault] " & vbCrLf
                sSQL += ", [Search_Category] " & vbCrLf
                sSQL += ", [IsWideColumn] " & vbCrLf
                sSQL += ", [IsReferenceField] " & vbCrLf
                sSQL += ", [ParameterName] " & vbCrLf
                sSQL += ", [MenuName] " & vbCrLf
                sSQL += ", [IsDisplayingCode] " & vbCrLf
                sSQL += ", [SummaryType] " & vbCrLf
                sSQL += ", [URLFormat] " & vbCrLf
                sSQL += ", [URLDataField] " & vbCrLf
                sSQL += ", [ReadonlyFlag] " & vbCrLf
                sSQL += ", [Target] " & vbCrLf
                sSQL += ", [WebImageHeight] " & vbCrLf
                sSQL += ", [EditorType] " & vbCrLf
                sSQL += ", [ColumnHeaderImageID]" & vbCrLf
                sSQL += ", [IsAlwaysExport] " & vbCrLf
                sSQL += ", [WebTooltip] " & vbCrLf
                sSQL += ", [GenerateWhereFieldName] " & vbCrLf
                sSQL += " ) " & vbCrLf
                sSQL += " VALUES " & vbCrLf
                sSQL += " ( " & vbCrLf
                ' Text fields go through Str2SQL. Numeric and flag fields such as FieldType,
                ' Position and ColWidth are joined with the & operator, so they appear in the SQL
                ' in VB's default string form for their type.
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Name) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.HeaderText) & vbCrLf
                sSQL += ", " & .FieldType & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Format) & vbCrLf
                sSQL += ", " & .Position & vbCrLf
                sSQL += ", " & .ColWidth & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbCrLf
                sSQL += ", " & .FixedWidth & vbCrLf
                sSQL += ", " & .Alignment & vbCrLf
                sSQL += ", " & .Search_Type & vbCrLf
                sSQL += ", " & .Search_IsDefault & vbCrLf
                sSQL += ", " & .Search_Category & vbCrLf
                sSQL += ", " & .IsWideColumn & vbCrLf
                sSQL += ", " & .IsReferenceField & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ParameterName) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MenuName) & vbCrLf
                sSQL += ", " & .IsDisplayingCode & vbCrLf
                sSQL += ", " & .SummaryType & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbCrLf
                sSQL += ", " & .ReadonlyFlag & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Target) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbCrLf
                sSQL += ", " & .EditorType & vbCrLf
                sSQL += ", " & .ColumnHeaderImageID & vbCrLf
                sSQL += ", " & .IsAlwaysExport & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.WebTooltip) & vbCrLf
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.GenerateWhereFieldName) & vbCrLf
                sSQL += " ) " & vbCrLf
            End With

        Catch ex As Exception
            ' On an exception the method returns a call to the LogCriticalError procedure with
            ' this method's name instead of the insert. A caller that runs the result unchanged
            ' therefore logs the failure and writes no data.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_GridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String
        '************************************************************************************************
        'Description:       Generates an update SQL statement with the values from 
        '                   a structure's properties.
        'Parameters:        typGridInfo - the structure containing the details.
        '************************************************************************************************
        Dim sSQL As String = ""

        Try
            With typGridInfo
                ' UpdateGridInfo uses this full update when the current language is the default
                ' language. It writes every column, including the language-dependent HeaderText,
                ' Format, ColWidth, ParameterName, MenuName, SummaryType and WebTooltip, straight
                ' into GridInfo.
                sSQL = " UPDATE [GridInfo] " & vbCrLf
                sSQL += " SET " & vbCrLf
                sSQL += "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & vbCrLf
                sSQL += ", [DBFieldName] = " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbCrLf
                sSQL += ", [HeaderText] = " & typConnection.dbcConnector.Str2SQL(.HeaderText) & vbCrLf
                ' The numeric columns are written in the same order as in the insert builder. A
                ' column added to one builder has to be added to the other, and to
                ' Populate_GridInfo, so that reading and writing stay symmetrical.
                sSQL += ", [FieldType] = " & .FieldType & vbCrLf
                sSQL += ", [Format] = " & typConnection.dbcConnector.Str2SQL(.Format) & vbCrLf
                sSQL += ", [Position] = " & .Position & vbCrLf
                sSQL += ", [ColWidth] = " & .ColWidth & vbCrLf
                sSQL += ", [WebColWidth] = " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbCrLf
                sSQL += ", [FixedWidth] = " & .FixedWidth & vbCrLf
                sSQL += ", [Alignment] = " & .Alignment & vbCrLf
                sSQL += ", [Search_Type] = " & .Search_Type & vbCrLf
                sSQL += ", [Search_IsDefault] = " & .Search_IsDefault & vbCrLf
                sSQL += ", [Search_Category] = " & .Search_Category & vbCrLf
                sSQL += ", [IsWideColumn] = " & .IsWideColumn & vbCrLf
                sSQL += ", [IsReferenceField] = " & .IsReferenceField & vbCrLf
                sSQL += ", [ParameterName] = " & typConnection.dbcConnector.Str2SQL(.ParameterName) & vbCrLf
                sSQL += ", [MenuName] = " & typConnection.dbcConnector.Str2SQL(.MenuName) & vbCrLf
                sSQL += ", [IsDisplayingCode] = " & .IsDisplayingCode & vbCrLf
                sSQL += ", [SummaryType] = " & .SummaryType & vbCrLf
                sSQL += ", [URLFormat] = " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbCrLf
                sSQL += ", [URLDataField] = " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbCrLf
                sSQL += ", [ReadonlyFlag] = " & .ReadonlyFlag & vbCrLf
                sSQL += ", [Target] = " & typConnection.dbcConnector.Str2SQL(.Target) & vbCrLf
                sSQL += ", [WebImageHeight] = " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbCrLf
                sSQL += ", [EditorType] = " & .EditorType & vbCrLf
                sSQL += ", [ColumnHeaderImageID] = " & .ColumnHeaderImageID & vbCrLf
                sSQL += ", [IsAlwaysExport] = " & .IsAlwaysExport & vbCrLf
                sSQL += ", [WebTooltip] = " & typConnection.dbcConnector.Str2SQL(.WebTooltip) & vbCrLf
                sSQL += ", [GenerateWhereFieldName] = " & typConnection.dbcConnector.Str2SQL(.GenerateWhereFieldName) & vbCrLf
                ' The row is chosen only by ID, so the object must carry the ID read by
                ' Populate_GridInfo. Name is also overwritten, so changing it moves the line to
                ' another grid.
                sSQL += " WHERE " & vbCrLf
                sSQL += " [ID] " & vbCrLf
                sSQL += " = " & vbCrLf
                sSQL += .ID & vbCrLf
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    '------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_GridInfo_NonML(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String
        '************************************************************************************************
        'Description:       Generates an update SQL statement with the values from
        '                   a structure's properties but makes update to the GridInfo table only NOT the 
        '                   GridInfo_ML table.
        'Parameters:        typGridInfo - the structure containing the details.
        '************************************************************************************************
        Dim sSQL As String = ""
        ' UpdateGridInfo uses this builder when a non-default language is active. It leaves out
        ' HeaderText, Format, ColWidth, ParameterName, MenuName, SummaryType and WebTooltip, so
        ' the default-language values in GridInfo are kept and only the language-independent
        ' columns change.
        Try
            With typGridInfo
                ' Name and DBFieldName are required here. An empty value is reported, and an empty
                ' string is returned instead of a statement.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Name] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                If .DBFieldName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[DBFieldName] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                sSQL = " UPDATE [GridInfo] " & vbCrLf
                sSQL += " SET " & vbCrLf
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & vbCrLf
                sSQL += ", [DBFieldName] = " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbCrLf
                sSQL += ", [FieldType] = " & .FieldType & vbCrLf
                sSQL += ", [Position] = " & .Position & vbCrLf
                sSQL += ", [WebColWidth] = " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbCrLf
                sSQL += ", [FixedWidth] = " & .FixedWidth & vbCrLf
                sSQL += ", [Alignment] = " & .Alignment & vbCrLf
                sSQL += ", [Search_Type] = " & .Search_Type & vbCrLf
                sSQL += ", [Search_IsDefault] = " & .Search_IsDefault & vbCrLf
                sSQL += ", [Search_Category] = " & .Search_Category & vbCrLf
                sSQL += ", [IsWideColumn] = " & .IsWideColumn & vbCrLf
                sSQL += ", [IsReferenceField] = " & .IsReferenceField & vbCrLf
                sSQL += ", [IsDisplayingCode] = " & .IsDisplayingCode & vbCrLf
                sSQL += ", [URLFormat] = " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbCrLf
                sSQL += ", [URLDataField] = " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbCrLf
                sSQL += ", [ReadonlyFlag] = " & .ReadonlyFlag & vbCrLf
                sSQL += ", [Target] = " & typConnection.dbcConnector.Str2SQL(.Target) & vbCrLf
                sSQL += ", [WebImageHeight] = " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbCrLf
                sSQL += ", [EditorType] = " & .EditorType & vbCrLf
                sSQL += ", [ColumnHeaderImageID] = " & .ColumnHeaderImageID & vbCrLf
                sSQL += ", [IsAlwaysExport] = " & .IsAlwaysExport & vbCrLf
                sSQL += ", [GenerateWhereFieldName] = " & typConnection.dbcConnector.Str2SQL(.GenerateWhereFieldName) & vbCrLf
                ' The WHERE clause is on a single line here, unlike in the full update, but it
                ' selects the row by ID in the same way.
                sSQL += " WHERE [ID] = " & .ID & vbCrLf
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_GridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String
        '************************************************************************************************
        'Description:       Generates a delete SQL statement for a GridInfo line using the ID
        '                   in the structure.
        'Parameters:        typGridInfo - the structure containing the details.
        '************************************************************************************************
        Dim sSQL As String = ""

        Try
            ' Removes exactly one line by its ID. With ID 0 the text is still built, so
            ' SaveGridInfo calls the delete path only for IDs above 0.
            sSQL = " DELETE [GridInfo] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typGridInfo.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_GridInfoAll(ByVal sGridName As String, ByVal typConnection As IConnectionVars) As String
        '************************************************************************************************
        'Description:       Generates a delete SQL statement for all GridInfo lines of a grid.
        'Parameters:        sGridName - the name of the grid.
        '************************************************************************************************
        Dim sSQL As String = ""

        Try
            ' Removes every GridInfo line whose Name equals the grid name, which means all columns
            ' of that grid. This statement names no other table.
            sSQL = " DELETE [GridInfo] "
            sSQL += " WHERE "
            sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    'Function for getting one or more lines of GridInfo and sort by Position (usually used in CommonLibrary.ShowGrid)
    Public Shared Function GetSQL_GridInfo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        '************************************************************************************************
        'Description:       Returns a SQL Select statement containing the requested GridInfo lines
        '************************************************************************************************
        Dim sSQL As String = ""

        Try
            ' The whole select is wrapped in a derived table aliased GridInfo, so sCondition and
            ' the ORDER BY can use output column names such as Name and Position without table
            ' prefixes. sCondition is appended verbatim and must carry its own WHERE keyword, as
            ' GetGridInfoLines passes it.
            sSQL = "SELECT * FROM ( " & vbCrLf
            sSQL += " SELECT " & vbCrLf
            sSQL += "  [GridInfo].[ID] " & vbCrLf
            sSQL += ", [GridInfo].[Name] " & vbCrLf
            sSQL += ", [DBFieldName] " & vbCrLf
            ' Each GetSQL_MLField call receives a source column, the base table alias, the
            ' matching _ML alias and a result name, and the text it returns goes into the select
            ' list. The aliases passed must match the joins built below, for example FieldParam
            ' and FieldParam_ML.
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "HeaderText", "GridInfo", "GridInfo_ML", "HeaderText") & vbCrLf
            sSQL += ", [FieldType] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FieldParam", "FieldParam_ML", "FieldTypeCode") & vbCrLf
            sSQL += ", [Format] " & vbCrLf
            sSQL += ", [Position] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ColWidth", "GridInfo", "GridInfo_ML", "ColWidth") & vbCrLf
            sSQL += ", [WebColWidth] " & vbCrLf
            sSQL += ", [FixedWidth] " & vbCrLf
            sSQL += ", [Alignment] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "AlignParam", "AlignParam_ML", "AlignmentCode") & vbCrLf
            sSQL += ", [Search_Type] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SearchTypeParam", "SearchTypeParam_ML", "Search_TypeCode") & vbCrLf
            sSQL += ", [Search_IsDefault] " & vbCrLf
            sSQL += ", [Search_Category] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SearchCatParam", "SearchCatParam_ML", "Search_CategoryCode") & vbCrLf
            sSQL += ", [IsWideColumn] " & vbCrLf
            sSQL += ", [IsReferenceField] " & vbCrLf
            sSQL += ", [ParameterName] " & vbCrLf
            sSQL += ", [MenuName] " & vbCrLf
            sSQL += ", [IsDisplayingCode] " & vbCrLf
            sSQL += ", [SummaryType] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SummaryTypeParam", "SummaryTypeParam_ML", "SummaryTypeCode") & vbCrLf
            sSQL += ", [URLFormat] " & vbCrLf
            sSQL += ", [URLDataField] " & vbCrLf
            sSQL += ", [ReadonlyFlag] " & vbCrLf
            sSQL += ", [Target] " & vbCrLf
            sSQL += ", [WebImageHeight] " & vbCrLf
            sSQL += ", [EditorType] " & vbCrLf
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "EditorTypeParam", "EditorTypeParam_ML", "EditorTypeCode") & vbCrLf
            sSQL += ", [ColumnHeaderImageID]" & vbCrLf
            sSQL += ", Images.Name as ColumnHeaderImageName"
            sSQL += ", [IsAlwaysExport] " & vbCrLf
            sSQL += ", [WebTooltip] " & vbCrLf
            sSQL += ", [GenerateWhereFieldName] " & vbCrLf
            sSQL += " FROM [GridInfo] " & vbCrLf
            sSQL += " LEFT JOIN [GridInfo_ML] " & vbCrLf
            sSQL += "    ON [GridInfo_ML].[GridInfoID] = [GridInfo].[ID] " & vbCrLf
            ' The GridInfo_ML join is limited to the current language ID, so only that language's
            ' translation can attach. The LEFT JOIN keeps every GridInfo line even when no
            ' translation exists.
            sSQL += "    AND [GridInfo_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf
            'added support for MultiLingual parameters (REF clsParam class)
            'Search Param for Field Type
            sSQL += " LEFT JOIN [Param] AS [FieldParam] ON ([FieldParam].[Param] = 'FIELD_TYPE' AND " & vbCrLf
            sSQL += "    [FieldParam].[NumField1] = [GridInfo].[FieldType]) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [FieldParam_ML] ON ([FieldParam_ML].[ParamID] = [FieldParam].[ID] " & vbCrLf
            sSQL += "    AND [FieldParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbCrLf
            'Search Param for Align
            sSQL += " LEFT JOIN [Param] AS [AlignParam] ON ([AlignParam].[Param] = 'ALIGNMENT' AND " & vbCrLf
            sSQL += "    [AlignParam].[NumField1] = [GridInfo].[Alignment]) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [AlignParam_ML] ON ([AlignParam_ML].[ParamID] = [AlignParam].[ID] " & vbCrLf
            sSQL += "    AND [AlignParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
            'Search Param for SearchType
            sSQL += " LEFT JOIN [Param] AS [SearchTypeParam] ON ([SearchTypeParam].[Param] = 'SEARCH_TYPE' " & vbCrLf
            sSQL += "    AND [SearchTypeParam].[NumField1] = [GridInfo].[Search_Type] ) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [SearchTypeParam_ML] ON ([SearchTypeParam_ML].[ParamID] = " & vbCrLf
            sSQL += "    [SearchTypeParam].[ID] AND [SearchTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf
            sSQL += " ) "
            'Search Param for Search Cat
            sSQL += " LEFT JOIN [Param] AS [SearchCatParam] ON ([SearchCatParam].[Param] = 'SEARCH_CATEGORY' " & vbCrLf
            sSQL += "    AND [SearchCatParam].[NumField1] = [GridInfo].[Search_Category] ) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [SearchCatParam_ML] ON ([SearchCatParam_ML].[ParamID] = " & vbCrLf
            sSQL += "    [SearchCatParam].[ID] AND [SearchCatParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf
            sSQL += " ) " & vbCrLf
            'Search summary type
            sSQL += " LEFT JOIN [Param] AS [SummaryTypeParam] ON ( " & vbCrLf
            sSQL += "    [SummaryTypeParam].[Param] = 'SUMMARY_TYPE' " & vbCrLf
            sSQL += "    AND [SummaryTypeParam].[NumField1] = [GridInfo].[SummaryType] ) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [SummaryTypeParam_ML] ON ( " & vbCrLf
            sSQL += "    [SummaryTypeParam_ML].[ParamID] = [SummaryTypeParam].[ID] " & vbCrLf
            sSQL += "    AND [SummaryTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
            'web edit type
            sSQL += " LEFT JOIN [Param] AS [EditorTypeParam] ON ( " & vbCrLf
            sSQL += "    [EditorTypeParam].[Param] = 'EDITOR_TYPE' " & vbCrLf
            sSQL += "    AND [EditorTypeParam].[NumField1] = [GridInfo].[EditorType] ) " & vbCrLf
            sSQL += " LEFT JOIN [Param_ML] AS [EditorTypeParam_ML] ON ( " & vbCrLf
            sSQL += "    [EditorTypeParam_ML].[ParamID] = [EditorTypeParam].[ID] " & vbCrLf
            sSQL += "    AND [EditorTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
            ' Images is joined on ColumnHeaderImageID to expose Images.Name as
            ' ColumnHeaderImageName. The left join keeps columns that have no header image.
            sSQL += " LEFT JOIN Images ON Images.Id = GridInfo.ColumnHeaderImageID"
            sSQL += " ) as GridInfo " & vbCrLf
            sSQL += sCondition & vbCrLf
            'HideShow rearrange grid columns to get the changed position
            'previously position value does not rearrange when user
            'hide column.
            sSQL += " ORDER BY Position " & vbCrLf


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    '    METHOD: 	GetGridInfoLines
    '--------------------------------------------------------------------------------------------------------------
    '    PURPOSE:	                This function returns an dataset containing
    '                               all entries in the GridInfo with the specified gridname ordered by position
    '--------------------------------------------------------------------------------------------------------------

    Public Shared Function GetGridInfoLines(ByVal sGridName As String, ByVal typConnection As IConnectionVars) As DataSet
        ' If an exception occurs, the function ends without a Return and yields Nothing. An
        ' ErrorFound result is reported, but the dataset is still passed to SetDefault and
        ' returned.
        Try
            Dim dtsGridInfoLines As DataSet
            Dim sSQL As String = ""
            ' The condition compares the derived table's Name with the grid name quoted by
            ' Str2SQL. The result is every line of that grid, ordered by Position.
            sSQL = GetSQL_GridInfo(typConnection, "WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName))
            dtsGridInfoLines = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsGridInfoLines) = TrueFalseErrorType.ErrorFound Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
            gcmlFunction.SetDefault(dtsGridInfoLines, "")
            Return dtsGridInfoLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    '--------------------------------------------------------------------------------------------------------------
    '    PURPOSE:	            This subroutine Calls Update or Insert on each array element
    '--------------------------------------------------------------------------------------------------------------

    Public Shared Function SaveGridInfo(ByVal typGridInfo() As cls_GridInfo, ByVal typConnection As IConnectionVars) As Boolean
        ' Lines are handled in array order, and each one goes through its own ExecTransaction
        ' call. Lines processed before a failure stay written when the loop stops.
        Try
            Dim bSuccess As Boolean = True
            For lCount As Integer = 0 To typGridInfo.Length - 1
                ' _IsDeleted is checked first, so a flagged line is never inserted or updated. A
                ' flagged line with ID 0 was never stored; it is skipped and leaves bSuccess at
                ' the value from the previous line.
                If typGridInfo(lCount)._IsDeleted Then
                    ' ONLY Delete lines already saved in database
                    If typGridInfo(lCount).ID > 0 Then
                        'delete line
                        bSuccess = DeleteGridInfo(typGridInfo(lCount), typConnection)
                    End If
                ElseIf typGridInfo(lCount).ID = 0 Then
                    ' insert a new line
                    bSuccess = InsertGridInfo(typGridInfo(lCount), typConnection)
                Else
                    ' update an existing line
                    bSuccess = UpdateGridInfo(typGridInfo(lCount), typConnection)
                End If

                ' The first failing line stops the loop and False is returned. With three lines
                ' where the second fails, the third is never attempted.
                If Not bSuccess Then
                    ' exit for loop on error
                    Exit For
                End If
            Next lCount
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function
    '---------------------------------------------------------------------
    '    FUNCTION: 	UpdateGridInfo
    '
    '    PURPOSE:	            This function Updates the selected records of the GridInfo to the database.
    '---------------------------------------------------------------------
    Public Shared Function UpdateGridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When the current language is the default, the full update is used. Otherwise the
            ' NonML update is used, which leaves the default-language text in GridInfo unchanged.
            If typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then   'use the regular statement
                sSQL = GetSQL_Update_GridInfo(typGridInfo, typConnection)
            Else ' use the NonML statement
                sSQL = GetSQL_Update_GridInfo_NonML(typGridInfo, typConnection)
            End If

            ' The Boolean from ExecTransaction decides whether the follow-up language write is
            ' attempted at all.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Don't try to write to the ML table if the regular write failed
            If bSuccess Then
                'if we are not using the default language do the additional update to write
                'ML fields
                If typConnection.chlHandler.Language.CurrentLanguageID <> typConnection.chlHandler.Language.DefaultLanguageID Then
                    ' For a non-default language the translated fields are written by
                    ' clsGridInfo_ML. Its result replaces bSuccess, so a failure there reports
                    ' False even though the GridInfo row has already changed.
                    bSuccess = clsGridInfo_ML.Update_GridInfo_ML(typGridInfo, typConnection)
                End If
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function

    '---------------------------------------------------------------------
    '    FUNCTION: 	InsertGridInfo
    '
    '    PURPOSE:	            This function inserts the record in the GridInfo to the database.
    '---------------------------------------------------------------------
    Public Shared Function InsertGridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The insert has no language branch. Every field, including HeaderText, goes into
            ' GridInfo whatever the current language.
            sSQL = GetSQL_Insert_GridInfo(typGridInfo, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' bSuccess starts False, so an exception from building or running the statement returns
        ' False after it is reported.
        Return bSuccess
    End Function

    '    FUNCTION: 	Delete GridInfo
    '--------------------------------------------------------------------------------------------------------------
    '    PURPOSE:	                This function Deletes the records of the GridInfo from the Db
    '--------------------------------------------------------------------------------------------------------------


    Private Shared Function DeleteGridInfo(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' This method is Private and is reached only from SaveGridInfo, for flagged lines
            ' whose ID is above 0.
            sSQL = GetSQL_Delete_GridInfo(typGridInfo, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function


    '----------------------------------------------------------------------------
    '------------------------- THIS MAKE OBJECT -------------------------------
    '----------------------------------------------------------------------------

    Public Shared Function GetSQLStatement(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_SQLStatements
        ' A default cls_SQLStatements is returned when no row matches or an error occurs. Only the
        ' first row is converted, and GetSQL_SQLStatements adds no ORDER BY, so a condition that
        ' matches several rows yields whichever row the server returns first.
        Dim typSQLStaatements As cls_SQLStatements = New cls_SQLStatements
        Try
            Dim sSQL As String = "", dtsSQL As DataSet

            sSQL = GetSQL_SQLStatements(sCondition, typConnection)
            dtsSQL = typConnection.dbcConnector.GetDataSet(sSQL)
            typSQLStaatements = PopulateSQLStatement(dtsSQL, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typSQLStaatements

    End Function

    Public Shared Function GetSQLStatements(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As List(Of cls_SQLStatements)
        Dim typListSQLStaatements As New List(Of cls_SQLStatements)
        Try
            Dim sSQL As String = "", dtsSQL As DataSet

            sSQL = GetSQL_SQLStatements(sCondition, typConnection)
            dtsSQL = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The list version converts every returned row. An empty result gives an empty list,
            ' not Nothing.
            typListSQLStaatements = PopulateSQLStatements(dtsSQL, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typListSQLStaatements

    End Function

    '-----------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetGridConfigResult(ByVal sSQLName As String, ByVal dicConditions As Dictionary(Of String, String), ByVal sWhere As String, ByVal typConnection As IConnectionVars) As DataSet
        ' Builds and runs a grid's query at run time. The steps are: stored SQL_Statement text,
        ' placeholder substitution, optional WHERE, stored ORDER BY, then execution.
        Try
            Dim sbSQL As New StringBuilder
            Dim typSQLStatements As cls_SQLStatements
            Dim dtsResults As DataSet

            'Read the SQL Statement 
            typSQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sSQLName), typConnection)
            ' AppendLine ends the stored text with a line break, so an appended WHERE or ORDER BY
            ' starts on a fresh line.
            sbSQL.AppendLine(typSQLStatements.SQL_Statement)
            ' StringBuilder.Replace is case-sensitive and replaces every occurrence. Keys are
            ' applied in dictionary enumeration order, so a value containing a later key is
            ' replaced again. Example: key "%Where_Condition%" with value "WHERE ID = 5" turns
            ' "... %Where_Condition%" into "... WHERE ID = 5".
            For Each sField As String In dicConditions.Keys
                sbSQL.Replace(sField, dicConditions(sField))
            Next
            ' The WHERE keyword is added here, so sWhere must hold only the condition itself. It
            ' is appended after substitution and is not passed through the dictionary.
            If sWhere <> "" Then
                sbSQL.Append(" WHERE ")
                sbSQL.AppendLine(sWhere)
            End If
            ' Order_By is stored without the ORDER BY keyword. A stored "[Name]" becomes " ORDER
            ' BY " followed by "[Name]" on the next line.
            If typSQLStatements.Order_By <> "" Then
                sbSQL.AppendLine(" ORDER BY ")
                sbSQL.AppendLine(typSQLStatements.Order_By)
            End If

            'Run the SQL Statement
            dtsResults = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)

            'Process the results
            If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.ErrorFound Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' A connector error returns Nothing, and an exception also ends the function with
                ' Nothing. An empty but valid result is returned as it is.
                Return Nothing
            End If

            Return dtsResults

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_SQLStatements(ByVal sCond As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The alias OriginalNotes repeats Notes so PopulateSQLStatement can fill
            ' _OriginalNotes. sCond is appended verbatim and must include its own WHERE keyword.
            sSQL = "SELECT SQL_Statements.*"
            sSQL += " , [Notes] AS OriginalNotes "      'Because we are making the original Grid Override Notes a multi-lingual field we create a reference to the original field here just in case we will need it in the future
            sSQL += " FROM [SQL_Statements] " & sCond
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function PopulateSQLStatement(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SQLStatements
        Dim typSQLStatement As New cls_SQLStatements
        Try

            ' There are three outcomes: FALSE means rows are present and are read, ErrorFound is
            ' reported, and TRUE leaves the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FALSE
                    With dtsDataset.Tables(0).Rows(lRow)
                        typSQLStatement.ID = .Item("ID")
                        typSQLStatement.Name = .Item("Name").ToString
                        typSQLStatement.Order_By = .Item("Order_By").ToString
                        typSQLStatement.SQL_Statement = .Item("SQL_Statement").ToString
                        ' ManualList is cast to YesNoType. LastUpdated is set only when not null,
                        ' otherwise the object keeps its default date.
                        typSQLStatement.ManualList = CType(.Item("ManualList"), YesNoType)
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typSQLStatement.LastUpdated = CType(.Item("LastUpdated"), Date)
                        End If
                        typSQLStatement.UserID = .Item("UserID")
                        typSQLStatement.IncludeSummary = .Item("IncludeSummary")
                        typSQLStatement.IsModified = .Item("IsModified")
                        ' Columns.Contains guards the optional columns, so a dataset selected
                        ' without them still loads. The other fields are read unconditionally, so
                        ' those columns must exist and, for the non-text ones, hold non-null
                        ' values.
                        If dtsDataset.Tables(0).Columns.Contains("PreventInstantSearch") Then
                            typSQLStatement.PreventInstantSearch = .Item("PreventInstantSearch")
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("Notes") Then
                            typSQLStatement.Notes = .Item("Notes").ToString
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("OriginalNotes") Then
                            typSQLStatement._OriginalNotes = .Item("OriginalNotes").ToString
                        End If
                        typSQLStatement.Title = .Item("Title").ToString
                        If dtsDataset.Tables(0).Columns.Contains("DontAutoResize") Then
                            typSQLStatement.DontAutoResize = .Item("DontAutoResize")
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("AllowSavingColumns") Then
                            typSQLStatement.AllowSavingColumns = .Item("AllowSavingColumns")
                        End If
                    End With
                Case TrueFalseErrorType.ErrorFound
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else ' there is no record
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typSQLStatement


    End Function

    Public Shared Function PopulateSQLStatements(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_SQLStatements)
        Dim typSQLStatements As New List(Of cls_SQLStatements)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FALSE
                    ' Each row is converted by PopulateSQLStatement, which runs DatasetIsEmpty
                    ' again for that row. The list keeps the dataset's row order.
                    For lCount As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typSQLStatements.Add(PopulateSQLStatement(dtsDataset, typConnection, lCount))
                    Next lCount
                Case TrueFalseErrorType.ErrorFound
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else ' there is no record
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typSQLStatements
    End Function


    Public Shared Function GetSQL_SaveSQLStatement(ByVal typSqlStatements As cls_SQLStatements, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            ' If the program is in add mode then insert else update
            If typSqlStatements.ID = 0 Then
                sSQL = GetSQL_Insert_SQL_Statements(typSqlStatements, typConnection)
            Else
                sSQL = GetSQL_Update_SQL_Statements(typSqlStatements, typConnection)
            End If

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_SQL_Statements(ByVal typSQL_Statements As cls_SQLStatements, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSQL_Statements
                ' The insert lists 13 columns and 13 values in matching order, with ID left to the
                ' table.
                sSQL = " INSERT INTO [SQL_Statements] "
                sSQL += " ( "
                sSQL += "  [Name] "
                sSQL += ", [SQL_Statement] "
                sSQL += ", [Order_By] "
                sSQL += ", [ManualList] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserID] "
                sSQL += ", [IncludeSummary] "
                sSQL += ", [IsModified] "
                sSQL += ", [PreventInstantSearch] "
                sSQL += ", [Notes] "
                sSQL += ", [Title] "
                sSQL += ", [DontAutoResize] "
                sSQL += ", [AllowSavingColumns] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Order_By)
                sSQL += ", " & .ManualList
                ' LastUpdated is always the server's GetDate(), never the object's LastUpdated.
                ' UserID and the flags are joined as plain values.
                sSQL += ", GetDate() "
                sSQL += ", " & .UserID
                sSQL += ", " & .IncludeSummary
                sSQL += ", " & .IsModified
                sSQL += ", " & .PreventInstantSearch
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Title)
                sSQL += ", " & .DontAutoResize
                sSQL += ", " & .AllowSavingColumns
                sSQL += " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_SQL_Statements(ByVal typSQL_Statements As cls_SQLStatements, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSQL_Statements
                sSQL = " UPDATE [SQL_Statements] "
                sSQL += " SET "
                ' The row is found by ID, and Name is overwritten like the other fields. Renaming
                ' here does not rename the grid's GridInfo lines, which are matched by Name.
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                sSQL += ", [Order_By] = " & typConnection.dbcConnector.Str2SQL(.Order_By)
                sSQL += ", [ManualList] = " & .ManualList
                'LastUpdated always updates to getdate()
                sSQL += ", [LastUpdated] = GetDate() "
                sSQL += ", [UserID] = " & .UserID
                sSQL += ", [IncludeSummary] = " & .IncludeSummary
                sSQL += ", [IsModified] = " & .IsModified
                sSQL += ", [PreventInstantSearch] = " & .PreventInstantSearch
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [Title] = " & typConnection.dbcConnector.Str2SQL(.Title)
                sSQL += ", [DontAutoResize] = " & .DontAutoResize
                sSQL += ", [AllowSavingColumns] = " & .AllowSavingColumns
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_SQL_Statements(ByVal typSQL_Statements As cls_SQLStatements, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SQL_Statements] "
            sSQL += " WHERE "
            ' Deletes one row by ID. GridInfo lines that share the statement's Name are not named
            ' by this statement.
            sSQL += " [ID] = " & typSQL_Statements.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function CheckExists_SQL_Statements(ByVal sGridName As String, ByVal typConnection As IConnectionVars) As Boolean
        ' Assigning 0 to a Boolean gives False. The result is True only when the query returns a
        ' row; a connector error or an exception is reported and gives False, the same as no row.
        Dim bResult As Boolean = 0
        Try
            Dim sSQL As String = ""
            ' TOP 1 limits the read to a single ID because only existence matters.
            sSQL = "  SELECT TOP 1 ID FROM [SQL_Statements] "
            sSQL += " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.FALSE
                    bResult = True
                Case TrueFalseErrorType.ErrorFound
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else ' there is no record
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bResult
    End Function


    Public Shared Function ReplaceCaseInsensitive(ByVal sSQL As String, ByVal oldValue As String, ByVal newValue As String) As String
        'Does a case-insensitive replace of oldValue for newValue using regular expressions.
        Dim regReplace As New Regex(oldValue, RegexOptions.IgnoreCase)
        ' oldValue is used as a regular-expression pattern and newValue as a replacement pattern,
        ' so characters such as '.', '(' or '$' keep their regex meaning. Letters and '%' match
        ' literally. For example, the pattern "WHERE %InnerWhere%" matches "where %innerwhere%".
        Return regReplace.Replace(sSQL, newValue)
    End Function

    Public Shared Function ValidateSQLStatement(ByVal sSQLStatement As String, typConnection As IConnectionVars) As String
        ' Returns an empty string when the statement compiles, and the first error message when it
        ' does not. Callers treat "" as valid.
        Dim dtVariables As New DataTable()

        ' A blank or whitespace-only statement is accepted without contacting the server.
        If sSQLStatement.Trim = "" Then
            Return "" 'empty SQL statement is valid
        End If

        'Get the list of variables
        dtVariables = typConnection.dbcConnector.GetDataTable("SELECT Code AS [Variable], Description AS [Value] From Param WHERE Param='GRIDCONFIG_VARIABLES'")

        'Remove the dynamic WHERE placeholders
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %GenerateWhere%", "")
        ' Each dynamic WHERE placeholder is removed together with its WHERE or AND keyword, so the
        ' rest parses without the run-time condition. For example, "SELECT * FROM X WHERE
        ' %Generate_Where%" becomes "SELECT * FROM X ". "AND %InnerWhere%" is removed before
        ' "WHERE %InnerWhere%", so either spelling leaves no stray keyword.
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %Generate_Where%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %Where_Condition%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %ConsignmentWhere%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %CreditWhere%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "Where %Inner_Where%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "AND %InnerWhere%", "")
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %InnerWhere%", "")

        'By replacing the newly found variables with dummy values, we avoid mistakes
        For Each drRow As DataRow In dtVariables.Rows
            ' Each GRIDCONFIG_VARIABLES row supplies a Code, used as the search pattern, and a
            ' Description, used as its replacement. The remaining variables become literal values
            ' the parser accepts, and rows are applied in table order.
            sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, drRow("Variable").ToString, drRow("Value").ToString)
        Next

        'Prepare the script
        'Set the transaction so that it does not execute and check for errors.
        sSQLStatement = "SET NOEXEC ON" & vbCrLf & sSQLStatement
        ' SET NOEXEC ON makes SQL Server compile the batch without executing it, so syntax and
        ' other compile errors surface but no data is read or changed. NOEXEC OFF then lets the
        ' final SELECT 1 run, which gives Fill a result when compilation succeeds.
        sSQLStatement &= vbCrLf + "SET NOEXEC OFF"
        sSQLStatement &= vbCrLf + "SELECT 1"

        'Call the transaction directly on the connection level.
        Dim dtResults As New DataTable
        Try
            ' A separate SqlConnection is opened instead of using the connector. Its connection
            ' string is built from the SQLServer connector's address, port, database, user and
            ' password, so dbcConnector must be a DBConnector.SQLServer. Any other type fails the
            ' CType inside this Try, and that message is returned like an SQL error.
            Using oConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(
            "Server=" + CType(typConnection.dbcConnector, DBConnector.SQLServer).IPAddress + "," + CType(typConnection.dbcConnector, DBConnector.SQLServer).PortNo +
            ";Database=" + CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName +
            ";User Id=" + CType(typConnection.dbcConnector, DBConnector.SQLServer).UserName +
            ";Password=" + CType(typConnection.dbcConnector, DBConnector.SQLServer).Password)
                oConnection.Open()
                Using oAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQLStatement, oConnection)
                    ' Fill runs the whole batch. A compile error raises an exception whose Message
                    ' becomes the returned text.
                    oAdapter.Fill(dtResults)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            ' On failure the empty results table gets an ErrorsFound column and one row holding
            ' the exception message. On success the table has only SELECT 1's column, so the
            ' presence of ErrorsFound alone decides the result.
            dtResults.Columns.Add("ErrorsFound")
            dtResults.Rows.Add(ex.Message)
        End Try

        'Check results for errors
        If dtResults.Columns.Contains("ErrorsFound") Then
            ' The Object value is returned as the String result, which holds the first error
            ' message.
            Return dtResults.Rows(0)("ErrorsFound")
        Else
            Return ""
        End If

    End Function

    Public Shared Function ValidateSQLStatementUsingGridName(ByVal sGridName As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' ISNULL turns a null order_by into '', so the comparison below treats a missing ORDER
            ' BY as empty.
            sSQL = "SELECT SQL_Statement, ISNULL(order_by,'') as order_by FROM SQL_Statements WHERE Name=" & typConnection.dbcConnector.Str2SQL(sGridName)
            Dim dtResult As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)
            If dtResult.Rows.Count <> 0 Then
                ' The stored ORDER BY is appended with its keyword, so the text validated has the
                ' same shape as the query GetGridConfigResult runs.
                sSQL = dtResult.Rows(0)("SQL_Statement") & vbCrLf
                If dtResult.Rows(0)("order_by") <> "" Then
                    sSQL &= "ORDER BY " & dtResult.Rows(0)("order_by")
                End If
                Return ValidateSQLStatement(sSQL, typConnection)
            Else
                ' A grid name with no SQL_Statements row returns "", the same as a valid
                ' statement.
                Return ""
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return ""
        End Try
    End Function

    Public Shared Function CreateGrid_ReleaseScript(ByVal sGridName As String, ByVal sPathAndFile As String, ByVal typConnection As IConnectionVars)
        ' The function has no As clause, so it returns Object, and that is never set, giving
        ' Nothing. The script file is written only when both queries return rows.
        Dim dtsSQLStatements As New DataSet, dtsGridInfoLines As New DataSet

        Dim sSQL As String = ""
        Try
            'Contents of SQL_Statements for Given Grid Name
            sSQL = "SELECT "
            sSQL += "  SQL_Statements.* "
            ' ModifiedDesc and UserName are extra display columns. The script builder below does
            ' not read them.
            sSQL += ", CASE WHEN SQL_Statements.IsModified = 1 THEN 'Yes' ELSE 'No' END AS ModifiedDesc "
            sSQL += ", [User].[Name] AS [UserName] "
            sSQL += " FROM Sql_Statements "
            sSQL += " LEFT JOIN [User] ON [User].[ID] = [SQL_Statements].[UserID] "
            sSQL += " WHERE SQL_Statements.Name = " & typConnection.dbcConnector.Str2SQL(sGridName)
            sSQL += " ORDER BY [SQL_Statements].[Name]"
            dtsSQLStatements = typConnection.dbcConnector.GetDataSet(sSQL)

            'Contents of GridInfo for Given Grid Name
            sSQL = "SELECT GridInfo.* FROM GridInfo "
            ' The inner join keeps only GridInfo lines whose grid also has a SQL_Statements row.
            ' Position order makes the script insert columns in display order.
            sSQL += "INNER JOIN SQL_Statements ON SQL_Statements.Name = GridInfo.Name "
            sSQL += " WHERE GridInfo.Name = " & typConnection.dbcConnector.Str2SQL(sGridName)
            sSQL += " ORDER BY [Position]"
            dtsGridInfoLines = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsSQLStatements) = TrueFalseErrorType.FALSE Then
                If typConnection.dbcConnector.DatasetIsEmpty(dtsGridInfoLines) = TrueFalseErrorType.FALSE Then
                    ' Any existing file is deleted before the StreamWriter opens the path, so the
                    ' file holds only this grid's script.
                    If File.Exists(sPathAndFile) Then
                        File.Delete(sPathAndFile)
                    End If

                    'delete and create the file
                    Dim stwWriter As StreamWriter
                    stwWriter = New StreamWriter(sPathAndFile)
                    GenerateSQLStatements_Script(dtsSQLStatements, dtsGridInfoLines, stwWriter, typConnection)
                    ' The generator catches its own exceptions, so Close is still reached when
                    ' generation fails part-way.
                    stwWriter.Close()
                Else
                    'no records
                End If
            Else
                'no records
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GenerateSQLStatements_Script(ByVal dtsSQLStatements As DataSet, ByVal dtsGridInfoLines As DataSet, ByVal stwWriter As StreamWriter, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = True
        Try
            Dim sSQL As String = ""
            Dim dtDate As DateTime
            ' bIncludeLatest adds GridInfo statements after each SQL_Statements insert. bIsCheck
            ' controls the guard block below, and dtCheckDate is used only inside that block.
            Dim bIncludeLatest As Boolean = True
            Dim bIsCheck As Boolean = False
            Dim dtCheckDate As DateTime = DateTime.Today
            Dim sGridName As String = ""

            ' An empty or failed dataset returns False and writes nothing to the stream.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsSQLStatements) <> TrueFalseErrorType.FALSE Then
                Return False
            End If

            With dtsSQLStatements
                For Each dtrSQLRow As DataRow In dtsSQLStatements.Tables(0).Rows
                    sSQL = ""

                    ' The name is trimmed, and a row with a blank name is skipped without any
                    ' output.
                    sGridName = dtrSQLRow("Name").trim
                    If sGridName <> "" Then
                        stwWriter.WriteLine("/*******************************/")
                        stwWriter.WriteLine("--    " & sGridName)
                        stwWriter.WriteLine("/*******************************/")
                        stwWriter.WriteLine("")

                        ' When bIsCheck is set, the DELETE and INSERT are wrapped in an IF EXISTS
                        ' guard. If the target row's LastUpdated is after dtCheckDate, a
                        ' ScriptErrors row and a PRINT are produced instead. The ELSE BEGIN opened
                        ' here is closed by the END written after the GridInfo statements.
                        If bIsCheck Then
                            sSQL += " IF EXISTS ("
                            sSQL += " SELECT ID FROM SQL_Statements "
                            sSQL += " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName)
                            sSQL += " AND LastUpdated > " & typConnection.dbcConnector.Date2SQL(dtCheckDate)
                            sSQL += ") " & vbCrLf
                            sSQL += " BEGIN " & vbCrLf
                            sSQL += "     INSERT INTO ScriptErrors(ErrorDescription, DocumentNo, DocumentType, WhenLogged) " & vbCrLf
                            sSQL += "     VALUES('Grid config [' + " & sGridName & " + '] is flagged as changed since the Check Date.', "
                            sSQL += sGridName & " , " & 1 & ", GetDate()) " & vbCrLf
                            sSQL += "     PRINT 'Grid Config [' + " & sGridName & " + '] is flagged as changed since the Check Date.' " & vbCrLf
                            sSQL += " END " & vbCrLf
                            sSQL += " ELSE " & vbCrLf
                            sSQL += " BEGIN " & vbCrLf
                        End If

                        ' The target row is deleted by name and reinserted without an ID, so
                        ' running the script twice leaves one row, and the new ID comes from the
                        ' target table.
                        sSQL += "     DELETE FROM SQL_Statements WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName) & vbCrLf
                        sSQL += "     INSERT INTO SQL_Statements (Name, SQL_Statement, Order_By, ManualList, LastUpdated, UserID, IncludeSummary, IsModified, PreventInstantSearch, Notes, Title, DontAutoResize, AllowSavingColumns) " & vbCrLf
                        sSQL += "     VALUES ( " & typConnection.dbcConnector.Str2SQL(sGridName)
                        sSQL += ", " & typConnection.dbcConnector.Str2SQL(dtrSQLRow("SQL_Statement").ToString)
                        sSQL += ", " & typConnection.dbcConnector.Str2SQL(dtrSQLRow("Order_By").ToString)
                        sSQL &= ", " & dtrSQLRow("ManualList")
                        ' A null LastUpdated becomes Nothing, the default DateTime value, which is
                        ' then passed to Date2SQL like any other date.
                        If IsDBNull(dtrSQLRow("LastUpdated")) Then
                            dtDate = Nothing
                        Else
                            dtDate = dtrSQLRow("LastUpdated")
                        End If
                        sSQL += ", " & typConnection.dbcConnector.Date2SQL(dtDate)
                        ' UserID, the flags and ManualList are joined unquoted, as the insert
                        ' builder above also writes them.
                        sSQL &= ", " & dtrSQLRow("UserID")
                        sSQL &= ", " & dtrSQLRow("IncludeSummary")
                        sSQL &= ", " & dtrSQLRow("IsModified")

                        ' Missing optional columns get fixed fallbacks, 0 and an empty string, so
                        ' the INSERT always supplies 13 values for its 13 columns.
                        If dtsSQLStatements.Tables(0).Columns.Contains("PreventInstantSearch") Then
                            sSQL &= ", " & dtrSQLRow("PreventInstantSearch")
                        Else
                            sSQL += ", 0"
                        End If
                        If dtsSQLStatements.Tables(0).Columns.Contains("Notes") Then
                            sSQL += ", " & typConnection.dbcConnector.Str2SQL(dtrSQLRow("Notes").ToString)
                        Else
                            sSQL += ", ''"
                        End If
                        ' Title is read unconditionally, so the source dataset must include it.
                        sSQL += ", " & typConnection.dbcConnector.Str2SQL(dtrSQLRow("Title").ToString)
                        sSQL &= ", " & dtrSQLRow("DontAutoResize")
                        sSQL &= ", " & dtrSQLRow("AllowSavingColumns")
                        sSQL += " ) " & vbCrLf

                        stwWriter.WriteLine(sSQL)

                        If bIncludeLatest Then
                            ' The GridInfo statements for the same name follow the statement
                            ' insert, so both tables are rebuilt together for each grid.
                            GenerateGridStatements_Script(sGridName, dtsGridInfoLines, stwWriter, typConnection)
                        End If

                        If bIsCheck Then
                            stwWriter.WriteLine(" END " & vbCrLf)
                        End If

                    End If
                Next
            End With 'dtsItems

            ' This line is written once, after the last grid's statements.
            stwWriter.WriteLine("GO--RUNTOLINE")

            stwWriter.WriteLine()
        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bSuccess

    End Function
    Public Shared Sub GenerateGridStatements_Script(ByVal sName As String, ByVal dtsGridInfoLines As DataSet, ByVal stwWriter As StreamWriter, ByVal typConnection As IConnectionVars)
        Dim sSQL As String = ""

        Try
            Dim lCount As Integer

            'write grid info
            stwWriter.WriteLine("--  GridInfo ")
            ' All existing lines of the grid are deleted first, so the target ends with exactly
            ' the lines present in the dataset.
            sSQL = " DELETE FROM GridInfo WHERE [NAME] = " & typConnection.dbcConnector.Str2SQL(sName)
            stwWriter.WriteLine(sSQL)


            For Each dtrGridInfoRow As DataRow In dtsGridInfoLines.Tables(0).Rows
                ' The dataset can hold lines of several grids, and only rows whose Name equals
                ' sName are written for this grid.
                If dtrGridInfoRow("Name") = sName Then 'Filter out the lines of other grids
                    sSQL = " INSERT INTO GridInfo ("

                    For lCount = 0 To dtrGridInfoRow.Table.Columns.Count - 1
                        ' ID is left out of both lists so the target table assigns IDs. The comma
                        ' test uses the column index and assumes ID is column 0, so the column at
                        ' index 1 is written first with no comma. Example: columns ID, Name,
                        ' DBFieldName give " [Name] ,  [DBFieldName] ".
                        If dtrGridInfoRow.Table.Columns(lCount).ColumnName <> "ID" Then
                            If lCount > 1 Then sSQL += ", " 'add commas
                            sSQL += " [" & dtrGridInfoRow.Table.Columns(lCount).ColumnName & "] "
                        End If
                    Next lCount

                    sSQL += " ) " & vbCrLf
                    sSQL += " VALUES ("
                    For lCount = 0 To dtrGridInfoRow.Table.Columns.Count - 1
                        If dtrGridInfoRow.Table.Columns(lCount).ColumnName <> "ID" Then
                            Dim sColumnName As String = dtrGridInfoRow.Table.Columns(lCount).ColumnName

                            If lCount > 1 Then sSQL += ", " 'add commas

                            ' The value text depends on the column's .NET type name: numeric types
                            ' raw, String through Str2SQL, and DateTime through Date2SQL. Only
                            ' these cases produce value text, so every GridInfo column must be of
                            ' one of these types for the value list to match the column list.
                            Select Case dtrGridInfoRow.Table.Columns(lCount).DataType.Name
                                'numeric values will be written raw with no single quotes
                                Case "Int16", "Int32", "Int64", "Double", "Single", "Decimal", "Long"
                                    sSQL &= dtrGridInfoRow(lCount)
                                Case "String"
                                    sSQL += typConnection.dbcConnector.Str2SQL(dtrGridInfoRow(lCount).ToString)
                                Case "DateTime"
                                    'Avoid the error "DBNull cannot be converted to a Date"
                                    If IsDBNull(dtrGridInfoRow(lCount)) Then
                                        ' A null DateTime is passed to Date2SQL as Nothing, the
                                        ' same way the statement script handles a null
                                        ' LastUpdated.
                                        sSQL += typConnection.dbcConnector.Date2SQL(Nothing)
                                    Else
                                        sSQL += typConnection.dbcConnector.Date2SQL(CType(dtrGridInfoRow(lCount), DateTime))
                                    End If
                            End Select
                        End If
                    Next lCount
                    sSQL += " ) " & vbCrLf
                    ' Each line's INSERT is written as its own statement, so lines written before
                    ' an exception stay in the file even though the Catch stops the rest.
                    stwWriter.WriteLine(sSQL)

                End If
            Next
            stwWriter.WriteLine()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Serves the AdvancedTextBox lookup by calling clsCommonFunctions.GetDetail with the table
    ''' SQL_Statements and the column Name passed twice. lID, sCode and sDescription are passed
    ''' ByRef straight through, so whatever GetDetail writes to them reaches the caller. An
    ''' exception is reported through the supplied chlHandler and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
        ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, _
        ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        '************************************************************************************************
        'Description:       Bring a list of lookup values to populate the advanced searchbox control
        '************************************************************************************************
        Try

            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "SQL_Statements", "Name", "Name", False, "", chlHandler, "")

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try

    End Function


End Class
