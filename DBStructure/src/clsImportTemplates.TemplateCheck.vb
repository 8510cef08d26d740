' Checks an import template against the incoming data, offers to create missing lookup values, and
' saves rows that failed import to a CSV file, as part of clsImport.
' AllMappingTemplateSettingsFound walks _TemplateMaps and resolves each map through GetInField.
' CheckTemplateWithMessage builds on its missing list to fill the shared _sMSGRequired and
' _sMSGNotRequired fields, then shows a check dialog that receives this instance; CheckTemplate is
' the entry point that wraps it. CreateMissingValues uses CanCreateValues as a gate and inserts
' codes from _dtImportedData through CreateParamEntry or the area and charge zone classes, while
' SaveErrorRows reads the same table, filtered by _sErrDescColumnName and _lstWorkingColumns.
' Every method catches exceptions, passes them to Err_Handler and returns its result flag as it
' stood.
Option Explicit On
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Classes
Imports LANTAVIA.Entities
Imports ClientSpecificInterface
Imports System.Net.Mail
Imports System.Windows.Forms
Imports LANTAVIA_DX_Controls
Imports System.Text
Imports System.Reflection
Imports LANTAVIA.Environment

Partial Public Class clsImport
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when _TemplateMaps is set and every map marked AlwaysRequired resolves to
    ''' an incoming field through GetInField. lstMissingMaps is always replaced with a new list
    ''' holding every map that did not resolve, required or optional. bAllFound is only ever cleared
    ''' here, by a missing optional map, so the caller must set it True first; a missing required
    ''' map clears the return value but leaves bAllFound alone.
    ''' </summary>
    Public Function AllMappingTemplateSettingsFound(Optional ByRef bAllFound As Boolean = False, Optional ByRef lstMissingMaps As List(Of TemplateMap) = Nothing) As Boolean
        Dim bCanImport As Boolean
        Try
            lstMissingMaps = New List(Of TemplateMap)

            'Assume all ok until we find a field which cannot be imported
            'You must then have a user level setting which tells you what to do in the instance.
            'Either Ignore and do not import the entire record
            'or do not import this column and import the rest of the record
            If _TemplateMaps IsNot Nothing Then
                ' If _TemplateMaps is Nothing this is never reached, so the result stays False and
                ' the missing list stays empty.
                bCanImport = True


                'Check that we have everything accounted for.
                Dim bFound As Boolean
                For Each MapItem As TemplateMap In _TemplateMaps
                    bFound = False
                    ' A map counts as found when GetInField returns an object for its
                    ' InColumnName; nothing else about the field is checked.
                    If GetInField(MapItem.InColumnName) IsNot Nothing Then
                        'This field was found so deal with it in some manner
                        bFound = True
                        If MapItem.AlwaysRequired = True Then
                        End If
                    End If
                    If bFound = False Then
                        lstMissingMaps.Add(MapItem)
                        'So this field was not mapped 
                        If MapItem.AlwaysRequired = True Then
                            bCanImport = False
                        Else
                            bAllFound = False
                        End If
                    End If
                Next
            End If
            'Save the result of the process
            'We can have "required" and "not required" messages
            'And the paths things take depend on these results
            Dim sMsg As String
            ' The message lists every missing map, one per line, tagged Required or Optional; it
            ' goes only to the debug output, not to the user.
            sMsg = ""
            For Each tmMissingMap As TemplateMap In lstMissingMaps
                If tmMissingMap.AlwaysRequired = True Then
                    sMsg = sMsg & String.Format("Required Template entry missing for [{0}] '{1}'", tmMissingMap.InColumnName, tmMissingMap.Description) & vbNewLine
                Else
                    sMsg = sMsg & String.Format("Optional Template entry missing for [{0}] '{1}'", tmMissingMap.InColumnName, tmMissingMap.Description) & vbNewLine
                End If
            Next
            If sMsg <> "" Then
                clsCommonFunctions.DebugWriteline(sMsg)
            End If

        Catch ex As Exception
            ' On an exception the result is whatever bCanImport held at that moment, which can
            ' already be True once the maps list was present.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bCanImport
    End Function

    ''' <summary>
    ''' Runs the non-silent check, so the user first sees clsImport_26 or the check dialog, then
    ''' also shows clsImport_14 and returns True only when no map of any kind was missing. Example:
    ''' all required maps present but one optional map missing gives CheckTemplateWithMessage True
    ''' and bAllFound False, so this returns False without clsImport_14.
    ''' </summary>
    Public Function CheckTemplate() As Boolean
        'This is the function that is called to check if you have everything.
        'If it returns True it means you have got everything matched up.
        'At this point we can tell the user what is missing from the template

        Dim bRet As Boolean = False
        Try
            Dim bAllFound As Boolean = False
            If CheckTemplateWithMessage(False, bAllFound) Then
                If bAllFound Then
                    'Everything is there.
                    'Tell the user
                    _typConnection.chlHandler.MLMsg_Handler("clsImport_14", MsgBoxStyle.Exclamation)
                    bRet = True
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the AllMappingTemplateSettingsFound result, True when no required map is missing,
    ''' and bAbsolutelyEverythingFound comes back False if any optional map is missing. The missing
    ''' maps are split between _sMSGRequired and _sMSGNotRequired before any dialog is shown.
    ''' bSilent suppresses all UI; bSilentIfAllOkay suppresses only the all-clear message.
    ''' </summary>
    Private Function CheckTemplateWithMessage(ByVal bSilent As Boolean, Optional ByRef bAbsolutelyEverythingFound As Boolean = False, Optional ByVal bSilentIfAllOkay As Boolean = False) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sRequired As String = String.Empty
            Dim sNotRequired As String = String.Empty

            Dim lstMismatchMappings As New List(Of TemplateMap)

            Dim bShowScanMessageingFound As Boolean = False
            ' When the product scanning module is installed and the PRODUCT default
            ' SHOW_SCAN_TYPES is Yes, missing optional scan type columns (in, out, movement,
            ' count) are reported among the required messages below.
            If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.PRODUCT_SCANNING, _typConnection) Then
                'Not every column should be found, if only a scan column is missing
                Dim oShowScanTypes As New clsDefaultValueVar(_typConnection, "PRODUCT")
                If oShowScanTypes.GetValue_DefaultValue("SHOW_SCAN_TYPES") = clsYesNoVar.Yes(_typConnection) Then
                    bShowScanMessageingFound = True
                End If
            End If
            Dim bUsePdaWarehousingShortDesc As Boolean = False
            ' Val turns the stored setting into a number so it can be compared with the Yes value;
            ' an empty or non-numeric setting gives 0.
            Dim dShortDescPDA As Double = Val(New clsDefaultValueVar(_typConnection, "PDA_WAREHOUSING").GetValue("USE_SHORT_DESCRIPTION", EnumReturnValue.Value))
            If dShortDescPDA = clsYesNoVar.Yes(_typConnection) Then
                bUsePdaWarehousingShortDesc = True
            End If


            ' Set before the call because AllMappingTemplateSettingsFound only clears this flag,
            ' for each missing optional column.
            bAbsolutelyEverythingFound = True
            ' The returned list holds every missing map and replaces the empty list created above.
            If AllMappingTemplateSettingsFound(bAbsolutelyEverythingFound, lstMismatchMappings) Then
                'Need to be able to find at least something
                bRet = True
            End If
            sRequired = ""
            ' Every missing required map goes into the required message, one line each.
            For Each iCol In (From x As TemplateMap In lstMismatchMappings Where x.AlwaysRequired = True).ToList
                sRequired = sRequired & String.Format("Not found: [{0}] '{1}'", iCol.InColumnName, iCol.Description) & vbNewLine
            Next

            sNotRequired = ""
            For Each iCol In (From x As TemplateMap In lstMismatchMappings Where x.AlwaysRequired = False).ToList
                ' An optional map is moved into the required message when it is a scan type column
                ' and scan messaging is on, or the product short description column while PDA
                ' warehousing uses short descriptions. This changes only the messages, not bRet or
                ' bAbsolutelyEverythingFound; example: a missing optional ProdScanType_In column
                ' with SHOW_SCAN_TYPES Yes is listed as required, yet the method can still return
                ' True.
                If (bShowScanMessageingFound AndAlso
                    (iCol.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_In Or iCol.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Out Or
                    iCol.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Mvt Or iCol.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Count)) _
                    Or
                    (bUsePdaWarehousingShortDesc AndAlso iCol.ColumnType.Type = enumImportTemplateColumnType.ProductShortDesc) _
                    Then
                    sRequired = sRequired & String.Format("Not found: [{0}] '{1}'", iCol.InColumnName, iCol.Description) & vbNewLine
                Else
                    sNotRequired = sNotRequired & String.Format("Not found: [{0}] '{1}'", iCol.InColumnName, iCol.Description) & vbNewLine
                End If
            Next


            'Return the basics
            _sMSGRequired = sRequired
            _sMSGNotRequired = sNotRequired

            If bAbsolutelyEverythingFound = False Then
                'Some settings were found, but not all
                'Give the option to offer to create stuff
            End If

            ' With bSilent False the user sees the all-clear message clsImport_26 when both
            ' message fields are empty, unless bSilentIfAllOkay is set, or a modal check dialog
            ' when either holds text.
            If bSilent = False Then
                'So we found something in the template we can use.
                If _sMSGRequired = "" And _sMSGNotRequired = "" Then
                    If Not bSilentIfAllOkay Then
                        _typConnection.chlHandler.MLMsg_Handler("clsImport_26", MsgBoxStyle.Exclamation)
                    End If
                Else
                    'Display the template honk messages
                    Dim oForm = _typConnection.chlHandler.ApplicationObject.GetForm("mnuImportTemplateCheckMessages")
                    ' The dialog is handed the connection and this instance, whose message fields
                    ' were filled just above.
                    oForm.ConnectionVars = _typConnection
                    oForm.ImportClass = Me

                    ' ShowDialog blocks until the dialog is closed; its result is not used and
                    ' does not affect the return value.
                    oForm.ShowDialog()
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the CanBeCreated flag of the incoming field's column type and passes back its
    ''' description. sColumnDescription is cleared first, so it is empty and the result False when
    ''' the field, its MapMatrix or its ColumnType is missing.
    ''' </summary>
    Public Function CanCreateValues(sFieldName As String, Optional ByRef sColumnDescription As String = "") As Boolean
        Dim bRet As Boolean = False
        Try
            Dim oColumn As IncomingField = GetInField(sFieldName)
            sColumnDescription = ""
            If oColumn IsNot Nothing Then
                If oColumn.MapMatrix IsNot Nothing Then
                    If oColumn.MapMatrix.ColumnType IsNot Nothing Then
                        bRet = oColumn.MapMatrix.ColumnType.CanBeCreated
                        sColumnDescription = oColumn.MapMatrix.ColumnType.Description
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Asks the user, then inserts each distinct non-empty value of column sFieldName in
    ''' _dtImportedData that does not yet exist, as Param codes when the field maps through a
    ''' parameter, or as pickup and delivery areas or charge zones for those column types. Returns
    ''' True only when at least one value was added and, on the Param path, no insert failed; every
    ''' refusal or early exit returns False.
    ''' </summary>
    Public Function CreateMissingValues(sFieldName As String) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim oField As IncomingField = GetInField(sFieldName)
            If oField IsNot Nothing Then
                If oField.MapMatrix IsNot Nothing Then
                    If oField.MapMatrix.ColumnType IsNot Nothing Then
                        Dim sHoldingText As String = ""
                        ' CanCreateValues is the gate; a column type that cannot be created exits
                        ' silently with False.
                        If CanCreateValues(sFieldName, sHoldingText) Then
                            'Check we can do this and get the description
                            If _typConnection.chlHandler.MLMsg_Handler("clsImport_15", MsgBoxStyle.Question Or MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
                                ' Distinct values are collected with List.Contains, which compares
                                ' ordinally, so values differing only in case are created
                                ' separately; DBNull and empty strings are skipped.
                                Dim lstMissingValues As New List(Of String)
                                For Each rRow As DataRow In _dtImportedData.Rows
                                    If IsDBNull(rRow(sFieldName)) = False Then
                                        If rRow(sFieldName).ToString = "" Then Continue For
                                        If lstMissingValues.Contains(rRow(sFieldName).ToString) = False Then
                                            lstMissingValues.Add(rRow(sFieldName).ToString)
                                        End If
                                    End If
                                Next
                                ' With nothing to create the user gets clsImport_20 and the method
                                ' returns False.
                                If lstMissingValues.Count = 0 Then
                                    _typConnection.chlHandler.MLMsg_Handler("clsImport_20", MsgBoxStyle.ApplicationModal)
                                    Exit Function
                                Else
                                    ' The second confirmation shows the number of distinct values
                                    ' and the column type description; answering No returns False
                                    ' with nothing written.
                                    If _typConnection.chlHandler.MLMsg_Handler("clsImport_21", MsgBoxStyle.Question Or MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, lstMissingValues.Count.ToString, oField.MapMatrix.ColumnType.Description) = MsgBoxResult.No Then
                                        Exit Function
                                    End If
                                    'Now create the new values
                                    Dim dtNow As Date = clsCommonFunctions.GetServerDate(_typConnection)
                                    Dim iCount As Integer = 0
                                    Dim bUsing As Boolean = False
                                    Dim sParamName As String = ""
                                    Dim bAddedNewValue As Boolean = False
                                    ' A MapUsingParamName sends values to the Param table, but
                                    ' only when FindEndPointMapping succeeds and reports that the
                                    ' end point is not an import column; otherwise bUsing stays
                                    ' False and the column type decides below.
                                    If oField.MapMatrix.MapUsingParamName <> "" Then
                                        Dim bFromImportColumn As Boolean
                                        Dim sAdd As String = ""
                                        If FindEndPointMapping(oField.MapMatrix.MapUsingParamName, bFromImportColumn, sParamName, sAdd) Then
                                            bUsing = Not bFromImportColumn
                                        End If
                                    End If
                                    For Each vVal In lstMissingValues
                                        If bUsing Then
                                            ' With the Param path chosen but no param name
                                            ' resolved, every value is skipped, so iCount stays 0
                                            ' and the user gets clsImport_20.
                                            If sParamName = "" Then
                                                Continue For
                                            End If
                                            ' CreateParamEntry returns True for a code that
                                            ' already exists without flagging it as added, so only
                                            ' new codes raise iCount; a failed insert clears bRet
                                            ' and stops the loop, even if earlier values were
                                            ' added.
                                            If CreateParamEntry(sParamName, vVal.ToString, vVal.ToString, dtNow, bAddedNewValue) = False Then
                                                bRet = False
                                                Exit For
                                            Else
                                                If bAddedNewValue Then
                                                    iCount += 1
                                                End If
                                            End If
                                        Else
                                            'Now see what we have been asked to create
                                            'You can only create a few things
                                            Select Case oField.MapMatrix.ColumnType.Type
                                                ' Only these column types can be created here; any
                                                ' other type passes through with no insert and no
                                                ' change to iCount. An ID of 0 from the lookup by
                                                ' Code marks a missing code, and the code is quoted
                                                ' with Str2SQL before going into the WHERE clause.
                                                Case enumImportTemplateColumnType.FromPUDAreaCode, enumImportTemplateColumnType.ToPUDAreaCode
                                                    'Can create a pick up and delivery area
                                                    If clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE Code = " & _typConnection.dbcConnector.Str2SQL(vVal), _typConnection).ID = 0 Then
                                                        'Code does not exist
                                                        bAddedNewValue = clsPickupDeliveryArea.InsertPickupDeliveryArea(New cls_PickupDeliveryArea With {.Code = vVal, .LastUpdated = dtNow}, _typConnection)
                                                        If bAddedNewValue Then
                                                            iCount += 1
                                                        Else
                                                            ' A failed insert stops the loop but, unlike the
                                                            ' Param path, leaves bRet as earlier values set it,
                                                            ' so the user sees clsImport_18 with the partial
                                                            ' count.
                                                            Exit For
                                                        End If
                                                    End If
                                                Case enumImportTemplateColumnType.ChargeZoneCode
                                                    If clsChargeZone.GetChargeZone("WHERE Code = " & _typConnection.dbcConnector.Str2SQL(vVal), _typConnection).ID = 0 Then
                                                        'Code does not exist
                                                        bAddedNewValue = clsChargeZone.InsertChargeZone(New cls_ChargeZone With {.Code = vVal, .LastUpdated = dtNow}, _typConnection)
                                                        If bAddedNewValue Then
                                                            iCount += 1
                                                        Else
                                                            Exit For
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                        ' bRet turns True once any value has been added and is
                                        ' cleared again only by a failed Param insert.
                                        If iCount > 0 Then
                                            bRet = True
                                        End If
                                    Next
                                    ' Example: three values on the Param path, the first two
                                    ' inserted and the third failing, leave bRet False and iCount
                                    ' 2, so clsImport_19 reports the partial result; if all three
                                    ' already existed, iCount is 0 and clsImport_20 is shown.
                                    If bRet = True Then
                                        _typConnection.chlHandler.MLMsg_Handler("clsImport_18", MsgBoxStyle.Information, iCount, oField.MapMatrix.ColumnType.Description)
                                    Else
                                        If iCount > 0 Then
                                            'Did not manage to create all of them
                                            _typConnection.chlHandler.MLMsg_Handler("clsImport_19", MsgBoxStyle.Exclamation, iCount, oField.MapMatrix.ColumnType.Description)
                                        Else
                                            _typConnection.chlHandler.MLMsg_Handler("clsImport_20", MsgBoxStyle.ApplicationModal)
                                        End If
                                    End If
                                End If
                            Else
                                Exit Function
                            End If
                        Else
                            Exit Function
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Adds one active Param row for sParamName with the given code and description unless
    ''' clsParamVar already returns a non-zero value for that code. Returns True when the code
    ''' already exists or the insert succeeds; bSomethingAdded is True only in the second case,
    ''' which is how CreateMissingValues counts new codes.
    ''' </summary>
    Private Function CreateParamEntry(sParamName As String, sCodeToAdd As String, sDescToAdd As String, dtCreatedDate As Date, ByRef bSomethingAdded As Boolean) As Boolean
        Dim bRet As Boolean = False
        Try
            bSomethingAdded = False
            ' The lookup result goes through Val, so 0, empty or non-numeric text all count as
            ' absent.
            If Val(clsParamVar.GetValue(_typConnection, sParamName, ReturnTypes.Code, sCodeToAdd).ToString) = 0 Then
                'Add the param entry
                Dim strSql As String = ""
                strSql = " INSERT INTO [Param] " & vbNewLine
                strSql = strSql & " ([Param],[Code],[Description],[IsModified],[LastUpdated],[UserID],[Active]) " & vbNewLine
                strSql = strSql & " VALUES " & vbNewLine
                ' Text values go through Str2SQL and the date through Date2SQL; IsModified and
                ' Active are written as 1 and UserID is the current handler user.
                strSql = strSql & "(" & _typConnection.dbcConnector.Str2SQL(sParamName) & vbNewLine
                strSql = strSql & "," & _typConnection.dbcConnector.Str2SQL(sCodeToAdd) & vbNewLine
                strSql = strSql & "," & _typConnection.dbcConnector.Str2SQL(sDescToAdd) & vbNewLine
                strSql = strSql & ",1" & vbNewLine
                strSql = strSql & "," & _typConnection.dbcConnector.Date2SQL(dtCreatedDate) & vbNewLine
                strSql = strSql & "," & _typConnection.chlHandler.UserID.ToString & vbNewLine
                strSql = strSql & ",1" & vbNewLine
                strSql = strSql & ") "
                bSomethingAdded = _typConnection.dbcConnector.ExecSQL(strSql)
                bRet = bSomethingAdded
                If bRet Then
                    ' clsParamVar is reset for this param only after a successful insert, so a
                    ' failed insert leaves it as it was.
                    clsParamVar.Reset(_typConnection, sParamName)
                End If
            Else
                bRet = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Writes each row of _dtImportedData whose error description column holds text to a CSV file
    ''' and returns True only when a file was written. With no error rows, an Unknown output type,
    ''' or a cancelled or blank file name, nothing is written and the result is False.
    ''' </summary>
    Public Function SaveErrorRows(sToFileName As String, eOutputType As enumImportSaveErrorsFileType, Optional Separator As Char = ","c) As Boolean
        Dim bRet As Boolean = False
        Try
            ' Field(Of String) yields Nothing for DBNull, and VB treats Nothing as equal to an
            ' empty string, so rows with a null error description are left out as well.
            Dim dtRowsWithErrors = (From x In _dtImportedData Where x.Field(Of String)(_sErrDescColumnName) <> "").ToList
            If dtRowsWithErrors.Count > 0 Then
                'Have filters for the file type and then the filename.
                If eOutputType = enumImportSaveErrorsFileType.Unknown Then Exit Function
                Dim sFull As String = ""
                Dim sImportExtension As String = ""
                Select Case eOutputType
                    Case enumImportSaveErrorsFileType.CSV_RFC4180
                        sImportExtension = ".csv"
                    Case enumImportSaveErrorsFileType.CSV_Simple
                        sImportExtension = ".csv"
                End Select
                ' Without a given name, the save dialog suggests the name in FileNameOnly without
                ' its extension, then _RowsWithImportErrors_, the current date as yyyyMMdd and the
                ' extension; example: orders.xlsx with CSV output suggests
                ' orders_RowsWithImportErrors_ followed by eight date digits and .csv.
                If sToFileName = "" Then
                    'Get the user to select the name of the file.
                    sFull = IO.Path.GetFileNameWithoutExtension(FileNameOnly)
                    sFull &= "_RowsWithImportErrors_"
                    sFull &= Format(Now, "yyyyMMdd")
                    sFull &= sImportExtension

                    Dim fileBrowserMonoFile As New SaveFileDialog
                    ' If GetSaveAsFilename returns False the method exits with False and writes
                    ' nothing.
                    If gcmlFunction.GetSaveAsFilename(fileBrowserMonoFile, sFull, sFull, FileFilter) = False Then Exit Function
                Else
                    sFull = sToFileName.Trim
                End If
                If sFull.Trim = "" Then Exit Function


                'Construct the Table columns
                Dim dsb As New StringBuilder
                ' The header and each data row both take _dtImportedData's columns in table order
                ' minus _lstWorkingColumns, so header positions line up with values.
                ' RenameErrorDescColumn is applied to the header list only, and header names are
                ' neither quoted nor escaped.
                Dim colList = (From col As DataColumn In _dtImportedData.Columns Where Not _lstWorkingColumns.Contains(col.ColumnName)).Select(Function(x) x.ColumnName.ToString).ToList
                RenameErrorDescColumn(colList)
                dsb.AppendLine(String.Join(Separator, colList))
                For Each row As DataRow In dtRowsWithErrors
                    Dim lsRow As New List(Of String)
                    For Each col As DataColumn In (From x As DataColumn In row.Table.Columns Where Not _lstWorkingColumns.Contains(x.ColumnName)).ToList
                        ' Only String columns are quoted or escaped; other types are written with
                        ' CStr, and DBNull as an empty field, whatever the output type.
                        If col.DataType Is GetType(String) Then
                            Dim tmpValue As String = row(col.ColumnName).ToString
                            Select Case eOutputType
                                Case enumImportSaveErrorsFileType.CSV_RFC4180
                                    ' In RFC 4180 mode each value becomes a quoted field whose
                                    ' content is ="value", which spreadsheets read as text, and
                                    ' each embedded quote becomes four, doubled once for the
                                    ' formula string and once for the CSV field. Example: 007 is
                                    ' written as "=""007""" and a"b as "=""a""""b""".
                                    If tmpValue.Contains(""""c.ToString) Then
                                        tmpValue = tmpValue.Replace(""""c.ToString, """""""""")
                                    End If
                                    lsRow.Add("""=""""" & tmpValue & """""""")
                                Case enumImportSaveErrorsFileType.CSV_Simple
                                    ' In simple mode a value is wrapped in quotes only when it
                                    ' contains the separator; with a comma, a,b becomes "a,b", and
                                    ' any quotes inside the value are left as they are.
                                    If tmpValue.Contains(Separator) Then
                                        tmpValue = """" & tmpValue & """"
                                    End If

                                    lsRow.Add(tmpValue)
                            End Select
                        Else
                            If IsDBNull(row.Item(col.ColumnName)) Then
                                lsRow.Add("")
                            Else
                                lsRow.Add(CStr(row.Item(col.ColumnName)))
                            End If
                        End If
                    Next
                    dsb.AppendLine(String.Join(Separator, lsRow.ToArray))
                Next
                'save it to disk
                IO.File.WriteAllText(sFull, dsb.ToString)

                ' File.WriteAllText replaces any existing file of that name, and bRet is set only
                ' after it returns, so a write failure goes to Err_Handler and returns False.
                bRet = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bRet
    End Function

End Class
