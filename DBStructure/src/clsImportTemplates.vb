' Maps values found in columns of an imported file to target records, and binds incoming field
' names to the current template's parameter rows. GetInField supplies each field's IncomingField,
' whose MapMatrix holds FieldMapsDict (keyed by upper-cased cell values) and the name of the Param
' list that stores the value maps. FindEndPointMapping resolves that list to an end point: either
' a reference table reached through a menu name, or another Param list. GetImportCellMappedValue
' reads a map, AddColumnValueMapping and AddMapValueToParam write one, and
' RemoveColumnValueMapping deletes one and reloads the template. Every method catches its
' exceptions, reports them through chlHandler.Err_Handler and returns a status or flag instead of
' rethrowing.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsImport
    Implements IDisposable
#Region "Variables"
#End Region

    ''' <summary>
    ''' Returns the cell's import status and, for a mapped cell whose stored target still resolves,
    ''' the target's ID and code through the ByRef arguments. It relies on GetImportCellStatus for
    ''' the status and on FindEndPointMapping to decide how the stored MapToID is turned back into a
    ''' code.
    ''' </summary>
    Public Function GetImportCellMappedValue(sFieldName As String, drImportRow As DataRow, ByRef sMappedTo As String, Optional ByRef lMappedToID As Long = 0) As enumImportCellStatus
        ' Stays None when the field name is unknown, so callers get None and empty outputs in that
        ' case.
        Dim enState As enumImportCellStatus = enumImportCellStatus.None
        Try
            ' Outputs are cleared first, so every early exit or caught error leaves them as 0 and
            ' "".
            lMappedToID = 0
            sMappedTo = ""

            Dim typField As clsImport.IncomingField = Me.GetInField(sFieldName)
            If typField Is Nothing Then
                Return enState
            End If

            ' The implicit conversion to String throws on a DBNull cell; the catch then reports it
            ' and the function returns None, because the status has not been read yet.
            Dim sFieldVal As String = drImportRow(typField.InColumnName)

            enState = Me.GetImportCellStatus(sFieldName, drImportRow)

            ' Only cells that need or already have a map are resolved; any other status is
            ' returned with empty outputs.
            If enState = enumImportCellStatus.MapRequired Or enState = enumImportCellStatus.MapAssigned Then
                Dim tmFieldMap As New clsImport.TemplateMap.FieldMap
                Dim bFieldMapExists As Boolean

                ' Dictionary keys are upper-case cell values, so a cell "abc" finds the map stored
                ' under "ABC".
                If typField.MapMatrix.FieldMapsDict.ContainsKey(sFieldVal.ToUpper) Then
                    tmFieldMap = typField.MapMatrix.FieldMapsDict.Item(sFieldVal.ToUpper)
                    bFieldMapExists = True
                End If

                Dim sMapUsingParamName As String = typField.MapMatrix.MapUsingParamName

                ' A map is resolved only when the field names a map Param list and this cell value
                ' has an entry in it.
                If sMapUsingParamName <> "" And bFieldMapExists Then
                    Dim bLinksToReferenceTable As Boolean
                    Dim sParamNameContainingEndValue As String = ""
                    Dim sRefTableMenuName As String = ""

                    If Me.FindEndPointMapping(sMapUsingParamName, bLinksToReferenceTable, sParamNameContainingEndValue, sRefTableMenuName) Then
                        Dim atbMapValueTextBox As New AdvancedTextBox.AdvancedTextBox
                        atbMapValueTextBox.CentralHandler = _typConnection.chlHandler

                        ' For reference-table targets, the details object tells the text box which
                        ' kind of record MapToID identifies; it is chosen from the mapped column's
                        ' type.
                        If bLinksToReferenceTable Then
                            Select Case typField.MapMatrix.ColumnType.Type
                                Case enumImportTemplateColumnType.FromPUDAreaCode, enumImportTemplateColumnType.ToPUDAreaCode
                                    atbMapValueTextBox.DetailsObject = New clsPickupDeliveryArea
                                Case enumImportTemplateColumnType.DebtorCode, enumImportTemplateColumnType.DebtorName
                                    atbMapValueTextBox.DetailsObject = New clsDebtor
                                Case enumImportTemplateColumnType.ChargeZoneCode, enumImportTemplateColumnType.ChargeZoneDesc
                                    atbMapValueTextBox.DetailsObject = New clsChargeZone
                                Case enumImportTemplateColumnType.PrincipalCode
                                    atbMapValueTextBox.DetailsObject = New clsPrincipal
                                Case enumImportTemplateColumnType.DriverCode, enumImportTemplateColumnType.DriverDesc
                                    atbMapValueTextBox.DetailsObject = New clsDriver
                                Case enumImportTemplateColumnType.CreditorCode, enumImportTemplateColumnType.CreditorName
                                    atbMapValueTextBox.DetailsObject = New clsCreditor
                                ' Carrier columns share the creditor details object.
                                Case enumImportTemplateColumnType.CarrierCode,
                                    enumImportTemplateColumnType.CarrierDesc
                                    atbMapValueTextBox.DetailsObject = New clsCreditor
                                Case enumImportTemplateColumnType.RouteCode, enumImportTemplateColumnType.RouteDesc
                                    atbMapValueTextBox.DetailsObject = New clsRouteHeader
                                Case enumImportTemplateColumnType.SubcontractorCode, enumImportTemplateColumnType.SubcontractorDesc
                                    atbMapValueTextBox.DetailsObject = New clsSubcontractor
                                Case enumImportTemplateColumnType.SubcontractorZoneCode, enumImportTemplateColumnType.SubcontractorZoneDesc
                                    atbMapValueTextBox.DetailsObject = New clsTMS_SubcontractorZone
                                Case enumImportTemplateColumnType.DepotFromCode,
                                    enumImportTemplateColumnType.DepotFromName,
                                    enumImportTemplateColumnType.DepotToCode,
                                    enumImportTemplateColumnType.DepotToDesc
                                    atbMapValueTextBox.DetailsObject = New clsTMS_Depot
                                Case enumImportTemplateColumnType.WarehouseCode, enumImportTemplateColumnType.WarehouseDesc
                                    atbMapValueTextBox.DetailsObject = New clsWarehouse
                                Case enumImportTemplateColumnType.SenderReceiver
                                    atbMapValueTextBox.DetailsObject = New clsSenderReceiver
                                Case enumImportTemplateColumnType.ProductCode
                                    atbMapValueTextBox.DetailsObject = New clsProduct
                                Case enumImportTemplateColumnType.ExtraCharge
                                    atbMapValueTextBox.DetailsObject = New clsExtraCharge
                                ' These four column types set no details object, but they still go
                                ' on to PopulateDetails with only the menu name and ID.
                                Case enumImportTemplateColumnType.OverDimensionType,
                                    enumImportTemplateColumnType.FromDeliveryZoneCode,
                                    enumImportTemplateColumnType.ToDeliveryZoneCode,
                                    enumImportTemplateColumnType.TransportModeCode
                                ' Any column type not listed here raises an error, which the catch
                                ' reports; the already computed status is still returned.
                                Case Else
                                    Throw New Exception("Error: missing DetailsObject in GetImportCellMappedValue for " & typField.MapMatrix.ColumnType.Type.ToString)
                            End Select
                            atbMapValueTextBox.MenuName = sRefTableMenuName
                            ' The stored MapToID seeds the lookup; if PopulateDetails leaves ID
                            ' above 0, the target still resolves and its code becomes the result.
                            atbMapValueTextBox.ID = tmFieldMap.MapToID
                            atbMapValueTextBox.PopulateDetails()
                            If atbMapValueTextBox.ID > 0 Then
                                bFieldMapExists = True
                                lMappedToID = atbMapValueTextBox.ID
                                sMappedTo = atbMapValueTextBox.Code

                                ' FieldMap is a reference type here (it is tested with Is Nothing
                                ' elsewhere), so this refreshes the entry held in FieldMapsDict
                                ' with the current code and description.
                                tmFieldMap.MapToCode = atbMapValueTextBox.Code
                                tmFieldMap.MapToDesc = atbMapValueTextBox.Description
                            End If
                        Else
                            ' When the target is another Param list, the text box looks the ID up
                            ' in the list named by FindEndPointMapping instead of through a menu.
                            atbMapValueTextBox.ParamName = sParamNameContainingEndValue
                            atbMapValueTextBox.ID = tmFieldMap.MapToID
                            atbMapValueTextBox.PopulateDetails()
                            If atbMapValueTextBox.ID > 0 Then
                                bFieldMapExists = True
                                lMappedToID = atbMapValueTextBox.ID
                                sMappedTo = atbMapValueTextBox.Code

                                tmFieldMap.MapToCode = atbMapValueTextBox.Code
                                tmFieldMap.MapToDesc = atbMapValueTextBox.Description
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The status is returned whether or not a mapped value was found; callers check
        ' lMappedToID or sMappedTo to tell.
        Return enState
    End Function

    ''' <summary>
    ''' Lets the user browse and pick the extra-link Param row for this field's column type in the
    ''' current template, and warns with message clsImport_22 when a different row than the current
    ''' one is chosen. Returns False without saved template, pricing, column type or a supported
    ''' destination.
    ''' </summary>
    Public Function LinkFieldToExtraLinks(sFieldName As String) As Boolean
        Dim bSuccess As Boolean
        Try
            ' A template must be saved (ID above 0) before anything can be linked to it.
            If Me.TemplateID > 0 Then
            Else
                GoTo GP_EXIT
            End If

            Dim typField As IncomingField = Me.GetInField(sFieldName)
            Dim sParam As String = ""

            ' An unknown field name leaves typField as Nothing; the property access then throws
            ' and the catch reports it, returning False.
            If typField.MapMatrix Is Nothing Then GoTo GP_EXIT
            If typField.MapMatrix.Pricing Is Nothing Then GoTo GP_EXIT
            If typField.MapMatrix.ColumnType Is Nothing Then GoTo GP_EXIT
            ' The destination decides which link list is browsed; any other destination exits with
            ' False.
            Select Case Me.ImportDestination
                Case enumImportGenDestinationType.Pricing_General
                    sParam = "IMPORT_TEMPLATE_LINK_PRICING"

                Case enumImportGenDestinationType.DebtorTracking, enumImportGenDestinationType.DebtorSpecialImport
                    sParam = "IMPORT_TEMPLATE_LINK_PRODUCT"
                Case Else
                    GoTo GP_EXIT
            End Select
            Dim lCurrentValue As Long
            Dim sIncomingValue As String = ""
            Dim ht As New Hashtable

            Dim iColType As Long
            iColType = typField.MapMatrix.ColumnType.ID
            ' Restricts the browser to rows of this template and column type, e.g. template 7 and
            ' column type 12 give " Numfield1 = 7 AND Numfield2 = 12".
            Dim sInnerSql As String = " Numfield1 = " & Me.TemplateID.ToString
            sInnerSql &= " AND Numfield2 = " & iColType.ToString
            ' Val turns an empty or non-numeric lookup result into 0, so "no current link"
            ' compares as 0.
            lCurrentValue = Val(clsParamVar.GetValue(_typConnection, sParam, ReturnTypes.NumField1, iColType.ToString, ReturnTypes.ID, False).ToString)
            ht("INNERSQL") = sInnerSql
            Dim lNewID As Long
            ' lNewID comes back as the picked row's ID, or stays 0 when nothing is picked.
            _typConnection.prmParameters.BrowseParameter(sParam, lNewID, sIncomingValue, ht)
            ' Only the warning is shown here; no Param row is written by this method.
            If lNewID > 0 And Not (lNewID = lCurrentValue) Then
                _typConnection.chlHandler.MLMsg_Handler("clsImport_22", MsgBoxStyle.Exclamation)
            End If
            ' Success means the browse ran without error, whether or not a row was picked.
            bSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Lets the user pick which IMPORT_TEMPLATE_FIELDS row of the current template this incoming
    ''' field name belongs to, moves the name off the previously linked row, and copies it into the
    ''' matching IMPORT_TEMPLATE_ORDER row. Returns True only when the final update ran; choosing
    ''' nothing or the row already linked returns False.
    ''' </summary>
    Public Function LinkFieldToTemplate(sFieldName As String) As Boolean
        Dim bSuccess As Boolean
        Try
            If Me.TemplateID > 0 Then
            Else
                GoTo GP_EXIT
            End If
            ' The browser is limited to field rows of this template.
            Dim sInnerSQL As String = " Numfield1 = " & Me.TemplateID.ToString
            Dim sIncomingValue As String = ""
            Dim ht As New Hashtable

            Dim typField As clsImport.IncomingField = Me.GetInField(sFieldName)
            ' The browser is pre-filled with the field name only for fields that already have a
            ' map matrix.
            If Not typField Is Nothing Then
                If Not typField.MapMatrix Is Nothing Then
                    sIncomingValue = sFieldName
                End If
            End If

            Dim lCurrentValue As Long = 0
            Dim dvOrder As DataView = Me._typConnection.prmParameters.GetParamDataView("IMPORT_TEMPLATE_FIELDS", False, False)
            ' The current link is the template row whose Textfield1 holds this field name.
            dvOrder.RowFilter = " Numfield1 = " & Me.TemplateID.ToString & " AND Textfield1 = " & Me._typConnection.dbcConnector.Str2RowFilter(sFieldName)
            ' RowFilter string comparisons follow the table's case sensitivity, so the exact
            ' string compare makes sure a single row really holds this name in the same case.
            If dvOrder.Count = 1 AndAlso sFieldName = dvOrder.Item(0)("Textfield1").ToString Then
                lCurrentValue = CLng(dvOrder.Item(0)("ID"))
            End If

            ht("INNERSQL") = sInnerSQL
            Dim lNewID As Long
            ' lNewID receives the picked row's ID, 0 if the browse is cancelled.
            _typConnection.prmParameters.BrowseParameter("IMPORT_TEMPLATE_FIELDS", lNewID, sIncomingValue, ht)

            ' TextField15 of the picked row names its entry in IMPORT_TEMPLATE_ORDER; it is read
            ' before the change check, so it is fetched even when nothing is picked.
            Dim sOrderParam As String = clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_FIELDS", ReturnTypes.ID, lNewID, ReturnTypes.TextField15)

            ' Nothing is written unless a row was picked and it differs from the one already
            ' linked.
            If lNewID > 0 And Not (lNewID = lCurrentValue) Then
                Dim sSQL As String = ""
                If lCurrentValue > 0 Then
                    sSQL = " UPDATE [Param] " & vbNewLine
                    sSQL &= " SET [IsModified] = 1 " & vbNewLine
                    sSQL &= " ,[LastUpdated] = GETDATE() " & vbNewLine
                    sSQL &= " ,[UserID] = " & Me._typConnection.chlHandler.UserID.ToString & vbNewLine
                    sSQL &= " ,[Active] = 1 " & vbNewLine
                    ' Renames the old link so its Textfield1 no longer matches the field name,
                    ' e.g. Description "Weight" and field "WT" give "Weight was (WT)".
                    sSQL &= " ,[Textfield1] = [Description] + ' was (' + " & _typConnection.dbcConnector.Str2SQL(sFieldName) & " + ')'" & vbNewLine
                    sSQL &= " WHERE ID = " & lCurrentValue.ToString & vbNewLine

                    ' A failure here is reported but does not stop the new link; bSuccess is
                    ' overwritten by the next update.
                    bSuccess = Me._typConnection.dbcConnector.ExecSQL(sSQL)

                    If bSuccess = False Then
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        _typConnection.dbcConnector.ClearErrorException()
                    End If
                End If

                ' Stores the field name on the picked row, which makes it the current link for
                ' later calls.
                sSQL = " UPDATE [Param] " & vbNewLine
                sSQL &= " SET [IsModified] = 1 " & vbNewLine
                sSQL &= " ,[LastUpdated] = GETDATE() " & vbNewLine
                sSQL &= " ,[UserID] = " & Me._typConnection.chlHandler.UserID.ToString & vbNewLine
                sSQL &= " ,[Active] = 1 " & vbNewLine
                sSQL &= " ,[Textfield1] = " & _typConnection.dbcConnector.Str2SQL(sFieldName) & vbNewLine
                sSQL &= " WHERE ID = " & lNewID.ToString & vbNewLine

                bSuccess = Me._typConnection.dbcConnector.ExecSQL(sSQL)

                If bSuccess = False Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()
                    GoTo GP_EXIT
                End If

                ' Finds the order row of this template whose TextField1 equals the picked row's
                ' TextField15 value.
                Dim sFilter As String = "TextField1 = " & _typConnection.dbcConnector.Str2RowFilter(sOrderParam)
                sFilter &= " AND Numfield1 = " & Me.TemplateID
                ' Val yields 0 when no order row matches, which skips the order update and leaves
                ' the earlier result in bSuccess.
                Dim lOrderParamID As Long = Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_ORDER", sFilter, ReturnTypes.ID))
                If lOrderParamID > 0 Then
                    sSQL = " UPDATE [Param] " & vbNewLine
                    sSQL &= " SET [IsModified] = 1 " & vbNewLine
                    sSQL &= " ,[LastUpdated] = GETDATE() " & vbNewLine
                    sSQL &= " ,[UserID] = " & Me._typConnection.chlHandler.UserID.ToString & vbNewLine
                    sSQL &= " ,[Active] = 1 " & vbNewLine
                    sSQL &= " ,[Textfield1] = " & _typConnection.dbcConnector.Str2SQL(sFieldName) & vbNewLine
                    sSQL &= " WHERE ID = " & lOrderParamID.ToString & vbNewLine

                    bSuccess = Me._typConnection.dbcConnector.ExecSQL(sSQL)

                    If bSuccess = False Then
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        _typConnection.dbcConnector.ClearErrorException()
                        GoTo GP_EXIT
                    End If
                    ' The order list's cached values are reset so later reads see the new
                    ' Textfield1.
                    clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_ORDER")
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Deletes the stored value map for this row's cell in the given field, after a Yes/No
    ''' confirmation unless bDoNoPrompt is True. Returns False when there is no saved template, no
    ''' known field, no map for the value, or the user answers No.
    ''' </summary>
    Public Function RemoveColumnValueMapping(sFieldName As String, drImportRow As DataRow, bDoNoPrompt As Boolean)
        Dim bSuccess As Boolean = False
        Try
            If Me.TemplateID > 0 Then
            Else
                GoTo GP_EXIT
            End If

            Dim typField As clsImport.IncomingField = Me.GetInField(sFieldName)
            If typField Is Nothing Then GoTo GP_EXIT

            Dim tmMap As New clsImport.TemplateMap.FieldMap
            Dim bFieldMapExists As Boolean = False

            ' The map is found by the cell value, upper-cased as the dictionary keys are.
            Dim sIncomingValue As String = drImportRow(typField.InColumnName).ToString.ToUpper
            Dim sParamName As String = ""

            ' Only fields with a map Param list can hold maps; sParamName stays empty otherwise.
            If Not typField.MapMatrix Is Nothing Then
                If typField.MapMatrix.MapUsingParamName <> "" Then
                    If typField.MapMatrix.FieldMapsDict.ContainsKey(sIncomingValue) Then
                        tmMap = typField.MapMatrix.FieldMapsDict.Item(sIncomingValue)
                        bFieldMapExists = True
                    End If
                    sParamName = typField.MapMatrix.MapUsingParamName
                End If
            End If

            ' With no map for this cell value nothing is asked or deleted and the result stays
            ' False.
            If bFieldMapExists Then
                If bDoNoPrompt = False Then
                    ' Message clsImport_13 is shown with the field name and the mapped code;
                    ' answering No leaves the map in place.
                    If _typConnection.chlHandler.MLMsg_Handler("clsImport_13", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo, New String() {sFieldName, tmMap.MapToCode}) = MsgBoxResult.No Then
                        bSuccess = False
                        GoTo GP_EXIT
                    End If
                End If

                Dim sSQL As String = ""
                ' The map row is matched by the stored FieldValue and MapToID, not by the
                ' upper-cased dictionary key.
                sSQL = "DELETE Param WHERE Param = " & _typConnection.dbcConnector.Str2SQL(sParamName)
                sSQL &= " AND Code = " & _typConnection.dbcConnector.Str2SQL(tmMap.FieldValue)
                sSQL &= " AND Numfield1 = " & tmMap.MapToID.ToString

                ' The delete runs inside a transaction; if it cannot start, the error is reported
                ' and nothing is executed.
                bSuccess = _typConnection.dbcConnector.BeginTransaction
                If bSuccess = False Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo GP_EXIT
                End If

                bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)

                If bSuccess Then
                    bSuccess = _typConnection.dbcConnector.CommitTransaction
                    If bSuccess Then
                        ' After commit, the Param cache for the list is reset and the template
                        ' reloaded, so FieldMapsDict no longer holds the deleted map.
                        clsParamVar.Reset(_typConnection, sParamName)
                        LoadImportTemplate()
                    End If
                Else
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.RollbackTransaction()
                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Asks the user for the target of a cell value in this field and saves it as a value map,
    ''' updating any map already stored for that value. The target is chosen through a menu lookup
    ''' or a Param browser, depending on FindEndPointMapping.
    ''' </summary>
    Public Function AddColumnValueMapping(sFieldName As String, oValue As Object) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typField As clsImport.IncomingField = Me.GetInField(sFieldName)
            If typField Is Nothing Then GoTo GP_EXIT

            Dim sParamName As String = ""
            Dim tmMap As New clsImport.TemplateMap.FieldMap
            If Not typField.MapMatrix Is Nothing Then
                If typField.MapMatrix.MapUsingParamName <> "" Then
                    ' The existing map is looked up with the value's ToString as given; when none
                    ' matches, tmMap stays a new, empty FieldMap.
                    If typField.MapMatrix.FieldMapsDict.ContainsKey(oValue.ToString) Then
                        tmMap = typField.MapMatrix.FieldMapsDict.Item(oValue.ToString)
                    End If
                    sParamName = typField.MapMatrix.MapUsingParamName
                End If
            End If

            Dim sMapToParamName As String = ""
            Dim sMapToMenuName As String = ""
            Dim bLinks As Boolean
            ' FindEndPointMapping fails for an empty list name and for the filter list named in
            ' the ElseIf below, so those skip the target picker.
            If Me.FindEndPointMapping(sParamName, bLinks, sMapToParamName, sMapToMenuName) Then
                Dim atbMapValueTextBox As New AdvancedTextBox.AdvancedTextBox
                ' For a reference table, the lookup box is pre-filled with the current mapped code
                ' and opened on the resolved menu.
                If bLinks Then
                    atbMapValueTextBox.MenuName = sMapToMenuName
                    atbMapValueTextBox.CentralHandler = _typConnection.chlHandler
                    If Not tmMap Is Nothing Then
                        atbMapValueTextBox.Code = tmMap.MapToCode
                    Else
                        atbMapValueTextBox.Code = ""
                    End If
                    ' ID above 0 after the lookup means a record was chosen; otherwise nothing is
                    ' saved and the result stays False.
                    atbMapValueTextBox.LookupCode(True)
                    If atbMapValueTextBox.ID > 0 Then
                        ' True lets AddMapValueToParam overwrite the target of a value that is
                        ' already mapped.
                        bSuccess = Me.AddMapValueToParam(sParamName, oValue, atbMapValueTextBox.ID, True)
                        If Not tmMap Is Nothing Then
                            tmMap.MapToCode = atbMapValueTextBox.Code
                            tmMap.MapToDesc = atbMapValueTextBox.Description
                        End If
                    End If
                Else
                    If Not tmMap Is Nothing Then
                        atbMapValueTextBox.Code = tmMap.MapToCode
                    Else
                        atbMapValueTextBox.Code = ""
                    End If
                    ' For Param-list targets, the list named by FindEndPointMapping is browsed,
                    ' starting from the current mapped code.
                    _typConnection.prmParameters.BrowseParameter(sMapToParamName, atbMapValueTextBox)
                    If atbMapValueTextBox.ID > 0 Then
                        bSuccess = Me.AddMapValueToParam(sParamName, oValue, atbMapValueTextBox.ID, True)
                        If Not tmMap Is Nothing Then
                            tmMap.MapToCode = atbMapValueTextBox.Code
                            tmMap.MapToDesc = atbMapValueTextBox.Description
                        End If
                    End If
                End If
            ElseIf sParamName = "IMPORT_MAP_SAPPHIRE_FILTER" Then
                ' This filter list stores the value alone, with 0 as its target ID.
                bSuccess = Me.AddMapValueToParam(sParamName, oValue, 0, True)
            End If

            If bSuccess Then
                ' After any save, clsParamVar is reset so cached Param values are read again; an
                ' update through AddMapValueToParam does no reset of its own.
                clsParamVar.Reset(_typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Finds where values of a map Param list point: the first reference field (FieldType 2,
    ''' ReferenceFlag 1, lowest Position) in its description decides between a reference table,
    ''' returned as a menu name, and another Param list, returned as its name. Returns True only
    ''' when that name is non-empty.
    ''' </summary>
    Private Function FindEndPointMapping(sParamName As String, ByRef bLinksToReferenceTable As Boolean,
                                         ByRef sParamNameContainingEndValue As String, ByRef sRefTableMenuName As String) As Boolean

        Dim bSuccess As Boolean = False
        Try
            ' sRefTableMenuName is not cleared here, so it keeps the caller's value unless a
            ' reference table is found.
            bLinksToReferenceTable = False
            sParamNameContainingEndValue = ""

            ' No lookup is done for a missing or empty name or for the filter list (compared
            ' case-insensitively); these return False.
            If sParamName Is Nothing OrElse _
                sParamName = "" OrElse
                sParamName.ToUpper = "IMPORT_MAP_SAPPHIRE_FILTER" Then
                bSuccess = False
                GoTo GP_EXIT
            End If

            If sParamName <> "" Then
                Dim atbTextBox As New AdvancedTextBox.AdvancedTextBox
                Dim dvGet As DataView
                ' Top 1 with Order By Position takes the reference field placed first in the
                ' param's description.
                Dim sSQL As String = "Select Top 1 PDF.RefParamID, PDF.RefNonParamID from ParamDescField as PDF "
                sSQL &= " Inner Join ParamDescHeader as PDH on PDH.ID = PDF.ParamDescHeaderID "
                sSQL &= " Where PDH.ParamName = " & _typConnection.dbcConnector.Str2SQL(sParamName) & " and PDF.FieldType = 2 and PDF.ReferenceFlag = 1 "
                sSQL &= " Order By Position ASC"
                dvGet = _typConnection.dbcConnector.GetDataView(sSQL)
                Dim lRefNonParamID As Long
                Dim lRefParamID As Long
                ' With no matching field both IDs stay 0, which falls to the Param-list branch; a
                ' DBNull ID makes CLng throw and the catch returns False.
                If dvGet.Table.Rows.Count > 0 Then
                    lRefNonParamID = CLng(dvGet.Table.Rows(0)("RefNonParamID"))
                    lRefParamID = CLng(dvGet.Table.Rows(0)("RefParamID"))
                End If
                ' A non-param reference ID above 0 means the values point into a reference table
                ' rather than a Param list.
                bLinksToReferenceTable = lRefNonParamID > 0
                If bLinksToReferenceTable Then
                    Dim sRefNonParamName As String = clsParamVar.GetParamName(_typConnection, lRefNonParamID)
                    clsCommonFunctions.DebugWriteline(sRefNonParamName)
                    ' The menu name is the Description of the reference row, read from the list
                    ' its ID belongs to.
                    sRefTableMenuName = clsParamVar.GetValue(_typConnection, sRefNonParamName, ReturnTypes.ID, lRefNonParamID.ToString, ReturnTypes.Description)
                    clsCommonFunctions.DebugWriteline(sRefTableMenuName)
                    If sRefTableMenuName <> "" Then
                        bSuccess = True
                    End If
                Else
                    ' Otherwise the end values live in the Param list described by RefParamID; an
                    ' empty name means failure.
                    sParamNameContainingEndValue = clsParamVar.GetParamDescName(_typConnection, lRefParamID)
                    If sParamNameContainingEndValue <> "" Then
                        bSuccess = True
                    End If
                End If
            Else
                Call clsCommonFunctions.DebugWriteline("sParamName empty")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bSuccess
    End Function

    ''' <summary>
    ''' Stores the map from IncomingValue to MappedToID as a row of the ToParamName list, with the
    ''' value as Code and the target ID in Numfield1. An existing row with that Code is updated only
    ''' when bUpdateIfExists is True; otherwise the call returns False and nothing changes.
    ''' </summary>
    Private Function AddMapValueToParam(ToParamName As String, IncomingValue As String, MappedToID As Long, bUpdateIfExists As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The existing row is found by Code within the list; Val gives 0 when none is found,
            ' which leads to an insert.
            Dim lExistingID As Long = Val(_typConnection.prmParameters.GetParamID(ToParamName, SearchParam_Types.Code, IncomingValue))
            If lExistingID > 0 Then
                ' The update re-activates the row and points it to the new target, without
                ' resetting the Param cache.
                If bUpdateIfExists Then
                    sSQL = " UPDATE [Param] " & vbNewLine
                    sSQL &= " SET [IsModified] = 1 " & vbNewLine
                    sSQL &= " ,[LastUpdated] = GETDATE() " & vbNewLine
                    sSQL &= " ,[UserID] = " & Me._typConnection.chlHandler.UserID.ToString & vbNewLine
                    sSQL &= " ,[Active] = 1 " & vbNewLine
                    sSQL &= " ,[Numfield1] = " & MappedToID.ToString & vbNewLine
                    sSQL &= " WHERE ID = " & lExistingID.ToString & vbNewLine

                    bSuccess = Me._typConnection.dbcConnector.ExecSQL(sSQL)

                    If bSuccess = False Then
                        Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Me._typConnection.dbcConnector.ClearErrorException()
                    End If
                Else
                    ' Without permission to update, an already mapped value is left as it is.
                    bSuccess = False
                End If
            Else
                ' New rows get an empty description, are active and are flagged as modified.
                sSQL = " INSERT INTO [Param] " & vbNewLine
                sSQL &= " ([Param],[Code],[Description],[IsModified],[LastUpdated],[UserID],[Active],[Numfield1]) " & vbNewLine
                sSQL &= " VALUES " & vbNewLine
                sSQL &= "(" & _typConnection.dbcConnector.Str2SQL(ToParamName) & vbNewLine
                sSQL &= "," & _typConnection.dbcConnector.Str2SQL(IncomingValue.ToString) & vbNewLine
                sSQL &= ",''" & vbNewLine 'desc
                sSQL &= ",1" & vbNewLine
                sSQL &= ",GETDATE() " & vbNewLine
                sSQL &= "," & Me._typConnection.chlHandler.UserID.ToString & vbNewLine
                sSQL &= ",1" & vbNewLine ' active
                sSQL &= "," & MappedToID.ToString & vbNewLine
                sSQL &= ") "
                If Me._typConnection.dbcConnector.ExecSQL(sSQL) Then
                    ' Success needs a new identity above 0; only then is the cache of this list
                    ' reset.
                    If Me._typConnection.dbcConnector.Identity > 0 Then
                        bSuccess = True
                        clsParamVar.Reset(_typConnection, ToParamName)
                    End If
                Else
                    Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Me._typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Tells whether a column may be mapped, and returns the description to show for it in
    ''' sFoundDescription. Working columns and the error-description column are excluded; any other
    ''' name returns True, even one GetInField does not know.
    ''' </summary>
    Public Function ColumnMappingAvailable(sFieldName As String, ByRef sFoundDescription As String) As Boolean
        Dim bColumnMappingExists As Boolean = False
        Try
            sFoundDescription = ""

            ' The error-description column is matched without regard to case; working columns are
            ' matched through the list's Contains.
            If _lstWorkingColumns.Contains(sFieldName) OrElse _sErrDescColumnName.ToUpper = sFieldName.ToUpper Then
                bColumnMappingExists = False
                GoTo GP_EXIT
            Else
                bColumnMappingExists = True
            End If

            If bColumnMappingExists Then
                Dim typField As clsImport.IncomingField = Me.GetInField(sFieldName)
                If Not typField Is Nothing Then
                    If Not typField.MapMatrix Is Nothing Then
                        ' The column type's description, when present, replaces the map matrix
                        ' description; an unknown field leaves the description empty.
                        sFoundDescription = typField.MapMatrix.Description
                        If Not typField.MapMatrix.ColumnType Is Nothing Then
                            sFoundDescription = typField.MapMatrix.ColumnType.Description
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GP_EXIT:
        Return bColumnMappingExists
    End Function
End Class
