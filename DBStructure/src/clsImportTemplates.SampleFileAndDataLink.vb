Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports CommonLibrary
Imports DBStructure.Lib_Utility
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsImport
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the workbook was saved. A missing template, a cancel or any
    ''' exception gives False; exceptions are reported through Err_Handler, not rethrown.
    ''' </summary>
    Public Function SaveSampleTemplateFormat(Optional ByRef sSavedToFile As String = "") As Boolean

        '
        'This function will create the sample template format based on the column definitions and save it where requested by the user.
        'In distributed systems (Cloud) sSavedToFile will hold the file path and name of the sample template file...
        '
        'This function saves the sample template
        '
        Dim bRtn As Boolean = False
        Dim oApp As Object
        Dim oWkbk As Object
        Dim oSheet As Object
        Dim oCurCol As Object
        Dim iXLRow As Integer
        Dim iXLColumn As Integer
        Dim sXLFilename As String
        Dim x As Object
        Dim xlSheet As Object

        Try

            'If the templateID is 0 or the columns have not been built, quit the process
            If TemplateID <= 0 Or _TemplateMaps.Count = 0 Then
                _typConnection.chlHandler.MLMsg_Handler("clsImport_25", MsgBoxStyle.Exclamation, _typTemplateName.Code)
                GoTo exit_here
            End If

            ' Cleared only after the template check passes, so from here a cancel or failure
            ' leaves the caller with an empty path; a failed check leaves the passed value
            ' unchanged.
            sSavedToFile = ""

            If UseCloudEmail Then
                ' The CSV routine repeats the template check and sets sSavedToFile itself.
                Return SaveSampleTemplateFormat_CSV(sSavedToFile)
            End If

            'Ask the user where to save the template
            sXLFilename = _typTemplateName._TypeDesc
            sXLFilename &= " import template - " & _typTemplateName.Description
            sXLFilename &= ".xls"

            If gcmlFunction.GetSaveAsFilename(New SaveFileDialog(), sXLFilename, sXLFilename, "Excel document *.xls|*.xls") = False Then
                'User clicked cancel...
                GoTo exit_here
            End If

            If sXLFilename.Trim() = "" Then
                'User clicked cancel...
                GoTo exit_here
            End If

            'So the user wants to generate the file and save it...
            sSavedToFile = sXLFilename

            '**************************************
            '****** START EXCEL GENERATION CODE ***
            '**************************************
            x = System.Reflection.Missing.Value
            iXLRow = 1
            iXLColumn = 1

            'Excel code modified to handle two worksheets - one contains the actual column mapping into the template
            'So the second will hold the names of the columns in the system with a description.

            oApp = CreateObject("Excel.Application")

            'Create a new workbook and set the first worksheet to being the sample template one
            oApp.Visible = False

            oWkbk = oApp.Workbooks.Add(x)

            oSheet = oWkbk.Worksheets
            ' Adds two sheets; with no Before or After argument Excel inserts them ahead of
            ' the active sheet, so they become sheets 1 and 2 and are renamed below.
            oSheet.Add(, , 2)

            oSheet(1).Name = "Sample template"
            oSheet(2).Name = "Column definitions"

            'Lets ditch all other worksheets
            For Each xlSheet In oWkbk.Sheets
                ' Removes the sheets a new workbook starts with, leaving only the two named
                ' ones.
                If xlSheet.Name <> "Sample template" And xlSheet.Name <> "Column definitions" Then
                    xlSheet.Delete()
                End If
            Next

            oSheet = oWkbk.Sheets("Sample template")

            ' iXLRow is used as the column index here: every header goes into row 1, one
            ' column per template map in list order.
            For Each o As TemplateMap In _TemplateMaps
                'Looks like the incoming workbook worksheet is 1-based....
                oSheet.Cells(1, iXLRow).Value = o.XLSColumnHeader
                oSheet.Cells(1, iXLRow).Font.Bold = True
                oSheet.Cells(1, iXLRow).EntireColumn.ColumnWidth = 12
                iXLRow += 1
            Next

            oSheet = oWkbk.Sheets("Column definitions")
            oSheet.Cells(1, 1).Value = "Column name"
            oSheet.Cells(1, 1).EntireColumn.ColumnWidth = 20
            oSheet.Cells(1, 1).Font.Bold = True

            oSheet.Cells(1, 2).Value = "Column Type Description"
            oSheet.Cells(1, 2).Font.Bold = True
            oSheet.Cells(1, 2).EntireColumn.ColumnWidth = 50

            oSheet.Cells(1, 3).Value = "Column LANTAVIA Description"
            oSheet.Cells(1, 3).Font.Bold = True
            oSheet.Cells(1, 3).EntireColumn.ColumnWidth = 150

            ' iXLColumn counts rows on this sheet; row 1 holds the headings, so the
            ' definitions start at row 2, one row per template map.
            iXLColumn = 2 'First Excel Row to be printed on
            For Each o As TemplateMap In _TemplateMaps
                oSheet.Cells(iXLColumn, 1).Value = o.XLSColumnHeader
                oSheet.Cells(iXLColumn, 2).Value = o.XLSColumnDesc
                oSheet.Cells(iXLColumn, 3).Value = o.XLSColumnLANTAVIADesc

                iXLColumn += 1
            Next

            'Save and close the Workbook and Application
            oWkbk.SaveAs(sXLFilename, 56)
            oWkbk.Close()
            oApp.Quit()

            ' Runs after Quit so COM wrappers no longer referenced can be collected and Excel
            ' can be released.
            System.GC.Collect()

            '**************************************
            '****** END EXCEL GENERATION CODE   ***
            '**************************************
            bRtn = True

exit_here:


            Return bRtn

        Catch ex As Exception
            Try
                If oWkbk IsNot Nothing Then oWkbk.Close(False)
            Catch
            End Try
            Try
                If oApp IsNot Nothing Then oApp.Quit()
            Catch
            End Try
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes only a header row. Same return rules as the Excel version: True only when the
    ''' file was written.
    ''' </summary>
    Public Function SaveSampleTemplateFormat_CSV(Optional ByRef sSavedToFile As String = "") As Boolean
        Dim bSuccess As Boolean = False

        Try

            'If the templateID is 0 or the columns have not been built, quit the process
            If TemplateID <= 0 Or _TemplateMaps.Count = 0 Then
                _typConnection.chlHandler.MLMsg_Handler("clsImport_25", MsgBoxStyle.Exclamation, _typTemplateName.Code)
                GoTo exit_here
            End If

            sSavedToFile = ""

            'Ask the user where to save the template
            Dim sCsvFilename As String = String.Format("{0} import template - {1}.csv",
                _typTemplateName._TypeDesc, _typTemplateName.Description)

            If gcmlFunction.GetSaveAsFilename(New SaveFileDialog(), sCsvFilename, sCsvFilename, "Comma separated values (*.csv)|*.csv") = False Then
                'User clicked cancel...
                GoTo exit_here
            End If

            If sCsvFilename.Trim() = "" Then
                'User clicked cancel...
                GoTo exit_here
            End If

            'So the user wants to generate the file and save it...
            sSavedToFile = sCsvFilename

            ' Each header is wrapped in double quotes and joined with commas: headers Code and
            ' Name give "Code","Name".
            Dim sFileContents As String = Join((From x As TemplateMap In _TemplateMaps
                Select (String.Format("""{0}""", x.XLSColumnHeader))).ToArray(), ",")

            ' WriteAllText overwrites an existing file and writes UTF-8 without a byte order
            ' mark.
            System.IO.File.WriteAllText(sCsvFilename, sFileContents)

            bSuccess = True

exit_here:
            Return bSuccess

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when at least one row was deleted; no template, no error rows or the
    ''' user answering No give False.
    ''' </summary>
    Public Function DeleteErrorRows() As Boolean

        Dim bRtn As Boolean = False
        Dim lRowCount As Integer
        Dim x As DataRow

        Try

            If TemplateID <= 0 Then
                Exit Function
            End If

            ' Field(Of String) gives Nothing for a DBNull cell, and VB treats Nothing as equal
            ' to "", so only rows with actual error text are counted.
            lRowCount = (From itm As DataRow In _dtImportedData
                Where itm.Field(Of String)(_sErrDescColumnName) <> "").ToList().Count

            'Ask the user if they really want to do this...
            'Only proceed if the user wants to...
            If lRowCount <= 0 Then
                Exit Function
            End If

            'If user chooses No, get outta here
            If _typConnection.chlHandler.MLMsg_Handler("clsImport_17",
                MsgBoxStyle.Information Or MsgBoxStyle.YesNo,
                lRowCount) = MsgBoxResult.No Then
                Exit Function
            End If

            'Reset lRowCount counter and delete all rows which have an error
            lRowCount = 0
            ' Commits any pending edits first, so every error row is Unchanged and Delete only
            ' marks it; the second AcceptChanges then removes just those rows without mixing
            ' in earlier changes.
            _dtImportedData.AcceptChanges()

            ' ToList takes a snapshot of the matching rows, so deleting them does not disturb
            ' the enumeration.
            For Each itm As DataRow In (From dr As DataRow In _dtImportedData
                Where dr.Field(Of String)(_sErrDescColumnName) <> "").ToList()

                itm.Delete()
                lRowCount = lRowCount + 1
            Next

            ' Rows marked Deleted stay in the table until this call physically removes them.
            _dtImportedData.AcceptChanges()

            bRtn = (lRowCount > 0)

exit_here:
            Return bRtn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records the working field name for every map, but queues a new column only when the
    ''' table lacks it; the caller adds the queued columns later. An Undefined type is queued as
    ''' String.
    ''' </summary>
    Private Sub GenerateAddWorkingColumns(ByVal typMapping As TemplateMap, ByRef lstWorkingColsToAdd As List(Of WorkingField))

        'This procedure calculates which columns need to be auto generated in the working data table (_dtImportedData)
        'So everything is brought in to the system and syntax checked before being saved into the SAGE database
        '

        Try

            If typMapping.ColumnType Is Nothing Then Exit Sub

            With typMapping.ColumnType

                'If the working field is not correctly filled in then we cant do this...
                If .WorkingFieldName = "" Then Exit Sub

                'Check if the working column is already in the internal list...
                If Not _lstWorkingColumns.Contains(.WorkingFieldName) Then
                    ' Kept in _lstWorkingColumns even when the table already has the column,
                    ' so the list names every working field the template uses.
                    _lstWorkingColumns.Add(.WorkingFieldName)
                End If

                'Check if the working column has already been generated by a previous TemplateMap
                If Not _dtImportedData.Columns.Contains(.WorkingFieldName) Then
                    'Column does not exist - add it

                    Dim typQueueColumn As New WorkingField

                    typQueueColumn.ColumnName = .WorkingFieldName
                    typQueueColumn.Type = .WorkingFieldType

                    If .WorkingFieldType = enumDataType.Undefined Then
                        clsCommonFunctions.DebugWriteline(String.Format("Working Data TYPE not defined for {0} using String", typQueueColumn.ColumnName))
                        typQueueColumn.Type = enumDataType.StringEn
                    End If

                    lstWorkingColsToAdd.Add(typQueueColumn)
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True once the working columns are added; TemplateID &lt;= 0 or an exception
    ''' gives False.
    ''' </summary>
    Private Function LinkIncomingDataToTemplate() As Boolean

        'What does this do:  After extracting the data in the incoming file (csv/xls)
        'And before we do any validation on importing the data, we need to decide which
        'columns of the import data do link into template system.
        'This function sets up a dynamic column list based on the template being used.
        '
        Dim bFound As Boolean
        Dim bRtn As Boolean = False
        Dim lstWorkingColsToAdd As New List(Of WorkingField)

        Try

            If TemplateID <= 0 Then Exit Function

            'Reset the generated working columns list
            _lstWorkingColumns.Clear()
            _lstEssentialColumns.Clear()

            'Reset the incoming fields list - reqd. for templates which do not have a filename column
            _lstInFields.Clear()

            'Loop through the incoming data table and build the incoming field list...

            For Each x As DataColumn In _dtImportedData.Columns

                Dim typTarget As New IncomingField
                If FindColumnImMapMatrix(x.ColumnName, typTarget, False, True, bFound) Then
                    'Found the name of the field in the matrix, bFound may or not, be populated

                    If Not bFound AndAlso x.ColumnName.Length >= 5 AndAlso x.ColumnName.ToUpper.EndsWith("CODE") Then
                        ' Retries with the last five characters dropped, so a separator before
                        ' CODE goes too: "CUST_CODE" (9 characters) is looked up as "CUST".
                        FindColumnImMapMatrix(x.ColumnName.Substring(0, x.ColumnName.Length - 5),
                                              typTarget, False, True, bFound)

                        'If found this way then delete the incompatible column (the last added so Col - 2 being 0 based...)
                        'And rename this column as remaining in the imported data

                        If bFound Then
                            _lstInFields.RemoveAt(_lstInFields.Count - 2)
                            ' Renaming the DataColumn changes the name in _dtImportedData
                            ' itself, so the essential list below and later lookups see the
                            ' shortened name.
                            x.ColumnName = x.ColumnName.Substring(0, x.ColumnName.Length - 5)
                        End If
                    End If

                    If Not typTarget.MapMatrix Is Nothing Then
                        'We have a column definition match, so lets save it onto the working table we have...

                        'bFound is set by the call to FindColumnImMapMatrix
                        GenerateAddWorkingColumns(typTarget.MapMatrix, lstWorkingColsToAdd)
                    End If

                    ' Stores the name after any CODE rename, and each name only once.
                    If typTarget.Essential AndAlso Not _lstEssentialColumns.Contains(x.ColumnName) Then
                        _lstEssentialColumns.Add(x.ColumnName)
                    End If
                End If
            Next

            'Loop through the template definition and find the incoming field (multiple?) that match into this one maps definition

            For Each xa As TemplateMap In _TemplateMaps

                Dim x As TemplateMap = xa
                Dim l As List(Of IncomingField) = (From z As IncomingField In _lstInFields
                                                   Where z.MapMatrix IsNot Nothing AndAlso z.MapMatrix.XLSColumnHeader = x.XLSColumnHeader).ToList


                ' Template columns missing from the incoming file still get their working
                ' columns, so later steps can rely on every working field existing.
                If l Is Nothing OrElse l.Count = 0 Then
                    'Need the thing below to deal with required/necessary columns in the template that are NOT in the incoming file
                    If x.AlwaysRequired Then
                        clsCommonFunctions.DebugWriteline("Found Required column in Template that is not in the Incoming file '" & x.InColumnName & "'")
                    Else
                        clsCommonFunctions.DebugWriteline("Found Optional column in Template that is not in the Incoming file '" & x.InColumnName & "'")
                    End If

                    GenerateAddWorkingColumns(x, lstWorkingColsToAdd)
                End If
            Next

            ' Columns are added only after both loops, because adding to
            ' _dtImportedData.Columns while the first loop enumerates it would break that
            ' enumeration. Only StringEn, Currency and DateEn create a column; Undefined was
            ' already turned into StringEn.
            For Each typQueue As WorkingField In lstWorkingColsToAdd

                Select Case typQueue.Type
                    Case enumDataType.StringEn
                        _dtImportedData.Columns.Add(New DataColumn(typQueue.ColumnName, GetType(System.String)))
                    Case enumDataType.Currency
                        _dtImportedData.Columns.Add(New DataColumn(typQueue.ColumnName, GetType(System.Decimal)))
                    Case enumDataType.DateEn
                        _dtImportedData.Columns.Add(New DataColumn(typQueue.ColumnName, GetType(System.DateTime)))
                End Select
            Next

            bRtn = True

exit_here:
            Return bRtn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Private Function SetValueToDatabaseField(ByRef oFieldToSet As Object, drRow As DataRow,
                                             eFromColumn As enumImportTemplateColumnType,
                                             Optional bAlsoCheckTwin As Boolean = True) As Boolean

        'Sets the source column (or twin) to the target field based on passed in data types
        Dim bRtn As Boolean = False
        Try
            ' The target type is read from the current value of oFieldToSet, so the caller
            ' must pre-set it; a field holding Nothing, such as an uninitialised String,
            ' matches no branch and the function returns False.
            If TypeOf oFieldToSet Is Integer Or TypeOf oFieldToSet Is Long Or TypeOf oFieldToSet Is Decimal Or
                TypeOf oFieldToSet Is Double Or TypeOf oFieldToSet Is DateTime Or TypeOf oFieldToSet Is YesNoType Then

                Dim oMatchedValue As Object = GetMatchedValueFromColumnType(drRow, eFromColumn, bAlsoCheckTwin)

                ' No matched value gives an empty value: a default DateTime for dates, 0 for
                ' the other types.
                If oMatchedValue Is Nothing Then
                    If TypeOf oFieldToSet Is DateTime Then
                        oFieldToSet = New DateTime
                    Else
                        oFieldToSet = 0
                    End If
                Else
                    oFieldToSet = oMatchedValue
                End If

                bRtn = True

            ElseIf TypeOf oFieldToSet Is String Then
                oFieldToSet = GetValueFromColumnType(drRow, eFromColumn)
                bRtn = True
            Else
                clsCommonFunctions.DebugWriteline("Unmanaged field data type.  Please add. This should be an exception but would be a disaster in the Imports...")

            End If

exit_here:
            Return bRtn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
