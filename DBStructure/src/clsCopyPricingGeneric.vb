' Copies or deletes the pricing of one table ID (such as one debtor) for a pricing code: the
' header rows, their effective-date periods and each period's quantity breaks. Both public entry
' points first call LoadPricingRecords. It works out which of the header's twelve numbered table
' columns holds the main table type, queries the matching headers and fills three shared lists
' plus the slot dictionary. CopyPricingToTableID or DeletePricingFromTableID then works only from
' those lists inside one database transaction. Both operations edit the loaded records in place,
' so the load cache is cleared after each one and the next call reloads.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' An instance keeps its last load between calls, so it serves one main table type and reuses its
''' lists across calls.
''' </summary>
Public Class clsCopyPricingGeneric
    Implements IDisposable

    ''' <summary>
    ''' Pricing table type that lFromTableID and lToTableID refer to. Its slot in _dicTableIndex
    ''' picks which numbered PricingTableID_n and PricingTableTypeID_n columns are read and written.
    ''' </summary>
    Private _eMainTableType As enumPricingTableType
    ''' <summary>
    ''' Headers found by the last load, one entry per header ID; each one carries the effective date
    ''' loaded for it in PricingEffectiveDate.
    ''' </summary>
    Private _lstAllHead As List(Of cls_PricingHeader) = New List(Of cls_PricingHeader)
    ''' <summary>
    ''' One effective-date record per loaded header, linked back to it by PricingHeaderID.
    ''' </summary>
    Private _lstAllEffDate As List(Of cls_PricingEffectiveDate) = New List(Of cls_PricingEffectiveDate)
    ''' <summary>
    ''' Quantity breaks of every loaded effective date, linked to it by PricingEffectiveDateID.
    ''' </summary>
    Private _lstAllQtyBreak As List(Of cls_PricingQuantityBreak) = New List(Of cls_PricingQuantityBreak)
    ''' <summary>
    ''' Maps each pricing table type to the slot 1 to 12 that holds it for the current pricing code.
    ''' When two slots resolve to the same type, the higher slot wins because it is written last.
    ''' </summary>
    Private _dicTableIndex As Dictionary(Of enumPricingTableType, Integer) = New Dictionary(Of enumPricingTableType, Integer)
    ''' <summary>
    ''' PRICING_CODE parameter of the last load. Its NumField values lead to the slot table types,
    ''' and FlagField3 decides whether end dates are copied (value 1) or neighbouring periods are
    ''' re-linked on delete (No).
    ''' </summary>
    Private _typPricingCodeParam As cls_Param
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Criteria of the last successful load; together with _bPricingLoaded it lets
    ''' LoadPricingRecords skip the database when called again with equal criteria.
    ''' </summary>
    Private _typLastLoaded As _clsFromCriteria = New _clsFromCriteria
    Private _bPricingLoaded As Boolean = False
    Private disposedValue As Boolean = False


    ''' <summary>
    ''' Only stores the table type and connection; nothing is read until CopyPricing or
    ''' DeletePricing runs.
    ''' </summary>
    Public Sub New(ByVal eMainTableType As enumPricingTableType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            _eMainTableType = eMainTableType
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the source pricing of lFromTableID for the code, then saves copies under lToTableID
    ''' with the optional new dates, putting sNotes on every copied period. Returns False if either
    ''' the load or the save fails. With bCopyMostRecentEffDateOnly True, dteExactFromEffectiveDate
    ''' selects periods starting on that day; otherwise it selects periods in force on that date.
    ''' bActiveOnly limits the copy to active periods.
    ''' </summary>
    Public Function CopyPricing(ByVal lPricingCode As Long,
                                ByVal lFromTableID As Long,
                                ByVal lToTableID As Long,
                                ByVal dteExactFromEffectiveDate As Date,
                                ByVal bActiveOnly As Boolean,
                                ByVal dteNewEffectiveDate As Date?,
                                ByVal dteNewEndDate As Date?,
                                ByVal dteNewReviewDate As Date?,
                                ByVal sNotes As String,
                                ByVal bCopyMostRecentEffDateOnly As Boolean) As Boolean

        CopyPricing = False
        Try


            ' The criteria object is also the cache key that LoadPricingRecords compares against
            ' its last load.
            Dim typCriteria As _clsFromCriteria = New _clsFromCriteria(lFromTableID, dteExactFromEffectiveDate, lPricingCode, bActiveOnly, bCopyMostRecentEffDateOnly)

            CopyPricing = LoadPricingRecords(typCriteria)

            If CopyPricing = True Then
                CopyPricing = CopyPricingToTableID(lToTableID, dteNewEffectiveDate, dteNewEndDate, dteNewReviewDate, sNotes)

                ' The copy changes the loaded records, so they cannot be reused for a later load.
                _bPricingLoaded = False
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Public function used to delete or inactive the pricing table records
    ''' </summary>    
    ''' <param name="lPricingCode">Based on this pricing code</param>
    ''' <param name="lFromTableID">If the pricing is done for one client/supplier, if the user chose a particular debtor, then just for that debtor</param>
    ''' <param name="dtEffectiveDate">Based on this effective date</param>
    ''' <param name="bMarkInactiveOnly">true if the user choose the inactive pricing records, for those effective dates - only make them inactive</param>
    ''' <param name="bCopyAllEffectiveRates">if user clicks copy all current/active records, then delete all records</param>
    ''' <returns>true if all went well and no errors were triggered</returns>
    Public Function DeletePricing(ByVal lPricingCode As Long,
                                ByVal lFromTableID As Long,
                                ByVal dtEffectiveDate As Date?,
                                ByVal bMarkInactiveOnly As Boolean,
                                ByVal bCopyAllEffectiveRates As Boolean) As Boolean
        DeletePricing = False
        Try
            ' ActiveOnly is False, so inactive periods are loaded as well. The last flag fills the
            ' same-day slot of the criteria: True loads only periods starting on dtEffectiveDate's
            ' day, and False loads periods in force on it. A Nothing date drops the date filters
            ' altogether.
            Dim typCriteria As _clsFromCriteria = New _clsFromCriteria(lFromTableID, dtEffectiveDate, lPricingCode, False, bCopyAllEffectiveRates)
            DeletePricing = LoadPricingRecords(typCriteria)
            If DeletePricing = True Then
                DeletePricing = DeletePricingFromTableID(typCriteria, bMarkInactiveOnly)

                ' The deleted or deactivated records no longer match the database, so the next
                ' call must reload.
                _bPricingLoaded = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Builds one SQL batch for all loaded effective dates, either marking them inactive or
    ''' deleting them with their quantity breaks, and runs it in a transaction. In delete mode it
    ''' then removes headers left without any period, and finally commits. A failure at any step
    ''' rolls the transaction back and returns False.
    ''' </summary>
    Private Function DeletePricingFromTableID(ByRef typThisCriteria As _clsFromCriteria, Optional ByVal bMarkInactiveOnly As Boolean = False) As Boolean

        DeletePricingFromTableID = False
        Try

            Dim sSQL As String = ""

            ' Nothing was loaded, so there is nothing to remove; this counts as success and no
            ' transaction is opened.
            If _lstAllEffDate Is Nothing OrElse _lstAllEffDate.Count = 0 Then
                DeletePricingFromTableID = True
                Exit Function
            End If

            DeletePricingFromTableID = _typConnection.dbcConnector.BeginTransaction()

            If DeletePricingFromTableID = False Then Exit Function


            sSQL = String.Empty
            For Each typEffectiveDate As cls_PricingEffectiveDate In _lstAllEffDate

                ' In inactive mode with a date, only periods whose EffectiveDate equals that date
                ' exactly (time of day included) are touched. Without a date, every loaded period
                ' is deactivated.
                If bMarkInactiveOnly = True Then
                    If typThisCriteria.dtEffectiveDate.HasValue Then
                        If typThisCriteria.dtEffectiveDate = typEffectiveDate.EffectiveDate Then
                            typEffectiveDate.Active = YesNoType.eNo
                            sSQL &= clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typEffectiveDate, _typConnection) & vbNewLine
                        End If
                    Else
                        typEffectiveDate.Active = YesNoType.eNo
                        sSQL &= clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typEffectiveDate, _typConnection) & vbNewLine
                    End If
                Else
                    ' Quantity breaks are deleted first because they point to the period by
                    ' PricingEffectiveDateID. With a date, the extra DATEDIFF lets the period row
                    ' go only if its stored date is still on the same day as the loaded value.
                    If typThisCriteria.dtEffectiveDate.HasValue Then
                        sSQL &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & typEffectiveDate.ID & vbNewLine
                        sSQL &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & typEffectiveDate.ID & vbNewLine
                        sSQL &= "       AND DATEDIFF(d,[EffectiveDate]," & _typConnection.dbcConnector.Date2SQL(typEffectiveDate.EffectiveDate) & ")=0" & vbNewLine
                    Else
                        sSQL &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & typEffectiveDate.ID & vbNewLine
                        sSQL &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & typEffectiveDate.ID & vbNewLine
                    End If
                End If

                'when removing pricing by one effective date, if this is the first record, and the last effective date is not equal with NOW/maybe until a day or two passed
                'update the end date by the new first date
                If _typPricingCodeParam.FlagField3 = YesNoType.eNo Then
                    ' Reads the nearest later and nearest earlier active period of the same
                    ' header; ascending and descending order put the closest one first. This runs
                    ' in both modes, and before the batch executes, so these reads see the periods
                    ' as stored before this call changed anything.
                    Dim typLastEffDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate > " & _typConnection.chlHandler.DatabaseObject.Date2SQL(typEffectiveDate.EffectiveDate) & " AND Active = " & YesNoType.eYes & " AND PricingHeaderID = " & typEffectiveDate.PricingHeaderID & " ORDER BY EffectiveDate ", _typConnection)
                    Dim typFirstEffDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate < " & _typConnection.chlHandler.DatabaseObject.Date2SQL(typEffectiveDate.EffectiveDate) & " AND Active = " & YesNoType.eYes & " AND PricingHeaderID = " & typEffectiveDate.PricingHeaderID & " ORDER BY EffectiveDate DESC", _typConnection)
                    If typFirstEffDate.ID > 0 Then
                        ' Links the earlier period to whatever follows the removed one. Example:
                        ' with periods from 1 Jan, 1 Apr and 1 Jul, removing 1 Apr gives the 1 Jan
                        ' period an EndDate of 1 Jul. Removing 1 Jul instead sets the EndDate of
                        ' the 1 Apr period to the far-future date below.
                        sSQL &= " UPDATE PricingEffectiveDate SET EndDate = "
                        If typLastEffDate.ID > 0 Then
                            sSQL &= _typConnection.dbcConnector.Date2SQL(typLastEffDate.EffectiveDate)
                        Else
                            ' No later period exists, so the earlier one stays open until 31 Dec
                            ' of the year a hundred years from now.
                            sSQL &= _typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))
                        End If
                        sSQL &= " WHERE ID = " & typFirstEffDate.ID & vbNewLine
                    End If
                End If
            Next

            ' All period changes run as one batch; if it fails, the transaction is rolled back and
            ' the headers are left untouched.
            If sSQL <> "" Then
                DeletePricingFromTableID = _typConnection.dbcConnector.ExecSQL(sSQL)
                If DeletePricingFromTableID = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    Exit Function
                End If
            End If

            'Flag to delete just the pricing for the specified effective date
            'or all the pricing for all dates.
            'update the prices active status to been inactive.
            If bMarkInactiveOnly = False Then
                sSQL = ""
                'delete of the pricing header
                For Each typPricingHeader As cls_PricingHeader In _lstAllHead
                    ' A header is deleted only when no PricingEffectiveDate row references it any
                    ' more, so headers that still have periods outside the deleted set survive.
                    sSQL &= " DELETE FROM [PricingHeader] WHERE [ID] = " & typPricingHeader.ID
                    sSQL &= "AND ID NOT IN (SELECT TOP 1 PricingHeaderID FROM PricingEffectiveDate WHERE PricingHeaderID = " & typPricingHeader.ID & ")" & vbNewLine
                Next

                DeletePricingFromTableID = _typConnection.dbcConnector.ExecSQL(sSQL)
                If DeletePricingFromTableID = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    Exit Function
                End If
            End If

            ' A failed commit is followed by an explicit rollback, and the method returns False.
            DeletePricingFromTableID = _typConnection.dbcConnector.CommitTransaction()
            If DeletePricingFromTableID = False Then
                _typConnection.dbcConnector.RollbackTransaction()
            End If

        Catch ex As Exception
            DeletePricingFromTableID = False
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Fills _dicTableIndex, _lstAllHead, _lstAllEffDate and _lstAllQtyBreak for the criteria and
    ''' records them as the cached load. Returns True on success, including when the header query
    ''' finds nothing. Returns False when the SQL cannot be built or a query fails.
    ''' </summary>
    Private Function LoadPricingRecords(ByRef typThisCriteria As _clsFromCriteria) As Boolean
        LoadPricingRecords = False
        Try
            Dim sSQL As String = ""

            'Check if pricing hasn'y been loaded already
            'Check if criteria is different from the last one sent.
            If _bPricingLoaded = True AndAlso typThisCriteria.Equals(_typLastLoaded) Then
                LoadPricingRecords = True
                Exit Function
            End If

            'Initialise
            _bPricingLoaded = False
            ' Together with the cleared flag, this keeps a load that fails part way from being
            ' taken as cached.
            _typLastLoaded.lFromTableID = 0

            'Initialize variables
            _dicTableIndex.Clear()

            'This is tied to the topic detail, user can have upto 12 Debtors it looks like.
            'Load PricingTableTypeCode Enum to determine which Table ID column to find data in.
            _typPricingCodeParam = _typConnection.prmParameters.GetParamClass("PRICING_CODE", typThisCriteria.lPricingCode)

            Dim dsPricingTableType As DataSet
            ' Each slot n of the pricing code points to a PRICING_TABLE parameter, and that
            ' parameter's NumField1 points to a PRICING_TABLE_TYPE_ENUM parameter whose NumField1
            ' is the table type. Slots 1 to 9 read NumField1 to NumField9; slots 10 to 12 read
            ' NumField11 to NumField13.
            For lTableIndex As Integer = 1 To 12
                Dim typTemp As cls_Param

                'Get PricingTableType for each of the 13 fields in the PRICING_CODE Param type
                Select Case lTableIndex
                    Case 1
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField1))
                    Case 2
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField2))
                    Case 3
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField3))
                    Case 4
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField4))
                    Case 5
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField5))
                    Case 6
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField6))
                    Case 7
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField7))
                    Case 8
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField8))
                    Case 9
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField9))
                    Case 10
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField11))
                    Case 11
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField12))
                    Case 12
                        typTemp = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(_typPricingCodeParam.NumField13))
                    Case Else
                        Exit Function
                End Select

                'Fetches the enum type for the pricing table type.
                Dim typPricingTableType As cls_Param = _typConnection.prmParameters.GetParamClass("PRICING_TABLE_TYPE_ENUM", CLng(typTemp.NumField1))

                ' The map is keyed by type and valued by slot, so the header query and the copy
                ' can find the column number for _eMainTableType. Example: if slot 3 resolves to
                ' the main type, the map gives 3 and the queries use PricingTableID_3.
                _dicTableIndex(CType(typPricingTableType.NumField1, enumPricingTableType)) = lTableIndex

            Next

            'Get all eligible Pricing headers of criteria supplied.
            Dim dtEffectiveDate As Date
            If typThisCriteria.dtEffectiveDate.HasValue Then
                dtEffectiveDate = typThisCriteria.dtEffectiveDate.Value
            Else
                ' Nothing for a Date is 1 Jan of year 1. GetSQL_AllPricingHeaders treats that as
                ' no date filter because its year is not above 1900.
                dtEffectiveDate = Nothing
            End If

            sSQL = GetSQL_AllPricingHeaders(typThisCriteria.lFromTableID,
                                            dtEffectiveDate,
                                            typThisCriteria.lPricingCode,
                                            typThisCriteria.ActiveOnly,
                                            typThisCriteria.CopyMostRecentEffDateOnly)


            If sSQL = "" Then Exit Function
            dsPricingTableType = _typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result counts as a successful load; an error result is reported and returns
            ' False.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsPricingTableType)
                Case TrueFalseErrorType.eTrue
                    LoadPricingRecords = True
                    Exit Function
                Case TrueFalseErrorType.eError
                    _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.eFalse
                    'Load pricing headers
                    _lstAllHead.Clear()
                    For Each drRow As DataRow In dsPricingTableType.Tables(0).Rows
                        ' A header with several periods is returned once per period; keep it once.
                        If _lstAllHead.Any(Function(x) x.ID = CLng(drRow("ID"))) Then Continue For
                        Dim typHeader As cls_PricingHeader = clsPricing.GetPricingHeader(CLng(drRow("ID")), _typConnection)
                        _lstAllHead.Add(typHeader)
                    Next

            End Select

            'Load all effective dates
            _lstAllEffDate.Clear()
            For Each typHeader As cls_PricingHeader In _lstAllHead
                ' The period filter mirrors the header query. With CopyMostRecentEffDateOnly set
                ' it matches the same day as the criteria date; otherwise it matches the period in
                ' force on that date (EffectiveDate on or before it, EndDate after it). Only one
                ' period record is kept per header.
                sSQL = " WHERE [PricingHeaderID] = " & typHeader.ID
                If typThisCriteria.dtEffectiveDate.HasValue Then

                    If typThisCriteria.CopyMostRecentEffDateOnly = True Then
                        sSQL &= " AND DATEDIFF(d,EffectiveDate ," & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value) & ")=0 "
                    Else
                        sSQL &= " AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value)
                        sSQL &= " AND EndDate > " & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value)
                    End If

                End If
                If typThisCriteria.ActiveOnly = True Then
                    sSQL &= " AND Active = " & YesNoType.eYes & " "
                End If
                Dim typEffectiveDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate(sSQL, _typConnection)
                typHeader.PricingEffectiveDate = typEffectiveDate
                _lstAllEffDate.Add(typEffectiveDate)
            Next

            'Load all quantity breaks
            _lstAllQtyBreak.Clear()
            For Each typEffectiveDate As cls_PricingEffectiveDate In _lstAllEffDate
                Dim laQtyBreaksForEffID As cls_PricingQuantityBreak() = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typEffectiveDate.ID, _typConnection)
                _lstAllQtyBreak.AddRange(laQtyBreaksForEffID.ToList)
            Next

            'Cache the reload, so records won't be reloaded if the same criteria is sent again, unnecessarily.
            _typLastLoaded = CType(typThisCriteria.Clone, _clsFromCriteria)
            _bPricingLoaded = True

            LoadPricingRecords = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the SELECT for headers of the pricing code whose slot column for the main table type
    ''' holds lFromTableID. Headers are joined to their periods, so a header with several periods
    ''' returns several rows. Returns an empty string when the code or table ID is 0 or the main
    ''' type has no slot. A type missing from the map raises inside the Try and also ends with an
    ''' empty string.
    ''' </summary>
    Private Function GetSQL_AllPricingHeaders(ByVal lFromTableID As Long,
                                              ByVal dtEffectiveDate As Date,
                                              ByVal lPricingCode As Long,
                                              ActiveOnly As Boolean,
                                              ByVal bCopyMostRecentEffDateOnly As Boolean) As String

        GetSQL_AllPricingHeaders = String.Empty
        Try

            If lPricingCode = 0 Or lFromTableID = 0 Then Exit Function

            Dim strPricingTableTypeIndex As String = _dicTableIndex(_eMainTableType).ToString

            If strPricingTableTypeIndex = "" Or strPricingTableTypeIndex = "0" Then Exit Function

            GetSQL_AllPricingHeaders = ""
            GetSQL_AllPricingHeaders &= "SELECT " & vbNewLine
            GetSQL_AllPricingHeaders &= "   PH.[ID] " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PH.[PricingCodeID] " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PED.EffectiveDate " & vbNewLine
            ' Every slot-specific column and join uses the slot number n taken from
            ' _dicTableIndex; for slot 3 that gives P3, PTABLE3, PricingTableTypeID_3 and
            ' PricingTableID_3.
            GetSQL_AllPricingHeaders &= "  ,P" & strPricingTableTypeIndex & ".Code AS PricingTableTypeCode " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,P" & strPricingTableTypeIndex & ".NumField1 " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PTABLE" & strPricingTableTypeIndex & ".Code AS PricingTableCode " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PTABLE" & strPricingTableTypeIndex & ".NumField1 AS PricingTableTypeEnum " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PCODE.Code AS PricingCodeCode " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PCODE.Description  AS PricingCodeDesc " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,D.DebtorNo " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,D.DebtorName " & vbNewLine
            GetSQL_AllPricingHeaders &= "  ,PH.[LastUpdated] " & vbNewLine
            GetSQL_AllPricingHeaders &= "FROM [PricingHeader] PH" & vbNewLine

            GetSQL_AllPricingHeaders &= "LEFT JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID " & vbNewLine
            GetSQL_AllPricingHeaders &= "LEFT JOIN Param P" & strPricingTableTypeIndex & " ON P" & strPricingTableTypeIndex & ".ID = PH.PricingTableTypeID_" & strPricingTableTypeIndex & " " & vbNewLine
            GetSQL_AllPricingHeaders &= "LEFT JOIN Param PTABLE" & strPricingTableTypeIndex & " ON PTABLE" & strPricingTableTypeIndex & ".ID = P" & strPricingTableTypeIndex & ".NumField1 " & vbNewLine
            GetSQL_AllPricingHeaders &= "LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID " & vbNewLine
            GetSQL_AllPricingHeaders &= "LEFT JOIN Debtor D ON D.ID = PH.PricingTableID_" & strPricingTableTypeIndex & " " & vbNewLine

            GetSQL_AllPricingHeaders &= "WHERE " & vbNewLine
            ' Keeps only headers whose slot table resolves to the main table type and whose table
            ' ID in that slot is the source ID.
            GetSQL_AllPricingHeaders &= "  PTABLE" & strPricingTableTypeIndex & ".NumField1 = " & CInt(_eMainTableType) & vbCrLf
            GetSQL_AllPricingHeaders &= " AND PH.PricingTableID_" & strPricingTableTypeIndex & " = " & lFromTableID

            If dtEffectiveDate.Year > 1900 Then
                If bCopyMostRecentEffDateOnly = True Then
                    GetSQL_AllPricingHeaders &= " AND DATEDIFF(d,PED.EffectiveDate ," & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate) & ")=0 "
                Else
                    GetSQL_AllPricingHeaders &= " AND PED.EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate)
                    GetSQL_AllPricingHeaders &= " AND PED.EndDate > " & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate)
                End If
            End If
            GetSQL_AllPricingHeaders &= " AND PH.[PricingCodeID] = " & lPricingCode
            ' Inactive periods drop out here, and with them any header that has only inactive
            ' periods.
            If ActiveOnly = True Then
                GetSQL_AllPricingHeaders &= " AND PED.[Active] = " & YesNoType.eYes & " "
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Turns each loaded header and its periods into copies pointing at lToTableID with their IDs
    ''' cleared, and writes each one through clsPricing.GetSQL_SavePricing inside one transaction. A
    ''' duplicate QtyFrom within a period, or any failed statement, rolls back the whole copy.
    ''' Returns the last result of begin, execute and commit.
    ''' </summary>
    Private Function CopyPricingToTableID(ByVal lToTableID As Long, ByVal dtNewEffectiveDate As Date?, ByVal dtNewEndDate As Date?, ByVal dtNewReviewDate As Date?, ByVal sNotes As String) As Boolean

        CopyPricingToTableID = False
        Dim bResult As Boolean = False
        Dim sError As String = ""
        Try
            Dim sSQL As String = ""

            bResult = _typConnection.dbcConnector.BeginTransaction()
            If bResult = False Then Exit Try

            For Each typHeader As cls_PricingHeader In _lstAllHead
                ' The original ID is kept because periods are matched to the header by it after ID
                ' is cleared.
                Dim lPricingArchiveHeaderID As Long = typHeader.ID
                typHeader.ID = 0
                ' Only the slot column of the main table type is redirected to the target; the
                ' other slots keep the source values.
                Select Case _dicTableIndex(_eMainTableType)

                    Case 1 : typHeader.PricingTableID_1 = lToTableID
                    Case 2 : typHeader.PricingTableID_2 = lToTableID
                    Case 3 : typHeader.PricingTableID_3 = lToTableID
                    Case 4 : typHeader.PricingTableID_4 = lToTableID
                    Case 5 : typHeader.PricingTableID_5 = lToTableID
                    Case 6 : typHeader.PricingTableID_6 = lToTableID
                    Case 7 : typHeader.PricingTableID_7 = lToTableID
                    Case 8 : typHeader.PricingTableID_8 = lToTableID
                    Case 9 : typHeader.PricingTableID_9 = lToTableID
                    Case 10 : typHeader.PricingTableID_10 = lToTableID
                    Case 11 : typHeader.PricingTableID_11 = lToTableID
                    Case 12 : typHeader.PricingTableID_12 = lToTableID
                    Case Else : Exit Try
                End Select

                Dim typPricing As cls_Pricing = New cls_Pricing
                typPricing.Pricing = typHeader

                Dim typEffDate As IEnumerable(Of cls_PricingEffectiveDate) = _lstAllEffDate.Where(Function(x) x.PricingHeaderID = lPricingArchiveHeaderID)

                For Each cls_PricingEffectiveDate As cls_PricingEffectiveDate In typEffDate
                    Dim lPricingArchiveEffDateID As Long = cls_PricingEffectiveDate.ID
                    cls_PricingEffectiveDate.ID = 0
                    cls_PricingEffectiveDate.Notes = sNotes
                    If dtNewEffectiveDate.HasValue Then
                        cls_PricingEffectiveDate.EffectiveDate = dtNewEffectiveDate.Value
                    End If
                    ' The end date is replaced only when the pricing code's FlagField3 is 1;
                    ' otherwise the copied period keeps its source EndDate.
                    If dtNewEndDate.HasValue And _typPricingCodeParam.FlagField3 = 1 Then
                        cls_PricingEffectiveDate.EndDate = dtNewEndDate.Value
                    End If
                    If dtNewReviewDate.HasValue Then
                        cls_PricingEffectiveDate.ReviewDate = dtNewReviewDate.Value
                    End If

                    ' The header's PricingEffectiveDate is pointed at this period before its save
                    ' SQL is built, so one save is issued per period.
                    typHeader.PricingEffectiveDate = cls_PricingEffectiveDate

                    ' Breaks are matched by the period's original ID, which was saved before the
                    ' ID was set to 0.
                    Dim typQtyBreaks As IEnumerable(Of cls_PricingQuantityBreak) = _lstAllQtyBreak.Where(Function(x) x.PricingEffectiveDateID = lPricingArchiveEffDateID)

                    For Each cls_PricingQuantityBreak As cls_PricingQuantityBreak In typQtyBreaks

                        cls_PricingQuantityBreak.ID = 0
                        'ArchiveQtyFrom value should be unique within 1 New Effective date  but
                        'The same quantity can be kept across different new effective dates.
                        If cls_PricingEffectiveDate.QuantityBreak.ContainsKey(cls_PricingQuantityBreak.QtyFrom) = True Then
                            ' A repeated QtyFrom records the source header ID. The copy carries
                            ' on, but it is rolled back once all headers have been processed.
                            sError = sError & lPricingArchiveHeaderID & ", "
                        Else
                            cls_PricingEffectiveDate.QuantityBreak.Add(cls_PricingQuantityBreak.QtyFrom, cls_PricingQuantityBreak)
                        End If

                    Next

                    sSQL = clsPricing.GetSQL_SavePricing(typPricing, _typConnection, False)

                    ' This Exit For and the one below stop both loops at the first failed
                    ' statement.
                    bResult = _typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then Exit For
                Next
                If bResult = False Then Exit For

            Next

            If sError <> "" Then
                _typConnection.dbcConnector.RollbackTransaction()

                ' The trailing ", " is trimmed before the IDs go into the message: "12, 15, "
                ' becomes "12, 15".
                sError = _typConnection.chlHandler.GetMLMessage("clsCopyPricingGeneric_1", {Left(sError, Len(sError) - 2)})
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, sError, MsgBoxStyle.Critical)
                Return False
            End If

            ' The commit is attempted only when every statement succeeded. Any failure rolls back,
            ' reports the connector's stored error and then clears it.
            If bResult = True Then bResult = _typConnection.dbcConnector.CommitTransaction()
            If bResult = False Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        CopyPricingToTableID = bResult

    End Function


#Region " IDisposable Support "

    ''' <summary>
    ''' Nothing is released here; the method only records that disposal happened.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Load criteria used as the cache key. Equals compares all five fields, and Clone gives an
    ''' independent copy because every field is a value type or a nullable value type.
    ''' </summary>
    Private Class _clsFromCriteria
        Implements ICloneable, IEquatable(Of _clsFromCriteria)

        Public lFromTableID As Long
        Public dtEffectiveDate As Date?
        Public lPricingCode As Long
        Public ActiveOnly As Boolean
        Public CopyMostRecentEffDateOnly As Boolean

        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

        Public Overloads Function Equals(other As _clsFromCriteria) As Boolean Implements IEquatable(Of _clsFromCriteria).Equals

            Equals = _
            other.dtEffectiveDate = Me.dtEffectiveDate And
            other.lFromTableID = Me.lFromTableID And
            other.lPricingCode = Me.lPricingCode And
            other.ActiveOnly = Me.ActiveOnly And
            other.CopyMostRecentEffDateOnly = Me.CopyMostRecentEffDateOnly

        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The argument order differs from the field order: table ID, effective date, pricing code,
        ''' active-only flag, same-day flag.
        ''' </summary>
        Public Sub New(ByVal FromTableID As Long, ByVal EffectiveDate As Date?, ByVal PricingCode As Long, ByVal CopyActiveOnly As Boolean, ByVal bCopyMostRecentEffDateOnly As Boolean)
            lFromTableID = FromTableID
            lPricingCode = PricingCode
            dtEffectiveDate = EffectiveDate
            ActiveOnly = CopyActiveOnly
            CopyMostRecentEffDateOnly = bCopyMostRecentEffDateOnly
        End Sub

    End Class

End Class
