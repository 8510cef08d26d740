' Reads values and template entries for import template column types out of incoming file rows and
' template maps, renames a file column that clashes with the error description column, and copies
' an import template to a new template code. The lookup functions scan the class lists
' _lstInFields and _TemplateMaps. Where several entries carry the requested type, the last one
' wins. When asked, they fall back to the paired code or description type supplied by
' GetObviousTwinColumn. CopyToNewTemplate must load the _iNum*Fields counts before
' GetSQL_Insert_Param runs, because those counts decide which Param columns each generated INSERT
' lists. All of the copy's inserts run inside one database transaction, which is committed or
' rolled back as a whole.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Parameter.ParameterEntity
Imports LANTAVIA.Interfaces
Imports LANTAVIA.DBDefinition.DefSecurity
Imports LANTAVIA.Structures
Imports System.IO
Imports DevExpress.XtraPrinting.Native.ExportOptionsPropertiesNames

Partial Public Class clsImport
    Implements IDisposable

#Region "Variables/Properties"

#End Region

#Region "Get Fields/Column Info"

    ''' <summary>
    ''' 20231122 - get matched field value but as string only; use GetMatchedFieldValue() elsewhere in the code
    ''' </summary>
    Private Function GetValueFromColumnType(drRow As DataRow, eFindColumn As enumImportTemplateColumnType) As String
        ' Returns the trimmed text of the row cell whose incoming field is mapped to the requested
        ' type. It returns an empty string for Unknown, when nothing is mapped, or when an error
        ' occurs.
        Dim sRetVal As String = String.Empty
        Try
            If eFindColumn = enumImportTemplateColumnType.Unknown Then
                Exit Try
            End If

            ' The loop does not stop at a match. If two incoming fields map to the same type, the
            ' value from the later field in _lstInFields is returned.
            For Each importCol As IncomingField In _lstInFields
                If importCol.MapMatrix IsNot Nothing Then
                    If importCol.MapMatrix.ColumnType IsNot Nothing Then
                        If importCol.MapMatrix.ColumnType.Type = eFindColumn Then
                            ' The cell is read by the incoming column name, not by the template
                            ' name. A DBNull cell therefore yields an empty string through
                            ' ToString.
                            sRetVal = drRow.Item(importCol.InColumnName).ToString.Trim
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' A missing column or similar failure is reported, and whatever value was found before
            ' the failure is still returned.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRetVal

    End Function

    ''' <summary>
    ''' Finds the template map entry for a column type. Only when there is no direct match and
    ''' bAlsoCheckTwin is True does it search again for the paired type. For example, asking for
    ''' PrincipalCode in a template that only defines PrincipalName returns the PrincipalName map.
    ''' Nothing is returned if neither type is found.
    ''' </summary>
    Private Function GetTemplateEntry(eFindColumn As enumImportTemplateColumnType, bAlsoCheckTwin As Boolean) As TemplateMap
        Dim ThisTemplateMap As TemplateMap = Nothing
        Dim InitialMap As TemplateMap
        Try
            For Each InitialMap In _TemplateMaps
                If InitialMap.ColumnType IsNot Nothing Then
                    If InitialMap.ColumnType.Type = eFindColumn Then
                        ' Last match wins, as in the other scans in this region.
                        ThisTemplateMap = InitialMap
                    End If
                End If
            Next
            'sometimes there are template columns of like [Principal] whilst the file uses [PrincipalCode/Name]
            If ThisTemplateMap Is Nothing And bAlsoCheckTwin = True Then
                ' For a type with no pair, the twin is Unknown, so the second scan can only match
                ' map entries whose type is Unknown.
                Dim eTwinFindColumn As enumImportTemplateColumnType = GetObviousTwinColumn(eFindColumn)
                For Each InitialMap In _TemplateMaps
                    If InitialMap.ColumnType IsNot Nothing Then
                        If InitialMap.ColumnType.Type = eTwinFindColumn Then
                            ThisTemplateMap = InitialMap
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Callers must handle Nothing, both for no match and after an error.
        Return ThisTemplateMap
    End Function
    ''' <summary>
    ''' 20220714 pass in a second boolean parameter to specify whether we should look for other columns in the template matching the type of field we seek
    ''' 20240826 bugfix: date passed back must be as a System.Date and not date formatted as dd/MM/yyyy
    ''' </summary>
    Private Function GetMatchedValueFromColumnType(drRow As DataRow, eFindColumn As enumImportTemplateColumnType, bAlsoCheckTwin As Boolean) As Object
        ' Unlike GetValueFromColumnType, this returns the typed value produced by GetDirectValue,
        ' such as a real date rather than formatted text. It returns Nothing when the type is
        ' Unknown or unmapped.
        Dim oRetVal As Object = Nothing
        Try
            If eFindColumn = enumImportTemplateColumnType.Unknown Then
                ' Exit Function here returns Nothing, because the function's own return value was
                ' never set.
                Exit Function
            End If

            For Each importCol As IncomingField In _lstInFields
                If importCol.MapMatrix IsNot Nothing Then
                    If importCol.MapMatrix.ColumnType IsNot Nothing Then
                        If importCol.MapMatrix.ColumnType.Type = eFindColumn Then
                            ' The column's WorkingFieldType decides how GetDirectValue converts
                            ' the raw cell. As with the other scans, a later mapped field
                            ' overwrites an earlier result.
                            oRetVal = GetDirectValue(drRow, importCol.MapMatrix, importCol.MapMatrix.ColumnType.WorkingFieldType, "")
                        End If
                    End If
                End If
            Next
            'sometimes there are template columns of like [Principal] whilst the file uses [PrincipalCode/Name]
            If bAlsoCheckTwin = True And oRetVal Is Nothing Then
                ' The fallback only runs when the direct search produced Nothing. An empty but
                ' non-Nothing value from GetDirectValue counts as found, so no twin is tried in
                ' that case.
                Dim eTwinColType As enumImportTemplateColumnType = GetObviousTwinColumn(eFindColumn)
                ' Passing False stops the recursion after one level. If the type has no pair, the
                ' twin is Unknown and the inner call returns Nothing at once.
                oRetVal = GetMatchedValueFromColumnType(drRow, eTwinColType, False)
                'no need to send in True for the third parameter because we are looking for a KNOWN type, so no need to go down another path and check more twins if we still drew a shot after that
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return oRetVal
    End Function

    Private Function GetObviousTwinColumn(eColType As enumImportTemplateColumnType) As enumImportTemplateColumnType
        ' Types without a pair fall through the Select and return Unknown. Callers use Unknown to
        ' mean that there is no twin.
        Dim eRetVal As enumImportTemplateColumnType = enumImportTemplateColumnType.Unknown
        Try
            Select Case eColType
                ' Most pairs are symmetric: the code type maps to the description type and back. A
                ' round trip such as DebtorCode to DebtorName to DebtorCode returns the starting
                ' type.
                Case enumImportTemplateColumnType.PrincipalCode
                    eRetVal = enumImportTemplateColumnType.PrincipalName
                Case enumImportTemplateColumnType.PrincipalName
                    eRetVal = enumImportTemplateColumnType.PrincipalCode

                Case enumImportTemplateColumnType.DebtorCode
                    eRetVal = enumImportTemplateColumnType.DebtorName
                Case enumImportTemplateColumnType.DebtorName
                    eRetVal = enumImportTemplateColumnType.DebtorCode

                Case enumImportTemplateColumnType.CreditorCode
                    eRetVal = enumImportTemplateColumnType.CreditorName
                Case enumImportTemplateColumnType.CreditorName
                    eRetVal = enumImportTemplateColumnType.CreditorCode

                Case enumImportTemplateColumnType.CustomerGroupCode
                    eRetVal = enumImportTemplateColumnType.CustomerGroupDesc
                Case enumImportTemplateColumnType.CustomerGroupDesc
                    eRetVal = enumImportTemplateColumnType.CustomerGroupCode

                Case enumImportTemplateColumnType.ChargeTypeCode
                    eRetVal = enumImportTemplateColumnType.ChargeTypeDesc
                Case enumImportTemplateColumnType.ChargeTypeDesc
                    eRetVal = enumImportTemplateColumnType.ChargeTypeCode

                Case enumImportTemplateColumnType.CommodityCode
                    eRetVal = enumImportTemplateColumnType.CommodityDesc
                Case enumImportTemplateColumnType.CommodityDesc
                    eRetVal = enumImportTemplateColumnType.CommodityCode

                Case enumImportTemplateColumnType.UnitOfMeasureCode
                    eRetVal = enumImportTemplateColumnType.UnitOfMeasureDesc
                Case enumImportTemplateColumnType.UnitOfMeasureDesc
                    eRetVal = enumImportTemplateColumnType.UnitOfMeasureCode

                Case enumImportTemplateColumnType.ProductCode
                    eRetVal = enumImportTemplateColumnType.ProductShortDesc
                Case enumImportTemplateColumnType.ProductShortDesc
                    eRetVal = enumImportTemplateColumnType.ProductCode

                Case enumImportTemplateColumnType.ProductGroupCode
                    eRetVal = enumImportTemplateColumnType.ProductGroupDesc
                Case enumImportTemplateColumnType.ProductGroupDesc
                    eRetVal = enumImportTemplateColumnType.ProductGroupCode

                Case enumImportTemplateColumnType.ProductTypeCode
                    eRetVal = enumImportTemplateColumnType.ProductTypeDesc
                Case enumImportTemplateColumnType.ProductTypeDesc
                    eRetVal = enumImportTemplateColumnType.ProductTypeCode

                Case enumImportTemplateColumnType.ProductStyleCode
                    eRetVal = enumImportTemplateColumnType.ProductStyleDesc
                Case enumImportTemplateColumnType.ProductStyleDesc
                    eRetVal = enumImportTemplateColumnType.ProductStyleCode

                Case enumImportTemplateColumnType.WarehouseCode
                    eRetVal = enumImportTemplateColumnType.WarehouseDesc
                Case enumImportTemplateColumnType.WarehouseDesc
                    eRetVal = enumImportTemplateColumnType.WarehouseCode

                Case enumImportTemplateColumnType.ServiceCode
                    eRetVal = enumImportTemplateColumnType.ServiceDesc
                Case enumImportTemplateColumnType.ServiceDesc
                    eRetVal = enumImportTemplateColumnType.ServiceCode

                Case enumImportTemplateColumnType.ServiceCodeTypeCode
                    eRetVal = enumImportTemplateColumnType.ServiceCodeTypeDesc
                Case enumImportTemplateColumnType.ServiceCodeTypeDesc
                    eRetVal = enumImportTemplateColumnType.ServiceCodeTypeCode

                Case enumImportTemplateColumnType.DepotFromCode
                    eRetVal = enumImportTemplateColumnType.DepotFromName
                Case enumImportTemplateColumnType.DepotFromName
                    eRetVal = enumImportTemplateColumnType.DepotFromCode

                Case enumImportTemplateColumnType.ChargeZoneCode
                    eRetVal = enumImportTemplateColumnType.ChargeZoneDesc
                Case enumImportTemplateColumnType.ChargeZoneDesc
                    eRetVal = enumImportTemplateColumnType.ChargeZoneCode

                Case enumImportTemplateColumnType.PricingItemCode
                    eRetVal = enumImportTemplateColumnType.PricingItemDesc
                Case enumImportTemplateColumnType.PricingItemDesc
                    eRetVal = enumImportTemplateColumnType.PricingItemCode

                Case enumImportTemplateColumnType.TransportModeCode
                    eRetVal = enumImportTemplateColumnType.TransportModeDesc
                Case enumImportTemplateColumnType.TransportModeDesc
                    eRetVal = enumImportTemplateColumnType.TransportModeCode

                Case enumImportTemplateColumnType.SubcontractorCode
                    eRetVal = enumImportTemplateColumnType.SubcontractorDesc
                Case enumImportTemplateColumnType.SubcontractorDesc
                    eRetVal = enumImportTemplateColumnType.SubcontractorCode

                Case enumImportTemplateColumnType.SubcontractorZoneCode
                    eRetVal = enumImportTemplateColumnType.SubcontractorZoneDesc
                Case enumImportTemplateColumnType.SubcontractorZoneDesc
                    eRetVal = enumImportTemplateColumnType.SubcontractorZoneCode

                Case enumImportTemplateColumnType.PackageTypeCode
                    eRetVal = enumImportTemplateColumnType.PackageTypeDesc
                Case enumImportTemplateColumnType.PackageTypeDesc
                    eRetVal = enumImportTemplateColumnType.PackageTypeCode

                Case enumImportTemplateColumnType.LoadTypeCode
                    eRetVal = enumImportTemplateColumnType.LoadTypeDesc
                Case enumImportTemplateColumnType.LoadTypeDesc
                    eRetVal = enumImportTemplateColumnType.LoadTypeCode

                Case enumImportTemplateColumnType.VehicleTypeCode
                    eRetVal = enumImportTemplateColumnType.VehicleTypeDesc
                Case enumImportTemplateColumnType.VehicleTypeDesc
                    eRetVal = enumImportTemplateColumnType.VehicleTypeCode

                Case enumImportTemplateColumnType.RouteCode
                    eRetVal = enumImportTemplateColumnType.RouteDesc
                Case enumImportTemplateColumnType.RouteDesc
                    eRetVal = enumImportTemplateColumnType.RouteCode

                Case enumImportTemplateColumnType.FreightTypeCode
                    eRetVal = enumImportTemplateColumnType.FreightTypeDesc
                Case enumImportTemplateColumnType.FreightTypeDesc
                    eRetVal = enumImportTemplateColumnType.FreightTypeCode

                Case enumImportTemplateColumnType.CarrierCode
                    eRetVal = enumImportTemplateColumnType.CarrierDesc
                Case enumImportTemplateColumnType.CarrierDesc
                    eRetVal = enumImportTemplateColumnType.CarrierCode

                Case enumImportTemplateColumnType.DriverCode
                    eRetVal = enumImportTemplateColumnType.DriverDesc
                Case enumImportTemplateColumnType.DriverDesc
                    eRetVal = enumImportTemplateColumnType.DriverCode

                ' This pairing is one-way only. ProdCostPrice has no case of its own, so it
                ' returns Unknown rather than ProdUOMCostPrice.
                Case enumImportTemplateColumnType.ProdUOMCostPrice
                    eRetVal = enumImportTemplateColumnType.ProdCostPrice
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRetVal
    End Function
    ''' <summary>
    ''' 20220420 - a file column that already carries the error description column name is renamed to the first free numbered name (ERROR_DESCRIPTION1/2/3...)
    ''' </summary>
    Private Sub RenameErrorDescColumn(columnNames As List(Of String))
        ' Works on the caller's list in place, so the caller sees the new name directly in its own
        ' column list.
        Try
            For Each FName In columnNames
                ' The match against the error description column name ignores case, so a file
                ' column such as error_description is also moved aside.
                If _sErrDescColumnName.ToUpper = FName.ToUpper Then
                    '20220113 - the nominal ERROR_DESCRIPTION column name MUST EXIST USERWISE - but FIRST check if this exact column name exists anywhere that matters in this file! We handle this as follows:
                    Dim sBackupNameBase As String = ""
                    ' Numbering starts at 1 and rises until a name is free. For example, if the
                    ' file has ERROR_DESCRIPTION and ERROR_DESCRIPTION1, the clashing column
                    ' becomes ERROR_DESCRIPTION2. This free-name check is case-sensitive.
                    Dim iAIndex As Integer = 1
                    sBackupNameBase = _sErrDescColumnName & iAIndex.ToString
                    While (From col In columnNames Where col = sBackupNameBase).Count > 0
                        iAIndex += 1
                        sBackupNameBase = _sErrDescColumnName & iAIndex.ToString
                    End While
                    'to swap them is to lose the data in the original file, so just rename the original ahead of the swap, fully
                    columnNames(columnNames.IndexOf(FName)) = sBackupNameBase
                    FName = sBackupNameBase
                    ' Only the first clashing column is renamed. Leaving the loop straight after
                    ' the write also avoids continuing an enumeration over a list that was just
                    ' changed.
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Errors are reported and not rethrown, so the list may be left unchanged.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' defines a new import template code as a copy of this one
    ''' </summary>
    ''' <param name="sNewTemplateCode"></param>
    ''' <returns></returns>
    ''' <remarks>suggested logic:
    ''' - FAIL if a template code exists by the new name
    ''' - CREATE the import template code [and return the ID of the template]
    ''' - COPY the template map to the new template ID
    ''' </remarks>
    Public Function CopyToNewTemplate(sNewTemplateCode As String) As Boolean
        ' The result stays False on every early exit: no template loaded, the new code already
        ' taken, or the transaction not started.
        Dim bRetVal As Boolean = False
        Try
            If Me.TemplateID = Nothing Then
                '20230417
                Exit Try
            End If
            Dim lNewTemplateNameID As Long
            Dim sSQL As String = ""
            Dim dv As DataView
            ' The same reset runs again in Finally, so the copy works between two resets of
            ' clsParamVar.
            clsParamVar.Reset(_typConnection)
            ' The field counts use -1 to mean not yet loaded. GetSQL_Insert_Param needs them: with
            ' -1, its column loops run zero times and no TextField/NumField/FlagField/DateField
            ' columns are copied.
            If _iNumDateFields = -1 Then
                _iNumDateFields = _typConnection.prmParameters.GetNumberDateFields
                _iNumFlagFields = _typConnection.prmParameters.GetNumberFlagFields
                _iNumNumericFields = _typConnection.prmParameters.GetNumberNumFields
                _iNumTextFields = _typConnection.prmParameters.GetNumberTextFields
            End If
            ' A non-empty ID for the new code means that a template with this name already exists,
            ' so the copy is refused before any transaction is opened.
            If clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_NAMES", ReturnTypes.Code, sNewTemplateCode, ReturnTypes.ID, False, False) <> "" Then
                Exit Try
            End If
            ' If the transaction cannot be started, nothing has been written and the function
            ' returns False without rolling back.
            bRetVal = _typConnection.dbcConnector.BeginTransaction
            If bRetVal = False Then
                Exit Try
            End If
            ' Val turns an empty or non-numeric lookup into 0, and that value is carried into the
            ' new name row's Numfield1.
            Dim lOldTemplateNameID As Long = Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_NAMES", ReturnTypes.ID, Me.TemplateID, ReturnTypes.NumField1, False, False).ToString)

            sSQL = " SELECT * FROM "
            ' The field rows of the old template are read before the new name row is inserted.
            ' They are linked by Numfield1 holding the template ID.
            sSQL = sSQL & " Param WHERE Param = 'IMPORT_TEMPLATE_FIELDS' AND Numfield1 = " & Me.TemplateID 'this is to check the @old version
            dv = _typConnection.dbcConnector.GetDataView(sSQL)
            'first, we create the template code itself
            sSQL = " INSERT INTO [Param] " & vbNewLine
            sSQL = sSQL & " ([Param],[Code],[Description],[IsModified],[LastUpdated],[UserID],[Active],[Numfield1]) " & vbNewLine
            sSQL = sSQL & " VALUES " & vbNewLine
            ' Every text value passes through Str2SQL. The user ID and the old Numfield1 are
            ' appended as plain numbers.
            sSQL = sSQL & "(" & _typConnection.dbcConnector.Str2SQL("IMPORT_TEMPLATE_NAMES") & vbNewLine
            sSQL = sSQL & "," & _typConnection.dbcConnector.Str2SQL(sNewTemplateCode) & vbNewLine
            sSQL = sSQL & "," & _typConnection.dbcConnector.Str2SQL(sNewTemplateCode) & vbNewLine
            sSQL = sSQL & ",1" & vbNewLine
            sSQL = sSQL & ",GETDATE() " & vbNewLine
            sSQL = sSQL & "," & _typConnection.chlHandler.UserID.ToString & vbNewLine
            sSQL = sSQL & ",1" & vbNewLine
            sSQL = sSQL & "," & lOldTemplateNameID.ToString & vbNewLine
            sSQL = sSQL & ") "

            ' bRetVal is cleared here, so only a successful insert with a positive identity lets
            ' the copy continue.
            bRetVal = False
            If _typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                ' The identity is read straight after the insert, so it belongs to the new
                ' IMPORT_TEMPLATE_NAMES row. It becomes Numfield1 for every copied detail row.
                lNewTemplateNameID = _typConnection.dbcConnector.Identity
                If lNewTemplateNameID > 0 Then
                    bRetVal = True
                End If
            Else
                ' The error is reported and cleared here. The loop below still builds its SQL, but
                ' bRetVal is False, so nothing more is executed and the copy is rolled back.
                _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
            End If
            'second, copy over the details of this template import format
            sSQL = ""
            ' All row inserts for a group are gathered into one batch of statements and executed
            ' in a single ExecSQL call.
            Dim sCode As String = ""
            'copy the import template lines and clean them up ready for using as new lines
            For Each orow As System.Data.DataRowView In dv
                Dim iCnt As Integer = 0
                ' Each copied row is pointed at the new template through Numfield1 before its
                ' INSERT text is built.
                orow("ID") = 0
                orow("Numfield1") = lNewTemplateNameID
                sCode = orow("Code")
                ' Codes in the group must not repeat. The suffix is always added to the original
                ' code, not to the last attempt. For example, if FIELD and FIELD1 both exist, the
                ' row gets FIELD2.
                While (Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_FIELDS", ReturnTypes.Code, sCode, ReturnTypes.ID, False, False).ToString) > 0.0)
                    iCnt += 1
                    sCode = orow("Code") & iCnt.ToString
                End While
                orow("Code") = sCode
                ' A row that fails to build contributes an empty string, and the copy is then
                ' rolled back.
                Dim sRowSQL As String = GetSQL_Insert_Param(orow.Row, _typConnection.chlHandler)
                If sRowSQL = "" Then bRetVal = False
                ' Rows are separated by newlines. An empty string from a failed row adds only a
                ' blank line, but bRetVal is already False by then.
                sSQL = sSQL & sRowSQL & vbNewLine
            Next

            'copy all of the values into actual params and if any fail, just set the pertinent flag to False so we can roll back
            If bRetVal = True Then bRetVal = _typConnection.dbcConnector.ExecSQL(sSQL)

            '20230828
            If bRetVal = True Then
                'repeat the exercise for IMPORT_TEMPLATE_ORDER
                sSQL = " SELECT * FROM "
                ' The order rows of the old template are copied in the same way as the field rows,
                ' re-linked to the new template ID.
                sSQL = sSQL & " Param WHERE Param = 'IMPORT_TEMPLATE_ORDER' AND Numfield1 = " & Me.TemplateID 'this is to check the @old version
                dv = _typConnection.dbcConnector.GetDataView(sSQL)
                sSQL = ""
                For Each orow As System.Data.DataRowView In dv
                    Dim iCnt As Integer = 0
                    orow("ID") = 0
                    orow("Numfield1") = lNewTemplateNameID
                    sCode = orow("Code")
                    ' The uniqueness check is made within IMPORT_TEMPLATE_ORDER, so a code only
                    ' needs to be free inside its own group.
                    While (Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_ORDER", ReturnTypes.Code, sCode, ReturnTypes.ID, False, False).ToString) > 0.0)
                        iCnt += 1
                        sCode = orow("Code") & iCnt.ToString
                    End While
                    orow("Code") = sCode
                    Dim sRowSQL As String = GetSQL_Insert_Param(orow.Row, _typConnection.chlHandler)
                    If sRowSQL = "" Then bRetVal = False
                    ' ExecSQL is called only when at least one order row was built. A template
                    ' without order rows therefore leaves bRetVal True.
                    sSQL = sSQL & sRowSQL & vbNewLine
                Next

                'copy all of the values into actual params and if any fail, just set the pertinent flag to False so we can roll back
                If bRetVal = True And sSQL <> "" Then bRetVal = _typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            '20230828
            If bRetVal = True Then
                'repeat the exercise for IMPORT_TEMPLATE_LINK_PRICING
                sSQL = " SELECT * FROM "
                ' The pricing link rows are handled last, using the same re-linking, code-suffix
                ' and empty-set rules as the order rows.
                sSQL = sSQL & " Param WHERE Param = 'IMPORT_TEMPLATE_LINK_PRICING' AND Numfield1 = " & Me.TemplateID 'this is to check the @old version
                dv = _typConnection.dbcConnector.GetDataView(sSQL)
                sSQL = ""

                For Each orow As System.Data.DataRowView In dv
                    Dim iCnt As Integer = 0
                    orow("ID") = 0
                    orow("Numfield1") = lNewTemplateNameID
                    sCode = orow("Code")
                    While (Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", ReturnTypes.Code, sCode, ReturnTypes.ID, False, False).ToString) > 0.0)
                        iCnt += 1
                        sCode = orow("Code") & iCnt.ToString
                    End While
                    orow("Code") = sCode
                    Dim sRowSQL As String = GetSQL_Insert_Param(orow.Row, _typConnection.chlHandler)
                    If sRowSQL = "" Then bRetVal = False
                    ' Any row that fails to build here also sets bRetVal to False, which leads to
                    ' the rollback below.
                    sSQL = sSQL & sRowSQL & vbNewLine
                Next

                'copy all of the values into actual params and if any fail, just set the pertinent flag to False so we can roll back
                If bRetVal = True And sSQL <> "" Then bRetVal = _typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            ' This is the single commit-or-rollback decision for the whole copy: the name row,
            ' field rows, order rows and pricing link rows are kept or discarded together.
            If bRetVal = False Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                ' After a rollback, bRetVal stays False.
                _typConnection.dbcConnector.RollbackTransaction()
            Else
                ' The commit result becomes the return value, so a failed commit also reports
                ' False.
                bRetVal = _typConnection.dbcConnector.CommitTransaction
            End If
            Exit Try
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception can occur before the transaction starts, so a rollback is attempted
            ' only when a transaction is actually open.
            If _typConnection.dbcConnector.IsInTransaction Then
                _typConnection.dbcConnector.RollbackTransaction()
                bRetVal = False
            End If
            Exit Try
        Finally
            ' Finally runs on every path, including each Exit Try, so the reset also happens after
            ' early refusals.
            clsParamVar.Reset(_typConnection)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' 20220615
    ''' </summary>
    ''' <param name="rowParam"></param>
    ''' <param name="chlHandler"></param>
    ''' <returns></returns>
    Private Function GetSQL_Insert_Param(rowParam As DataRow, chlHandler As CentralHandlerLibrary.Handler) As String
        ' Builds one INSERT INTO [Param] statement from a DataRow copy of an existing Param row.
        ' Errors return an empty string, which callers treat as a failed row.
        Try
            Dim sSQL As String = ""
            ' Without a group name the row cannot be stored. The empty return makes the caller
            ' roll the copy back.
            If rowParam.Item("Param").ToString = "" Then
                chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[Param] cannot be empty.", MsgBoxStyle.Critical)
                Return ""
            End If
            ' The column list and the VALUES list are built in the same fixed order: name columns,
            ' text, numeric, flag, date, then bookkeeping columns. Any new column must be added at
            ' the same position in both lists.
            sSQL = " INSERT INTO [Param] "
            sSQL = sSQL & " ( "
            sSQL = sSQL & " [Param], "
            sSQL = sSQL & " [Code], "
            sSQL = sSQL & " [Description], "

            ' The counts come from the class fields, not from the row. With _iNumTextFields = 3,
            ' TextField1 to TextField3 are listed, and the row must have all three columns or the
            ' value loop throws.
            For i As Integer = 1 To _iNumTextFields
                sSQL = sSQL & " [TextField" & i & "], "
            Next
            For i As Integer = 1 To _iNumNumericFields
                sSQL = sSQL & " [NumField" & i & "], "
            Next
            For i As Integer = 1 To _iNumFlagFields
                sSQL = sSQL & " [FlagField" & i & "], "
            Next
            For i As Integer = 1 To _iNumDateFields
                sSQL = sSQL & " [DateField" & i & "], "
            Next
            sSQL = sSQL & " [Active], "
            sSQL = sSQL & " [LastUpdated], "
            sSQL = sSQL & " [UserID], "
            sSQL = sSQL & " [IsModified] "
            sSQL = sSQL & " ) "
            sSQL = sSQL & " VALUES "
            sSQL = sSQL & " ( "
            ' Text values go through Str2SQL. Numeric and flag values below are appended as their
            ' plain ToString form.
            sSQL = sSQL & chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Param").ToString) & ", "
            sSQL = sSQL & chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Code").ToString) & ", "
            sSQL = sSQL & chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Description").ToString) & ", "
            For i As Integer = 1 To _iNumTextFields
                sSQL = sSQL & chlHandler.DatabaseObject.Str2SQL(rowParam.Item("TextField" & i).ToString) & ", "
            Next
            For i As Integer = 1 To _iNumNumericFields
                sSQL = sSQL & rowParam.Item("NumField" & i).ToString & ", "
            Next
            For i As Integer = 1 To _iNumFlagFields
                sSQL = sSQL & rowParam.Item("FlagField" & i).ToString & ", "
            Next
            For i As Integer = 1 To _iNumDateFields
                ' Only the date loop checks that the column exists and is non-null; a missing or
                ' null date becomes SQL NULL.
                If rowParam.Table.Columns.Contains("DateField" & i) AndAlso Not IsDBNull(rowParam.Item("DateField" & i)) Then
                    sSQL = sSQL & chlHandler.DatabaseObject.Date2SQL(CDate(rowParam.Item("DateField" & i))) & ", "
                Else
                    sSQL = sSQL & " NULL, "
                End If
            Next
            sSQL = sSQL & " " & rowParam.Item("Active").ToString & ", "
            ' LastUpdated keeps the source row's timestamp, unlike the template name insert in
            ' CopyToNewTemplate, which uses GETDATE().
            sSQL = sSQL & " " & chlHandler.DatabaseObject.Date2SQL(CDate(rowParam.Item("LastUpdated"))) & ", "
            ' UserID is taken from the handler's security object, so copied rows record the
            ' current user rather than the original author.
            sSQL = sSQL & " " & chlHandler.SecurityObject.UserID & ", "
            sSQL &= " " & rowParam.Item("IsModified") & " "
            sSQL = sSQL & " ) "
            Return sSQL
        Catch ex As Exception
            ' Returning an empty string here makes CopyToNewTemplate set its flag to False and
            ' roll back the whole copy.
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

End Class
