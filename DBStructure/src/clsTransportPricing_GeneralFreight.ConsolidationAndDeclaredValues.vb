Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' Gets the consolidated consignment belonging to the passed in consignment
    ''' </summary>
    ''' <returns>List(Of cls_TMS_Consignment)</returns>
    Private Function GetConsolidatedConsignment(ByVal typConsignment As cls_TMS_Consignment) As List(Of cls_TMS_Consignment)
        Dim strSQLQuery As String
        Dim rowData As DataRow
        Dim dstData As DataSet
        Dim typConsigItem As cls_TMS_Consignment
        Dim lstConsigItems As New List(Of cls_TMS_Consignment)
        Dim lstConsigLines As New List(Of cls_TMS_ConsignmentLine)
        Dim lstConsigXC As New List(Of cls_TMS_ConsignmentExtraCharges)
        Dim typConsolConsig As cls_TMS_Consignment
        Dim lstPickupDepots As New List(Of Long)
        Dim enuStatus As TrueFalseErrorType
        Dim strFinStatus As String
        Dim typCharge As cls_TMS_ConsignmentExtraCharges
        Dim dicTotals As New Dictionary(Of Long, cls_TMS_ConsignmentExtraCharges)
        Dim strChargeType As String
        Try
            strChargeType = clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ReturnTypes.ID, typConsignment.ChargeTypeID, ReturnTypes.Code, False, False)

            'If the consignment is set to override the subtotal, don't consolidate it
            If typConsignment.OverrideSubTotal = YesNoType.Yes _
            OrElse typConsignment._ChargeOverrideSubtotal = YesNoType.Yes _
            OrElse strChargeType = "HOM" OrElse strChargeType = "HDEL" Then
                typConsignment.ConsolidatedPricingFlag = YesNoType.No
                lstConsigItems.Add(typConsignment)
                Exit Try
            End If

            'Set up a comma separated list string of the financial statuses of consignments that have already been priced
            strFinStatus = clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.InProgress, ReturnTypes.NumField1, False)
            strFinStatus = strFinStatus & ", " & clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Edited, ReturnTypes.NumField1, False)
            strFinStatus = strFinStatus & ", " & clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Priced, ReturnTypes.NumField1, False)
            'Check for any otherconsignments that can be consolidated with this one
            'Consignment relationship OR Manifest line relationship
            strSQLQuery = "SELECT DISTINCT TMS_Consignment.ID, TMS_Consignment.PickupDepotID FROM TMS_Consignment "
            strSQLQuery &= " INNER JOIN TMS_ManifestLine ON TMS_ManifestLine.ConsignmentID = TMS_Consignment.ID "
            strSQLQuery &= " LEFT JOIN Param AS P_ChargeType ON P_ChargeType.ID = TMS_Consignment.ChargeTypeID "
            strSQLQuery &= " WHERE DebtorID = " & typConsignment.DebtorID
            strSQLQuery &= " AND ReceiverName = " & _typConnection.dbcConnector.Str2SQL(typConsignment.ReceiverName)
            strSQLQuery &= " AND ReceiverAddressID = " & typConsignment.ReceiverAddressID
            'Check for both manifest as well as auto delivery, if this consignment is autodelivery
            strSQLQuery &= String.Format(" AND ((TMS_Consignment.AutoDelivery = 1 AND TMS_ManifestLine.ManifestType = {0}) OR (TMS_ManifestLine.ManifestType = {1} ", CInt(e_ManifestType.AutoDelivery), CInt(e_ManifestType.Delivery))
            strSQLQuery &= " AND TMS_ManifestLine.LineStatusID <> " & clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", e_ManifestStatus.Removed, ReturnTypes.NumField1, False) & "))"
            ' The subquery bracket opened here is closed in both the auto delivery branch and the
            ' delivery branch.
            strSQLQuery &= " AND TMS_ManifestLine.ManifestID IN (SELECT ManifestID FROM TMS_ManifestLine WHERE ConsignmentID = " & typConsignment.ID
            If typConsignment.AutoDelivery = YesNoType.Yes Then
                strSQLQuery &= " AND TMS_ManifestLine.ManifestType = " & e_ManifestType.AutoDelivery & ")"
            Else
                strSQLQuery &= " AND TMS_ManifestLine.ManifestType = " & e_ManifestType.Delivery
                strSQLQuery &= " AND TMS_ManifestLine.LineStatusID <> " & clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", e_ManifestStatus.Removed, ReturnTypes.NumField1, False) & ")"
            End If
            strSQLQuery &= " AND TMS_Consignment.ID <> " & typConsignment.ID
            strSQLQuery &= " AND TMS_Consignment.OverrideSubTotal = 0 "
            ' If this consignment has not been consolidated before, consignments that are in
            ' progress, edited or priced are skipped. Otherwise those are still included when they
            ' were themselves priced as consolidated.
            If typConsignment.ConsolidatedPricingFlag = YesNoType.No Then
                'If this consignment's pricing hasnt been repriced, then don't consolidate with the pickup depot that has been consolidated before.
                strSQLQuery &= " AND TMS_Consignment.FinancialStatusID NOT IN (" & strFinStatus & ")"
            Else
                'If the consignment is allowed to be re-priced or never priced, then consolidate with everything
                strSQLQuery &= " AND (TMS_Consignment.ConsolidatedPricingFlag  = 1 OR TMS_Consignment.FinancialStatusID NOT IN (" & strFinStatus & "))"
            End If
            ' This matches the HOM/HDEL exclusion above, so these charge types are never pulled
            ' into a consolidation from either side.
            strSQLQuery &= " AND ISNULL(P_ChargeType.Code, '') NOT IN('HDEL','HOM') " 'For now dont allow deliveries to be consolidated if they have a charge type of HDEL or HOM
            strSQLQuery &= " ORDER BY PickupDepotID "
            dstData = _typConnection.dbcConnector.GetDataSet(strSQLQuery)

            ' An Error result reports the failure and returns an empty list. False means rows were
            ' found.
            enuStatus = _typConnection.dbcConnector.DatasetIsEmpty(dstData)
            If enuStatus <> TrueFalseErrorType.Error Then
                If enuStatus = TrueFalseErrorType.False Then
                    'We have returned something check if we can consolidate this information
                    typConsignment.ConsolidatedConsignments.Clear()
                    ' The merged consignment is built on a clone, so the combined lines, charges
                    ' and totals below go onto the clone and not onto the consignment passed in.
                    typConsolConsig = typConsignment.Clone

                    'Set the consignment lines
                    lstConsigLines.AddRange((From l As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines).ToList)

                    'Set the extra charge lines
                    For Each typCharge In typConsignment.ExtraChargeLines
                        If typCharge.Override = YesNoType.Yes Then
                            lstConsigXC.Add(typCharge)
                        Else
                            If dicTotals.ContainsKey(typCharge.ChargeID) Then
                                ' Charges that are not overridden are merged by ChargeID. Later
                                ' charges with the same ChargeID are added into the Total of the
                                ' first one kept. For example, charges of 10 and 15 with the same
                                ' ChargeID become one charge of 25. Overridden charges are never
                                ' merged and each keeps its own line.
                                dicTotals(typCharge.ChargeID).Total += typCharge.Total
                            Else
                                lstConsigXC.Add(typCharge)
                                dicTotals.Add(typCharge.ChargeID, typCharge)
                            End If
                        End If
                    Next

                    'Get the related consignments
                    For Each rowData In dstData.Tables(0).Rows
                        typConsigItem = clsConsignment.GetConsignment(rowData("ID"), _typConnection, False)
                        'The consolidated pricing flag applies only to the related consignments that are consolidated with the current consignment
                        typConsigItem.ConsolidatedPricingFlag = YesNoType.Yes
                        'On the related consignment, get the lines and extra charges
                        clsConsignmentLine.GetConsignmentLines(typConsigItem, _typConnection, EnumConsignmentLineTable.Consignment, False)
                        clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsigItem, _typConnection, EnumConsignmentExtraChargesTable.Consignment, False, False)
                        'Set the related consignment with the lines and extra charges in the common pickup depot consignment
                        typConsolConsig.ConsolidatedConsignments.Add(typConsigItem)
                        'Add the related consignment's lines and extracharges to the common ones
                        lstConsigLines.AddRange((From l As cls_TMS_ConsignmentLine In typConsigItem.ConsignmentLines).ToList)

                        For Each typCharge In typConsigItem.ExtraChargeLines
                            If typCharge.Override = YesNoType.Yes Then
                                lstConsigXC.Add(typCharge)
                            Else
                                If dicTotals.ContainsKey(typCharge.ChargeID) Then
                                    dicTotals(typCharge.ChargeID).Total += typCharge.Total
                                Else
                                    lstConsigXC.Add(typCharge)
                                    dicTotals.Add(typCharge.ChargeID, typCharge)
                                End If
                            End If
                        Next
                    Next

                    typConsolConsig.ConsignmentLines = lstConsigLines.ToArray
                    typConsolConsig.ExtraChargeLines = lstConsigXC.ToArray
                    typConsolConsig.ConsolidatedPricingFlag = YesNoType.Yes
                    ' For example, merged lines with subtotals of 40 and 60 give a SubTotal of
                    ' 100.
                    typConsolConsig.SubTotal = CDec(lstConsigLines.Sum(Function(l) l.LineTotal))
                    typConsolConsig.TotalWeight = CDec(lstConsigLines.Sum(Function(l) l.Weight))
                    typConsolConsig.TotalItems = lstConsigLines.Sum(Function(l) l.Items)
                    typConsolConsig.ConsolidatedPricingFlag = YesNoType.Yes
                    typConsignment.ConsolidatedConsignments = typConsolConsig.ConsolidatedConsignments
                    ' typConsignment now shares this list with the merged consignment, and it is
                    ' added to the list after the related consignments.
                    typConsignment.ConsolidatedConsignments.Add(typConsignment)
                    typConsignment.ConsolidatedPricingFlag = YesNoType.Yes
                    lstPickupDepots.Add(typConsignment.PickupDepotID)
                    lstConsigItems.Add(typConsolConsig)
                    ' Adds one more priced copy for each other pickup depot among the related
                    ' consignments. Each copy carries the full set of combined lines and charges.
                    ' The depot of the passed-in consignment is already in lstPickupDepots, so it
                    ' gets no second copy.
                    For Each rowData In dstData.Tables(0).Rows
                        If Not lstPickupDepots.Contains(CLng(rowData("PickupDepotID"))) Then
                            For Each item In typConsignment.ConsolidatedConsignments
                                If item.PickupDepotID = rowData("PickupDepotID") Then
                                    Dim lstConsigLines2 As New List(Of cls_TMS_ConsignmentLine)
                                    Dim lstConsigXC2 As New List(Of cls_TMS_ConsignmentExtraCharges)
                                    lstConsigLines2 = (From L As cls_TMS_ConsignmentLine In lstConsigLines).ToList
                                    lstConsigXC2 = (From l As cls_TMS_ConsignmentExtraCharges In lstConsigXC).ToList
                                    ' The copy is based on the first consignment found at that
                                    ' depot. Exit For and lstPickupDepots make sure each depot is
                                    ' added only once.
                                    typConsolConsig = item.Clone
                                    typConsolConsig.ConsignmentLines = lstConsigLines2.ToArray
                                    typConsolConsig.ExtraChargeLines = lstConsigXC2.ToArray
                                    typConsolConsig.ConsolidatedPricingFlag = YesNoType.Yes
                                    ' Totals come from the same combined line list, so every depot
                                    ' copy has the same SubTotal, TotalWeight and TotalItems as
                                    ' the first one.
                                    typConsolConsig.SubTotal = CDec(lstConsigLines.Sum(Function(l) l.LineTotal))
                                    typConsolConsig.TotalWeight = CDec(lstConsigLines.Sum(Function(l) l.Weight))
                                    typConsolConsig.TotalItems = lstConsigLines.Sum(Function(l) l.Items)
                                    typConsolConsig.ConsolidatedPricingFlag = YesNoType.Yes
                                    typConsolConsig.ConsolidatedConsignments = typConsignment.ConsolidatedConsignments
                                    lstConsigItems.Add(typConsolConsig)
                                    lstPickupDepots.Add(typConsolConsig.PickupDepotID)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Else
                    ' If there is nothing to consolidate with, only the passed-in consignment is
                    ' returned, marked as not consolidated.
                    typConsignment.ConsolidatedPricingFlag = YesNoType.No
                    lstConsigItems.Add(typConsignment)
                End If
            Else
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch er As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, er, MsgBoxStyle.Critical)
        Finally

        End Try
        ' The list holds one consignment when there is no consolidation, otherwise one per pickup
        ' depot. After an error it holds whatever was added before the failure.
        Return lstConsigItems
    End Function

    ''' <summary>
    ''' Checks wheter to use the actual the actual dimensions or the declared one for calculating the line
    ''' </summary>
    Private Sub DecideToUseDeclaredOrActual(ByVal typConsignment As cls_TMS_Consignment)
        Try
            ' -1 is treated as not yet loaded. The preference is read once and then reused by this
            ' instance.
            If Me._lShowDeclaredValues = -1 Then
                Me._lShowDeclaredValues = clsClientPreferences.GetClientPrefDefaultID("SHOW_DECLARED_VALUES", _typConnection)
            End If

            'Return if the declared values are not showing up
            If _lShowDeclaredValues <> clsYesNoVar.Yes(_typConnection) Then
                Exit Try
            End If

            typConsignment._ShowingDeclaredValues = True
            'By default, we calculate using the actual dimensions.
            'We check to see if any of the lines overrides that.
            typConsignment.UsingActualDimensionsFlag = YesNoType.No
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' Always-use-actuals only applies to lines with declared items or pallets. Other
                ' lines fall through to the checks below.
                If (typConsignment.AlwaysUseActualDimensionsFlag = YesNoType.Yes) _
                And (typLine.DeclaredItems <> 0 Or typLine.DeclaredPallets <> 0) Then
                    'If the consignment is set to always use the actual dimensions
                    typLine._CalculateUsingDeclared = False
                    typLine.CalculatedUsingActuals = YesNoType.Yes
                    typConsignment.UsingActualDimensionsFlag = YesNoType.Yes
                    Continue For
                ElseIf typConsignment.AlwaysUseDeclaredDimensionsFlag <> YesNoType.No Then
                    'If the consignment is set to always use the declared dimensions
                    typLine._CalculateUsingDeclared = True
                    typLine.CalculatedUsingActuals = YesNoType.No
                    Continue For
                End If

                'Assume that the line is going to be calculated using the declared values
                typLine._CalculateUsingDeclared = True
                typLine.CalculatedUsingActuals = YesNoType.No

                'Go through various dimensions and see if the actual dimension
                'varies by more than the allowed variance.
                'Cubic
                CheckActualExceedsDeclared(CDec(typLine.DeclaredCubic), CDec(typLine.Cubic), eFreightdimensionType.Cubic, typLine)
                'Item
                CheckActualExceedsDeclared(CDec(typLine.DeclaredItems), CDec(typLine.Items), eFreightdimensionType.item, typLine)
                'Pallets
                CheckActualExceedsDeclared(CDec(typLine.DeclaredPallets), CDec(typLine.Pallets), eFreightdimensionType.Pallets, typLine)
                'Weight
                CheckActualExceedsDeclared(CDec(typLine.DeclaredWeight), CDec(typLine.Weight), eFreightdimensionType.Weight, typLine)
                'Height
                CheckActualExceedsDeclared(CDec(typLine.DeclaredHeight), CDec(typLine.Height), eFreightdimensionType.Height, typLine)
                'Length
                CheckActualExceedsDeclared(CDec(typLine.DeclaredLength), CDec(typLine.Length), eFreightdimensionType.Length, typLine)
                'Width
                CheckActualExceedsDeclared(CDec(typLine.DeclaredWidth), CDec(typLine.Width), eFreightdimensionType.Width, typLine)

                'Set the consignment to calculate itself froms the declared values
                'only if there is no dimension which is used for calculation by actuals
                If typLine._CalculateUsingDeclared = False Then
                    typLine.CalculatedUsingActuals = YesNoType.Yes
                    typConsignment.UsingActualDimensionsFlag = YesNoType.Yes
                End If
            Next
        Catch er As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, er, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Checks wether the actual value varies by more than the allowed percentage
    ''' </summary>
    Private Sub CheckActualExceedsDeclared(ByVal decDeclared As Decimal, ByVal decActual As Decimal, ByVal eFieldType As eFreightdimensionType, ByVal typLine As cls_TMS_ConsignmentLine)
        Try
            'If the dimension field is one where the declared value is optional
            'and the actual value is given, then we use it for calculation
            Dim bOveride As Boolean = (decActual > 0 AndAlso decDeclared = 0)

            Dim decDifference As Decimal = Math.Abs(decActual - decDeclared)
            Dim decTolerance As Decimal = 0
            If bOveride Then
                typLine._CalculateUsingDeclared = False
            ElseIf decDifference <> 0 Then
                ' The variance is a percentage of the declared value. For example, declared 10 and
                ' actual 12 gives 20. The line switches to actuals only when this is strictly
                ' above the allowed variance for the dimension type. The difference is absolute,
                ' so actuals below the declared value count the same way.
                decTolerance = (decDifference / decDeclared) * 100
                If decTolerance > clsParamVar.GetNumericValue(_typConnection, "FREIGHT_DIMENSION_ALLOWED_VARIANCE", ReturnTypes.ID, clsParamVar.GetID(_typConnection, "FREIGHT_DIMENSION_TYPE", eFieldType, ReturnTypes.NumField1, False), ReturnTypes.NumField1, False, False) Then
                    typLine._CalculateUsingDeclared = False
                End If
            End If
        Catch er As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, er, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
