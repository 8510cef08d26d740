' Turns source files (XML, EDIFACT, delimited text, HDS lines) or SQL results into DataSets, maps
' them onto a destination DataSet, and writes the result as XML, XSD, CSV/TXT or EDIFACT text.
' GetDataMapDefinition loads a stored definition from Param rows and parses its instruction text
' into field lists and a parent-key list. MapFromDatasetToDataset then builds the empty
' destination and hands the row mapping to cls_DataMapV2, passing this instance with it. Layout
' text uses [Table.Field] placeholders, and tables built from it are chained parent to child
' through hidden <Table>_Id columns. The Shared counters and delimiter array are one set for all
' instances.
Option Explicit On
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports System.Xml
Imports BaseUtilities
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class cls_DataMap
    ''' <summary>
    ''' Placeholder that TXTtoDataset puts in place of the field separator when the separator
    ''' appears inside a double-quoted value, so the line split keeps that value whole.
    ''' PopulateSourceDataset_FromTXT turns it back into the first separator when it stores the
    ''' cell.
    ''' </summary>
    Public Const DELIMITER_STRING As String = "&delimiter;"

    ''' <summary>
    ''' Shared progress counters. MapFromDatasetToDataset zeroes them at the start of each run;
    ''' being Shared, every instance and every run in the process reads and writes the same four
    ''' values.
    ''' </summary>
    Public Shared _iSourceRowCount As Integer
    Public Shared _iTableCount As Integer
    Public Shared _iLineInTableCount As Integer
    Public Shared _iLineInTableAdded As Integer
    ''' <summary>
    ''' Separator between table and field in long names such as Line.Qty. FirstSplitOf cuts at its
    ''' first occurrence and LastSplitOf at its last, so "A.B.C" yields table "A" and field "C".
    ''' </summary>
    Public Shared _Sep As String = "."
    ''' <summary>
    ''' Delimiters that split EDIFACT segments into numbered parts. The array is Shared:
    ''' MapFromDatasetToDataset reassigns it for EDIFACT output, and GetEDIFactDataset reads
    ''' whatever value it holds at that moment.
    ''' </summary>
    Shared _SegmentDelimitors() As String = {"+", ":", "'"}

    Private Shared KeyWords() As String = {"@AddData", "@ConcatData", "@Count", "@CountLines", "@Date", "@Get",
                                            "@GetData", "@GetDate", "@GetNumber", "@FormatDate", "@LINCount",
                                            "@NotYNFlag", "@Substring", "@Time", "@Today", "@Value", "@YNFlag"}

    Private Shared lstSimpleCounter As New List(Of clsSimpleCounter)
    '==================================================================================================================================================================================================================
    '========================================================================================= DataMap Functions======================================================================================================
    Public Function MapFromDatasetToDataset(ByRef typDataMapDef As clsDataMapDefinition,
                                            ByVal sourceDataset As DataSet,
                                            ByRef typConnection As IConnectionVars) As DataSet
        ' The destination is built empty before any mapping. For EDIFACT output, its tables and
        ' columns come from the [Table.Field] placeholders in the layout text, with destination
        ' names from the instruction text merged in; otherwise they come from the destination XSD.
        ' The same DataSet object goes to cls_DataMapV2, and it is what this function returns
        ' afterwards.
        Dim dtsDestination As New DataSet
        Dim sCallerName = ""
        Try
            If typDataMapDef.DestFileType = "EDIFACT" Then
                _SegmentDelimitors = {"+", ":", "'"}
                dtsDestination = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, _SegmentDelimitors, Nothing, False)
            Else
                dtsDestination = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)
            End If
            ' Counters are zeroed before the V2 mapper runs, so counts from an earlier run in the
            ' same process do not carry over into this one.
            _iSourceRowCount = 0
            _iTableCount = 0
            _iLineInTableCount = 0
            _iLineInTableAdded = 0
            Dim newDataMapV2 As New cls_DataMapV2(Me)
            newDataMapV2.MapFromDatasetToDataset(typDataMapDef, sourceDataset, dtsDestination, typConnection)
            MapFromDatasetToDataset = dtsDestination
        Catch ex As Exception
            ' sCallerName is still empty at this point, so the new exception carries a leading
            ' space and the inner message text only, without the inner exception object.
            Throw New Exception(sCallerName & " " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Produces EDIFACT text rows only when the destination type is EDIFACT and the first
    ''' destination table has rows. In any other case the function ends without a Return, so the
    ''' caller gets Nothing; SaveDatasetAsFile treats Nothing as a failed write.
    ''' </summary>
    Public Function GetEDIFactDataset(typConnection As IConnectionVars,
                                      typDataMapDef As clsDataMapDefinition,
                                      dsDestination As DataSet,
                                      dsSource As DataSet) As DataSet
        Dim dtsText As DataSet
        Dim sCallerName = "GetEDIFactDataset"
        Try
            ' And does not short-circuit, so dsDestination.Tables(0) is evaluated even for other
            ' output types and must exist.
            If typDataMapDef.DestFileType = "EDIFACT" And dsDestination.Tables(0).Rows.Count > 0 Then
                dtsText = CreateTextDataset_FromDestinationFileLayoutText(typDataMapDef, _SegmentDelimitors, dsDestination, typConnection)
                ' After the text is built, SQL-sourced rows are marked as processed by running the
                ' definition's UPDATE template once per source row. This happens only for SQL
                ' sources that have a non-blank UPDATE line.
                If typDataMapDef.SourceFileSQLUpdate.Trim <> "" And typDataMapDef.SourceFileType = "SQL" Then
                    UpdateAsProcessedSQL(typDataMapDef.SourceFileSQLUpdate, dsSource, typConnection)
                End If

                Return dtsText
            End If
        Catch ex As Exception
            Throw New Exception(sCallerName & " " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Turns layout text into a flat list of field descriptors. Each non-blank line that does not
    ''' start with '-' and contains '[' is split on the segment delimiters. Each part holding [Name]
    ''' or [Name,extra] yields one field. Its segment number is the part's 1-based position, and its
    ''' row identifier is the line's text before the first '['. Example with + : ': the line
    ''' NAD+[Head.Party]+[Head.Name]' gives identifier "NAD+", Head.Party at segment 2 and Head.Name
    ''' at segment 3.
    ''' </summary>
    Public Function CreateFieldList_FromSchemaText(ByVal sTextSchema As String, ByVal SegmentDelimitors() As String, bIsSource As Boolean, ByVal sTextMapping As String) As List(Of clsDataMapField)
        Dim sSeg1 As String
        Dim sSeg2 As String
        Dim iPos1 As Integer

        Dim sShortName As String
        Dim sLongName As String
        Dim sDataMapKey As String
        Dim sRowIdent As String
        Dim sStartCode As String = "["
        Dim sEndCode As String = "]"
        Dim iPos2, iPos3 As Integer
        Dim iSegmentNo As Integer = 0
        CreateFieldList_FromSchemaText = New List(Of clsDataMapField)

        Try

            Dim SchemaLayoutEntries() As String
            Dim SchemaLayoutEntry As String
            iPos1 = 0
            Dim typFieldList As New List(Of clsDataMapField)
            ' For destination layouts, names that appear only on the left of instruction lines are
            ' appended to the schema text as extra [Table.Field] lines, so the destination also
            ' gets those columns. A name the schema text already contains anywhere is not added
            ' again.
            If bIsSource = False Then
                'pick out entries without a field name inc = at start, put them into schema
                SchemaLayoutEntries = sTextMapping.Split(vbCrLf)
                For Each SchemaLayoutEntry In SchemaLayoutEntries
                    SchemaLayoutEntry = SchemaLayoutEntry.Trim
                    If SchemaLayoutEntry <> "" AndAlso SchemaLayoutEntry.StartsWith("-") = False Then
                        iPos2 = SchemaLayoutEntry.IndexOf("=", iPos1)
                        If iPos2 > 0 Then
                            ' The name is cut just before '='. For "Head.Party =
                            ' @GetData(In.Name)" the '=' sits at index 11, and Substring(0, 10)
                            ' gives "Head.Party".
                            sLongName = SchemaLayoutEntry.Substring(0, iPos2 - 1).Trim
                            sSeg2 = LastSplitOf(sLongName, _Sep).Trim
                            sSeg1 = FirstSplitOf(sLongName, _Sep).Trim
                            ' Only the first and last dot-separated pieces are kept, so "A.B.C" is
                            ' rebuilt as "A.C". A name without any dot leaves sSeg1 empty, and the
                            ' entry is skipped below.
                            sLongName = sSeg1 & _Sep & sSeg2
                            If sSeg2 = "" Or sSeg1 = "" Then
                                'Nothing
                            Else
                                If Not sTextSchema.Contains(sLongName) Then
                                    sTextSchema = sTextSchema & "[" & sLongName & "]" & vbCrLf
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' Second pass over the (possibly extended) schema text; this pass creates the field
            ' descriptors.
            SchemaLayoutEntries = sTextSchema.Split(vbCrLf)
            For Each SchemaLayoutEntry In SchemaLayoutEntries
                SchemaLayoutEntry = SchemaLayoutEntry.Trim
                If SchemaLayoutEntry <> "" AndAlso SchemaLayoutEntry.StartsWith("-") = False Then
                    iPos1 = SchemaLayoutEntry.IndexOf(sStartCode)
                    If iPos1 >= 0 Then
                        ' The row identifier is everything before the first '[' on the whole line,
                        ' delimiter included. Source rows are later matched with StartsWith
                        ' against it, so "NAD+" matches "NAD+BY..." but not "NADX".
                        sRowIdent = SchemaLayoutEntry.Substring(0, iPos1)
                        Dim SegmentParts As String() = SchemaLayoutEntry.Split(SegmentDelimitors, StringSplitOptions.None)
                        ' Segment numbering restarts at 1 for every line, matching the 1-based
                        ' numbering PopulateSourceDataset_FromEDIFACT uses when it splits a data
                        ' row.
                        iSegmentNo = 0
                        For Each SegmentPart In SegmentParts
                            iSegmentNo = iSegmentNo + 1
                            iPos1 = SegmentPart.IndexOf(sStartCode)
                            If iPos1 >= 0 Then
                                iPos2 = SegmentPart.IndexOf(sEndCode, iPos1)
                                If iPos2 > 0 Then
                                    iPos3 = SegmentPart.IndexOf(",", iPos1)
                                    ' A comma before ']' ends the name, so [Head.Date,yyyyMMdd]
                                    ' yields Head.Date. A comma at position 0 or 1 of the part, or
                                    ' one after ']', is ignored.
                                    If iPos3 > 1 And iPos3 < iPos2 Then
                                        iPos2 = iPos3
                                    End If
                                    sLongName = SegmentPart.Substring(iPos1 + 1, iPos2 - (iPos1 + 1)).Trim
                                    Dim MapField As New clsDataMapField
                                    If bIsSource Then
                                        ' Source fields store the table (text before the first
                                        ' dot) and the short field (text after the last dot)
                                        ' separately, plus the full long name that other lookups
                                        ' compare against.
                                        sSeg2 = LastSplitOf(sLongName, _Sep).Trim
                                        MapField.SourceTable = FirstSplitOf(sLongName, _Sep).Trim
                                        MapField.SourceField = sSeg2

                                        MapField.SourceFieldName = sLongName
                                        MapField.SourceRowIdentifier = sRowIdent
                                        MapField.SourceSegmentNumber = iSegmentNo
                                        ' A short name of the form GetColumnNo_N replaces the
                                        ' positional segment number with N-1, so the field is tied
                                        ' to that column wherever it appears in the line.
                                        MapField.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(sSeg2, iSegmentNo)
                                    Else
                                        sSeg2 = LastSplitOf(sLongName, _Sep).Trim
                                        MapField.DestinationTable = FirstSplitOf(sLongName, _Sep).Trim
                                        MapField.DestinationField = sSeg2
                                        MapField.DestinationFieldName = sLongName
                                        MapField.DestinationRowIdentifier = sRowIdent
                                        MapField.DestinationSegmentNumber = iSegmentNo
                                    End If


                                    CreateFieldList_FromSchemaText.Add(MapField)
                                End If
                            End If
                        Next

                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateFieldList_FromSchemaText " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds field descriptors from an existing DataSet instead of layout text: one per column per
    ''' table. Each uses its 0-based column position as segment number and the column's XSD
    ''' fixed="..." value, if any, as row identifier. PopulateSourceDataset_FromTXT uses those
    ''' identifiers to tell which table a text line belongs to, and the positions to pick each
    ''' column's split part.
    ''' </summary>
    Public Function CreateFieldList_FromDataset(ByVal dtsDataSet As DataSet, ByVal sTextSchemaXSD As String,
                                                bIsSource As Boolean) As List(Of clsDataMapField)
        Dim sSourceTableName As String = ""
        Dim sFieldName As String
        Dim sFixedValue As String
        Dim iColNo As Integer

        Dim typFieldList As New List(Of clsDataMapField)
        Try

            sFieldName = ""
            sFixedValue = ""
            For Each tblTable As DataTable In dtsDataSet.Tables

                sSourceTableName = tblTable.TableName
                iColNo = -1
                For Each tblColumn As DataColumn In tblTable.Columns
                    iColNo = iColNo + 1
                    sFieldName = tblColumn.ColumnName
                    'find fixed if exists
                    sFixedValue = FindFixedValueForField_FromXSD(sTextSchemaXSD, sSourceTableName, sFieldName)
                    Dim MapField As New clsDataMapField
                    If bIsSource Then
                        MapField.SourceTable = sSourceTableName
                        MapField.SourceFieldName = tblColumn.ColumnName
                        MapField.SourceRowIdentifier = sFixedValue
                        MapField.SourceSegmentNumber = iColNo
                        ' The GetColumnNo_ override is tested against the full column name;
                        ' without that prefix the 0-based position stays.
                        MapField.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(MapField.SourceFieldName, iColNo)
                    Else
                        MapField.DestinationTable = sSourceTableName
                        MapField.DestinationFieldName = sFieldName
                        MapField.DestinationRowIdentifier = sFixedValue
                        MapField.DestinationSegmentNumber = iColNo
                    End If
                    typFieldList.Add(MapField)
                Next

            Next


        Catch ex As Exception
            Throw New Exception("DataMap.CreateFieldList_FromDataSet " & ex.Message)
        End Try
        Return typFieldList

    End Function

    ''' <summary>
    ''' Scans XSD text line by line instead of parsing it. An &lt;xs:element name="..."&gt; line
    ''' that is not self-closing sets the current table. Self-closing element lines under the wanted
    ''' table are field lines. The first field line whose name matches ends the search and returns
    ''' its fixed value, or "" when it has none. Table and field names compare case-insensitively.
    ''' The scan relies on one element per line.
    ''' </summary>
    Public Function FindFixedValueForField_FromXSD(ByVal sTextSchemaXSD As String, ByVal sTableName As String, ByVal sFieldName As String) As String
        Dim sXMLSchemaEntries() As String
        Dim sSchemaLayoutEntry As String

        Dim iPos1, iPos2 As Integer
        Dim sTxt As String = ""
        Dim sFixedValue As String = ""

        FindFixedValueForField_FromXSD = ""
        Try

            ' Each piece is trimmed after the split, which also strips any leftover line-break
            ' characters before the tests below.
            sXMLSchemaEntries = sTextSchemaXSD.Split(vbCrLf)
            Dim sCurrentTableName As String = ""
            Dim sCurrentFieldName As String = ""
            Dim iColNo As Integer = 0
            sTableName = sTableName.Trim.ToLower
            sFieldName = sFieldName.Trim.ToLower
            For Each sSchemaLayoutEntry In sXMLSchemaEntries
                sSchemaLayoutEntry = sSchemaLayoutEntry.Trim
                If sSchemaLayoutEntry.ToLower.Contains("<xs:element name=") And sSchemaLayoutEntry.EndsWith("/>") = False Then
                    ' The name is the text between the first pair of double quotes. iColNo is
                    ' reused here as the closing-quote position, not as a column number.
                    iPos1 = sSchemaLayoutEntry.IndexOf("""") + 1
                    iColNo = sSchemaLayoutEntry.IndexOf("""", iPos1)
                    sCurrentTableName = sSchemaLayoutEntry.Substring(iPos1, iColNo - iPos1).ToLower
                ElseIf sCurrentTableName = sTableName Then
                    sCurrentFieldName = ""
                    If sSchemaLayoutEntry.ToLower.Contains("<xs:element name=") And sSchemaLayoutEntry.EndsWith("/>") Then
                        'This line is a data line - get the field name
                        iPos1 = sSchemaLayoutEntry.IndexOf("""") + 1
                        iColNo = sSchemaLayoutEntry.IndexOf("""", iPos1)
                        sCurrentFieldName = sSchemaLayoutEntry.Substring(iPos1, iColNo - iPos1).ToLower
                    End If

                    ' Non-element lines leave the name empty, so they cannot match a non-empty
                    ' field name.
                    If sCurrentFieldName = sFieldName Then
                        'Found our field name and table name, now find out if it has a fixed value
                        If sSchemaLayoutEntry.ToLower.Contains("fixed=") Then
                            ' Read the fixed value
                            iPos1 = sSchemaLayoutEntry.ToLower.IndexOf("fixed=")
                            ' The value is the text between the first two quotes after fixed=, so
                            ' fixed="H" returns H.
                            iPos1 = sSchemaLayoutEntry.IndexOf("""", iPos1) + 1
                            iPos2 = sSchemaLayoutEntry.IndexOf("""", iPos1)
                            sFixedValue = sSchemaLayoutEntry.Substring(iPos1, iPos2 - iPos1)
                        End If
                        ' Returns on the first match, even when that field has no fixed value;
                        ' later duplicates of the same name are never seen.
                        Return sFixedValue
                    End If
                End If
            Next


        Catch ex As Exception
            Throw New Exception("DataMap.CreateFieldList_FromDataSet " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Reads the schema text into a new DataSet through ReadXml, then relaxes every column. Nulls
    ''' are allowed, and each non-auto-increment column gets a default: "" for string types, none
    ''' for date types and 0 for the rest. Rows made by NewRow therefore start with those defaults
    ''' instead of DBNull.
    ''' </summary>
    Public Function CreateEmptyDataSet_FromSchema(ByRef sSchema As String) As DataSet
        CreateEmptyDataSet_FromSchema = New DataSet
        Dim sDataType As String = ""
        Try
            Dim reader As XmlReader
            Dim settings As New XmlReaderSettings()
            CreateEmptyDataSet_FromSchema.ReadXml(XmlReader.Create(New StringReader(sSchema), settings))
            For Each tableConnection As DataTable In CreateEmptyDataSet_FromSchema.Tables

                ' Find the columns that allow the NULLS
                For Each Column As DataColumn In tableConnection.Columns
                    Column.AllowDBNull = True
                    If Column.AutoIncrement = False Then
                        ' DataType.Name lower-cased gives names such as "string", "int32",
                        ' "decimal" or "datetime". "datetime" contains "date", so DateTime columns
                        ' get no default and stay DBNull on new rows.
                        sDataType = Column.DataType.Name.ToLower
                        ' Setting 0 as default on a type that cannot take it throws; this inner
                        ' Catch swallows that, so such a column simply keeps no default.
                        Try
                            If sDataType.Contains("string") Then
                                Column.DefaultValue = ""

                            ElseIf sDataType.Contains("date") Then
                            Else
                                Column.DefaultValue = 0

                            End If
                        Catch ex As Exception

                        End Try

                    End If
                Next
            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateEmptyDataSetOut_FromSchema " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DataSet whose tables and string columns come from the field list parsed from layout
    ''' text, and stores that list on the definition (SourceFileFieldList or DestFileFieldList).
    ''' PopulateSourceDataset_FromEDIFACT later reads the stored source list. Tables are added in
    ''' the order their first field appears, and CreateDataSetRelations then links each table to the
    ''' one before it. SourceDataRows is only checked for Nothing or empty; it is never read here.
    ''' </summary>
    Public Function CreateEmptyDataset_FromFileLayoutText(typDataMapDef As clsDataMapDefinition, SegmentDelimitors() As String, Optional SourceDataRows() As String = Nothing, Optional bIsSource As Boolean = True) As DataSet
        Dim dtsDataSet As New DataSet("SourceDataSet")
        Dim sColName As String = ""
        Dim sPairTextSchemaMapping As String = ""
        Dim typFieldList As New List(Of clsDataMapField)
        Dim bHasData As Boolean = False
        Dim sShortName As String
        Try
            If bIsSource Then
                typFieldList = CreateFieldList_FromSchemaText(typDataMapDef.SourceFileSchema, SegmentDelimitors, True, typDataMapDef.DataMapInstructionText)
                typDataMapDef.SourceFileFieldList = typFieldList
            Else
                dtsDataSet.DataSetName = "DestinationDataSet"
                typFieldList = CreateFieldList_FromSchemaText(typDataMapDef.DestFileSchema, SegmentDelimitors, False, typDataMapDef.DataMapInstructionText)
                typDataMapDef.DestFileFieldList = typFieldList
            End If

            For Each FieldRow As clsDataMapField In typFieldList
                If bIsSource Then
                    ' Fields without a table part (no dot in the placeholder) get an empty table
                    ' and are skipped, so they produce no column.
                    If FieldRow.SourceTable.Trim <> "" Then
                        If dtsDataSet.Tables.Contains(FieldRow.SourceTable) = False Then
                            dtsDataSet.Tables.Add(FieldRow.SourceTable)
                        End If
                        sShortName = FieldRow.SourceField
                        If dtsDataSet.Tables(FieldRow.SourceTable).Columns.Contains(sShortName) = False Then
                            ' Columns.Add with only a name creates a String column, so every value
                            ' parsed from layout text is stored as text.
                            dtsDataSet.Tables(FieldRow.SourceTable).Columns.Add(sShortName)
                        End If
                    End If
                Else
                    If FieldRow.DestinationTable.Trim <> "" Then
                        If dtsDataSet.Tables.Contains(FieldRow.DestinationTable) = False Then
                            dtsDataSet.Tables.Add(FieldRow.DestinationTable)
                        End If
                        sShortName = FieldRow.DestinationField
                        If dtsDataSet.Tables(FieldRow.DestinationTable).Columns.Contains(sShortName) = False Then
                            dtsDataSet.Tables(FieldRow.DestinationTable).Columns.Add(sShortName)
                        End If
                    End If
                End If
            Next
            ' Relations are created only after all tables exist, because each table is linked to
            ' the table added just before it.
            CreateDataSetRelations(dtsDataSet)
            If bIsSource = False Then
                Return dtsDataSet
            End If

            If IsNothing(SourceDataRows) Then
                Return dtsDataSet
            End If
            If SourceDataRows.Length = 0 Then
                Return dtsDataSet
            End If


        Catch ex As Exception
            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)
        End Try
        Return dtsDataSet

    End Function

    ''' <summary>
    ''' Fills a DataSet built by CreateEmptyDataset_FromFileLayoutText with EDIFACT segments. Each
    ''' row is matched to the first field-list entry whose row identifier it starts with, ignoring
    ''' case. The row is then split on + : ' and each part is stored in the field registered for
    ''' that identifier and 1-based position. A row is added to a table only when a part maps to a
    ''' listed key field; other parts write into the table's last row. So each repeating table needs
    ''' a key field among its earliest mapped parts.
    ''' </summary>
    Public Function PopulateSourceDataset_FromEDIFACT(typDataMapDef As clsDataMapDefinition,
                                                      SourceDataRows() As String, newDataset As DataSet) As DataSet
        Dim sSourceRowIdent As String = ""
        Dim sSourceTableName As String
        Dim sSourceFieldName As String
        Dim sSourceLongName As String

        Try

            Dim typFieldList As New List(Of clsDataMapField)
            typFieldList = typDataMapDef.SourceFileFieldList
            Dim SegmentDelimitors() As String = {"+", ":", "'"}
            Dim iSegmentNo As Integer = 0
            Dim iLastRow As Integer
            Dim typField As clsDataMapField
            'Ensure we have a source field list

            If IsNothing(SourceDataRows) Then
                Return newDataset
            End If
            If SourceDataRows.Length = 0 Then
                Return newDataset
            End If

            Dim keys As New List(Of String)
            ' Keys are compared as upper-cased Table.Field names: "Head.Ref, line.qty" becomes
            ' HEAD.REF and LINE.QTY, and duplicates are dropped.
            Dim arrkeys() = typDataMapDef.SourceFileSchemaKeyFieldNames.ToUpper.Split(",")
            For Each s As String In arrkeys
                If Not keys.Contains(s.ToUpper.Trim) Then
                    keys.Add(s.ToUpper.Trim)
                End If
            Next
            For Each aSourceRow In SourceDataRows
                sSourceRowIdent = ""
                For Each typForSourceRowIdent In typFieldList
                    ' The loop stops at the first entry whose identifier the row starts with. An
                    ' entry with an empty identifier matches every row, so it prevents later
                    ' identifiers from being tried for all rows.
                    If aSourceRow.ToUpper.StartsWith(typForSourceRowIdent.SourceRowIdentifier.ToUpper) Then
                        sSourceRowIdent = typForSourceRowIdent.SourceRowIdentifier
                        Exit For
                    End If
                Next

                If sSourceRowIdent <> "" Then
                    'Map it
                    Dim EDIParts As String() = aSourceRow.Split(SegmentDelimitors, StringSplitOptions.None)
                    iSegmentNo = 0
                    For Each EDIPart As String In EDIParts
                        iSegmentNo = iSegmentNo + 1
                        Try
                            ' Parts with no field registered at this identifier and position are
                            ' skipped, as are lookup errors.
                            typField = typFieldList.FirstOrDefault(Function(SCH) (SCH.SourceRowIdentifier = sSourceRowIdent And SCH.SourceSegmentNumber = iSegmentNo))
                            If IsDBNull(typField) Then
                                Continue For
                            ElseIf IsNothing(typField) Then
                                Continue For
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        sSourceFieldName = typField.SourceField
                        sSourceTableName = typField.SourceTable
                        sSourceLongName = sSourceTableName & "." & sSourceFieldName
                        If sSourceTableName.Trim = "" Then
                            Throw New Exception(" Table name is missing for field name " & sSourceFieldName)
                        End If
                        ' A key field first appends a new row, with its Id links set, and the
                        ' value is then written into that row.
                        If keys.Contains(sSourceLongName.ToUpper.Trim) Then
                            CreateDataSetRelations_AddNextRow(newDataset, sSourceTableName)
                        End If

                        Try
                            iLastRow = newDataset.Tables(sSourceTableName).Rows.Count - 1
                            ' Writes into the last row of the table. If no key field has created a
                            ' row yet, index -1 fails and the error names the field to add to the
                            ' key list.
                            newDataset.Tables(sSourceTableName).Rows(iLastRow).Item(sSourceFieldName) = EDIPart
                        Catch ex As Exception
                            Throw New Exception(" Row Missing - Key field names should contain " & sSourceFieldName & " " & ex.Message)
                        End Try

                    Next

                End If
            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)

        End Try

        Return newDataset

    End Function

    Public Function PopulateSourceDatatset_FromHDS(typDataMapDef As clsDataMapDefinition,
                                                   SourceDataRows() As String, newDataset As DataSet) As DataSet


        Return newDataset
    End Function

    ''' <summary>
    ''' Fills a DataSet whose tables and field list already exist (TXTtoDataset builds them from an
    ''' XSD) from delimited text lines. Parts are numbered from 0 to match the 0-based column
    ''' positions. With several tables, the line's table is the one owning a field whose row
    ''' identifier equals a part's text at that same position; otherwise the last table is used.
    ''' Each part is then written to the field at its position in that table.
    ''' </summary>
    Public Function PopulateSourceDataset_FromTXT(typDataMapDef As clsDataMapDefinition, ByVal SourceDataRows() As String, ByVal newDataset As DataSet, ByVal saSegmentDelimitors() As String) As DataSet
        Dim sColName As String


        Dim typSourceSchemaField As clsDataMapField
        Try

            Dim typFieldList As New List(Of clsDataMapField)
            typFieldList = typDataMapDef.SourceFileFieldList
            Dim iSegmentNo As Integer = 0
            Dim sTableName As String
            Dim bIsNewRow As Boolean = False
            Dim iLastRow As Integer
            Dim bMakeNewRow As Boolean = False
            Dim iDataRowCount As Integer = 0
            Dim iCurrentRowNumber As Integer = 0
            Dim sRowIdentifier As String = ""
            Dim dtToday = Today
            'Ensure we have a source field list

            If IsNothing(SourceDataRows) Then
                Return newDataset
            End If
            If SourceDataRows.Length = 0 Then
                Return newDataset
            End If
            'get list of key fields so that we can insert a row before it!
            Dim keys As New List(Of String)
            Dim arrkeys() = typDataMapDef.SourceFileSchemaKeyFieldNames.ToUpper.Split(",")
            For Each s As String In arrkeys
                If Not keys.Contains(s.ToUpper.Trim) Then
                    keys.Add(s.ToUpper.Trim)
                End If
            Next


            iDataRowCount = 0
            ' Empty lines are filtered out before the loop and whitespace-only ones are ignored
            ' inside it; neither counts toward iDataRowCount, which numbers data lines from 1.
            For Each Row In SourceDataRows.Where(Function(sLine) sLine.Length > 0).ToList
                If Row.Trim = "" Then
                    'Nothing
                Else
                    ' With headings, the first non-blank line only sets iDataRowCount to 1 and is
                    ' otherwise ignored, so the first data line is numbered 2. Without headings,
                    ' the first data line is 1.
                    If typDataMapDef.bFirstRowHasColumnHeadings And iDataRowCount = 0 Then
                        iDataRowCount = 1
                    Else
                        iDataRowCount = iDataRowCount + 1

                        Dim TextParts As String() = Row.Split(saSegmentDelimitors, StringSplitOptions.None)
                        ' Default table: the last one in the DataSet, which is also the only one
                        ' when the schema defines a single table.
                        sTableName = newDataset.Tables(newDataset.Tables.Count - 1).TableName
                        If newDataset.Tables.Count > 1 Then
                            Dim SCH As clsDataMapField = Nothing
                            ' look at fields for this row until we find a table name - use this as a default instruction
                            iSegmentNo = -1
                            For Each TextPart As String In TextParts
                                iSegmentNo = iSegmentNo + 1
                                If TextPart.Trim = "" Then
                                    ' nothing
                                Else
                                    Try
                                        ' The row identifier must equal the whole untrimmed part,
                                        ' case-sensitive, at the same position. Example: a fixed
                                        ' value "H" on Header's column 0 routes the line "H|..."
                                        ' to Header.
                                        SCH = typFieldList.FirstOrDefault(Function(SCH2) (SCH2.SourceRowIdentifier = TextPart And SCH2.SourceSegmentNumber = iSegmentNo))
                                        If SCH Is Nothing Then
                                            Continue For
                                        End If
                                    Catch ex As Exception
                                        Continue For
                                    End Try
                                    ' String comparison with "" is true for any non-empty table
                                    ' name; the first such match decides the table.
                                    If SCH.SourceTable > "" Then
                                        sTableName = SCH.SourceTable.Trim
                                        Exit For
                                    End If

                                End If
                            Next
                        End If
                        '=============================================================================================================================
                        iSegmentNo = -1
                        For Each TextPart As String In TextParts
                            iSegmentNo = iSegmentNo + 1
                            Try
                                typSourceSchemaField = Nothing
                                ' Field lookup is by table and 0-based position only, so parts
                                ' beyond the schema's columns find nothing and are skipped.
                                typSourceSchemaField = typFieldList.FirstOrDefault(Function(SCH) (SCH.SourceTable = sTableName And SCH.SourceTable = sTableName And SCH.SourceSegmentNumber = iSegmentNo))
                                If IsDBNull(typSourceSchemaField) Then
                                    Continue For
                                Else
                                    If IsNothing(typSourceSchemaField) Then
                                        Continue For
                                    End If
                                End If

                            Catch ex As Exception
                                Continue For

                            End Try
                            sColName = typSourceSchemaField.SourceFieldName
                            sTableName = typSourceSchemaField.SourceTable
                            Dim sSourceLongName = sTableName & "." & sColName
                            If sTableName.Trim = "" Then
                                Throw New Exception(" Table name is missing for field name " & sSourceLongName)
                            End If

                            '===================================================================================================================
                            'Add next row if it has Rownumber Field and it is different to current line
                            'Or if the field is a key field that appears after a first = wrong to add a row here if field has earlier one!
                            '=========================================================================================================================
                            clsCommonFunctions.DebugWriteline(System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & iSegmentNo & " " & sSourceLongName & " " & TextPart)
                            bMakeNewRow = False
                            sRowIdentifier = sTableName & ".@LineNo"
                            If keys.Contains(sRowIdentifier.ToUpper.Trim) Then
                                If iCurrentRowNumber <> iDataRowCount Then
                                    bMakeNewRow = True
                                End If
                            ElseIf keys.Contains(sSourceLongName.ToUpper.Trim) Then
                                bMakeNewRow = True
                            End If
                            If bMakeNewRow Then
                                CreateDataSetRelations_AddNextRow(newDataset, sTableName)
                                ' iCurrentRowNumber is one value for all tables, so it records the
                                ' line number of the most recent row added in any table.
                                iCurrentRowNumber = iDataRowCount
                            End If
                            Try
                                'messes up when rowidentifier but not key field number of iDataRowCount


                                iLastRow = newDataset.Tables(sTableName).Rows.Count - 1
                                ' DateTime columns get a converted value only when IsDate accepts
                                ' the text; other text leaves the cell as it was. The cell keeps
                                ' its default or DBNull, since the schema gives dates no default.
                                If newDataset.Tables(sTableName).Columns(sColName).DataType.Name = "DateTime" Then
                                    If TextPart <> "" AndAlso IsDate(TextPart) Then
                                        Dim d = CDate(TextPart)
                                        newDataset.Tables(sTableName).Rows(iLastRow).Item(sColName) = d
                                    End If
                                Else
                                    ' Restores separators hidden by TXTtoDataset: with separator
                                    ' "," the source text "Smith, J" arrives as Smith&delimiter; J
                                    ' and is stored as "Smith, J".
                                    newDataset.Tables(sTableName).Rows(iLastRow).Item(sColName) = TextPart.Replace(DELIMITER_STRING, saSegmentDelimitors(0))
                                End If
                            Catch ex As Exception
                                Throw New Exception(" Row Missing - field names should contain " & sSourceLongName & " " & ex.Message)
                            End Try

                        Next

                    End If

                End If
            Next


        Catch ex As Exception
            Throw New Exception("DataMap.PopulateSourceDataSet_FromTXT " & ex.Message)
        End Try
        Return newDataset

    End Function
    ''' <summary>
    ''' Links tables in collection order. For each table after the first, the previous table gets a
    ''' hidden auto-increment &lt;Previous&gt;_Id primary key (if missing), the current table gets a
    ''' hidden column of the same name, and a nested relation Previous_Current joins them. Tables A,
    ''' B, C give A.A_Id→B.A_Id and B.B_Id→C.B_Id, so each table relates only to its predecessor.
    ''' Returns True when a relation was added, False for one table or on any error.
    ''' </summary>
    Private Function CreateDataSetRelations(ByRef newDataSet As DataSet) As Boolean
        Try
            Dim bResult As Boolean = False
            Dim sIDColName As String = ""
            If newDataSet.Tables.Count > 1 Then
                Dim iCounter As Integer = -1
                'Add parent relationships to last of all children
                'this may occur in future - only leave ID in last table
                Dim sParentTableName As String = ""
                Dim pk(1) As DataColumn
                For Each tblTable As DataTable In newDataSet.Tables
                    iCounter = iCounter + 1
                    If iCounter > 0 Then
                        sParentTableName = newDataSet.Tables(iCounter - 1).TableName
                        sIDColName = sParentTableName & "_Id"
                        If newDataSet.Tables(sParentTableName).Columns.Contains(sIDColName) = False Then
                            Dim IdColumn As New DataColumn()
                            IdColumn.ColumnName = sIDColName
                            IdColumn.AutoIncrement = True
                            IdColumn.AutoIncrementSeed = 1
                            ' Hidden mapping keeps these link columns out of WriteXml output, and
                            ' the nested relation writes child rows inside their parent's element.
                            IdColumn.ColumnMapping = MappingType.Hidden
                            newDataSet.Tables(sParentTableName).Columns.Add(IdColumn)
                            pk(0) = newDataSet.Tables(sParentTableName).Columns(sIDColName)
                            newDataSet.Tables(sParentTableName).PrimaryKey = pk
                        End If
                        Dim dtc As New DataColumn()
                        dtc.ColumnName = sIDColName
                        ' The child copy is auto-increment too, so without an explicit value a
                        ' child row would get its own sequence number.
                        ' CreateDataSetRelations_AddNextRow always assigns it from the parent.
                        dtc.AutoIncrement = True
                        dtc.AutoIncrementSeed = 1
                        dtc.ColumnMapping = MappingType.Hidden

                        newDataSet.Tables(iCounter).Columns.Add(dtc)
                        Dim keyConstraint As New DataRelation(sParentTableName & "_" & tblTable.TableName,
                                                 newDataSet.Tables(sParentTableName).Columns(sIDColName),
                                                 newDataSet.Tables(iCounter).Columns(sIDColName))
                        keyConstraint.Nested = True
                        newDataSet.Relations.Add(keyConstraint)
                        bResult = True
                    End If
                Next

            End If
            Return bResult

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one row and links it. Its own &lt;Table&gt;_Id is set to the row count before the
    ''' add (0 for the first row). Each parent-link column is set to the parent table's row count
    ''' minus one, which is the Id of the last parent row. After three Head rows (Ids 0, 1, 2), a
    ''' new Line row gets Head_Id 2, so children must be added after their parent row. Errors return
    ''' False instead of throwing.
    ''' </summary>
    Private Function CreateDataSetRelations_AddNextRow(ByRef newDataSet As DataSet, ByVal myTableName As String) As Boolean
        Dim sIDColName As String = ""
        Dim iNewRowID As Integer
        Try

            sIDColName = ""
            Dim ROW As DataRow = newDataSet.Tables(myTableName).NewRow
            iNewRowID = newDataSet.Tables(myTableName).Rows.Count
            sIDColName = myTableName & "_Id"
            If newDataSet.Tables(myTableName).Columns.Contains(sIDColName) Then
                ROW(sIDColName) = iNewRowID
            End If
            For Each drr As DataRelation In newDataSet.Tables(myTableName).ParentRelations
                sIDColName = drr.ParentTable.TableName & "_Id"
                If newDataSet.Tables(myTableName).Columns.Contains(sIDColName) Then
                    ROW(sIDColName) = newDataSet.Tables(drr.ParentTable.TableName).Rows.Count - 1
                End If
            Next
            newDataSet.Tables(myTableName).Rows.Add(ROW)
            Return True


        Catch ex As Exception
            Return False
        End Try


    End Function

    '==================================================================================================================================================================================================================
    Public Function CreateTextDataset_FromDestinationFileLayoutText(typDataMapDef As clsDataMapDefinition, ByVal SegmentDelimitors() As String, dtsDataSet As DataSet, ByRef typConnection As IConnectionVars) As DataSet
        ' Renders the mapped destination as EDIFACT text, one output row per row of the first
        ' table. It fills that table's layout section with the row's [Table.Column] values, then
        ' appends child and grandchild sections through the nested relations, then the table's
        ' Summary section. Message-level placeholders are filled last. Each row is followed by a
        ' #EndOfFile row, at which WriteDatasetAsEDIFACT closes the current file and starts a new
        ' one.
        Dim dtsTextDataset As New DataSet("TextDataSet")
        dtsTextDataset.Tables.Add("TextTable")
        dtsTextDataset.Tables(0).Columns.Add("TextColumn")
        Dim sTrailerRecord = "#EndOfFile"
        Dim typFieldList As New List(Of clsDataMapField)
        Dim sSummarySchema = ""
        Dim sTextSchemaSection = ""
        Dim sDestinationTextRow = ""
        Dim iMessageNumber As Integer = 0
        Dim iLINCount As Integer
        Try
            dtsTextDataset.DataSetName = "TextDataSet"
            'create table list
            'For each Row in dataset
            typFieldList = CreateFieldList_FromSchemaText(typDataMapDef.DestFileSchema, SegmentDelimitors, False, typDataMapDef.DataMapInstructionText)
            sDestinationTextRow = ""

            'Create a text row for each row at the top level


            For Each FromRow As DataRow In dtsDataSet.Tables(0).Rows
                '  'Create new row in the TextDataSet
                sDestinationTextRow = ""
                Dim sTableName = FromRow.Table.TableName
                ' For each table in file.
                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(FromRow.Table.TableName, typDataMapDef.DestFileSchema)
                'For Each Schema Line
                'replace any fields in the file layout with values from the input row
                sTextSchemaSection = ReplaceTextSchemaWithFieldValues(FromRow, sTextSchemaSection)
                sDestinationTextRow = sDestinationTextRow & sTextSchemaSection
                'go through next level:
                Dim Row1 As DataRow = FromRow
                ' Depth-first order: for a Head row with lines L1 and L2, the text is Head, L1,
                ' L1's children, L2, L2's children. Only three levels are walked.
                For Each dtr1 As DataRelation In Row1.Table.ChildRelations
                    Dim Row2s() As DataRow = Row1.GetChildRows(dtr1)

                    For Each Row2 As DataRow In Row2s
                        sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(Row2.Table.TableName, typDataMapDef.DestFileSchema)
                        If sTextSchemaSection.Trim <> "" Then
                            sDestinationTextRow = sDestinationTextRow & ReplaceTextSchemaWithFieldValues(Row2, sTextSchemaSection)
                        End If
                        'go through last level:
                        For Each dtr2 As DataRelation In Row2.Table.ChildRelations
                            Dim Row3s() As DataRow = Row2.GetChildRows(dtr2)

                            For Each Row3 As DataRow In Row3s
                                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(Row3.Table.TableName, typDataMapDef.DestFileSchema)
                                If sTextSchemaSection.Trim <> "" Then
                                    sDestinationTextRow = sDestinationTextRow & ReplaceTextSchemaWithFieldValues(Row3, sTextSchemaSection)
                                End If


                            Next
                        Next

                    Next
                Next
                'Add any summary section to the end of the line.
                'Here we need to find the Marked SUmmary section.
                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(FromRow.Table.TableName & ".Summary", typDataMapDef.DestFileSchema)
                If sTextSchemaSection.Trim <> "" Then
                    sDestinationTextRow = sDestinationTextRow & ReplaceTextSchemaWithFieldValues(FromRow, sTextSchemaSection)
                End If
                ' Every top-level row takes the next value of the EDI_MESSAGE_NUMBER counter, so
                ' numbers advance even if the file is never written.
                iMessageNumber = fncGetAndIncrementCounter("EDI_MESSAGE_NUMBER", typConnection)
                sDestinationTextRow = sDestinationTextRow.Replace("[@MessageNumber]", iMessageNumber)
                ' Counts "LIN+" occurrences by splitting: text with three LIN+ segments splits
                ' into four pieces, so [@LINCount] becomes 3.
                iLINCount = sDestinationTextRow.Split({"LIN+"}, StringSplitOptions.None).Length - 1
                sDestinationTextRow = sDestinationTextRow.Replace("[@LINCount]", iLINCount)
                sDestinationTextRow = sDestinationTextRow.Replace("[@Date]", Format(Date.Today, "yyyyMMdd"))
                sDestinationTextRow = sDestinationTextRow.Replace("[@Time]", Format(Date.Now, "HHmm"))
                dtsTextDataset.Tables(0).Rows.Add(sDestinationTextRow.Trim)
                dtsTextDataset.Tables(0).Rows.Add(sTrailerRecord)
            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)
        End Try
        Return dtsTextDataset

    End Function
    ''' <summary>
    ''' Returns the lines of one named section of layout text. Markers are lines starting with -#,
    ''' --#, ---# or ----#. The section begins after the first marker containing -#&lt;name&gt; and
    ''' ends at the next marker. Lines starting with '-' inside it are dropped; the rest are kept
    ''' trimmed, each ending in CrLf. Example: markers -#Head and -#Line around UNH and BGM lines
    ''' return those two lines for "Head". Contains also lets -#Head match -#Header. Unknown names
    ''' give "".
    ''' </summary>
    Public Shared Function GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(ByVal sTableName As String, ByVal sSchema As String) As String
        GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition = ""
        Try
            Dim sSection As String = ""
            Dim bCodeFound As Boolean = False
            Dim sSummaryCode = "-#"
            Dim sRowKeyCode = sSummaryCode & sTableName
            Dim SchemaLayoutEntries() As String
            SchemaLayoutEntries = sSchema.Split(vbCrLf)
            Dim bStart As Boolean
            For Each SchemaLayoutEntry In SchemaLayoutEntries
                SchemaLayoutEntry = SchemaLayoutEntry.Trim
                If SchemaLayoutEntry <> "" Then
                    bStart = False
                    If SchemaLayoutEntry.StartsWith(sSummaryCode) Or
                                            SchemaLayoutEntry.StartsWith("-" & sSummaryCode) Or
                                            SchemaLayoutEntry.StartsWith("--" & sSummaryCode) Or
                                            SchemaLayoutEntry.StartsWith("---" & sSummaryCode) Then
                        bStart = True
                    End If

                    If bStart Then
                        If bCodeFound Then
                            Return sSection
                        End If

                        If SchemaLayoutEntry.Contains(sRowKeyCode) Then
                            bCodeFound = True
                        End If
                    ElseIf bCodeFound Then
                        If SchemaLayoutEntry.StartsWith("-") = False Then
                            sSection = sSection & SchemaLayoutEntry & vbCrLf
                        End If
                    End If
                End If
            Next
            Return sSection
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Increments the counter row (Param = SYSTEM_COUNTERS, Code = sCounterCode) in NumField1 and
    ''' reads it back, returning the new value, or 0 when no such row exists. The Long is narrowed
    ''' with CInt, which throws above the Int32 range; that error is rethrown with this method's
    ''' prefix.
    ''' </summary>
    Public Function fncGetAndIncrementCounter(ByVal sCounterCode As String, ByRef typConnection As IConnectionVars) As Integer
        fncGetAndIncrementCounter = 0
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE Param set  NumField1 = Numfield1 + 1 "
            sSQL = sSQL & " where Param.Param = 'SYSTEM_COUNTERS' AND Code = " & typConnection.dbcConnector.Str2SQL(sCounterCode)
            typConnection.dbcConnector.ExecSQL(sSQL)
            sSQL = "Select NumField1  from Param  "
            sSQL = sSQL & " where Param.Param = 'SYSTEM_COUNTERS' AND Code = " & typConnection.dbcConnector.Str2SQL(sCounterCode)
            Dim drResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim dEDINo As Long = 0
            If typConnection.dbcConnector.DatasetIsEmpty(drResults) = TrueFalseErrorType.FALSE Then
                dEDINo = CLng(drResults.Tables(0).Rows(0).Item("NumField1"))
            End If
            Return CInt(dEDINo)
        Catch ex As Exception
            Throw New Exception("CreateAndIncrementCounter " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Replaces each [Table.Column] placeholder of the row's own table with that column's value;
    ''' placeholders of other tables are left as they are. The match is case-sensitive. Example: a
    ''' Line row with Qty 5 turns QTY+21:[Line.Qty]' into QTY+21:5'.
    ''' </summary>
    Public Function ReplaceTextSchemaWithFieldValues(tblRow As DataRow, ByVal sTextSchemaSection As String) As String
        Dim sLongName As String = ""
        For Each dc_SourceTest_Col As DataColumn In tblRow.Table.Columns
            'get the table and Column name
            sLongName = "[" & tblRow.Table.TableName & "." & dc_SourceTest_Col.ColumnName & "]"
            ' set the textfield to the relevant Sourcefiled.
            sTextSchemaSection = sTextSchemaSection.Replace(sLongName, tblRow.Item(dc_SourceTest_Col.ColumnName))
        Next
        Return sTextSchemaSection
    End Function

    ''' <summary>
    ''' Syncs a destination row with the parent-value list column by column. When a row is being
    ''' added, a blank or zero own &lt;Table&gt;_Id is first given the table's row count plus one.
    ''' Each column's value then goes through GetOrSetDestinationFieldParentValue, which either
    ''' records it as the remembered value or returns one already remembered. A non-empty returned
    ''' value overwrites the column, so child rows pick up keys their parent stored earlier.
    ''' </summary>
    Public Sub GetAndSetDestinationRowParentValues(ByRef myDataRow As DataRow, ByRef typDataMapDef As clsDataMapDefinition, bAddingARow As Boolean)
        Dim sLongDestinationFieldName As String = ""
        Dim sDestinationFieldName As String
        Dim sAssignedDestinationFieldName As String
        Dim sFieldValueAsString As String

        Try
            sAssignedDestinationFieldName = ""
            sDestinationFieldName = ""
            sFieldValueAsString = ""
            Dim sDestinationTableName As String = myDataRow.Table.TableName
            For Each myDestinationCol As DataColumn In myDataRow.Table.Columns
                sDestinationFieldName = myDestinationCol.ColumnName
                sLongDestinationFieldName = sDestinationTableName & _Sep & sDestinationFieldName

                sAssignedDestinationFieldName = myDataRow.Item(sDestinationFieldName).ToString

                'stock problem: When trying to create after bill a Id column created of 5 even in Elt table with no rows?
                If sDestinationFieldName = sDestinationTableName & "_Id" And bAddingARow = True Then
                    ' Compared as strings: "", "0" and "-1" pass, "5" and "12" do not. With 4 rows
                    ' in the table, the Id becomes 5.
                    If sAssignedDestinationFieldName <= "0" Then
                        myDataRow.Item(sDestinationFieldName) = myDataRow.Table.Rows.Count + 1
                        clsCommonFunctions.DebugWriteline("Create Value for " & sLongDestinationFieldName & " = " & myDataRow.Item(sDestinationFieldName))

                    End If
                End If
                sFieldValueAsString = myDataRow.Item(sDestinationFieldName).ToString
                sAssignedDestinationFieldName = GetOrSetDestinationFieldParentValue(sLongDestinationFieldName, sFieldValueAsString, typDataMapDef, False, True)
                If sAssignedDestinationFieldName <> "" Then
                    If sFieldValueAsString <> sAssignedDestinationFieldName Then
                        clsCommonFunctions.DebugWriteline("Change Value for " & sLongDestinationFieldName & " " & sFieldValueAsString & " to " & sAssignedDestinationFieldName)

                    End If
                    myDataRow.Item(sDestinationFieldName) = sAssignedDestinationFieldName

                End If
            Next
            Return

        Catch ex As Exception
            Throw New Exception("GetandSetRow ParentValues for " & sLongDestinationFieldName & ". " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Scans DataMapParentFieldList for entries whose destination name ends in the same dot-part as
    ''' sFieldName. A match also needs that part to end in _Id, the full names to match, or (with
    ''' bCheckSourceName) the same source field and a blank SetValue. An entry with an empty or "0"
    ''' value, when bGetOnly is False, stores a non-empty non-zero SetValue and returns it;
    ''' otherwise the stored value is returned. Example: Head.Head_Id stores "3"; a later call for
    ''' Line.Head_Id with "0" returns "3". Errors yield "".
    ''' </summary>
    Public Function GetOrSetDestinationFieldParentValue(ByVal sFieldName As String, ByVal SetValue As String, ByRef typDataMapDef As clsDataMapDefinition, ByVal bGetOnly As Boolean, bCheckSourceName As Boolean) As String
        GetOrSetDestinationFieldParentValue = ""
        Dim sDestinationTableName As String
        Dim sSourceFieldName As String
        Dim sDestinationFieldName As String
        Try
            sDestinationTableName = LastSplitOf(sFieldName, _Sep)
            sSourceFieldName = ""
            If bCheckSourceName Then
                Dim SCH As clsDataMapField
                Try
                    ' The source of this destination, taken from its mapping instruction, lets
                    ' entries that share a source field match even when their destination names
                    ' differ.
                    SCH = typDataMapDef.DataMapInstructionList.FirstOrDefault(Function(SCH2) (SCH2.DestinationFieldName = sFieldName))
                    If SCH IsNot Nothing Then
                        sSourceFieldName = SCH.SourceFieldName.Trim

                    End If

                Catch ex As Exception
                    SCH = Nothing
                    sSourceFieldName = ""
                End Try
            End If
            For Each SCH As clsDataMapField In typDataMapDef.DataMapParentFieldList
                sDestinationFieldName = LastSplitOf(SCH.DestinationFieldName, _Sep)
                If sDestinationFieldName = sDestinationTableName Then
                    If sDestinationTableName.EndsWith("_Id") OrElse sFieldName = SCH.DestinationFieldName _
                            OrElse (bCheckSourceName And sSourceFieldName = SCH.SourceFieldName AndAlso SetValue.Trim <= "") Then
                        If bGetOnly = False And (SCH.DestinationFieldValue = "" Or SCH.DestinationFieldValue = "0") Then
                            If SetValue <> "" And SetValue <> "0" Then
                                SCH.DestinationFieldValue = SetValue
                                GetOrSetDestinationFieldParentValue = SetValue
                                clsCommonFunctions.DebugWriteline("(435)Set Parent value for " & sDestinationTableName & " = " & GetOrSetDestinationFieldParentValue)
                            End If
                        Else
                            GetOrSetDestinationFieldParentValue = SCH.DestinationFieldValue
                            clsCommonFunctions.DebugWriteline("Get/set Parent value " & sDestinationTableName & " = " & GetOrSetDestinationFieldParentValue)
                        End If
                    End If

                End If

            Next

        Catch ex As Exception

        End Try

    End Function

    Public Function FormatDate(DataMapField As clsDataMapField, lstFieldNameSegments As ArrayList, SourceRow As DataRow, sShortSourceFieldName As String) As String
        Dim sDestinationFieldValue As String
        Try
            sDestinationFieldValue = ""
            Dim sSourceFieldValue As String = ""
            Dim sSourceFormat = "dd/MM/yyyy"
            Dim sDestinationFormat = "yyyy/MM/dd HH:mm:ss"
            Dim sDateValue = ""
            sSourceFormat = "dd/MM/yyyy"
            sDestinationFormat = "yyyy/MM/dd HH:mm:ss"
            If DataMapField.MapInstruction.Contains("yyyy/MM/dd") Then
                sSourceFormat = "yyyy/MM/dd"
                sDestinationFormat = "yyyy/MM/dd HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sDestinationFormat = "yyyy/MM/dd HH:mm:ss"
                End If
            End If
            If DataMapField.MapInstruction.Contains("dd/MM/yy)") Then
                sSourceFormat = "dd/MM/yy"
                sDestinationFormat = "dd/MM/yy HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sDestinationFormat = "dd/MM/yy HH:mm:ss"
                End If
            End If
            If DataMapField.MapInstruction.Contains("dd/MM/yyyy)") Then
                sSourceFormat = "dd/MM/yyyy"
                sDestinationFormat = "dd/MM/yyyy HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sDestinationFormat = "dd/MM/yyyy HH:mm:ss"
                End If
            End If
            If DataMapField.MapInstruction.Contains("@GetDate()") Then
                sDestinationFieldValue = Format(Date.Now, sDestinationFormat)
                Return sDestinationFieldValue
            ElseIf DataMapField.MapInstruction.Contains("@GetDate(@Today") Then
                sDestinationFieldValue = Format(Date.Now, sSourceFormat)
                Return sDestinationFieldValue
            ElseIf DataMapField.MapInstruction.Contains("@FormatDate(") Then
                ' lstFieldNameSegments(0) is the value argument and (1) the format argument. When
                ' this field is the value argument, its own value is used; otherwise the value is
                ' read from SourceRow's column named by the part after the last dot.
                If lstFieldNameSegments.Count > 1 Then
                    If DataMapField.SourceFieldName = lstFieldNameSegments(0) Then
                        If DataMapField.DestinationFieldValue.Trim = "" Then
                            DataMapField.DestinationFieldValue = DataMapField.SourceFieldValue.Trim
                        End If
                        sDestinationFieldValue = DataMapField.DestinationFieldValue
                    Else
                        If SourceRow IsNot Nothing Then
                            sShortSourceFieldName = LastSplitOf(lstFieldNameSegments(0), _Sep)
                            If SourceRow.Table.Columns.Contains(sShortSourceFieldName) Then
                                sDestinationFieldValue = SourceRow.Item(sShortSourceFieldName)
                            End If
                        End If
                    End If

                    ' When this field is the format argument, its source value becomes the input
                    ' format, so the pattern can come from the data itself.
                    If DataMapField.SourceFieldName = lstFieldNameSegments(1) Then
                        sSourceFormat = DataMapField.SourceFieldValue.Trim
                    End If
                End If
            Else
                DataMapField.DestinationFieldValue = DataMapField.SourceFieldValue.Trim
                sDestinationFieldValue = DataMapField.DestinationFieldValue
            End If
            ' The chosen source format is passed as DataMapDate's format, which is also the
            ' pattern the result is written in. An empty result keeps the value found above.
            sDateValue = DataMapDate(sDestinationFieldValue, sSourceFormat)
            If sDateValue > "" Then
                DataMapField.DestinationFieldValue = sDateValue
                sDestinationFieldValue = DataMapField.DestinationFieldValue
            End If
            Return sDestinationFieldValue
        Catch ex As Exception
            Throw New Exception("MapField_GetDestinationValue. " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Normalises date text to sFormat. Numeric 6- and 8-digit inputs are first rebuilt as
    ''' yyyy/MM/dd, trying month then day and then the swap, when their implied year lies between
    ''' eight years ago and one year ahead. Dashes and dots become '/', and anything IsDate accepts
    ''' (current culture) is formatted with sFormat. A yyyy/MM/dd-shaped leftover is re-ordered by
    ''' hand. Inputs under 6 characters or otherwise unrecognised come back unchanged; numeric parts
    ''' that form no date give "".
    ''' </summary>
    Public Function DataMapDate(sDateIn As String, Optional sFormat As String = "dd/MM/yyyy") As String
        Dim sDateOut As String = sDateIn
        Try

            If sDateIn.Trim = "" Then Return ""
            Dim sDay = ""
            Dim sMonth = ""
            Dim sYear = ""
            ' The century is the first two digits of the current year, prefixed to two-digit years
            ' below.
            Dim sCentury = Format(Date.Today, "yyyy").Substring(0, 2)
            Dim sSep = "/"
            If sDateIn.Length < 6 Then
                Return sDateIn
            End If
            ' Numeric format codes are replaced by patterns before use, e.g. "101" becomes yyMMdd
            ' and "102" becomes yyyyMMdd.
            If sFormat = "101" Then sFormat = "yyMMdd"
            If sFormat = "102" Then sFormat = "yyyyMMdd"
            If sFormat = "201" Then sFormat = "yyMMddHHmm"
            If sFormat = "202" Then sFormat = "yyMMddHHmmss"
            If sFormat = "203" Then sFormat = "yyyyMMddHHmm"
            If sFormat = "204" Then sFormat = "yyyyMMddHHmmss"
            If sFormat = "301" Then sFormat = "yyyyMMddHHmmZZZ"
            If IsNumeric(sDateOut) Then
                'Try a 6 form date starting with dd or 00
                If sDateOut.Length = 6 Then
                    sYear = sCentury & sDateOut.Substring(0, 2)
                    'if year in range take it
                    If sYear >= Format(Date.Today.AddYears(-8), "yyyy") And sYear <= Format(Date.Today.AddYears(1), "yyyy") Then
                        'format as dd/MM/yyyy
                        sMonth = sDateOut.Substring(2, 2)
                        sDay = sDateOut.Substring(4, 2)
                        sDateOut = sYear & sSep & sMonth & sSep & sDay
                        ' if not 
                        If IsDate(sDateOut) = False Then
                            sDateOut = sYear & sSep & sDay & sSep & sMonth
                        End If
                    Else
                        'Try for yy as last two characters
                        sYear = sCentury & sDateOut.Substring(4, 2)
                        'if year in range take it
                        If sYear >= Format(Date.Today.AddYears(-8), "yyyy") And sYear <= Format(Date.Today.AddYears(1), "yyyy") Then
                            'format as dd/MM/yyyy
                            sDay = sDateOut.Substring(0, 2)
                            sMonth = sDateOut.Substring(2, 2)
                            sDateOut = sYear & sSep & sMonth & sSep & sDay
                            ' if not 
                            If IsDate(sDateOut) = False Then
                                sDateOut = sYear & sSep & sDay & sSep & sMonth
                            End If
                        End If

                    End If
                    ' Six digits that still form no valid date are restored to the original text.
                    If IsDate(sDateOut) = False Then
                        sDateOut = sDateIn
                    End If

                End If

                ' A rebuilt 6-digit value is 10 characters long and skips this branch, so only
                ' 8-digit input is read as yyyyMMdd, with yyyyddMM as a second try.
                If sDateOut.Length = 8 Then
                    'Try for yyyy first
                    sYear = sDateOut.Substring(0, 4)
                    If sYear >= Format(Date.Today.AddYears(-8), "yyyy") And sYear <= Format(Date.Today.AddYears(1), "yyyy") Then
                        ' if year in range take it
                        'format as dd/MM/yyyy
                        sMonth = sDateOut.Substring(4, 2)
                        sDay = sDateOut.Substring(6, 2)

                        sDateOut = sYear & sSep & sMonth & sSep & sDay
                        ' if not 
                        If IsDate(sDateOut) = False Then
                            sDateOut = sYear & sSep & sDay & sSep & sMonth
                        End If
                        If IsDate(sDateOut) = False Then
                            sDateOut = sDateIn
                        End If
                    End If
                End If
            End If

            ' Unifying separators lets IsDate accept forms written with dashes or dots.
            sDateOut = sDateOut.Replace("-", sSep)
            sDateOut = sDateOut.Replace(".", sSep)
            sDateOut = sDateOut.Replace("/", sSep)
            If IsDate(sDateOut) Then
                sDateOut = Format(CDate(sDateOut), sFormat)
                Return sDateOut
            End If

            ' Fallback when IsDate rejects the text: a four-digit numeric start followed by '/' is
            ' split into year, month and day by position.
            sYear = sDateOut.Substring(0, 4)
            If IsNumeric(sYear) And sDateOut.Substring(4, 1) = sSep Then
                sMonth = sDateOut.Substring(5, 2)
                sDay = sDateOut.Substring(8, 2)

            End If
            If IsNumeric(sYear) And IsNumeric(sMonth) And IsNumeric(sDay) Then
                ' A dd/MM/yyyy target puts the day first; any other format gets year/month/day
                ' order.
                If sFormat.ToLower.Contains("dd/mm/yyyy") Then
                    sDateOut = sDay & sSep & sMonth & sSep & sYear
                Else
                    sDateOut = sYear & sSep & sMonth & sSep & sDay
                End If
                If IsDate(sDateOut) Then
                    Return sDateOut
                End If
                Return ""
            End If
        Catch ex As Exception
            Throw New Exception("MapField.DataMapDate " & ex.Message)
        End Try

        ' Reached only when the manual fallback found no numeric year, month and day; the input is
        ' returned unchanged.
        Return sDateIn
    End Function

    '=======================================================================================================================================================================================================================
    '================================================================================================Schema Functions=======================================================================================================

    Public Function GetDataMapDefinition(sCode As String, ByRef typConnection As IConnectionVars, Optional sSQLWhereClause As String = "") As clsDataMapDefinition
        ' Loads one definition from Param: the map's select row with this Code, left-joined to its
        ' input type, output schema, output type, input schema and headings rows through the
        ' NumField1/2/3 links. Text columns are copied onto the definition and the instruction
        ' text is case-normalised. For SQL sources, the input schema text is split into the query,
        ' its WHERE line merged with sSQLWhereClause, and ORDER BY. The instruction list, field
        ' lists and parent list are then built, with the parent list last because it searches the
        ' instruction list.
        GetDataMapDefinition = New clsDataMapDefinition
        GetDataMapDefinition.DataMapCode = sCode

        Try
            Dim sSql As String = ""
            sSql = "SELECT PRM.*, TYP.Code AS FileType "
            sSql = sSql & ", SchemaOut.Code as SchemaOutCode, SchemaOut.TextField1 as SchemaOutKey, SchemaOut.TextField2 as SchemaOut, SchemaOut.TextField4 as SchemaOutFieldNames "
            sSql = sSql & ", SchemaOut.TextField3 AS SchemaOutSep "
            sSql = sSql & ", TYPOUT.Code AS DestFileType "
            sSql = sSql & ", isnull(SchemaIn.Code, '') as SchemaInCode, isnull(SchemaIn.TextField1, '') as SchemaInKey "
            sSql = sSql & ", isnull(SchemaIn.TextField2, '') as SchemaIn"
            sSql = sSql & ", isnull(SchemaIn.TextField4, '') as SchemaInFieldNames  "
            sSql = sSql & ", isnull(SchemaIn.TextField3, '') as SchemaInFieldSeparator "
            sSql = sSql & ", isnull(SchemaIn.TextField6, '') as SchemaInPreProcessing "
            sSql = sSql & ", isnull(SchInHeadings.NumField1, 0) as SchemaInHasColumnHeadings "
            sSql = sSql & " FROM PARAM PRM "
            sSql = sSql & " LEFT JOIN PARAM as TYP ON TYP.ID = PRM.NumField1"
            sSql = sSql & " LEFT JOIN PARAM as SchemaOut ON SchemaOut.ID = PRM.NumField2 "
            sSql = sSql & " LEFT JOIN PARAM as TYPOUT ON TYPOUT.ID = SchemaOut.NumField1"
            sSql = sSql & " LEFT JOIN PARAM as SchemaIn ON SchemaIn.ID = PRM.NumField3 "
            sSql = sSql & " LEFT JOIN PARAM as SchInHeadings ON SchInHeadings.ID = SchemaIn.NumField2 "

            sSql = sSql & " where PRM.Param = 'LANTAVIADataMap_Select' AND PRM.Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            With typConnection.dbcConnector
                Dim drResults As DataSet = .GetDataSet(sSql)
                If .DatasetIsEmpty(drResults) = TrueFalseErrorType.FALSE Then
                    GetDataMapDefinition.SourceFileType = drResults.Tables(0).Rows(0)("FileType")
                    GetDataMapDefinition.DataMapInstructionText = drResults.Tables(0).Rows(0)("TextField2")
                    GetDataMapDefinition.DataMapInstructionText = KeyWordCheckCase(GetDataMapDefinition.DataMapInstructionText)
                    GetDataMapDefinition.SourceFileSchemaKeyFieldNames = drResults.Tables(0).Rows(0)("TextField1")

                    ' The input schema's key field names, when present, replace those stored on
                    ' the map row.
                    If drResults.Tables(0).Rows(0)("SchemaInKey") <> "" Then
                        GetDataMapDefinition.SourceFileSchemaKeyFieldNames = drResults.Tables(0).Rows(0)("SchemaInKey")
                    End If
                    GetDataMapDefinition.SourceFileSchemaCode = drResults.Tables(0).Rows(0)("SchemaInCode")
                    GetDataMapDefinition.SourceFileSchema = drResults.Tables(0).Rows(0)("SchemaIn")
                    GetDataMapDefinition.SourceFilePreProcessing = drResults.Tables(0).Rows(0)("SchemaInPreProcessing")
                    GetDataMapDefinition.SourceFileFieldNames = drResults.Tables(0).Rows(0)("SchemaInFieldNames")
                    GetDataMapDefinition.SourceFileFieldSeparator = drResults.Tables(0).Rows(0)("SchemaInFieldSeparator")
                    GetDataMapDefinition.bFirstRowHasColumnHeadings = False
                    ' FlagField1 on the map row sets bFirstRowHasColumnHeadings, which
                    ' PopulateSourceDataset_FromTXT uses. The headings row's NumField1 sets the
                    ' separate SourceFileHasColumnHeadings.
                    If Val(drResults.Tables(0).Rows(0)("FlagField1")) = 1 Then
                        GetDataMapDefinition.bFirstRowHasColumnHeadings = True
                    End If
                    If Val(drResults.Tables(0).Rows(0)("SchemaInHasColumnHeadings")) = 1 Then
                        GetDataMapDefinition.SourceFileHasColumnHeadings = True
                    End If
                    GetDataMapDefinition.DestFileType = drResults.Tables(0).Rows(0)("DestFileType")

                    GetDataMapDefinition.DestFileSchemaCode = drResults.Tables(0).Rows(0)("SchemaOutCode")
                    GetDataMapDefinition.DestFileSchema = drResults.Tables(0).Rows(0)("SchemaOut")
                    GetDataMapDefinition.DestFileSchemaKeyFieldNames = drResults.Tables(0).Rows(0)("SchemaOutKey")

                    GetDataMapDefinition.DestFileFieldNames = drResults.Tables(0).Rows(0)("SchemaOutFieldNames")
                    GetDataMapDefinition.DestFileSeparator = drResults.Tables(0).Rows(0)("SchemaOutSep").ToString
                End If
                '====================================================================================================================================
                'SQL work:
                GetDataMapDefinition.SourceFileSQL = ""
                GetDataMapDefinition.SourceFileSQLUpdate = ""
                Dim sOrderBy = ""
                If GetDataMapDefinition.SourceFileType = "SQL" Then
                    sSql = ""
                    ' Schema lines are sorted by their start. An UPDATE line becomes
                    ' SourceFileSQLUpdate, the last one winning. A WHERE line is merged with the
                    ' caller's clause. ORDER BY and every line after it form the tail. Lines
                    ' starting with '-' are comments, and the rest form the SELECT body.
                    Dim arrLines() As String = GetDataMapDefinition.SourceFileSchema.Split(vbCrLf)
                    For Each sLine In arrLines
                        sLine = sLine.Trim
                        If sLine <> "" Then
                            If sLine.StartsWith("-") = False Then
                                If sLine.ToUpper.Trim.StartsWith("UPDATE ") Then
                                    GetDataMapDefinition.SourceFileSQLUpdate = sLine.Trim
                                ElseIf sLine.ToUpper.Trim.StartsWith("WHERE ") Then
                                    Dim sWhere = sLine.Trim
                                    ' Example: schema line WHERE Status = 0 and caller clause
                                    ' "where Site = 2" give "WHERE Status = 0 AND Site = 2".
                                    ' Without a schema WHERE line, the caller's clause is appended
                                    ' as given.
                                    If sSQLWhereClause.Trim <> "" Then
                                        ' Remove Where From Where Clause if Exists
                                        If sSQLWhereClause.ToUpper.StartsWith("WHERE ") Then
                                            sSQLWhereClause = "AND" & sSQLWhereClause.Substring(5)
                                        End If
                                        If sSQLWhereClause.ToUpper.StartsWith("AND ") = False Then
                                            sSQLWhereClause = "AND " & sSQLWhereClause.Trim
                                        End If
                                    End If

                                    sSQLWhereClause = sWhere & " " & sSQLWhereClause
                                ElseIf sLine.ToUpper.Trim.StartsWith("ORDER BY") Or sOrderBy > "" Then
                                    sOrderBy = sOrderBy & " " & sLine.Trim
                                Else
                                    sSql = sSql & sLine & vbCrLf

                                End If
                            End If
                        End If
                    Next
                    If sSQLWhereClause.Trim > "" Then
                        sSql = sSql & " " & sSQLWhereClause
                    End If
                    If sOrderBy > "" Then
                        sSql = sSql & " " & sOrderBy

                    End If
                    GetDataMapDefinition.SourceFileSQL = sSql
                End If

            End With

            ' Must run before the field and parent lists below: CreateParentFieldList_Definition
            ' looks up each key's source through this instruction list.
            GetDataMapDefinition.DataMapInstructionList = CreateDataMapInstructionList_FromMappingInstructionText(GetDataMapDefinition)
            'create a list of destination fields
            Dim FieldSegments() As String
            GetDataMapDefinition.DestFileFieldList = New List(Of clsDataMapField)
            ' Each line of DestFileFieldNames is "Field" or "Table.Field". A name with two or more
            ' dots matches neither Case and is left out of the list.
            Dim arrDestFields As String() = GetDataMapDefinition.DestFileFieldNames.Trim.Split(vbCrLf)
            For Each sDestField As String In arrDestFields
                FieldSegments = sDestField.Trim.Split(".")
                Select Case FieldSegments.Count
                    Case 1
                        GetDataMapDefinition.DestFileFieldList.Add(New clsDataMapField With {.DestinationField = FieldSegments(0)})
                    Case 2
                        GetDataMapDefinition.DestFileFieldList.Add(New clsDataMapField With {.DestinationTable = FieldSegments(0), .DestinationField = FieldSegments(1)})

                End Select
            Next
            'create a list of Source Fields
            GetDataMapDefinition.SourceFileFieldList = New List(Of clsDataMapField)
            Dim arrSourceFields As String() = GetDataMapDefinition.SourceFileFieldNames.Split(vbCrLf)
            For Each sSourceField As String In arrSourceFields
                FieldSegments = sSourceField.Trim.Split(".")
                Select Case FieldSegments.Count
                    Case 1
                        GetDataMapDefinition.SourceFileFieldList.Add(New clsDataMapField With {.SourceField = FieldSegments(0)})
                    Case 2
                        GetDataMapDefinition.SourceFileFieldList.Add(New clsDataMapField With {.SourceTable = FieldSegments(0), .SourceField = FieldSegments(1)})

                End Select
            Next
            CreateParentFieldList_Definition(GetDataMapDefinition)

            Return GetDataMapDefinition

        Catch ex As Exception
            Throw New Exception("DataMap.GetDataMapDefinition " & ex.Message)
        End Try

    End Function
    Public Function KeyWordCheckCase(sInstruction As String) As String
        Try
            For Each sKeyWord In KeyWords
                sInstruction = Replace(sInstruction, sKeyWord.ToUpper, sKeyWord, 1, -1, CompareMethod.Text)
            Next
        Catch ex As Exception
            Throw New Exception("DataMap.KeyWordCheckCase " & ex.Message)

        End Try
        Return sInstruction
    End Function
    ''' <summary>
    ''' Runs the UPDATE template once per row of the first source table. Placeholders are column
    ''' names written as [Col] or (Col); only names that exist as columns are collected and
    ''' replaced. Example: "... WHERE Id = [OrderId]" runs with [OrderId] replaced by Str2SQL of
    ''' that row's OrderId. A failed ExecSQL throws and stops the remaining rows. A blank template
    ''' returns False.
    ''' </summary>
    Public Function UpdateAsProcessedSQL(sSQLUpdate As String, dtsDataset As DataSet, typConnection As IConnectionVars) As Boolean
        Dim sColName As String = ""
        Dim sColValue As String = ""
        Dim sColFormat As String = ""
        Dim arrUpdateSEG() As String = {"]", ")"}
        Dim iPos As Integer
        Dim lstColumnNames As New ArrayList
        Dim sUpdateFormat As String = ""
        Try

            If sSQLUpdate.Trim = "" Then
                Return False
            End If
            ' add column names to list
            Dim arrSEGs() As String = sSQLUpdate.Split(arrUpdateSEG, StringSplitOptions.None)
            For Each sSEG As String In arrSEGs
                sSEG = sSEG.Trim
                ' get row column name
                iPos = sSEG.LastIndexOf("[")
                If iPos = -1 Then
                    iPos = sSEG.LastIndexOf("(")
                End If
                If iPos >= 0 Then
                    sSEG = sSEG.Substring(iPos + 1)
                    If dtsDataset.Tables(0).Columns.Contains(sSEG) Then
                        If sSEG.Trim <> "" Then
                            lstColumnNames.Add(sSEG)
                        End If
                    End If
                End If
            Next

            'Do the update for each row
            For Each dts_Row As DataRow In dtsDataset.Tables(0).Rows
                'Setup update string
                'add row column name to update (replace) column names with values
                sUpdateFormat = sSQLUpdate
                ' Both bracket forms are replaced for every collected name, so one template can
                ' use either style.
                For Each sColName In lstColumnNames
                    'get row column name
                    sColValue = typConnection.dbcConnector.Str2SQL(dts_Row(sColName))

                    For j As Integer = 0 To 1
                        sColFormat = "[" & sColName & "]"
                        If j = 1 Then
                            sColFormat = "(" & sColName & ")"
                        End If
                        sUpdateFormat = sUpdateFormat.Replace(sColFormat, sColValue)
                    Next
                Next
                If typConnection.dbcConnector.ExecSQL(sUpdateFormat) = False Then
                    Throw New Exception("cls_DataMap.UpdateAsProcessedSQL " & typConnection.dbcConnector.GetErrorException.Message)
                End If

            Next

            Return True
        Catch ex As Exception
            Throw New Exception("cls_DataMap.UpdateAsProcessedSQL " & ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Lists every column as Table.Column on its own CrLf-terminated line, in table then column
    ''' order. On an error the handler is called and the text built so far is returned.
    ''' </summary>
    Public Function GetSourceFileFieldNames(typDataMapDef As clsDataMapDefinition, dtsSourceDataset As DataSet,
                                               typConnection As IConnectionVars) As String
        Try
            GetSourceFileFieldNames = ""
            For Each dts_table As DataTable In dtsSourceDataset.Tables
                For Each dts_col As DataColumn In dts_table.Columns
                    GetSourceFileFieldNames = GetSourceFileFieldNames & dts_table.TableName & _Sep & dts_col.ColumnName & vbCrLf
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Function CreateDataMapInstructionList_FromMappingInstructionText(ByRef typDataMapDef As clsDataMapDefinition) As List(Of clsDataMapField)
        CreateDataMapInstructionList_FromMappingInstructionText = New List(Of clsDataMapField)

        Try
            Dim arrSchemaLayoutEntries() As String
            Dim typRepeatList As ArrayList = Nothing
            Dim sInstruction As String = ""
            If typDataMapDef.DataMapInstructionText Is Nothing Then
                Return CreateDataMapInstructionList_FromMappingInstructionText
            End If

            arrSchemaLayoutEntries = typDataMapDef.DataMapInstructionText.Split(vbCrLf)
            Dim sDataMapCode As String
            Dim sDestinationRowKeys As String
            Dim iPos, iEndPos, iOtherPos As Integer
            Dim iOtherStartPos As Integer
            Dim bIsReplace As Boolean = False
            Dim dtsDestination As DataSet

            If typDataMapDef.DestFileType = "EDIFACT" Then
                Dim SegmentDelimitors() As String = {"+", ":", "'"}
                dtsDestination = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, SegmentDelimitors, bIsSource:=False)

            Else
                dtsDestination = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)
            End If

            For Each sSchemaLayoutEntry As String In arrSchemaLayoutEntries
                Dim typMapField As New clsDataMapField
                bIsReplace = False
                typRepeatList = Nothing
                sSchemaLayoutEntry = sSchemaLayoutEntry.Trim
                If sSchemaLayoutEntry <> "" AndAlso sSchemaLayoutEntry.StartsWith("-") = False Then

                    'if (ot price) = @get(In.price)
                    'try and insert "@get(" into bare source field name
                    If sSchemaLayoutEntry.Contains("=") = False Then
                        ' A bare line "Head.Ref" becomes "Head.Ref = @GetData(Head.Ref)". A line
                        ' without any keyword, such as "Line.Qty = In.Qty", becomes "Line.Qty =
                        ' @GetData(In.Qty)".
                        sSchemaLayoutEntry = sSchemaLayoutEntry.Trim & " = @GetData(" & sSchemaLayoutEntry.Trim & ")"
                    End If
                    If sSchemaLayoutEntry.Contains("@") = False And sSchemaLayoutEntry.Contains("=") Then
                        iPos = sSchemaLayoutEntry.IndexOf("=")
                        If sSchemaLayoutEntry.Length > iPos + 1 Then
                            sSchemaLayoutEntry = sSchemaLayoutEntry.Substring(0, iPos + 1).Trim & " @GetData(" & sSchemaLayoutEntry.Substring(iPos + 1).Trim & ")"
                        End If
                    End If

                    typMapField.MapInstruction = sSchemaLayoutEntry
                    'split off destination fields leaving mapping instruction !
                    'check for format code
                    typMapField.Populate()

                    typMapField.MapFormatCode = CheckForFormatCode_InString(typMapField.MapInstruction)
                    iPos = sSchemaLayoutEntry.IndexOf("=")
                    If iPos > 0 Then
                        ' The destination is everything before the first '='; the expression after
                        ' it is what is parsed below.
                        typMapField.DestinationFieldName = sSchemaLayoutEntry.Substring(0, iPos).Trim
                        sSchemaLayoutEntry = sSchemaLayoutEntry.Substring(iPos + 1).Trim
                    End If
                    'pull out Destination & Field Name & Table Name
                    sDestinationRowKeys = LastSplitOf(typMapField.DestinationFieldName, _Sep).Trim
                    sDataMapCode = FirstSplitOf(typMapField.DestinationFieldName, _Sep).Trim
                    typMapField.DestinationTable = sDataMapCode
                    typMapField.DestinationField = sDestinationRowKeys
                    ' When the table part is not found, this may rewrite DestinationTable and
                    ' DestinationFieldName to the first table having that column. Its error text
                    ' stays in DestinationError.
                    FindDestinationTableAndColumn(typMapField, dtsDestination)

                    ' A further '=' inside the expression cuts away everything up to it before the
                    ' source argument is searched.
                    iPos = sSchemaLayoutEntry.IndexOf("=")
                    'Source fieldname is here or after the =
                    If iPos > 0 Then
                        sSchemaLayoutEntry = sSchemaLayoutEntry.Substring(iPos + 1).Trim
                    End If
                    ' "@Value(" is 7 characters, so +6 lands on its '('; "@REPLACE(" is 9, so +8
                    ' does the same. That parenthesis is skipped below, so @Value(@GetData(In.X))
                    ' yields In.X.
                    iOtherStartPos = sSchemaLayoutEntry.IndexOf("@Value(", StringComparison.CurrentCultureIgnoreCase)
                    If iOtherStartPos >= 0 Then
                        iOtherStartPos = iOtherStartPos + 6
                    Else
                        iOtherStartPos = sSchemaLayoutEntry.IndexOf("@REPLACE(", StringComparison.CurrentCultureIgnoreCase)
                        If iOtherStartPos >= 0 Then
                            iOtherStartPos = iOtherStartPos + 8 'used for any replacement lines
                            bIsReplace = True
                        End If
                    End If
                    If iOtherStartPos < 0 Then iOtherStartPos = 0
                    sInstruction = ""
                    iPos = sSchemaLayoutEntry.IndexOf("(")
                    If iPos = iOtherStartPos Then
                        iPos = sSchemaLayoutEntry.IndexOf("(", iOtherStartPos + 1)
                    End If
                    If iPos > 0 Then
                        iEndPos = sSchemaLayoutEntry.IndexOf(")", iPos)
                        iOtherPos = sSchemaLayoutEntry.IndexOf(",", iPos)
                        ' A comma ends the argument: "@FormatDate(In.Date, yyyyMMdd)" gives source
                        ' In.Date and leaves ", yyyyMMdd)" as the rest of the instruction.
                        If iOtherPos > 1 And iOtherPos < iEndPos Then
                            iEndPos = iOtherPos
                        End If
                        If iEndPos < 0 Then iEndPos = sSchemaLayoutEntry.Length
                        typMapField.SourceFieldName = sSchemaLayoutEntry.Substring(iPos + 1, iEndPos - (iPos + 1)).Trim
                        sInstruction = sSchemaLayoutEntry.Substring(iEndPos).Trim
                        ' Check for Count lines 
                        If sInstruction.Trim > "" And sInstruction.Contains(typMapField.SourceTable) Then

                            typRepeatList = CheckForMultipleSourceFields_InString(sInstruction, typMapField.SourceTable)
                        End If

                    End If

                    'did not assign a source line.
                    If bIsReplace = False Then
                        ' The source name is split at its last dot. "In.Head.Qty" gives table
                        ' "In.Head", then name "Head.Qty" and field "Qty"; "In.Qty" gives table
                        ' "In", name "In.Qty" and field "Qty".
                        iPos = typMapField.SourceFieldName.LastIndexOf(_Sep)
                        If iPos > 0 Then
                            typMapField.SourceTable = typMapField.SourceFieldName.Substring(0, iPos).Trim
                            typMapField.SourceFieldName = typMapField.SourceFieldName.Substring(iPos + 1).Trim
                        End If
                        sDataMapCode = LastSplitOf(typMapField.SourceTable, _Sep)
                        If sDataMapCode > "" Then
                            'Strip off table name to give just the field name
                            typMapField.SourceFieldName = sDataMapCode & _Sep & typMapField.SourceFieldName.Trim
                            typMapField.SourceField = LastSplitOf(typMapField.SourceFieldName.Trim, _Sep)
                        End If
                    Else
                        ' @REPLACE lines rebuild the name from whatever SourceTable and
                        ' SourceField already hold.
                        typMapField.SourceFieldName = typMapField.SourceTable & _Sep & typMapField.SourceField.Trim
                    End If
                    clsCommonFunctions.DebugWriteline("Map " &
                                      typMapField.SourceFieldName & " -> " & typMapField.DestinationFieldName)
                    If typMapField.DestinationFieldName <> "" Then
                        typMapField.SourceSegmentNumber = 0
                        CreateDataMapInstructionList_FromMappingInstructionText.Add(typMapField)
                        If Not typRepeatList Is Nothing Then
                            If typRepeatList.Count > 0 Then
                                iPos = 0
                                ' Each extra reference copies the destination details and gets
                                ' segment 1, 2, ... in order of appearance, or N-1 for a
                                ' GetColumnNo_N name.
                                For Each sListItem As String In typRepeatList
                                    If sListItem.Trim <> "" Then
                                        Dim typMapField2 As New clsDataMapField
                                        typMapField2.DestinationParentRow = typMapField.DestinationParentRow
                                        typMapField2.DestinationFieldName = typMapField.DestinationFieldName
                                        typMapField2.DestinationTable = typMapField.DestinationTable
                                        typMapField2.DestinationField = typMapField.DestinationField
                                        typMapField2.MapInstruction = typMapField.MapInstruction

                                        iPos = iPos + 1
                                        typMapField2.SourceSegmentNumber = iPos
                                        typMapField2.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(sListItem, iPos)
                                        typMapField2.SourceFieldName = sListItem
                                        typMapField2.SourceTable = FirstSplitOf(sListItem, _Sep)
                                        CreateDataMapInstructionList_FromMappingInstructionText.Add(typMapField2)
                                    End If
                                Next
                            End If
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateMapFieldList_FromMappingText " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Names of the form GetColumnNo_N return N-1: GetColumnNo_5 gives 4. A non-numeric suffix, or
    ''' any name not starting with the prefix (case-sensitive), returns the default.
    ''' </summary>
    Public Function CheckFor_GetColumnNo_InColumnName(sColumnName As String, iDefaultColumnNumber As Integer) As Integer
        CheckFor_GetColumnNo_InColumnName = iDefaultColumnNumber
        Try
            Dim sColNumberText As String = ""
            If sColumnName.StartsWith("GetColumnNo_") Then
                sColNumberText = sColumnName.Substring(12, sColumnName.Length - 12)
                If IsNumeric(sColNumberText) Then
                    CheckFor_GetColumnNo_InColumnName = CInt(sColNumberText)
                    'Column Number is 1 less as the schema counts from 2 due to the @linecount column
                    CheckFor_GetColumnNo_InColumnName = CheckFor_GetColumnNo_InColumnName - 1

                End If
            End If
        Catch ex As Exception
            Throw New Exception("DataMap.CheckFor_GetColumnNo_InColumnName " & ex.Message)
        End Try

    End Function

    Public Function CheckForFormatCode_InString(sInstruction As String) As String
        Dim arrFormats() As String = {"#.#", "dd/MM/yyyy", "ddMMyyyy", "ddMMyy", "dd/MM/yy", "yyyyMMdd", "yyyy/MM/dd"}
        Dim iPos As Integer = 0
        Dim arrSeps() As String = {"(", ")", ",", "+", ":", "'", "[", "]", "="}
        Try
            Dim arrSegs() As String = sInstruction.Split(arrSeps, StringSplitOptions.None)

            For Each sSeg As String In arrSegs
                sSeg = sSeg.Trim
                iPos = Array.IndexOf(arrFormats, sSeg)
                If iPos >= 0 Then
                    Return arrFormats(iPos)
                End If
            Next

        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Collects every punctuation-separated piece containing the source table name, from that name
    ''' onward. Pieces contain no ')' or ',', so each match runs to the end of its trimmed piece.
    ''' Table "In" and text ", In.Price, In.Qty)" give In.Price and In.Qty.
    ''' </summary>
    Public Function CheckForMultipleSourceFields_InString(sInstruction As String, sSourceTable As String) As ArrayList
        Dim arrLIST As New ArrayList
        Dim arrFormats() As String = {"(", ")", ",", "+", ":", "'", "[", "]", "="}
        Dim iSEGPos As Integer = 0
        Dim iPos As Integer = 0
        Dim iStartPos As Integer = 0
        Dim iEndPos As Integer = 0
        Try

            If sSourceTable.Trim = "" Then Return arrLIST

            'Search for source table etc in any segment
            Dim arrSegs() As String = sInstruction.Split(arrFormats, StringSplitOptions.None)
            iSEGPos = -1
            For Each sSeg As String In arrSegs
                iSEGPos = iSEGPos + 1
                sSeg = sSeg.Trim
                iPos = sSeg.IndexOf(sSourceTable)
                If iPos >= 0 Then
                    iEndPos = sSeg.IndexOf(")", iPos)
                    iStartPos = sInstruction.IndexOf(",", iPos)
                    If iStartPos > 1 And iStartPos < iEndPos Then
                        iEndPos = iStartPos
                    End If
                    If iEndPos < 0 Then
                        iEndPos = sSeg.Length
                    End If
                    Dim sSource = sSeg.Substring(iPos, iEndPos - iPos)
                    sSource = sSource.Trim
                    If sSource.Trim <> "" Then
                        arrLIST.Add(sSource)
                    End If
                End If
            Next
        Catch ex As Exception
            Return arrLIST
        End Try

        Return arrLIST
    End Function

    ''' <summary>
    ''' Resolves a destination name against the destination DataSet, returning "" when found or an
    ''' error text also stored in DestinationError. If the table part names a table, the column must
    ''' exist in it. Otherwise the first table holding that column is chosen and the field is
    ''' rewritten to it, so a bare "Qty" becomes "Line.Qty" when Line is the first such table.
    ''' </summary>
    Public Function FindDestinationTableAndColumn(ByRef typMapField As clsDataMapField, ByRef dtsDestinationDataset As DataSet) As String
        Try
            Dim sColumnName As String = LastSplitOf(typMapField.DestinationFieldName, _Sep)
            Dim sTableName As String = FirstSplitOf(typMapField.DestinationFieldName, _Sep)
            If dtsDestinationDataset.Tables.Contains(sTableName) Then
                If dtsDestinationDataset.Tables(sTableName).Columns.Contains(sColumnName) Then
                    Return ""
                Else
                    typMapField.DestinationError = "Field Name " & sColumnName & " not found in table " & sTableName
                    Return typMapField.DestinationError
                End If
            End If

            For Each t As DataTable In dtsDestinationDataset.Tables
                If t.Columns.Contains(sColumnName) Then
                    typMapField.DestinationTable = t.TableName
                    typMapField.DestinationFieldName = t.TableName & _Sep & sColumnName
                    Return ""
                End If
                ' A table whose name equals the last part is taken as a whole-table target, and
                ' the name becomes just the table name.
                If t.TableName = sColumnName Then ' this is actually just a name and not a column name
                    typMapField.DestinationTable = t.TableName
                    typMapField.DestinationFieldName = t.TableName
                    Return ""
                End If
            Next

            typMapField.DestinationError = "Column Name " & sColumnName & " not found in Dataset " & dtsDestinationDataset.DataSetName
            Return typMapField.DestinationError

        Catch ex As Exception
            Throw New Exception("DataMap.FindDestinationTableAndColumn " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Builds DataMapParentFieldList, the list GetOrSetDestinationFieldParentValue uses to pass key
    ''' values from parent to child rows. Each destination key field that has a mapping instruction
    ''' adds one entry, at most one per destination table, copying the instruction's source details.
    ''' Link columns found through the destination relations are then added as Parent.Parent_Id,
    ''' skipping names already present.
    ''' </summary>
    Public Function CreateParentFieldList_Definition(ByRef typDataMapDef As clsDataMapDefinition) As Boolean
        Dim typParentFieldList As New List(Of clsDataMapField)
        Dim bAddToList As Boolean = True
        Dim SchemaOut As String = typDataMapDef.DestFileSchema
        'create empty destination dataset from the destination file layout
        Dim SegmentDelimitors() As String
        Dim dsDestinationDataset As DataSet
        If typDataMapDef.DestFileType = "EDIFACT" Then
            SegmentDelimitors = {"+", ":", "'"}
            dsDestinationDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, SegmentDelimitors, Nothing, False)
        Else
            dsDestinationDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)
        End If

        'Only need to do this if the source schema has parent keys
        Dim typKeyMapInstruction As New clsDataMapField
        Dim sKeyFieldName As String = ""
        Dim sShortFieldName As String = ""
        Dim sParentTable As String
        Dim sLongKeyFieldName As String = ""
        Dim arrDestKeyFields() As String
        Try
            sParentTable = ""
            arrDestKeyFields = typDataMapDef.DestFileSchemaKeyFieldNames.Split(",")
            For Each sKeyFieldName In arrDestKeyFields
                Dim typMapField2 As New clsDataMapField
                Dim typMapField2b As New clsDataMapField

                sKeyFieldName = sKeyFieldName.Trim
                sShortFieldName = FirstSplitOf(sKeyFieldName, _Sep)
                ' A key without a dot is resolved through FindDestinationTableAndColumn: "OrderNo"
                ' becomes "Head.OrderNo" when Head is the first table with that column.
                If sShortFieldName.Trim = "" Then
                    'This Destination KeyField Is not in long form so it needs to search for a table name              
                    typKeyMapInstruction.DestinationFieldName = sKeyFieldName
                    FindDestinationTableAndColumn(typKeyMapInstruction, dsDestinationDataset)
                    sKeyFieldName = typKeyMapInstruction.DestinationFieldName
                End If
                typMapField2.DestinationFieldName = sKeyFieldName
                Try
                    ' A key already in the list is skipped, so a key repeated in the comma list
                    ' gives one entry.
                    If typParentFieldList.Count > 0 Then
                        'On first pass - check if Destination Key field already in list then early exit

                        typMapField2 = typParentFieldList.FirstOrDefault(Function(SCH2)
                                                                             Return (SCH2.DestinationFieldName = sKeyFieldName)
                                                                         End Function)
                        If typMapField2 IsNot Nothing Then
                            If typMapField2.DestinationFieldName = sKeyFieldName Then
                                Continue For
                            End If
                        End If
                    End If
                Catch ex As Exception
                    clsCommonFunctions.DebugWriteline("(2850):" & sKeyFieldName & " OK Destination Key needs to be mapped")
                End Try
                'then find out where the destination key field is mapped from
                typMapField2b = New clsDataMapField
                Try
                    ' Keys without an instruction are skipped, with a debug warning, because there
                    ' is no source to copy.
                    typMapField2b = typDataMapDef.DataMapInstructionList.FirstOrDefault(Function(SCH2) (SCH2.DestinationFieldName = sKeyFieldName))
                    If typMapField2b Is Nothing Then
                        clsCommonFunctions.DebugWriteline("***WARNING*** " & sKeyFieldName & " Destination Key Field has no Mapping Instruction (or @Count) ***This may be a problem*** SKIPPED")
                        Continue For
                    End If

                Catch ex As Exception
                    clsCommonFunctions.DebugWriteline("***WARNING*** " & sKeyFieldName & " Destination Key Field has no Mapping Instruction (or @Count) ***This may be a problem*** SKIPPED")
                    Continue For
                End Try
                'Check if destination key table is here
                If (From f As clsDataMapField In typParentFieldList
                    Where f.DestinationTable = typMapField2b.DestinationTable).Count <= 0 Then
                    If typMapField2 Is Nothing Then typMapField2 = New clsDataMapField()
                    With typMapField2
                        If .DestinationFieldName = "" Then
                            .DestinationFieldName = sKeyFieldName
                        End If
                        .DestinationTable = typMapField2b.DestinationTable
                        .SourceFieldName = typMapField2b.SourceFieldName
                        .SourceTable = typMapField2b.SourceTable
                        .MapInstruction = typMapField2b.MapInstruction
                        .Populate()
                    End With


                    typParentFieldList.Add(typMapField2)
                End If
            Next
            'Add any Dataset Relations to table 
            For Each dtsTable As DataTable In dsDestinationDataset.Tables
                For Each drr As DataRelation In dtsTable.ParentRelations
                    Dim typMapField As New clsDataMapField
                    sParentTable = drr.ParentTable.TableName
                    sKeyFieldName = sParentTable & "_Id"

                    sLongKeyFieldName = sParentTable & _Sep & sKeyFieldName
                    ' Only a table that itself holds its parent's link column produces an entry,
                    ' named Parent.Parent_Id.
                    If dtsTable.Columns.Contains(sKeyFieldName) Then
                        Try
                            typMapField = (From SCH As clsDataMapField In typParentFieldList
                                           Where SCH.DestinationFieldName = sLongKeyFieldName).FirstOrDefault
                            If typMapField IsNot Nothing Then
                                If typMapField.DestinationFieldName = sLongKeyFieldName Then
                                    Continue For
                                End If
                            End If

                        Catch ex As Exception
                            clsCommonFunctions.DebugWriteline(sLongKeyFieldName & " saved to parentId list")
                        End Try
                        If typMapField Is Nothing Then typMapField = New clsDataMapField
                        typMapField.DestinationFieldName = sLongKeyFieldName
                        typMapField.DestinationTable = sParentTable
                        typParentFieldList.Add(typMapField)
                    End If


                Next
                ' note: child relation is from child to parent (if above) else from parent to child (if below)
                'Add any Child Dataset Relations to table 
                For Each drr As DataRelation In dtsTable.ChildRelations
                    Dim typMapField As New clsDataMapField
                    sParentTable = drr.ChildTable.TableName
                    sKeyFieldName = sParentTable & "_Id"
                    If dtsTable.Columns.Contains(sKeyFieldName) Then
                        sLongKeyFieldName = sParentTable & _Sep & sKeyFieldName
                        Try
                            typMapField = (From SCH As clsDataMapField In typParentFieldList
                                           Where SCH.DestinationFieldName = sLongKeyFieldName).First
                            If typMapField.DestinationFieldName = sLongKeyFieldName Then
                                Continue For
                            End If

                        Catch ex As Exception
                            clsCommonFunctions.DebugWriteline("(2923):" & sLongKeyFieldName & " **** saved to ChildId list ****")
                        End Try
                        typMapField.DestinationFieldName = sLongKeyFieldName
                        typMapField.DestinationTable = sParentTable
                        typParentFieldList.Add(typMapField)
                    End If
                Next
            Next
            typDataMapDef.DataMapParentFieldList = typParentFieldList
            Return True
        Catch ex As Exception
            Throw New Exception("DataMap.CreateParentFieldList_Definition " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Text after the last SplitChar, trimmed, or the whole trimmed text when SplitChar is absent:
    ''' "A.B.C" gives "C" and "Qty" gives "Qty".
    ''' </summary>
    Private Function LastSplitOf(sString As String, SplitChar As String) As String
        Dim sResult As String = sString.Trim
        Try
            Dim iPos As Integer
            iPos = sResult.LastIndexOf(SplitChar)
            If iPos >= 0 Then sResult = sResult.Substring(iPos + 1)
            sResult = sResult.Trim
        Catch ex As Exception

        End Try

        Return sResult

    End Function
    ''' <summary>
    ''' Text before the first SplitChar, trimmed, or "" when it is absent: "A.B.C" gives "A" and
    ''' "Qty" gives "". Callers use "" to tell a bare name from a qualified one.
    ''' </summary>
    Private Shared Function FirstSplitOf(sString As String, SplitChar As String) As String
        Dim sResult As String = sString.Trim
        Try
            Dim iPos As Integer
            iPos = sResult.IndexOf(SplitChar)
            If iPos >= 0 Then
                sResult = sResult.Substring(0, iPos)
            Else
                sResult = ""
            End If

            sResult = sResult.Trim
        Catch ex As Exception

        End Try

        Return sResult

    End Function

    '===================================================================================================================================================================================================
    '================================================================================================Input File to DataSet Functions=======================================================================================================

    Public Function GetXMLDocument(sFileName As String, sPreProcessingReplacements As String) As XmlDocument
        ' Loads the file and applies pre-processing renames. Each line "XPath:NewName" replaces
        ' every node the XPath selects with a new element of that name, holding the same inner
        ' XML, at the same place. "Invoice/Hdr:Header" turns each Hdr under Invoice into Header;
        ' attributes of the old node are not carried over.
        Dim doc As New XmlDocument
        doc.Load(sFileName)
        If sPreProcessingReplacements <> "" Then
            Dim lstReplace As List(Of String) = sPreProcessingReplacements.Split(vbCrLf).ToList
            For Each sLine In lstReplace
                Dim lstSearchReplace As List(Of String) = sLine.Split(":").ToList
                Dim sTag As String = lstSearchReplace(0)
                Dim sReplace As String = lstSearchReplace(1)
                Dim roots As XmlNodeList = doc.SelectNodes(sTag)
                For Each root As XmlNode In roots
                    Dim newParent As XmlNode = doc.CreateElement(sReplace)
                    Dim Oldparent As XmlNode = root.ParentNode
                    newParent.InnerXml = root.InnerXml
                    Oldparent.InsertBefore(newParent, root)
                    Oldparent.RemoveChild(root)
                Next
            Next
        End If

        Return doc
    End Function
    ''' <summary>
    ''' Reads an XML file, pre-processed by GetXMLDocument, into a DataSet. When a schema is given
    ''' or taken from the definition, the DataSet is first built from it so the data is read into
    ''' the tables it defines. Errors go to the handler, and whatever DataSet exists by then is
    ''' returned.
    ''' </summary>
    Public Function XMLtoDataset(sFileAndPath As String, typConnection As IConnectionVars, typDataMapDefinition As clsDataMapDefinition, sSchema As String) As DataSet
        Dim dtsData As New DataSet("SourceDataSet")
        Dim sCallerName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Try
            'need to apply any schema for known files that have changes based on file profile!
            Dim sPreProcessingReplacements As String = ""
            If typDataMapDefinition IsNot Nothing Then
                sPreProcessingReplacements = typDataMapDefinition.SourceFilePreProcessing
                If sSchema = "" Then
                    sSchema = typDataMapDefinition.SourceFileSchema
                End If
            End If
            Using reader As XmlReader = New XmlNodeReader(GetXMLDocument(sFileAndPath, sPreProcessingReplacements))
                If sSchema <> "" Then
                    dtsData = CreateEmptyDataSet_FromSchema(sSchema)
                End If
                dtsData.ReadXml(reader)

            End Using


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sCallerName, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData
    End Function

    Public Function CSVtoDataset(sIncomingFileAndPath As String, typConnection As IConnectionVars, Optional typDataMapDef As clsDataMapDefinition = Nothing) As DataSet
        Dim dtsData As New DataSet("SourceDataSet")
        Dim sCallerName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        'it put the data into the first row.
        'The new version needs to look at the rows and columns of the text file and set a dataset similarly
        'as per the XML to have 1 level per line up to a maximum to be decided upon
        Try
            Dim bHasColumnHeadings As Boolean = False
            If typDataMapDef IsNot Nothing Then
                bHasColumnHeadings = typDataMapDef.SourceFileHasColumnHeadings
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sCallerName, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData

    End Function

    ''' <summary>
    ''' Reads the file, splits it into segments on the definition's field separator, trims them,
    ''' builds the tables from the source layout and fills them with
    ''' PopulateSourceDataset_FromEDIFACT. When bSaveDatasetXML is set, the result and its XSD are
    ''' also written to a Save subfolder beside the file; errors in that step are ignored.
    ''' </summary>
    Public Function EDIFACTtoDataset(sIncomingFileAndPath As String, typDataMapDef As clsDataMapDefinition, typConnection As IConnectionVars, Optional bSaveDatasetXML As Boolean = False) As DataSet
        Dim dtsDataset As New DataSet("SourceDataSet")
        Dim SegmentDelimitors() As String = {"+", ":", "'"}
        Dim sSeparator As String = typDataMapDef.SourceFileFieldSeparator
        Dim iPos As Integer = 0
        Dim cls_MapDataRef As New cls_DataMap

        Try
            Dim sSourceDataRows As String() = File.ReadAllText(sIncomingFileAndPath).ToString.Split(sSeparator)
            iPos = -1
            For Each sSourceDataRow As String In sSourceDataRows
                iPos = iPos + 1
                ' Array elements are replaced in place, so the trimmed segments are what both
                ' later calls receive.
                sSourceDataRows(iPos) = sSourceDataRow.Trim
            Next
            dtsDataset = cls_MapDataRef.CreateEmptyDataset_FromFileLayoutText(typDataMapDef, SegmentDelimitors, sSourceDataRows)
            dtsDataset = cls_MapDataRef.PopulateSourceDataset_FromEDIFACT(typDataMapDef, sSourceDataRows, dtsDataset)
            Try
                If bSaveDatasetXML Then

                    Dim sXMLFolderAndPath As String = ""
                    iPos = sIncomingFileAndPath.LastIndexOf("\")
                    sXMLFolderAndPath = sIncomingFileAndPath.Substring(0, iPos) & "\Save"
                    If IO.Directory.Exists(sXMLFolderAndPath) = False Then
                        IO.Directory.CreateDirectory(sXMLFolderAndPath)
                    End If
                    sXMLFolderAndPath = sXMLFolderAndPath & "\TestEDIFACT.XML"
                    If File.Exists(sXMLFolderAndPath) Then

                        ' The fixed name is deleted first, so EnsureUniqueFile usually keeps it
                        ' and only the latest run's output remains.
                        File.Delete(sXMLFolderAndPath)
                    End If
                    sXMLFolderAndPath = cls_MapDataRef.EnsureUniqueFile(sXMLFolderAndPath)
                    cls_MapDataRef.SaveDatasetAsFile(dtsDataset, sXMLFolderAndPath, "XML")
                    cls_MapDataRef.SaveDatasetXSD(dtsDataset, sXMLFolderAndPath)

                End If

            Catch ex As Exception

            End Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDataset
    End Function

    ''' <summary>
    ''' Reads lines whose first value names their table. Each line is split on the separator (the
    ''' definition's own when set), each new first value creates a table, and columns named "0",
    ''' "1", ... are added as lines need them. "H,1,A" and "D,1,5,9" give table H with columns 0-2
    ''' and table D with 0-3, each row keeping its table name in column 0.
    ''' </summary>
    Public Function HDStoDataset(sIncomingFileAndPath As String, typDataMapDef As clsDataMapDefinition, typConnection As IConnectionVars, Separator As String) As DataSet
        Dim dtsDataSet As New DataSet
        Try
            Dim cls_MapDataRef As New cls_DataMap
            Dim typFieldList As New List(Of clsDataMapField)
            dtsDataSet = CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)
            If typDataMapDef.SourceFileFieldSeparator > "" Then
                Separator = typDataMapDef.SourceFileFieldSeparator
            End If
            Dim lstFileLines As String
            lstFileLines = File.ReadAllText(sIncomingFileAndPath)
            Dim lines = File.ReadLines(sIncomingFileAndPath)
            Dim dttable As DataTable
            Dim dtr As DataRow
            For Each line In lines

                Dim values = line.Split(Separator)

                If dtsDataSet.Tables.Count = 0 Then

                    dtsDataSet.Tables.Add(New DataTable With {.TableName = values(0)})
                Else
                    If dtsDataSet.Tables.Contains(values(0)) = False Then
                        dtsDataSet.Tables.Add(New DataTable With {.TableName = values(0)})
                    End If
                End If


                dttable = dtsDataSet.Tables(values(0))
                For i = 0 To values.Count - 1

                    If Not dttable.Columns.Contains(i) Then
                        dttable.Columns.Add(New DataColumn With {.ColumnName = i})
                    End If
                    Dim column = dttable.Columns(i)

                Next


                dtr = dttable.NewRow

                For i = 0 To dttable.Columns.Count - 1
                    dtr(i) = values(i)

                Next
                dttable.Rows.Add(dtr)

            Next



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDataSet
    End Function
    ''' <summary>
    ''' Reads a delimited text file into a DataSet. Quoted values lose their quotes, and separators
    ''' inside them become DELIMITER_STRING so the split keeps them whole. When the definition has a
    ''' source schema, the DataSet and its field list (with fixed values as row identifiers) come
    ''' from that schema, and field names are saved back. PopulateSourceDataset_FromTXT then fills
    ''' it, and an optional copy goes to a Save folder.
    ''' </summary>
    Public Function TXTtoDataset(sIncomingFileAndPath As String, typDataMapDef As clsDataMapDefinition, typConnection As IConnectionVars, Optional bSaveDatasetTXT As Boolean = False) As DataSet
        Dim dtsDataSet As New DataSet("SourceDataSet")

        Try
            Dim cls_MapDataRef As New cls_DataMap
            Dim iRowNo As Integer
            Dim sSeparator As String = "|"
            Dim iPos As Integer = 0
            Dim sCarriageReturn As String = vbCrLf
            Dim sColumnName As String
            Dim iRowNumber As Integer = 0
            Dim iNumberOfColumns As Integer = 0
            Dim iMaxFieldCount As Integer = 0
            Dim iFieldCount As Integer = 0
            Dim typFieldList As New List(Of clsDataMapField)

            Dim SegmentDelimitors() As String = New String() {sSeparator}
            If typDataMapDef.SourceFileFieldSeparator > "" Then
                SegmentDelimitors(0) = typDataMapDef.SourceFileFieldSeparator
            End If


            Dim sSourceDetailRowsString = File.ReadAllText(sIncomingFileAndPath)
            ' find "string&comma value" and convert comma in string to a &delimiter; string
            Dim myregex As New Regex("""([^""\r\n]*)""")
            ' With separator "|", the line A|"x|y"|B becomes A|x&delimiter;y|B. Quotes spanning a
            ' line break do not match and are left as they are.
            sSourceDetailRowsString = myregex.Replace(sSourceDetailRowsString, Function(m As Match) m.Groups(1).Value.Replace(SegmentDelimitors(0), DELIMITER_STRING))
            'now get a line for each file line.
            Dim sSourceDetailRows() As String = sSourceDetailRowsString.ToString.Split(sCarriageReturn)

            iPos = -1
            ' count how many separators in each line then take the max and create a table
            ' for total no of columns 
            For Each sSourceDataRow As String In sSourceDetailRows
                iPos = iPos + 1
                sSourceDetailRows(iPos) = sSourceDataRow.Trim

                iNumberOfColumns = sSourceDataRow.Split({SegmentDelimitors(0)}, StringSplitOptions.None).Length - 1
                If iNumberOfColumns > iMaxFieldCount Then iMaxFieldCount = iNumberOfColumns

            Next
            'Now create datata table with maximum number of columns
            Dim dttable As New DataTable("Details")
            iPos = 0
            Do While iPos < iMaxFieldCount
                iPos = iPos + 1
                sColumnName = "Column" & Format(iPos, "#")
                dttable.Columns.Add(sColumnName, GetType(String))
                dttable.Columns(iPos - 1).AllowDBNull = True
                dttable.Columns(iPos - 1).DefaultValue = ""

            Loop
            If typDataMapDef.SourceFileSchema.Trim <> "" Then
                'Here we are forming the input file to have a schema defining the big file into little files.

                ' Walk through the layout file and make a dataset from it

                'Set the sourcefields name sto be the same as the ones we are scanning here
                '3. Create and populate a new Dataset using the dtsSource created from the import file
                dtsDataSet = cls_MapDataRef.CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)
                typFieldList = cls_MapDataRef.CreateFieldList_FromDataset(dtsDataSet, typDataMapDef.SourceFileSchema, True)
                typDataMapDef.SourceFileFieldList = typFieldList
                ' Names are cleared so SaveSourceFileFieldNames, which only fills blank names,
                ' regenerates them from the schema's tables.
                typDataMapDef.SourceFileFieldNames = ""
                'Populate the Source FieldName in Param for any unused Data Import
                SaveSourceFileFieldNames(typDataMapDef, dtsDataSet, typConnection)
            End If

            dtsDataSet = cls_MapDataRef.PopulateSourceDataset_FromTXT(typDataMapDef, sSourceDetailRows, dtsDataSet, SegmentDelimitors)
            Try
                If bSaveDatasetTXT Then

                    Dim sXMLFolderAndPath As String = ""
                    iPos = sIncomingFileAndPath.LastIndexOf("\")
                    sXMLFolderAndPath = sIncomingFileAndPath.Substring(0, iPos) & "\Save"
                    If IO.Directory.Exists(sXMLFolderAndPath) = False Then
                        IO.Directory.CreateDirectory(sXMLFolderAndPath)
                    End If
                    sXMLFolderAndPath = sXMLFolderAndPath & "\TestTEXT.XML"
                    If File.Exists(sXMLFolderAndPath) Then

                        File.Delete(sXMLFolderAndPath)
                    End If
                    sXMLFolderAndPath = cls_MapDataRef.EnsureUniqueFile(sXMLFolderAndPath)
                    cls_MapDataRef.SaveDatasetAsFile(dtsDataSet, sXMLFolderAndPath, "XML")
                    cls_MapDataRef.SaveDatasetXSD(dtsDataSet, sXMLFolderAndPath)

                End If

            Catch ex As Exception

            End Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDataSet
    End Function

    ''' <summary>
    ''' Sorts the lines the same way as the SQL branch of GetDataMapDefinition, but without a caller
    ''' clause. UPDATE lines are dropped, and ORDER BY and later lines go last. A second WHERE line
    ''' merges with the first: WHERE A then WHERE B give "WHERE B AND A".
    ''' </summary>
    Public Function SQLToDataset(typConnection As IConnectionVars, SQL As String) As DataSet
        Dim dtsData As New DataSet
        Try
            Dim sSQL As String = ""
            Dim sWhereClause As String = ""
            Dim sOrderBy As String = ""

            Dim arrLines() As String = SQL.Split(vbCrLf)
            For Each sLine As String In arrLines
                sLine = sLine.Trim
                If sLine <> "" Then
                    If sLine.StartsWith("-") = False Then
                        If sLine.ToUpper.Trim.StartsWith("UPDATE ") Then
                            'leave out
                        ElseIf sLine.ToUpper.Trim.StartsWith("WHERE ") Then
                            Dim sWhere = sLine.Trim
                            If sWhereClause.Trim <> "" Then
                                ' Remove Where From Where Clause if Exists
                                If sWhereClause.ToUpper.StartsWith("WHERE ") Then
                                    sWhereClause = "AND" & sWhereClause.Substring(5)
                                End If
                                If sWhereClause.ToUpper.StartsWith("AND ") = False Then
                                    sWhereClause = "AND " & sWhereClause.Trim
                                End If
                            End If

                            sWhereClause = sWhere & " " & sWhereClause
                        ElseIf sLine.ToUpper.Trim.StartsWith("ORDER BY") Or sOrderBy > "" Then
                            sOrderBy = sOrderBy & " " & sLine.Trim
                        Else
                            sSQL = sSQL & sLine & vbCrLf

                        End If
                    End If
                End If
            Next
            If sWhereClause.Trim > "" Then
                sSQL = sSQL & " " & sWhereClause
            End If
            If sOrderBy > "" Then
                sSQL = sSQL & " " & sOrderBy

            End If

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData

    End Function
    ''' <summary>
    ''' Runs the query GetDataMapDefinition already assembled; errors go to the handler and leave an
    ''' empty DataSet.
    ''' </summary>
    Private Function SQLToDataset(typDataMapDef As clsDataMapDefinition, typConnection As IConnectionVars) As DataSet
        Dim dtsData As New DataSet
        Try
            dtsData = typConnection.dbcConnector.GetDataSet(typDataMapDef.SourceFileSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsData

    End Function
    ''' <summary>
    ''' Converts one file by type (the argument, else the definition's source type, else the
    ''' extension). It either saves the data as XML plus XSD in the done folder or, with
    ''' bGetSchemaOnly, returns the schema through sSchema. Field names are written back when the
    ''' definition has a source schema code, and a result goes to the OK or error list. bFileInOK,
    ''' sLogMessage and sJobDescription are ByVal, so the caller never sees their changes.
    ''' </summary>
    Public Function FileToDatasetAndXSD(typConnection As IConnectionVars, fliFile As FileInfo, typDataMapDef As clsDataMapDefinition, bFileInOK As Boolean, sLogMessage As String,
                             sJobDescription As String, sIncomingFolder As String, sDoneFolder As String, lstAddedOK As List(Of clsResult), lstError As List(Of clsResult), bGetSchemaOnly As Boolean, ByRef sSchema As String, sFileType As String) As DataSet
        Dim dtsDS As New DataSet
        Dim DataMapRef As New cls_DataMap
        Try
            Dim sFields(1) As String
            Dim XMLFolderAndFile As String = ""
            Dim XSDFolderAndFile As String = ""

            Dim sFileName As String = ""
            Try
                If sFileType = "" Then
                    If Not IsNothing(typDataMapDef) Then
                        sFileType = typDataMapDef.SourceFileType.ToUpper
                    End If
                End If
            Catch ex As Exception
            End Try

            If sFileType.Trim = "" Then
                sFileType = fliFile.Extension.ToUpper
                If sFileType.StartsWith(".") Then
                    sFileType = sFileType.Substring(1)
                End If
                If sFileType.Trim = "" Then
                    Return dtsDS
                End If
            End If
            sFileName = fliFile.Name
            bFileInOK = True
            sLogMessage = ""
            sJobDescription = "Filename:" & sFileName
            XMLFolderAndFile = sIncomingFolder & fliFile.Name

            Select Case sFileType.ToUpper
                Case "XML"
                    ' XML files read here get no definition, so no pre-processing renames apply;
                    ' only the sSchema argument shapes the DataSet.
                    dtsDS = XMLtoDataset(XMLFolderAndFile, typConnection, Nothing, sSchema)

                Case "CSV"
                    'before doing csv call we need to create an extended dataset to hold the dynamically calculated fields and column names
                    dtsDS = CSVtoDataset(XMLFolderAndFile, typConnection)

                Case "EDIFACT"
                    dtsDS = EDIFACTtoDataset(XMLFolderAndFile, typDataMapDef, typConnection)

                Case "TXT"
                    dtsDS = TXTtoDataset(XMLFolderAndFile, typDataMapDef, typConnection)


                Case Else
            End Select
            Dim sSaveXMLAndFilename As String = ""
            If bGetSchemaOnly = False Then
                If IO.Directory.Exists(sDoneFolder) = False Then
                    IO.Directory.CreateDirectory(sDoneFolder)
                End If

                Dim sFileOnly As String = ""
                sSaveXMLAndFilename = sDoneFolder & sFileOnly
                sFileOnly = sFileName
                ' A file name without a dot makes Substring throw, which ends in the error handler
                ' before anything is saved.
                Dim iPos As Integer = sFileName.LastIndexOf(".")

                sFileOnly = sFileName.Substring(0, iPos) & ".XML"
                sSaveXMLAndFilename = sDoneFolder & sFileOnly
                sSaveXMLAndFilename = DataMapRef.EnsureUniqueFile(sSaveXMLAndFilename)
                DataMapRef.SaveDatasetAsFile(dtsDS, sSaveXMLAndFilename, "XML")

                sFileOnly = sDoneFolder & sFileOnly
                sFileOnly = sFileName
                iPos = sFileName.LastIndexOf(".")
                sFileOnly = sFileName.Substring(0, iPos) & ".XSD"
                sSaveXMLAndFilename = sDoneFolder & sFileOnly
                sSaveXMLAndFilename = DataMapRef.EnsureUniqueFile(sSaveXMLAndFilename)
            End If
            If bGetSchemaOnly = False Then

                ' Save Dataset as a XSD Schema File
                SaveDatasetXSD(dtsDS, sSaveXMLAndFilename)
            Else
                sSchema = ReadDatasetXSD(dtsDS)
            End If
            If Not typDataMapDef Is Nothing Then
                ' Cleared so SaveSourceFileFieldNames skips its destination-name update and only
                ' source names are written.
                typDataMapDef.DestFileSchemaCode = ""
                If typDataMapDef.SourceFileSchemaCode <> "" Then
                    SaveSourceFileFieldNames(typDataMapDef, dtsDS, typConnection)
                End If
            End If

            If bFileInOK Then
                sLogMessage = "OK file converted to DataSet."
                lstAddedOK.Add(New clsResult(sJobDescription, True, sLogMessage))
            Else
                If sLogMessage <= " " Then
                    sLogMessage = "Invalid file to convert to dataset."
                End If
                lstError.Add(New clsResult(sJobDescription, False, sLogMessage))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDS
    End Function
    ''' <summary>
    ''' Runs one file through the pipeline. It moves the file from incoming to processing
    ''' (validation reads it in place), reads it by source type, and maps a non-empty result through
    ''' MapFromDatasetToDataset. Missing field names are saved along the way. Empty or failed reads
    ''' send the file to the error folder, and afterwards it goes to the save or error folder.
    ''' Returns the mapped destination, or dsSource when the move into processing or the final move
    ''' fails.
    ''' </summary>
    Public Function SourceFileToMappedDataset(typConnection As IConnectionVars, fliFile As FileInfo, ByRef bFileInOK As Boolean,
                                              sLogMessage As String,
                                 sJobDescription As String, sProcessingFolder As String, sIncomingFolder As String, sErrorFolder As String,
                                 lstError As List(Of clsResult),
                                 typDataMapDef As clsDataMapDefinition,
                                 dsDestination As DataSet, sSaveFolder As String, ByRef dsSource As DataSet, bValidateOnly As Boolean) As DataSet
        Try
            Dim sFields(1) As String
            Dim XMLFolderAndFile As String = ""
            Dim XSDFolderAndFile As String = ""

            Dim sFileName As String = ""
            sFileName = fliFile.Name
            bFileInOK = True
            sLogMessage = ""
            sJobDescription = "Filename:" & sFileName
            XMLFolderAndFile = sProcessingFolder & fliFile.Name
            Dim bIsOK As Boolean
            If bValidateOnly = False Then
                ' Passing True as bIgnoreError keeps this first move out of the error handler; the
                ' failure is reported in lstError instead.
                bIsOK = MoveFile(typConnection, sIncomingFolder, sProcessingFolder, sFileName, sFileName, True)
                If bIsOK = False Then
                    MoveFile(typConnection, sIncomingFolder, sErrorFolder, sFileName, sFileName)
                    bFileInOK = False
                    lstError.Add(New clsResult(sJobDescription, False, "Cannot move file to ProcessingFolder: " & sProcessingFolder))
                    Return dsSource
                End If
            Else
                XMLFolderAndFile = sIncomingFolder & fliFile.Name
            End If

            Select Case typDataMapDef.SourceFileType.ToUpper

                Case "XML"
                    dsSource = XMLtoDataset(XMLFolderAndFile, typConnection, typDataMapDef, "")

                Case "CSV"
                    'before doing csv call we need to create an extended dataset to hold the dynamically calculated fields and column names
                    dsSource = CSVtoDataset(XMLFolderAndFile, typConnection, typDataMapDef)

                Case "EDIFACT"
                    dsSource = EDIFACTtoDataset(XMLFolderAndFile, typDataMapDef, typConnection)

                Case "TXT"
                    dsSource = TXTtoDataset(XMLFolderAndFile, typDataMapDef, typConnection)

                Case "HDS"
                    dsSource = HDStoDataset(XMLFolderAndFile, typDataMapDef, typConnection, ",")

                Case "SQL"
                    dsSource = SQLToDataset(typDataMapDef, typConnection)
                Case Else
            End Select
            ' DatasetIsEmpty is tri-state: FALSE means rows were read, ERRORVALUE a read failure
            ' and TRUE an empty file.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsSource)
                Case TrueFalseErrorType.FALSE 'Success
                    Dim sdebugtext = "Mapping from " & fliFile.FullName & " into dataset Table Rows:"
                    For Each tbl As DataTable In dsSource.Tables
                        sdebugtext = sdebugtext & tbl.TableName & " " & tbl.Rows.Count & ", "
                    Next
                    clsCommonFunctions.DebugWriteline(sdebugtext)
                    ' This is where we add/Update the keys to the Schema for Data Imports
                    ' at the moment it only occurs with empty fields
                    If typDataMapDef.SourceFileFieldNames.Trim = "" Or typDataMapDef.DestFileFieldNames.Trim = "" Then
                        SaveSourceFileFieldNames(typDataMapDef, dsSource, typConnection)
                    End If
                    If typDataMapDef.DataMapInstructionText > "" And bFileInOK = True Then
                        Try
                            ' Mapping errors become error entries and clear bFileInOK instead of
                            ' propagating, so the file still gets its final move.
                            dsDestination = MapFromDatasetToDataset(typDataMapDef, dsSource, typConnection)
                        Catch ex As Exception
                            lstError.Add(New clsResult(sJobDescription, False, ex.Message))
                            bFileInOK = False
                        End Try
                    End If


                Case TrueFalseErrorType.ERRORVALUE
                    bFileInOK = False
                    MoveFile(typConnection, sProcessingFolder, sErrorFolder, sFileName, sFileName)
                    lstError.Add(New clsResult(sJobDescription, False, "Error processing Source File:- " & sFileName))
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TRUE 'empty File
                    bFileInOK = False
                    MoveFile(typConnection, sProcessingFolder, sErrorFolder, sFileName, sFileName)
                    lstError.Add(New clsResult(sJobDescription, False, "Empty Source File:- " & sFileName))
            End Select
            If bValidateOnly = False Then
                ' And does not short-circuit: the move always runs, but its failure counts only
                ' when the file was otherwise OK.
                If MoveFileAfterProcessing(typConnection, bFileInOK, sFileName, sProcessingFolder, sSaveFolder, sErrorFolder, sLogMessage) = False And bFileInOK = True Then
                    MoveFile(typConnection, sIncomingFolder, sErrorFolder, sFileName, sFileName)
                    sLogMessage = "Cannot move file to SaveFolder: " & sSaveFolder
                    bFileInOK = False
                    lstError.Add(New clsResult(sJobDescription, False, sLogMessage))
                    Return dsSource
                End If
            End If


            If bFileInOK Then
                sLogMessage = "OK file converted to DataSet."
            Else
                If sLogMessage <= " " Then
                    sLogMessage = "Invalid file to convert to dataset."
                End If
                lstError.Add(New clsResult(sJobDescription, False, sLogMessage))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dsDestination
    End Function

    Public Function SourceDatasetToMappedDataset(typConnection As IConnectionVars, dtsSourceDataset As DataSet,
                                                 bFileInOK As Boolean, lstAddedOK As List(Of clsResult),
                                                 lstError As List(Of clsResult), sLogMessage As String, sJobDescription As String,
                                                 typDataMapDef As clsDataMapDefinition) As DataSet
        ' Maps an already loaded DataSet. Only the two result lists reach the caller, because the
        ' flag and message arguments are ByVal. A mapping exception becomes an error entry, and an
        ' empty DataSet is returned.
        Dim dtsMappedDataset As New DataSet
        Try
            sLogMessage = ""
            sJobDescription = ""
            dtsMappedDataset = MapFromDatasetToDataset(typDataMapDef, dtsSourceDataset, typConnection)

            If bFileInOK Then
                sLogMessage = "OK file converted to DataSet."
                lstAddedOK.Add(New clsResult(sJobDescription, True, sLogMessage))
            Else
                If sLogMessage <= " " Then
                    sLogMessage = "Invalid attempt to map dataset."
                End If
                lstError.Add(New clsResult(sJobDescription, False, sLogMessage))
            End If
        Catch ex As Exception
            lstError.Add(New clsResult(sJobDescription, False, ex.Message))
            bFileInOK = False
        End Try
        Return dtsMappedDataset
    End Function
    '=================================================================================================================================================================================================================
    '================================================================================================DataSet to Output Functions=======================================================================================================
    Public Function SaveDatasetAsFile(typConnection As IConnectionVars, typDataMapDef As clsDataMapDefinition, dsDestination As DataSet,
                                      dsSource As DataSet, ByRef sFileAndPath As String, sFileFormat As String, Optional sCommaSep As String = ",") As Boolean
        ' EDIFACT output goes through GetEDIFactDataset and WriteDatasetAsEDIFACT, with the
        ' apostrophe as record end; other formats go to the simpler overload. sFileAndPath is
        ' ByRef and is replaced by a unique name here, and the overload applies EnsureUniqueFile
        ' again.
        Dim bResult As Boolean = True
        Try
            Dim arrFolder() As String
            Dim sFileName As String = ""
            Dim sFolder As String = ""
            Dim sReroutedFilename As String = ""
            sFileAndPath = EnsureUniqueFile(sFileAndPath)
            If sFileFormat = "EDIFACT" Then
                Dim dtsOutput As DataSet = GetEDIFactDataset(typConnection, typDataMapDef, dsDestination, dsSource)
                If dtsOutput Is Nothing Then Return False
                Return WriteDatasetAsEDIFACT(dtsOutput, sFileAndPath, "'")
            Else
                Return SaveDatasetAsFile(dsDestination, sFileAndPath, sFileFormat, sCommaSep)
            End If
        Catch ex As Exception
            Throw New Exception("SaveDatasetAsFile " & ex.Message)

        End Try

        Return bResult

    End Function

    Public Function SaveDatasetAsFile(dsDestination As DataSet, ByRef sFileAndPath As String, sFileFormat As String, Optional sCommaSep As String = ",") As Boolean
        Dim bResult As Boolean = True
        Try
            Dim arrFolder() As String
            Dim sFileName As String = ""
            Dim sFolder As String = ""
            Dim sReroutedFilename As String = ""
            ' Formats: XML uses WriteXml, XSD uses SaveDatasetXSD, and CSV or TXT use
            ' WriteDatasetAsCSV. Any other format writes nothing and returns True.
            sFileAndPath = EnsureUniqueFile(sFileAndPath)
            If sFileFormat = "XML" Then
                dsDestination.WriteXml(sFileAndPath)
                Return True
            ElseIf sFileFormat = "XSD" Then
                bResult = SaveDatasetXSD(dsDestination, sFileAndPath)
                Return bResult
            ElseIf sFileFormat = "CSV" Then
                Return WriteDatasetAsCSV(dsDestination, sFileAndPath, sCommaSep)
            ElseIf sFileFormat = "TXT" Then
                Return WriteDatasetAsCSV(dsDestination, sFileAndPath, sCommaSep)
            End If
        Catch ex As Exception
            Throw New Exception("SaveDatasetAsFile " & ex.Message)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Writes the schema beside the given path with the extension changed, so D:\Out\A.XML gives
    ''' D:\Out\A.XSD. An existing file of that name is deleted first. A path with no backslash or no
    ''' dot makes Substring fail, and the method returns False.
    ''' </summary>
    Public Function SaveDatasetXSD(dtsDataSet As DataSet, ByVal sFileAndPath As String) As Boolean
        Dim bResult As Boolean = True
        Dim iPos As Integer

        Try
            Dim FileName As String = ""
            Dim Folder As String = ""
            iPos = sFileAndPath.LastIndexOf("\")
            FileName = sFileAndPath.Substring(iPos + 1)
            Folder = sFileAndPath.Substring(0, iPos)

            iPos = FileName.LastIndexOf(".")
            FileName = FileName.Substring(0, iPos) & ".XSD"
            If Directory.Exists(Folder) = False Then
                Directory.CreateDirectory(Folder)
            End If

            sFileAndPath = Folder & "\" & FileName
            If File.Exists(sFileAndPath) Then
                File.Delete(sFileAndPath)
            End If
            sFileAndPath = EnsureUniqueFile(sFileAndPath)
            Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(sFileAndPath)
            dtsDataSet.WriteXmlSchema(writer)
            writer.Close()

            Return True
        Catch ex As Exception
            bResult = False

        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Writes the schema to a memory stream and reads it back. Position must return to 0 first, or
    ''' the reader would start at the end and find nothing. On error the result is Nothing.
    ''' </summary>
    Public Function ReadDatasetXSD(dtsDataSet As DataSet) As String
        Dim schemaString As String
        Dim schemaStream As New MemoryStream()
        Try
            dtsDataSet.WriteXmlSchema(schemaStream)
            schemaStream.Position = 0

            schemaString = New StreamReader(schemaStream).ReadToEnd


        Catch ex As Exception

        End Try
        Return schemaString

    End Function

    ''' <summary>
    ''' Appends 1, 2, ... before the extension until the name is unused. With Orders.XML and
    ''' Orders1.XML present, Orders.XML becomes Orders2.XML; an unused name is returned unchanged. A
    ''' path without '.' makes Substring throw, and the error is rethrown with this method's prefix.
    ''' </summary>
    Public Function EnsureUniqueFile(sFileAndPath As String) As String
        Dim iPos As Integer = 0
        Dim sExtension As String = ""
        Dim sFileAndPathNoExtension As String = ""
        Dim iVersion As Integer = 0
        Try
            iPos = sFileAndPath.LastIndexOf(".")
            sExtension = sFileAndPath.Substring(iPos)
            sFileAndPathNoExtension = sFileAndPath.Substring(0, iPos)
            iVersion = 0
            Do While File.Exists(sFileAndPath)
                iVersion = iVersion + 1
                sFileAndPath = sFileAndPathNoExtension & iVersion & sExtension
            Loop
        Catch ex As Exception
            Throw New Exception("EnsureUniqueFile " & ex.Message)

        End Try

        Return sFileAndPath

    End Function
    ''' <summary>
    ''' Writes one unquoted header line per table, skipping _Id link columns. Then each first-table
    ''' row becomes a quoted value line, followed by quoted lines for its children through the first
    ''' child relation. Head(Ref) and Line(Qty) with one head and two lines give: Ref, Qty, "R1",
    ''' "5", "7", each on its own line. The table-count check runs after the file is written.
    ''' </summary>
    Public Function WriteDatasetAsCSV(dtsDataset As DataSet, sFileAndPAth As String, Optional sCommaSep As String = ",") As Boolean
        Try
            Dim writer As New StreamWriter(sFileAndPAth)
            Dim sQuotes As String = Chr(34)
            Dim bFirst As Boolean
            If sCommaSep.Trim = "" Then sCommaSep = ","
            For Each dtsTableHdr As DataTable In dtsDataset.Tables
                bFirst = True

                For Each dtsColumnHdr As DataColumn In dtsTableHdr.Columns
                    If dtsColumnHdr.ColumnName.EndsWith("_Id") = False Then
                        If bFirst = False Then
                            writer.Write(sCommaSep)
                        End If
                        writer.Write(dtsColumnHdr.ColumnName)
                        bFirst = False

                    End If
                Next
                writer.WriteLine()
            Next ' header record


            For Each dtsRow As DataRow In dtsDataset.Tables(0).Rows
                bFirst = True
                For Each dtsColumn As DataColumn In dtsDataset.Tables(0).Columns
                    If dtsColumn.ColumnName.EndsWith("_Id") = False Then
                        If bFirst = False Then

                            writer.Write(sCommaSep)
                        End If
                        writer.Write(sQuotes)
                        writer.Write(dtsRow.Item(dtsColumn.ColumnName).ToString)
                        writer.Write(sQuotes)
                        bFirst = False
                    End If
                Next
                writer.WriteLine()
                If dtsDataset.Tables(0).ChildRelations.Count > 0 Then
                    Dim ChildRows() As DataRow = dtsRow.GetChildRows(dtsDataset.Tables(0).ChildRelations(0))
                    For Each ChildRow As DataRow In ChildRows
                        bFirst = True
                        For Each dtsChildColumn As DataColumn In ChildRow.Table.Columns
                            If dtsChildColumn.ColumnName.EndsWith("_Id") = False Then
                                If bFirst = False Then
                                    writer.Write(sCommaSep)
                                End If
                                writer.Write(sQuotes)
                                writer.Write(ChildRow.Item(dtsChildColumn.ColumnName).ToString)
                                writer.Write(sQuotes)
                                bFirst = False
                            End If
                        Next
                        writer.WriteLine()
                    Next

                End If
            Next
            writer.Close()


            If dtsDataset.Tables.Count > 2 Then Throw New Exception("WriteDatasetAsCSV currently only supports 2 table datasets, not " & dtsDataset.Tables.Count)
            Return True
        Catch ex As Exception
            Throw New Exception("WriteDatasetAsCSV " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes the first column of the first table's rows as lines, adding sEndOfRecord where
    ''' missing. A row containing #EndOfFile closes the current file, deleting it if nothing was
    ''' written. The next content row opens a unique variant of the initial name, so two messages go
    ''' to Out.EDI and Out1.EDI. Returns False when the DataSet has more than one table, after
    ''' writing.
    ''' </summary>
    Public Function WriteDatasetAsEDIFACT(dtsDataset As DataSet, sFileAndPAthInitial As String, Optional sEndOfRecord As String = "'") As Boolean
        Dim writer As StreamWriter = Nothing
        Try


            writer = New StreamWriter(sFileAndPAthInitial)
            Dim sBuild As String = ""
            Dim sField1 As String = ""
            Dim sTrailer = "#EndOfFile"
            Dim iRowsWritten = 0
            Dim bCreateNewFile As Boolean = True
            Dim bFirst As Boolean = True
            Dim sFileAndPath As String = sFileAndPAthInitial
            bFirst = True
            For Each dtsRow As DataRow In dtsDataset.Tables(0).Rows
                If dtsRow(0).ToString = "" Then
                    Continue For
                End If
                sBuild = ""
                ' Below is the beginning of endoffile row
                sField1 = dtsRow(0).ToString.Trim
                If sField1 = "" Then
                    Continue For
                End If
                If dtsRow(0).contains(sTrailer) Then
                    'Skip back to the first line
                    writer.Close()
                    If File.Exists(sFileAndPath) And iRowsWritten = 0 Then
                        File.Delete(sFileAndPath)
                    End If
                    iRowsWritten = 0
                Else

                    ' Beginning of the file

                    If iRowsWritten = 0 And bFirst = False Then
                        sFileAndPath = EnsureUniqueFile(sFileAndPAthInitial)
                        writer = New StreamWriter(sFileAndPath)
                    End If
                    If sEndOfRecord > "" And sField1.Trim.EndsWith(sEndOfRecord) = False Then
                        sField1 = sField1 & sEndOfRecord
                    End If

                    iRowsWritten = iRowsWritten + 1

                    writer.Write(sField1)
                    writer.WriteLine()

                    bFirst = False

                End If
            Next
            If iRowsWritten > 0 Then
                writer.Close()
            End If
            If dtsDataset.Tables.Count > 1 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("WriteDatasetAsEDIFACT " & ex.Message)
        Finally
            ' Closing a StreamWriter that is already closed has no effect, so this is harmless
            ' after the closes in the loop.
            If writer IsNot Nothing Then writer.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes field-name lists to Param.TextField4 for the map row, the input schema row and the
    ''' output schema row. Each UPDATE requires TextField4 to equal '', so stored lists stay. XML
    ''' sources first take the DataSet's schema as the source schema, and blank source names are
    ''' generated from the DataSet. Destination names are always rebuilt from the destination
    ''' layout, qualified with the table name only when there are several tables.
    ''' </summary>
    Public Function SaveSourceFileFieldNames(typDataMapDef As clsDataMapDefinition, dtsSourceDataset As DataSet,
                                               typConnection As IConnectionVars) As Boolean
        Dim Sql As String = ""
        Dim bResult As Boolean
        Try

            ' only set the filefield names if it is empty.
            If typDataMapDef.SourceFileType.ToUpper = "XML" Then
                typDataMapDef.SourceFileSchema = dtsSourceDataset.GetXmlSchema
            End If

            If typDataMapDef.SourceFileFieldNames.Trim = "" Then
                typDataMapDef.SourceFileFieldNames = ""
                typDataMapDef.SourceFileFieldNames = GetSourceFileFieldNames(typDataMapDef, dtsSourceDataset, typConnection)
            End If
            If typDataMapDef.DataMapCode.Trim > "" Then
                Sql = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileFieldNames)
                Sql = Sql & " WHERE Param.Param = 'LANTAVIADataMap_Select' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DataMapCode)
                'Only add one if it is empty
                Sql = Sql & " AND cast(TextField4 as nvarchar(max)) = '' "
                bResult = typConnection.dbcConnector.ExecSQL(Sql)

            End If
            If typDataMapDef.SourceFileFieldNames.Trim > "" And typDataMapDef.SourceFileSchemaCode.Trim > "" Then
                Sql = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileFieldNames)
                Sql = Sql & " WHERE Param.Param = 'LANTAVIADataMap_Schema' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileSchemaCode)
                'Only add one if it is empty
                Sql = Sql & " AND cast(TextField4 as nvarchar(max)) = '' "
                bResult = typConnection.dbcConnector.ExecSQL(Sql)
            End If
            If typDataMapDef.DestFileSchemaCode.Trim > "" Then
                Dim SegmentDelimitors() As String
                Dim dtsOutputDataset As DataSet
                If typDataMapDef.DestFileType = "EDIFACT" Then
                    SegmentDelimitors = {"+", ":", "'"}
                    dtsOutputDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, SegmentDelimitors, Nothing, False)
                Else
                    dtsOutputDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)
                End If
                typDataMapDef.DestFileFieldNames = ""
                For Each dtsTable2 As DataTable In dtsOutputDataset.Tables
                    For Each dtsCol2 As DataColumn In dtsTable2.Columns
                        If dtsOutputDataset.Tables.Count > 1 Then
                            typDataMapDef.DestFileFieldNames = typDataMapDef.DestFileFieldNames & dtsTable2.TableName & _Sep & dtsCol2.ColumnName & vbCrLf
                        Else
                            typDataMapDef.DestFileFieldNames = typDataMapDef.DestFileFieldNames & dtsCol2.ColumnName & vbCrLf
                        End If
                    Next
                Next
                Sql = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DestFileFieldNames)
                Sql = Sql & " WHERE Param.Param = 'LANTAVIADataMap_Schema' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DestFileSchemaCode)
                'Only add one if it is empty
                Sql = Sql & " AND cast(TextField4 as nvarchar(max)) = '' "
                bResult = typConnection.dbcConnector.ExecSQL(Sql)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Only the single-table case changes anything. The source table takes the schema table's name,
    ''' and columns missing from the schema whose names contain "Col_" take the name and caption of
    ''' the schema column at the same position. A position beyond the schema's columns is skipped by
    ''' the inner Catch.
    ''' </summary>
    Public Sub ApplySchemaTableNamesToDataset(typConnection As IConnectionVars, typDataMapDef As clsDataMapDefinition, ByRef SourceDataset As DataSet)
        Dim dtsSchemaDataset As DataSet
        Try

            dtsSchemaDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)
            If dtsSchemaDataset.Tables.Count = 1 And SourceDataset.Tables.Count = 1 Then
                SourceDataset.Tables(0).TableName = dtsSchemaDataset.Tables(0).TableName

                For iPos As Integer = 0 To SourceDataset.Tables(0).Columns.Count - 1
                    Try
                        If dtsSchemaDataset.Tables(0).Columns.Contains(SourceDataset.Tables(0).Columns(iPos).ColumnName) Then
                            'All is well with this column name so leave it alone
                        ElseIf SourceDataset.Tables(0).Columns(iPos).ColumnName.Contains("Col_") Then
                            SourceDataset.Tables(0).Columns(iPos).ColumnName = dtsSchemaDataset.Tables(0).Columns(iPos).ColumnName
                            SourceDataset.Tables(0).Columns(iPos).Caption = dtsSchemaDataset.Tables(0).Columns(iPos).Caption
                        End If

                    Catch ex As Exception

                    End Try
                Next
            Else
                For Each dtsTable As DataTable In SourceDataset.Tables
                    For Each dtsSchemaTable As DataTable In dtsSchemaDataset.Tables
                    Next
                Next


            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Moves sSourcePath &amp; sOldFilename to sTargetPath &amp; sNewFileName, concatenated
    ''' directly, so folder paths must end with a separator. The target folder is created and any
    ''' existing target file deleted. The same folder and name counts as success without moving.
    ''' Failures return False and are reported unless bIgnoreError.
    ''' </summary>
    Private Function MoveFile(typConnection As IConnectionVars, sSourcePath As String, sTargetPath As String, sOldFilename As String, sNewFileName As String, Optional bIgnoreError As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            If Directory.Exists(sTargetPath) = False Then
                Directory.CreateDirectory(sTargetPath)
            End If
            If sSourcePath = sTargetPath Then
                If sOldFilename = sNewFileName Then
                    Return True
                End If
            End If

            If File.Exists(sTargetPath & sNewFileName) Then
                File.Delete(sTargetPath & sNewFileName)
            End If
            File.Move(sSourcePath & sOldFilename, sTargetPath & sNewFileName)
            bResult = True
        Catch ex As Exception
            If bIgnoreError Then
                'ignore
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If

        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Only the save-folder move decides the result; if the error-folder move fails, the result
    ''' stays True. sLogMessage is ByVal, so the message set in the Catch does not reach the caller.
    ''' </summary>
    Private Function MoveFileAfterProcessing(typConnection As IConnectionVars, bAllOK As Boolean, sFile As String, sProcessingFolder As String, sSaveFolder As String, sErrorFolder As String, sLogMessage As String) As Boolean
        Dim bResult As Boolean = True

        Try
            If bAllOK Then
                ' MoveFile reports failures through its return value and Err_Handler rather than
                ' throwing, so that value is returned here.
                bResult = MoveFile(typConnection, sProcessingFolder, sSaveFolder, sFile, sFile)
            Else
                MoveFile(typConnection, sProcessingFolder, sErrorFolder, sFile, sFile)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sLogMessage = "Cannot move file " & (ex.Message)
            Return False
        End Try
        Return bResult
    End Function


End Class
