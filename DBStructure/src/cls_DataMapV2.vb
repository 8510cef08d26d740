Imports System.Text.RegularExpressions
Imports LANTAVIA.Interfaces

''' <summary>
''' The mapping run of cls_DataMap.MapFromDatasetToDataset: fills the empty destination dataset
''' (built from the map's destination schema) from the source dataset by the map's instructions
''' (clsDataMapDefinition.DataMapInstructionList, "Dest.Field = @Keyword(Source.Field, ...)").
''' Each destination table gets a row for each row of the source table its instructions read
''' (one row when they read none); each field takes the value its keyword gives (the keywords
''' cls_DataMap lists). The keys the destination's parent and child tables share come from the
''' parent field list (cls_DataMap.GetAndSetDestinationRowParentValues), as in the rest of the map.
''' </summary>
Public Class cls_DataMapV2

    Private ReadOnly _DataMap As cls_DataMap
    Private Shared ReadOnly _rgxKeyword As New Regex("@(\w+)", RegexOptions.Compiled)

    Public Sub New(ByVal DataMap As cls_DataMap)
        _DataMap = DataMap
    End Sub

    ' The part of sName after its last separator ("In.Head.Qty" gives "Qty").
    Private Shared Function LastPart(ByVal sName As String) As String
        Dim iPos As Integer = sName.LastIndexOf(cls_DataMap._Sep)
        Return If(iPos >= 0, sName.Substring(iPos + 1), sName).Trim
    End Function

    ''' <summary>
    ''' Fills dtsDestination in place. The shared counters of cls_DataMap count the tables, the
    ''' source rows read and the lines added. A failure throws, with the destination field named.
    ''' </summary>
    Public Sub MapFromDatasetToDataset(ByVal typDataMapDef As clsDataMapDefinition, ByVal sourceDataset As DataSet, ByVal dtsDestination As DataSet, ByVal typConnection As IConnectionVars)
        Dim sFieldName As String = ""
        Try
            For Each dtDestination As DataTable In dtsDestination.Tables
                Dim sTableName As String = dtDestination.TableName
                ' The table's instructions, those with the same destination field together.
                Dim lstFields As List(Of clsDataMapField) = typDataMapDef.DataMapInstructionList.Where(Function(f) f.DestinationTable = sTableName AndAlso
                                                                                                          dtDestination.Columns.Contains(LastPart(f.DestinationFieldName))).ToList
                If lstFields.Count = 0 Then Continue For
                cls_DataMap._iTableCount += 1
                cls_DataMap._iLineInTableCount = 0

                ' The source table the instructions read, the first found in the source dataset.
                Dim dtSource As DataTable = Nothing
                For Each typField As clsDataMapField In lstFields
                    Dim sSourceTable As String = LastPart(typField.SourceTable)
                    If sSourceTable <> "" AndAlso sourceDataset IsNot Nothing AndAlso sourceDataset.Tables.Contains(sSourceTable) Then
                        dtSource = sourceDataset.Tables(sSourceTable)
                        Exit For
                    End If
                Next
                Dim lstSourceRows As New List(Of DataRow)
                If dtSource Is Nothing Then
                    lstSourceRows.Add(Nothing)
                Else
                    lstSourceRows.AddRange(dtSource.Rows.Cast(Of DataRow))
                End If

                For Each drSource As DataRow In lstSourceRows
                    If drSource IsNot Nothing Then cls_DataMap._iSourceRowCount += 1
                    cls_DataMap._iLineInTableCount += 1
                    Dim drDestination As DataRow = dtDestination.NewRow
                    For Each sDestinationFieldName As String In lstFields.Select(Function(f) f.DestinationFieldName).Distinct
                        sFieldName = sDestinationFieldName
                        Dim lstSameField As List(Of clsDataMapField) = lstFields.Where(Function(f) f.DestinationFieldName = sDestinationFieldName).ToList
                        SetValue(drDestination, LastPart(sDestinationFieldName), GetFieldValue(lstSameField, drSource, sourceDataset, dtDestination, typConnection))
                    Next
                    _DataMap.GetAndSetDestinationRowParentValues(drDestination, typDataMapDef, True)
                    dtDestination.Rows.Add(drDestination)
                    cls_DataMap._iLineInTableAdded += 1
                Next
            Next
        Catch ex As Exception
            Throw New Exception("DataMapV2.MapFromDatasetToDataset " & sFieldName & " " & ex.Message)
        End Try
    End Sub

    ' Writes the text value into the column: an empty value leaves a non-text column empty (DBNull).
    Private Shared Sub SetValue(ByVal drDestination As DataRow, ByVal sColumnName As String, ByVal sValue As String)
        Dim dcColumn As DataColumn = drDestination.Table.Columns(sColumnName)
        If sValue = "" AndAlso dcColumn.DataType IsNot GetType(String) Then
            drDestination(sColumnName) = DBNull.Value
        Else
            drDestination(sColumnName) = Convert.ChangeType(sValue, dcColumn.DataType, Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    ' The value of source field sLongName ("Table.Field"): from the current source row when its
    ' table holds the column, else from the first row of the table it names. "" when not found.
    Private Shared Function GetSourceValue(ByVal sLongName As String, ByVal drSource As DataRow, ByVal sourceDataset As DataSet) As String
        Dim sColumn As String = LastPart(sLongName)
        If sColumn = "" Then Return ""
        If drSource IsNot Nothing AndAlso drSource.Table.Columns.Contains(sColumn) Then Return drSource(sColumn).ToString
        Dim iPos As Integer = sLongName.LastIndexOf(cls_DataMap._Sep)
        Dim sTable As String = If(iPos > 0, LastPart(sLongName.Substring(0, iPos)), "")
        If sourceDataset IsNot Nothing AndAlso sTable <> "" AndAlso sourceDataset.Tables.Contains(sTable) Then
            Dim dtTable As DataTable = sourceDataset.Tables(sTable)
            If dtTable.Rows.Count > 0 AndAlso dtTable.Columns.Contains(sColumn) Then Return dtTable.Rows(0)(sColumn).ToString
        End If
        Return ""
    End Function

    ' The arguments of the keyword's parentheses in the instruction ("@Substring(In.X, 2, 3)"
    ' gives In.X, 2 and 3).
    Private Shared Function GetArguments(ByVal sInstruction As String, ByVal sKeyword As String) As String()
        Dim iStart As Integer = sInstruction.IndexOf("@" & sKeyword & "(", StringComparison.CurrentCultureIgnoreCase)
        If iStart < 0 Then Return New String() {}
        iStart += sKeyword.Length + 2
        Dim iEnd As Integer = sInstruction.LastIndexOf(")")
        If iEnd < iStart Then iEnd = sInstruction.Length
        Return sInstruction.Substring(iStart, iEnd - iStart).Split(","c).Select(Function(s) s.Trim.Trim(""""c)).ToArray
    End Function

    ''' <summary>
    ''' The value the instruction(s) of one destination field give for the source row: the keyword
    ''' after "=" (@GetData when there is none) decides; an entry list of several sources (the
    ''' repeated entries of @ConcatData / @AddData) is combined.
    ''' </summary>
    Private Function GetFieldValue(ByVal lstFields As List(Of clsDataMapField), ByVal drSource As DataRow, ByVal sourceDataset As DataSet,
                                   ByVal dtDestination As DataTable, ByVal typConnection As IConnectionVars) As String
        Dim typField As clsDataMapField = lstFields(0)
        Dim sInstruction As String = If(typField.MapInstruction, "")
        Dim iEquals As Integer = sInstruction.IndexOf("=")
        Dim sRight As String = If(iEquals >= 0, sInstruction.Substring(iEquals + 1), sInstruction)
        Dim mtcKeyword As Match = _rgxKeyword.Match(sRight)
        Dim sKeyword As String = If(mtcKeyword.Success, mtcKeyword.Groups(1).Value, "GetData")
        Dim sSourceValue As String = GetSourceValue(typField.SourceFieldName, drSource, sourceDataset)
        Dim sValue As String

        Select Case sKeyword.ToUpperInvariant
            Case "VALUE"
                sValue = typField.ConstantFieldValue
            Case "TODAY", "DATE"
                sValue = Format(Today, If(typField.MapFormatCode <> "", typField.MapFormatCode, "dd/MM/yyyy"))
            Case "TIME"
                sValue = Format(Now, "HH:mm:ss")
            Case "GETDATE", "FORMATDATE"
                Dim lstSegments As New ArrayList(GetArguments(sRight, sKeyword))
                typField.SourceFieldValue = sSourceValue
                typField.DestinationFieldValue = ""
                sValue = _DataMap.FormatDate(typField, lstSegments, drSource, LastPart(typField.SourceFieldName))
            Case "COUNT", "LINCOUNT"
                ' The line number of the row in its destination table.
                sValue = CStr(dtDestination.Rows.Count + 1)
            Case "COUNTLINES"
                sValue = CStr(If(drSource Is Nothing, 0, drSource.Table.Rows.Count))
            Case "GETNUMBER"
                sValue = CStr(Val(sSourceValue))
            Case "YNFLAG", "NOTYNFLAG"
                Dim bYes As Boolean = {"1", "Y", "YES", "TRUE", "-1"}.Contains(sSourceValue.Trim.ToUpperInvariant)
                If sKeyword.ToUpperInvariant = "NOTYNFLAG" Then bYes = Not bYes
                sValue = If(bYes, "Y", "N")
            Case "SUBSTRING"
                Dim asArguments As String() = GetArguments(sRight, sKeyword)
                Dim iStart As Integer = If(asArguments.Length > 1, Math.Max(CInt(Val(asArguments(1))) - 1, 0), 0)
                Dim iLength As Integer = If(asArguments.Length > 2, CInt(Val(asArguments(2))), Integer.MaxValue)
                sValue = If(iStart >= sSourceValue.Length, "", sSourceValue.Substring(iStart, Math.Min(iLength, sSourceValue.Length - iStart)))
            Case "CONCATDATA"
                sValue = String.Join("", lstFields.Select(Function(f) GetSourceValue(f.SourceFieldName, drSource, sourceDataset)))
            Case "ADDDATA"
                sValue = CStr(lstFields.Sum(Function(f) Val(GetSourceValue(f.SourceFieldName, drSource, sourceDataset))))
            Case "REPLACE"
                sValue = If(typField.ReplaceOldCharacter = "", sSourceValue, sSourceValue.Replace(typField.ReplaceOldCharacter, typField.ReplaceNewCharacter))
            Case Else
                ' @GetData / @Get: the source value as it is.
                sValue = sSourceValue
        End Select
        Return sValue
    End Function

End Class
