' Runs a reciprocal pricing lookup, fills pricing table values from a sales order, and builds SQL
' text for pricing headers and pricing tables. ReciprocalSearch copies the caller's search and
' swaps each from/to pair whose two stored original IDs are both set and different. It then reruns
' SearchPricingValues on the copy and copies any found values back. The swap goes through
' SetPricingTableID, so the shared table values stay reversed until ResetReciprocalToNormal writes
' the Original* IDs back. AssignPricingTableValues reads UsingReciprocalChargeZone, so
' InitReciprocal needs to run between orders for an order's own charge zone to be used. Every
' method catches exceptions and passes them to the connection's error handler.
Imports System.Reflection
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraEditors.Filtering.Templates
Imports CommonLibrary
Imports DevExpress.Utils.Behaviors.Dragging
Imports Renci.SshNet.Security
Imports LANTAVIA.Entities.Codes

Partial Public Class clsNewPricingCodeVariables
    Implements LANTAVIA.Interfaces.INewPricingCodeVariables

    ''' <summary>
    ''' Decides whether the sender/receiver area pair can be searched in reverse: both original IDs
    ''' must be positive and must differ. For example, From 5 and To 8 gives True, while 5 and 5, or
    ''' either at 0, gives False. If the pricing code lacks either area table, the sub exits without
    ''' touching ReciprocalDetailsSet, so the value left by an earlier check stands.
    ''' </summary>
    Private Sub GetReciprocalAreas()
        Try
            If Not (Contains(enumPricingTableType.SenderArea) And Contains(enumPricingTableType.ReceiverArea)) Then Exit Sub

            If OriginalFromAreaID > 0 And OriginalToAreaID > 0 Then
                ReciprocalDetailsSet = OriginalFromAreaID <> OriginalToAreaID
            Else
                ReciprocalDetailsSet = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same rule as GetReciprocalAreas to the depot pair: From 3 and To 3 gives False
    ''' because swapping would search the same pair, while From 3 and To 7 gives True.
    ''' </summary>
    Private Sub GetReciprocalDepots()
        Try
            If Not (Contains(enumPricingTableType.FromDepot) And Contains(enumPricingTableType.ToDepot)) Then Exit Sub

            If OriginalFromDepotID > 0 And OriginalToDepotID > 0 Then
                ReciprocalDetailsSet = OriginalFromDepotID <> OriginalToDepotID
            Else
                ReciprocalDetailsSet = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes the swaps made by ReciprocalSearch by writing each Original* ID back into the table
    ''' values and then into the given search. The charge zone goes back to OriginalChargeZoneID
    ''' rather than ReciprocalChargeZoneID. The Using* flags are not cleared here; InitReciprocal
    ''' does that.
    ''' </summary>
    Private Sub ResetReciprocalToNormal(ByRef typPricingSearch As cls_PricingSearch)
        Try

            SetPricingTableID(enumPricingTableType.ChargeZone, OriginalChargeZoneID)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.ChargeZone)


            SetPricingTableID(enumPricingTableType.DeliveryZoneFrom, OriginalFromDelZoneID)
            SetPricingTableID(enumPricingTableType.DeliveryZoneTo, OriginalToDelZoneID)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.DeliveryZoneFrom)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.DeliveryZoneTo)

            SetPricingTableID(enumPricingTableType.SenderArea, OriginalFromAreaID)
            SetPricingTableID(enumPricingTableType.ReceiverArea, OriginalToAreaID)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.SenderArea)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.ReceiverArea)

            SetPricingTableID(enumPricingTableType.FromDepot, OriginalFromDepotID)
            SetPricingTableID(enumPricingTableType.ToDepot, OriginalToDepotID)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.FromDepot)
            AssignToPricingSearch(typPricingSearch, enumPricingTableType.ToDepot)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Retries pricing in the reverse direction. It works on a clone so the caller's search keeps
    ''' its own criteria, and only the found values are copied back at the end. It returns Unset
    ''' when no pair qualifies, so the caller keeps its original result; otherwise it returns what
    ''' SearchPricingValues gives for the reversed criteria.
    ''' </summary>
    Private Function ReciprocalSearch(ByRef typPricingSearch As cls_PricingSearch, Optional ByVal bIncludeCalcMethod As Boolean = False) As TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.Unset
        Try
            Dim typRecipSearch As cls_PricingSearch = CType(typPricingSearch.Clone, cls_PricingSearch)
            Dim bRet As Boolean
            ' The charge zone has no from/to pair. Its reverse is the single
            ' ReciprocalChargeZoneID, which is used when GetReciprocalChargeZone leaves
            ' ReciprocalDetailsSet true.
            If Contains(enumPricingTableType.ChargeZone) Then
                'Get the value
                GetReciprocalChargeZone()
                If ReciprocalDetailsSet Then
                    SetPricingTableID(enumPricingTableType.ChargeZone, ReciprocalChargeZoneID)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.ChargeZone)
                    UsingReciprocalChargeZone = True
                    bRet = True
                End If
            End If

            If Contains(enumPricingTableType.DeliveryZoneFrom) And Contains(enumPricingTableType.DeliveryZoneTo) Then
                GetReciprocalDeliveryZones()
                If ReciprocalDetailsSet Then
                    ' The delivery zones are crossed over: From 12 and To 40 are searched as From
                    ' 40 and To 12.
                    SetPricingTableID(enumPricingTableType.DeliveryZoneFrom, OriginalToDelZoneID)
                    SetPricingTableID(enumPricingTableType.DeliveryZoneTo, OriginalFromDelZoneID)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.DeliveryZoneFrom)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.DeliveryZoneTo)
                    UsingReciprocalDeliveryZones = True
                    bRet = True
                End If
            End If

            If Contains(enumPricingTableType.ReceiverArea) And Contains(enumPricingTableType.SenderArea) Then
                ' Both area tables are already known to be present, so GetReciprocalAreas always
                ' reassigns ReciprocalDetailsSet here instead of leaving the previous block's
                ' value.
                GetReciprocalAreas()
                If ReciprocalDetailsSet Then
                    ' The sender table takes the original receiver area, and the receiver table
                    ' takes the original sender area.
                    SetPricingTableID(enumPricingTableType.SenderArea, OriginalToAreaID)
                    SetPricingTableID(enumPricingTableType.ReceiverArea, OriginalFromAreaID)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.SenderArea)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.ReceiverArea)
                    UsingReciprocalAreas = True
                    bRet = True
                End If
            End If

            If Contains(enumPricingTableType.FromDepot) = True And Contains(enumPricingTableType.ToDepot) = True And eRet <> TrueFalseErrorType.True Then
                ' Both depot tables are present here too, so ReciprocalDetailsSet reflects only
                ' the depot pair when it is tested below.
                GetReciprocalDepots()
                If ReciprocalDetailsSet Then
                    SetPricingTableID(enumPricingTableType.FromDepot, OriginalToDepotID)
                    SetPricingTableID(enumPricingTableType.ToDepot, OriginalFromDepotID)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.FromDepot)
                    AssignToPricingSearch(typRecipSearch, enumPricingTableType.ToDepot)
                    UsingReciprocalDepots = True
                    bRet = True
                End If
            End If

            ' bRet is True if at least one pair was reversed. Pairs can be mixed, for example
            ' areas swapped while depots keep their order because their two IDs are equal.
            If bRet = True Then
                ' _bInRecursiveSearch is raised only for the duration of the nested
                ' SearchPricingValues call and is lowered before the results are copied back.
                _bInRecursiveSearch = True
                eRet = SearchPricingValues(typRecipSearch, False, True, bIncludeCalcMethod)
                _bInRecursiveSearch = False
                ' The reversed criteria were only ever assigned to the clone; the caller's search
                ' receives just the clone's found values.
                typPricingSearch.CopyFoundValues(typRecipSearch)
            Else
                'No reciprocal value, we'll just go with what the original search returned
                eRet = TrueFalseErrorType.Unset
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Clears the flags that record which reversals were applied, along with the reciprocal charge
    ''' zone. The Original* IDs are left alone, so ResetReciprocalToNormal can still use them after
    ''' this runs.
    ''' </summary>
    Public Sub InitReciprocal() Implements INewPricingCodeVariables.InitReciprocal
        Try
            ReciprocalDetailsSet = False
            ReciprocalChargeZoneID = 0
            UsingReciprocalAreas = False
            UsingReciprocalChargeZone = False
            UsingReciprocalDeliveryZones = False
            UsingReciprocalDepots = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Loads _dicAllTableValues from the order header for each table type the pricing code uses.
    ''' Types the order has no data for (delivery zones, receiver area, from depot, order-line date)
    ''' are forced to 0. Any key not listed in the Select Case keeps its previous value.
    ''' ResetFeedbackCriteria runs for every key, matched or not.
    ''' </summary>
    Private Sub AssignPricingTableValues(ByVal typSalesOrder As cls_SalesOrder, Optional ByVal lOrderLineIndex As Long = 0)
        Try
            'get all the values in the sales order that are needed for a sales order
            For Each eKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eKey
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eKey) = typSalesOrder.CustomerID
                        ' For a Debtor, the customer's ParentID is passed to
                        ' AssignParentTableValue alongside the customer ID stored above.
                        AssignParentTableValue(eKey, typSalesOrder.Customer.ParentID)
                    Case enumPricingTableType.DeliveryZoneFrom
                        _dicAllTableValues(eKey) = 0 'No From Del Zone??
                    Case enumPricingTableType.DeliveryZoneTo
                        _dicAllTableValues(eKey) = 0 'No Del Zone To on Sales Order
                    Case enumPricingTableType.ChargeZone
                        ' The reciprocal zone replaces the order's own zone while
                        ' UsingReciprocalChargeZone is still set. For example, order zone 4 with
                        ' reciprocal zone 9 and the flag True yields 9.
                        _dicAllTableValues(eKey) = If(UsingReciprocalChargeZone, ReciprocalChargeZoneID, typSalesOrder.ChargeZoneID)
                    Case enumPricingTableType.ReceiverArea
                        'No ToArea?!?!?
                        _dicAllTableValues(eKey) = 0
                    Case enumPricingTableType.Destination
                        _dicAllTableValues(eKey) = typSalesOrder.DestinationID
                    Case enumPricingTableType.FromDepot
                        _dicAllTableValues(eKey) = 0 'No From Depot on Sales Order
                    Case enumPricingTableType.TransportMode
                        _dicAllTableValues(eKey) = typSalesOrder.TransportModeID
                    Case enumPricingTableType.TransportContractor
                        _dicAllTableValues(eKey) = typSalesOrder.SubcontractorID
                    Case enumPricingTableType.SubcontractorZone
                        _dicAllTableValues(eKey) = typSalesOrder._SubcontractorZoneID
                    Case enumPricingTableType.DateOfOrderLine
                        _dicAllTableValues(eKey) = 0
                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(eKey) = typSalesOrder.WarehouseID
                End Select
                ResetFeedbackCriteria(eKey)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for sales orders: it fills the table values, then prepares a fresh search dated
    ''' to the order date with the time part removed, so an order at 14:30 searches on midnight of
    ''' that day. The new search object is returned even when loading raised an exception, because
    ''' exceptions are only passed to the error handler.
    ''' </summary>
    Public Function AssignValuesToPricingCode(ByVal typSalesOrder As cls_SalesOrder, Optional ByVal lOrderLineIndex As Long = 0) As cls_PricingSearch Implements INewPricingCodeVariables.AssignValuesToPricingCode
        Dim typSearch As New cls_PricingSearch
        Try
            AssignPricingTableValues(typSalesOrder, lOrderLineIndex)
            ResetPricingSearch(typSearch, typSalesOrder.OrderDate.Date)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSearch

    End Function


    ''' <summary>
    ''' Builds the WHERE clause for a pricing header query. It can exclude headers of the current
    ''' pricing code, requires at least one active effective date on or before the search date, and
    ''' limits codes to those whose TextField3 holds the main pricing type. The text refers to
    ''' [PricingHeader] and to the alias PCODE, so the caller's FROM clause must supply both.
    ''' </summary>
    Private Function GetSQL_ExtraChargeHeaders(ByVal typSearch As cls_PricingSearch, Optional ByVal eReciprocalType As eReciprocalTypes = eReciprocalTypes.SearchOnly, Optional ByVal bDoNotMatchThisPricingCode As Boolean = True) As String
        Dim strSQL As String = ""
        Try

            Dim bOneMatch As Boolean = True
            Dim strFromCSEntity As String = ""
            Dim strFromMP As String = ""
            Dim strFromMPEntity As String = ""
            Dim lActualPricingItemCol(9) As Long


            strSQL = " WHERE "
            If strSQL = " WHERE " Then
                strSQL = strSQL & ""
            Else
                strSQL = strSQL & " AND " & vbNewLine
            End If
            ' With the default True, headers of prmPricingCode itself are left out: code 17 adds
            ' [PricingCodeID] <> 17 followed by AND, ready for the EXISTS test.
            If bDoNotMatchThisPricingCode = True Then
                strSQL = strSQL & " [PricingCodeID] <> " & prmPricingCode.ID & vbNewLine
                strSQL = strSQL & " AND "
            End If

            strSQL = strSQL & " EXISTS (SELECT ID FROM PricingEffectiveDate PED " & vbNewLine
            strSQL = strSQL & "             WHERE PED.PricingHeaderID = [PricingHeader].ID " & vbNewLine
            strSQL = strSQL & "             AND PED.Active = 1 " & vbNewLine
            ' DATEDIFF in days from the effective date to the search date is non-negative when the
            ' effective date falls on the same day or earlier. Effective on the 10th and searching
            ' on the 12th gives 2, which passes, and the time of day plays no part.
            strSQL = strSQL & "             AND DATEDIFF(d,PED.EffectiveDate, " & _typConnection.dbcConnector.Date2SQL(typSearch.SearchDate) & " )>=0 )" & vbNewLine

            ' The main pricing type's numeric value, obtained with Val, is formatted by Str2SQL
            ' for comparison with TextField3.
            strSQL = strSQL & " AND PCODE.TextField3 = " & _typConnection.dbcConnector.Str2SQL(Val(_eMainPricingType)) & vbNewLine


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' Builds one SELECT per code table of the current pricing code and joins them with UNION ALL.
    ''' Each row gives the table number, the PRICING_TABLE param it points to, its feature flags and
    ''' how many headers leave that table at 0. An empty CodeTablesList yields an empty string, and
    ''' an exception also yields an empty string rather than a partial union.
    ''' </summary>
    Public Function GetSQL_PricingTables() As String
        Dim strSQLTables As String = ""
        'Can use a SQL union as not all pricing tables look the same. Just return Tablenumber and ID and description? Tablenumber, TableID, ID, Code, Description?
        Try
            For Each objPricingTable As cls_PricingTable In CodeTablesList
                If strSQLTables <> "" Then
                    strSQLTables = strSQLTables & vbNewLine & " UNION ALL " & vbNewLine
                End If
                Dim lPricingTableID As Integer
                If objPricingTable.PricingTableLineNumber > 9 Then
                    lPricingTableID = objPricingTable.PricingTableLineNumber + 1
                Else
                    lPricingTableID = objPricingTable.PricingTableLineNumber
                End If

                strSQLTables = strSQLTables & " SELECT " & vbNewLine
                strSQLTables = strSQLTables & objPricingTable.PricingTableLineNumber & " AS TableNumber " & vbNewLine
                strSQLTables = strSQLTables & " ,PTABLE.ID AS PricingTableID " & vbNewLine
                strSQLTables = strSQLTables & " ,PTABLE.Code AS TableCode " & vbNewLine
                strSQLTables = strSQLTables & " ,PTABLE.Description AS TableDesc " & vbNewLine
                ' When no feature row exists, the LEFT JOIN gives NULL and ISNULL turns both flags
                ' into 0.
                strSQLTables = strSQLTables & " ,ISNULL(PFEATURE.Flagfield1,0) AS AllowBlanks " & vbNewLine
                strSQLTables = strSQLTables & " ,ISNULL(PFEATURE.Flagfield2,0) AS HideInactive " & vbNewLine
                ' Counts the headers of this pricing code that hold 0 in this table's
                ' PricingTableID column.
                strSQLTables = strSQLTables & " ,(SELECT COUNT(*) AS CountBlanks FROM PricingHeader WHERE PricingCodeID = " & prmPricingCode.ID & " AND PricingTableID_" & objPricingTable.PricingTableLineNumber & " = 0) AS BlankCount" & vbNewLine
                strSQLTables = strSQLTables & " FROM Param P " & vbNewLine
                strSQLTables = strSQLTables & " LEFT JOIN Param PTABLE ON PTABLE.ID = P.Numfield" & lPricingTableID & " AND PTABLE.Param = 'PRICING_TABLE' " & vbNewLine
                strSQLTables = strSQLTables & " LEFT JOIN Param PFEATURE ON PFEATURE.Param = 'PRICING_CODE_TABLE_FEATURES' AND PFEATURE.Numfield1 = P.ID AND PFEATURE.Numfield2 = PTABLE.ID " & vbNewLine
                strSQLTables = strSQLTables & " WHERE " & vbNewLine
                ' PTABLE.ID IS NOT NULL turns the LEFT JOIN into a filter, so a line whose
                ' Numfield points at no PRICING_TABLE param contributes no row to the union.
                strSQLTables = strSQLTables & " P.Param = 'Pricing_Code' AND PTABLE.ID IS NOT NULL AND P.ID = " & prmPricingCode.ID & vbNewLine
                strSQLTables = strSQLTables & vbNewLine
                strSQLTables = strSQLTables & vbNewLine
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQLTables = String.Empty
        End Try
        Return strSQLTables
    End Function

End Class
