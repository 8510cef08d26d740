' Turns imported rate-card rows into price parcels and saves them as pricing records.
' WritePricingRateCardsToClass walks the sorted, error-free rows twice: first for each row's main
' pricing code, then for every extra-charge link on the mapped pricing fields. It hands each match
' to PushDataIntoPCodeandPParcel and stores the processed parcel list in ImportedClass.
' WritePricingRateCardsToDB has to run after that, because it reads ImportedClass. It reduces the
' parcels to distinct headers, merges each with any existing record found through
' GetEffectiveDateRecord, and executes the save SQL inside one transaction. Exceptions are passed
' to the connection's error handler rather than propagated.
#Region "Imports"
Imports System.Collections.Generic
Imports CentralHandlerLibrary.clsCHL_Controller
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Interfaces.Business.Pricing
Imports LANTAVIA.Interfaces.Business.Pricing.PricingQuantityBreaks
Imports LANTAVIA.Interfaces.Business.Import
Imports LANTAVIA.Interfaces.Primitives
Imports LANTAVIA.Interfaces.InventoryItem
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces.Business.Pricing.PricingTemplateName
Imports LANTAVIA.Interfaces.Business.Pricing.PricingCodes.PricingCodeVars
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraPrinting.BarCode.Helpers
Imports System.Environment

#End Region

Partial Public Class clsImport
    Implements IDisposable


    ''' <summary>
    ''' Lists the columns that carry a main pricing code priority, lowest priority number first,
    ''' with the row's value for each. For example, priority 2 on [Code] and priority 1 on [Alt]
    ''' give "[Alt] - 'x', or [Code] - 'y'". With no such columns the result is an empty string, and
    ''' an exception returns whatever was built before it.
    ''' </summary>
    Private Function GetMainPricingCodeNotMatchMessage(ByVal drRow As DataRow) As String
        Dim sNotFoundValues As String = String.Empty
        Try
            Dim lstFiltered As List(Of IncomingField) = (_lstInFields).Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.Pricing IsNot Nothing).Where(Function(x) x.MapMatrix.Pricing.MainPricingCodePriority > 0).OrderBy(Function(x) x.MapMatrix.Pricing.MainPricingCodePriority).ToList
            For Each it In lstFiltered
                If sNotFoundValues <> "" Then
                    sNotFoundValues &= ", or "
                End If
                sNotFoundValues &= "[" & it.InColumnName & "] - '" & drRow.Item(it.InColumnName).ToString & "'"
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sNotFoundValues
    End Function

    ''' <summary>
    ''' Fills one new parcel from the row for the given pricing code and appends a copy to the
    ''' caller's list. A Nothing code adds nothing. A failed population is only logged, and the
    ''' parcel is still appended.
    ''' </summary>
    Private Sub PushDataIntoPCodeandPParcel(ByVal drRowOfImportData As DataRow, ByRef typPCVar As LANTAVIA.Interfaces.INewPricingCodeVariables,
                                            ByRef lstPricingParcels As List(Of clsPriceParcel),
                                            ByVal sErrorPrefix As String)
        Try
            Dim orgPriceParcel As New clsPriceParcel  'Create the place to put data to
            If typPCVar Is Nothing Then Return
            'Put the row's data into the price parcel
            Dim blnLoadData As Boolean = PopulateRowToPricingParcel(drRowOfImportData, orgPriceParcel, typPCVar)
            If Not blnLoadData Then
                clsCommonFunctions.DebugWriteline(sErrorPrefix & sErrorPrefix & " PopulateRowToPricingParcel failed")
            End If
            If orgPriceParcel IsNot Nothing Then
                'Clone and append the class. This cannot function by reference, must add a copy into the pricing parcel list
                Dim tmpPriceParcel As clsPriceParcel = orgPriceParcel.Clone
                lstPricingParcels.Add(tmpPriceParcel)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the parcels held in ImportedClass in one transaction and returns True only when every
    ''' statement and the commit succeed. An empty or missing list, a cancelled confirmation or a
    ''' failed BeginTransaction returns False before anything is written.
    ''' </summary>
    Private Function WritePricingRateCardsToDB(ByVal bSuppressConfirmationMessage As Boolean) As Boolean
        Dim blnHasCommitTrans As Boolean = False
        Try
            Dim lstPricingRows As List(Of clsPriceParcel) = CType(Me.ImportedClass, List(Of clsPriceParcel))
            Dim sSQLRun As String = ""
            If lstPricingRows Is Nothing OrElse lstPricingRows.Count = 0 Then Return False
            If Not bSuppressConfirmationMessage Then
                Dim sNewPricingCodeName As String = clsParamVar.GetValue(_typConnection, "PRICING_CODE", ReturnTypes.ID, _typTemplateName._OverallPricingCodeID)
                Dim eMsgBoxResult As MsgBoxResult
                ' When the overall pricing code resolves to a name, the prompt shows it; otherwise
                ' a generic prompt is used. Only Cancel aborts, and it does so before any
                ' transaction begins.
                If sNewPricingCodeName <> "" Then
                    eMsgBoxResult = _typConnection.chlHandler.MLMsg_Handler("clsImport_Pricing_1", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, sNewPricingCodeName)
                Else
                    eMsgBoxResult = _typConnection.chlHandler.MLMsg_Handler("clsImport_Pricing_2", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.OkCancel)
                End If
                If eMsgBoxResult = MsgBoxResult.Cancel Then
                    Return False
                End If
            End If
            blnHasCommitTrans = _typConnection.dbcConnector.BeginTransaction()
            If blnHasCommitTrans = False Then Return blnHasCommitTrans
            ' Parcels that DefaultPPComparer treats as equal collapse to the first one, so each
            ' header is saved once. Progress counts these headers, not the raw parcels.
            Dim lstPricingHeaders As List(Of clsPriceParcel) = lstPricingRows.Distinct(New DefaultPPComparer).ToList
            ProgressReset(lstPricingHeaders.Count)
            Dim ctr As Int32 = 0
            sSQLRun = ""
            For Each ph In lstPricingHeaders
                If ph.typPricingHeader._PricingCodeEnum = enumInternalPricingCode.Transport_Con_DeStuff_20 Then
                    clsCommonFunctions.DebugWriteline("Tracing DESTUFF")
                End If
                Dim typPricing As New LANTAVIA.Entities.cls_Pricing()
                typPricing.Pricing = ph.typPricingHeader.Clone
                typPricing.Pricing.PricingEffectiveDate = ph.typEffDate.Clone
                ' The end date is honoured only when it falls on a later day than the effective
                ' date. An equal or earlier end date leaves _UseEndDate at its default.
                If Not IsDBNull(ph.typEffDate.EndDate) AndAlso IsDate(ph.typEffDate.EndDate) Then
                    If ph.typEffDate.EndDate.Date > ph.typEffDate.EffectiveDate.Date Then
                        typPricing.Pricing.PricingEffectiveDate._UseEndDate = True
                    End If
                End If
                If ph.typQBList Is Nothing Then
                    typPricing.Pricing.PricingEffectiveDate.QuantityBreak = New SortedList
                Else
                    ' Quantity breaks are re-keyed from 1 in list order, so three breaks become
                    ' keys 1, 2 and 3 of the SortedList, each holding a clone of the parcel's
                    ' break.
                    Dim dctQbs As Dictionary(Of Integer, Object) = ph.typQBList.Select(Function(x, index) New With {.Index = index + 1, .QB = x.Clone}) _
                                     .ToDictionary(Function(key) key.Index, Function(value) value.QB)
                    typPricing.Pricing.PricingEffectiveDate.QuantityBreak = New SortedList(dctQbs)
                End If
                'Compare the pricing record exists
                typPricing.Pricing.ID = clsPricing.GetPricingHeaderID_JustHeader(typPricing, _typConnection)
                ' A positive ID means the header already exists. The ID is copied onto the
                ' effective date so that the save SQL links the two.
                typPricing.Pricing.PricingEffectiveDate.PricingHeaderID = typPricing.Pricing.ID
                If typPricing.Pricing.ID > 0 Then
                    Dim typPricingInDB As New LANTAVIA.Entities.cls_Pricing
                    typPricingInDB.Pricing = typPricing.Pricing.Clone
                    ' For an existing header, the stored side is built from a clone of the
                    ' incoming header plus the effective-date row covering the incoming effective
                    ' date. Its quantity breaks are loaded only when the incoming record has some,
                    ' so the change log compares like with like.
                    typPricingInDB.Pricing.PricingEffectiveDate = GetEffectiveDateRecord(typPricing.Pricing)
                    If typPricing.Pricing.PricingEffectiveDate.QuantityBreak IsNot Nothing AndAlso typPricing.Pricing.PricingEffectiveDate.QuantityBreak.Count > 0 Then
                        Dim typQBs As LANTAVIA.Entities.cls_PricingQuantityBreak() = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID _
                            (typPricingInDB.Pricing.PricingEffectiveDate.ID, _typConnection)
                        typPricingInDB.Pricing.PricingEffectiveDate.QuantityBreak = clsPricingQuantityBreak.ConvertArrayToSortedList(_typConnection, typQBs)
                    End If
                    ' When a covering effective-date row exists, its creator and creation date are
                    ' carried onto the incoming record before the save SQL is built. The
                    ' differences are logged at the same point.
                    If typPricingInDB.Pricing.PricingEffectiveDate.ID > 0 Then
                        typPricing.Pricing.PricingEffectiveDate.CreatedByID = typPricingInDB.Pricing.PricingEffectiveDate.CreatedByID
                        typPricing.Pricing.PricingEffectiveDate.DateCreated = typPricingInDB.Pricing.PricingEffectiveDate.DateCreated
                        clsPricing.ExamineAndLogPricingChanges(_typConnection, typPricingInDB.Pricing, typPricing.Pricing, True)
                    End If
                End If
                sSQLRun &= clsPricing.GetSQL_SavePricing(typPricing, _typConnection.chlHandler, _typConnection.prmParameters, False) & ControlChars.NewLine
                ctr += 1
                ' The counter is reset after each execution, so every header's SQL runs on its
                ' own. The first failed statement stops the loop before the buffer is cleared, and
                ' the check after the loop then skips it because the flag is False.
                If ctr = 1 Then
                    clsCommonFunctions.DebugWriteline(sSQLRun)
                    blnHasCommitTrans = _typConnection.dbcConnector.ExecSQL(sSQLRun)
                    If blnHasCommitTrans = False Then Exit For
                    ctr = 0
                    sSQLRun = ""
                End If
                ProgressIncrement()
            Next
            If sSQLRun <> "" And blnHasCommitTrans = True Then
                clsCommonFunctions.DebugWriteline(sSQLRun)
                blnHasCommitTrans = _typConnection.dbcConnector.ExecSQL(sSQLRun)
            End If
            ' Any failure rolls back every header saved so far. The rollback's own result is
            ' discarded so the method still returns False, and the connector's stored error is
            ' then reported and cleared.
            If blnHasCommitTrans = True Then
                blnHasCommitTrans = _typConnection.dbcConnector.CommitTransaction
            Else
                blnHasCommitTrans = _typConnection.dbcConnector.RollbackTransaction()
                blnHasCommitTrans = False
            End If
            If blnHasCommitTrans = False Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' A True flag here means the transaction began and no failure had been recorded, so it
            ' is rolled back before the exception is reported.
            If blnHasCommitTrans Then _typConnection.dbcConnector.RollbackTransaction()
            blnHasCommitTrans = False
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return blnHasCommitTrans
    End Function

    ''' <summary>
    ''' Finds the effective-date row of an existing header whose range covers the incoming effective
    ''' date. The row must start on or before that date and end strictly after it, so a row ending
    ''' on that same date does not match. On an exception, a new empty record is returned, and the
    ''' caller checks its ID before using it.
    ''' </summary>
    Public Function GetEffectiveDateRecord(ByVal typPricing As LANTAVIA.Entities.cls_PricingHeader) As LANTAVIA.Entities.cls_PricingEffectiveDate
        Dim typEffDate As LANTAVIA.Entities.cls_PricingEffectiveDate _
            = New LANTAVIA.Entities.cls_PricingEffectiveDate
        Try
            Dim sWhere As String = "WHERE PricingHeaderID = " & typPricing.ID _
                                    & " AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(typPricing.PricingEffectiveDate.EffectiveDate) _
                                                                    & " AND EndDate > " & _typConnection.dbcConnector.Date2SQL(typPricing.PricingEffectiveDate.EffectiveDate)
            typEffDate = clsPricingEffectiveDate.GetPricingEffectiveDate(sWhere, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typEffDate
    End Function

    ''' <summary>
    ''' Builds the parcel list from the imported data and stores the processed result in
    ''' ImportedClass, returning True only when that completes. A failing template check returns
    ''' False before any row is read.
    ''' </summary>
    Private Function WritePricingRateCardsToClass(ByVal bSuppressWarningMessage As Boolean) As Boolean

        Dim blnHasCommitTrans As Boolean = False

        Try
            Dim lstPriceParcels As New List(Of clsPriceParcel)
            Dim typPCVar As LANTAVIA.Interfaces.INewPricingCodeVariables
            Dim typWorkPricingCode As LANTAVIA.Interfaces.INewPricingCodeVariables
            Dim blnLoadData As Boolean = True

            ' Rows are read in the order GetSortOrderString gives, and both passes below reuse
            ' this view.
            Dim dvImportedData As New DataView(_dtImportedData, "", GetSortOrderString(), DataViewRowState.CurrentRows)
            ProgressReset(dvImportedData.Count)
            If Not CheckTemplateWithMessage(bSuppressWarningMessage, False, True) Then Return blnHasCommitTrans 'Make sure the template is okay to go

            For Each drImportData As DataRowView In dvImportedData
                ' Rows with an error description are skipped in both passes and do not advance the
                ' progress bar.
                If drImportData.Item(_sErrDescColumnName).ToString = "" Then
                    typPCVar = GetPricingCodeVars(drImportData.Row)  'Get the main pricing code
                    blnLoadData = True
                    ' A row whose main pricing code cannot be resolved adds no main parcel, but it
                    ' can still gain extra-charge parcels in the second pass.
                    If typPCVar Is Nothing Then
                        blnLoadData = False
                    Else  'Restrictive Filters on a Map Matrix which Pricing fields are to be used
                        Dim sMainPCodeID As Long = typPCVar.prmPricingCode.ID

                        Dim mapFirstPricingMainCode As List(Of TemplateMap) = _TemplateMaps.ToList
                        For Each theMap As TemplateMap In mapFirstPricingMainCode
                            ' A map that links the main pricing code leaves it to the extra-charge loop below,
                            ' which adds it only where the link's restrictive filter matches the row.
                            If theMap.Pricing IsNot Nothing AndAlso theMap.Pricing.ExtraChargeLinks IsNot Nothing AndAlso
                                theMap.Pricing.ExtraChargeLinks.Any(Function(x) x.PricingCodeID = sMainPCodeID) Then
                                blnLoadData = False
                            End If
                        Next
                    End If
                    If blnLoadData = True Then
                        PushDataIntoPCodeandPParcel(drImportData.Row, typPCVar, lstPriceParcels, "MAIN PRICING CODE")
                    End If
                    ProgressIncrement()
                End If

            Next

            ' Only fields whose pricing map has at least one extra-charge link with a positive
            ' pricing code ID drive the second pass. Within such a field every link is tried,
            ' including any without a positive ID.
            Dim lstIncomingFields As List(Of IncomingField) = (_lstInFields) _
                                                        .Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.Pricing IsNot Nothing) _
                                                        .Where(Function(x) If(x.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing, (x.MapMatrix.Pricing.ExtraChargeLinks.Where(Function(y) y.PricingCodeID > 0).Count) > 0, False)).ToList
            'Adding Extra charges here
            For Each inField In lstIncomingFields
                ' Progress restarts for each field and is sized from all table rows, while
                ' increments come only from error-free rows in the view.
                ProgressReset(_dtImportedData.Rows.Count)
                For Each drImportData As DataRowView In dvImportedData
                    If drImportData.Item(_sErrDescColumnName).ToString = "" Then
                        For Each extraCharge In inField.MapMatrix.Pricing.ExtraChargeLinks
                            blnLoadData = False 'Set to false until the if when the extra charge matches
                            ' The pricing code is resolved for every link and row before the
                            ' filter is checked. A link whose code resolves to Nothing adds
                            ' nothing, because PushDataIntoPCodeandPParcel returns early.
                            typWorkPricingCode = clsPricingCode.GetPricingCodeVars(extraCharge.PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)

                            If extraCharge.CheckRestrictiveFilter(Me._typConnection, drImportData.Row) Then
                                blnLoadData = True
                            End If

                            If blnLoadData Then PushDataIntoPCodeandPParcel(drImportData.Row, typWorkPricingCode, lstPriceParcels, "Extra Charge columns")
                        Next
                        ProgressIncrement()
                    End If
                Next
            Next

            'The process that extracts the pricing lines 
            ImportedClass = ProcessPricingParcels(lstPriceParcels)
            ' True is set only after ProcessPricingParcels has replaced ImportedClass. An
            ' exception anywhere earlier leaves ImportedClass as it was, and the method returns
            ' False.
            blnHasCommitTrans = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return blnHasCommitTrans
    End Function

End Class
