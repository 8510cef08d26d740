' Picks the cheapest carrier for either a sales order or a TMS consignment by costing the same job
' once for each candidate subcontractor. Each FindMatchingCarriers overload either uses the
' subcontractor already on the record or asks the matching GetAllMatchingSubcontractors overload
' to query PricingHeader rows for the pricing code. It then clones the record for each candidate,
' runs clsTransportMainCosting on each clone and gathers the successful results in the caller's
' list. The lowest result is copied back onto the live record and into CarrierCost. The shared
' client-preference object _typCostingClientPref is created by the first constructor call, and the
' consignment paths read from it.
Imports DBConnector
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsTransportCosting_LowestOfMany
    ''' <summary>
    ''' Pricing code given to the constructor; the sales-order path uses it both to cost each
    ''' candidate and to search for subcontractors, while the consignment search uses a client
    ''' preference instead.
    ''' </summary>
    Private _lPieceRatePricingCodeID As Long
    ''' <summary>
    ''' Backing field for SaveCostsPerConsignment, which is True until a caller sets it.
    ''' </summary>
    Private _bSaveCosts As Boolean = True
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Winning cost from the last FindMatchingCarriers call; the sales-order path resets it to 0
    ''' when no carrier is costed, but the consignment path leaves it untouched in that case.
    ''' </summary>
    Private _decCarrierCost As Decimal = 0

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' CONSTRUCTOR
    ''' 
    ''' Constructs the class with the pricing structure to use.
    ''' </summary>
    ''' <param name="lPricingCodeID">The pricing code to use.</param>
    ''' ----------------------------------------------------------------------------
    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As IConnectionVars)

        Try
            _typConnection = typConnection
            ' The preference object is Shared, so only the first instance builds it and every
            ' later instance reuses it, whatever connection that instance is given.
            If _typCostingClientPref Is Nothing Then
                _typCostingClientPref = New clsDefaultValueVar(typConnection, "COSTING")
            End If

            _lPieceRatePricingCodeID = lPricingCodeID
            Dim lSubcontractorList As Long = clsParamVar.GetClass(typConnection, "PRICING_CODE", lPricingCodeID).NumField10
        Catch ex As Exception
            ' Constructor errors go to the handler and are not rethrown, so the caller still gets
            ' an instance even if this block failed part way.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    Public Property SaveCostsPerConsignment As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(value As Boolean)
            _bSaveCosts = value
        End Set
    End Property

    Public Property CarrierCost As Decimal
        Get
            Return _decCarrierCost
        End Get
        Set(value As Decimal)
            _decCarrierCost = value
        End Set
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Calculates and stores the cheapest carrier cost based on the given
    ''' sales order.
    ''' </summary>
    ''' <param name="typSalesOrder">The sales order to calculate costs for.</param>
    ''' <returns>True if completed successfully, otherwise false.</returns>
    ''' ----------------------------------------------------------------------------
    Public Function FindMatchingCarriers(ByRef typSalesOrder As LANTAVIA.Entities.cls_SalesOrder,
                                         ByRef lstMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)) As LANTAVIA.Enums.TrueFalseErrorType

        Dim typRetVal As LANTAVIA.Enums.TrueFalseErrorType = 0

        Try
            Dim lSubcontractorIDList As New List(Of Long)

            ' The parameter is ByRef, so a Nothing list is replaced and the caller receives the
            ' new list.
            If lstMatches Is Nothing Then
                lstMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
            End If

            'Find the possible subcontractors
            If typSalesOrder.SubcontractorID > 0 Then
                ' A subcontractor already set on the order skips the database search, so only that
                ' one carrier is costed.
                lSubcontractorIDList.Add(typSalesOrder.SubcontractorID)
            Else
                'Perform database search
                typRetVal = GetAllMatchingSubcontractors(typSalesOrder, lSubcontractorIDList)
                ' A search that finds no rows or errors is returned as-is, before lstMatches is
                ' cleared, so the order, the list and CarrierCost are all left as they were.
                If typRetVal <> LANTAVIA.Enums.TrueFalseErrorType.TrueStatus Then
                    Return typRetVal
                End If
            End If

            'Go through each shortlisted charge band and work out the cost
            lstMatches.Clear()
            ' Each candidate is costed on its own clone, so the live order changes only once the
            ' winner is known. Index is the position in the candidate list, not in lstMatches: if
            ' candidate 1 of three fails to cost, lstMatches holds entries with Index 0 and 2.
            If lSubcontractorIDList.Count > 0 Then
                For i As Integer = 0 To lSubcontractorIDList.Count - 1
                    Dim typMatch As New clsTransportCostingCommon.clsContractorCostDetail
                    typMatch.Index = i
                    typMatch.SalesOrder = typSalesOrder.Clone
                    typMatch.SalesOrder.SubcontractorID = lSubcontractorIDList(i)

                    ' A new clsTransportMainCosting with this instance's pricing code is made for
                    ' every candidate, so no calculation state carries from one candidate to the
                    ' next; only candidates whose Calculate returns True are kept.
                    Dim typCalc As New clsTransportMainCosting(Me._lPieceRatePricingCodeID, _typConnection)
                    If typCalc.Calculate(typMatch.SalesOrder, False) Then
                        typMatch.CarrierCost = typCalc.CarrierCost
                        typMatch.Subcontractor = clsSubcontractor.GetSubcontractor(typMatch.SalesOrder.SubcontractorID, _typConnection)
                        ' The zone ID is read from the clone after Calculate has run on it, and
                        ' the zone is looked up by that ID.
                        typMatch.SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typMatch.SalesOrder._SubcontractorZoneID, _typConnection)
                        lstMatches.Add(typMatch)
                    End If
                Next
            End If

            'Find the cheapest match.
            Dim decCheapestTotalCost As Decimal = Decimal.MaxValue
            ' -1 means no winner yet. Because the test is strictly less-than, ties go to the
            ' earliest Index: costs 12.50, 9.00 and 9.00 select Index 1 at 9.00. An empty
            ' lstMatches leaves -1.
            Dim iCheapestCarrier As Integer = -1
            For Each typMatch As clsTransportCostingCommon.clsContractorCostDetail In lstMatches
                If typMatch.CarrierCost < decCheapestTotalCost Then
                    iCheapestCarrier = typMatch.Index
                    decCheapestTotalCost = typMatch.CarrierCost
                End If
            Next

            'Populate the sales order object with the cheapest cost values.
            If iCheapestCarrier = -1 Then
                ' With no costed carrier the result is FalseStatus, CarrierCost becomes 0, and the
                ' freight-cost extra charge is removed from the live order.
                typRetVal = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                Me.CarrierCost = 0
                clsTransportCostingCommon.RemoveChargeFromSalesOrder(typSalesOrder, clsTransportCostingCommon.GetExtraChargeForFreightCosts(_typConnection), _typConnection)
            Else
                ' The winner is found by Index rather than by list position, because positions in
                ' lstMatches shift whenever an earlier candidate failed to cost.
                Dim typCheapestSalesOrder As LANTAVIA.Entities.cls_SalesOrder = (From typMatch In lstMatches Where typMatch.Index = iCheapestCarrier).First.SalesOrder
                typSalesOrder.SubcontractorID = typCheapestSalesOrder.SubcontractorID
                ' Only the subcontractor and the extra charges are copied back from the winning
                ' clone; ToArray gives the live order a new array instead of the clone's
                ' collection.
                typSalesOrder.SalesOrderExtraCharges = typCheapestSalesOrder.SalesOrderExtraCharges.ToArray
                typRetVal = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                Me.CarrierCost = decCheapestTotalCost
            End If

        Catch ex As Exception
            ' Any exception ends with ErrorStatus, and CarrierCost keeps whatever value it held
            ' before the call.
            typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typRetVal
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Calculates the transport cost for all possible carriers based on the given consignment
    ''' and returns the cheapest option.
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Function FindMatchingCarriers(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                         ByRef lstMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)) As LANTAVIA.Enums.TrueFalseErrorType

        Dim typRetVal As LANTAVIA.Enums.TrueFalseErrorType = 0

        Try
            Dim lSubcontractorIDList As New List(Of Long)

            Dim boolCostCheapestCarrier As Boolean = True
            ' The CON_AUTOSELECT_SUBCONTRACTOR preference is compared with a clsYesNoVar value.
            ' When they are equal, cheapest-carrier mode is switched off and the code further down
            ' tries to keep the consignment's current subcontractor.
            If Val(_typCostingClientPref.GetValue("CON_AUTOSELECT_SUBCONTRACTOR", LANTAVIA.Enums.EnumReturnValue.ID)) = clsYesNoVar.GetValue(_typConnection, 0, 6) Then
                boolCostCheapestCarrier = False
            End If

            ' Runs on the live consignment before any cloning, so every candidate clone inherits
            ' the line quote values.
            typConsignment.SetLineQuoteValues()

            If lstMatches Is Nothing Then
                lstMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
            End If

            'Find the possible subcontractors
            If typConsignment.SubcontractorID > 0 And boolCostCheapestCarrier Then
                ' The search is skipped only when a subcontractor is set and cheapest-carrier mode
                ' is on. With that mode off, the full candidate list is built even when one is
                ' set, so the current carrier can be looked up among the costed results.
                lSubcontractorIDList.Add(typConsignment.SubcontractorID)
            Else
                'Perform database search
                typRetVal = GetAllMatchingSubcontractors(typConsignment, lSubcontractorIDList)
                If typRetVal <> LANTAVIA.Enums.TrueFalseErrorType.TrueStatus Then
                    ' A search that finds no rows or errors returns at once, before lstMatches is
                    ' cleared and before any cost is saved.
                    Return typRetVal
                End If
            End If

            'Go through each shortlisted charge band and work out the cost
            lstMatches.Clear()
            If lSubcontractorIDList.Count > 0 Then
                For i As Integer = 0 To lSubcontractorIDList.Count - 1

                    ' Each clone gets its candidate subcontractor, that subcontractor's
                    ' calculation method and its zone for the receiver address before costing,
                    ' because the calculation reads these from the clone.
                    Dim typMatch As New clsTransportCostingCommon.clsContractorCostDetail
                    typMatch.Index = i
                    typMatch.Consignment = typConsignment.Clone
                    typMatch.Consignment.SubcontractorID = lSubcontractorIDList(i)
                    clsConsignment.PopulateSubcontractorCalcMethod(typMatch.Consignment, typMatch.Consignment.SubcontractorID, _typConnection)
                    clsConsignment.PopulateSubcontractorZone(typMatch.Consignment, typMatch.Consignment.SubcontractorID, typMatch.Consignment.ReceiverAddressID, _typConnection)

                    ' Costing runs in the CheapestCarrierConsignment context against the clone
                    ' alone, with no manifest attached.
                    Dim typCalc As New clsTransportMainCosting(clsTransportPricingInfo.enumMainCostingContext.CheapestCarrierConsignment, _typConnection)
                    typCalc.Consignment = typMatch.Consignment
                    typCalc.Manifest = Nothing
                    'Don't save costs before we have picked which one we are going to use.
                    typCalc.SaveCostsPerConsignment = False
                    ' Only clones whose Calculate succeeds are listed; their subcontractor and
                    ' zone are looked up for the caller.
                    If typCalc.Calculate() Then
                        typMatch.Subcontractor = clsSubcontractor.GetSubcontractor(typCalc.Consignment.SubcontractorID, _typConnection)
                        typMatch.SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typMatch.Consignment._SubcontractorZoneID, _typConnection)

                        lstMatches.Add(typMatch)
                    End If

                Next
            End If

            'Now we have the calculated list of possible charges, find out which one is cheapest.
            Dim decCheapestTotalCost As Decimal = Decimal.MaxValue
            Dim iCheapestCarrier As Integer = -1
            For Each typMatch As clsTransportCostingCommon.clsContractorCostDetail In lstMatches
                ' Ranking uses each clone's ConsignmentCosts.TotalCost; because the test is
                ' strictly less-than, ties go to the earliest Index.
                If typMatch.Consignment.ConsignmentCosts.TotalCost < decCheapestTotalCost Then
                    iCheapestCarrier = typMatch.Index
                    decCheapestTotalCost = typMatch.Consignment.ConsignmentCosts.TotalCost
                End If
            Next

            'And put it into the live consignment values.
            If iCheapestCarrier = -1 Then
                ' With no costed carrier the result is FalseStatus: nothing is saved, and the live
                ' consignment, its costs and CarrierCost are left unchanged.
                typRetVal = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
            Else

                If boolCostCheapestCarrier Then
                    'Store the costings from the cheapest carrier.
                    Dim typCheapestConsignment As LANTAVIA.Entities.cls_TMS_Consignment = (From typMatch In lstMatches Where typMatch.Index = iCheapestCarrier).First.Consignment
                    typConsignment.SubcontractorID = typCheapestConsignment.SubcontractorID
                    ' Cheapest mode copies the winner's subcontractor and a clone of its costs, so
                    ' the live consignment does not share a cost object with the match list.
                    typConsignment.ConsignmentCosts = typCheapestConsignment.ConsignmentCosts.Clone
                Else
                    ' From here on, auto-select is off and the cheapest result is ignored in
                    ' favour of the subcontractor already on the consignment.
                    Dim lOriginalSubcontractor As Long = typConsignment.SubcontractorID

                    'Find out if the original subcontractor is in our list of options.
                    If lstMatches.Count = 1 Then
                        ' With exactly one costed match, that match is taken even if it differs
                        ' from the original subcontractor.
                        typConsignment.SubcontractorID = lstMatches(0).Consignment.SubcontractorID
                        typConsignment.ConsignmentCosts = lstMatches(0).Consignment.ConsignmentCosts.Clone
                    Else
                        ' With several matches, the original subcontractor is found by comparing
                        ' each match's looked-up Subcontractor.ID with it.
                        Dim typSelectedSubconsignment As clsTransportCostingCommon.clsContractorCostDetail = (From typMatch In lstMatches Where typMatch.Subcontractor.ID = lOriginalSubcontractor).FirstOrDefault
                        'No matter what was found here, do not change the currently selected subcontractor - that way we can leave the costing selection at 'Selected Carrier' and not worry about what is selected
                        'this keeps it simple and allows us to not change the subcontractor on the consignment if what we expected isn't there.
                        If typSelectedSubconsignment Is Nothing OrElse typSelectedSubconsignment.Consignment Is Nothing Then
                            ' When the original carrier has no costed match, the consignment keeps
                            ' its SubcontractorID but gets an empty cost record, and that empty
                            ' record is what gets saved below.
                            typConsignment.ConsignmentCosts = New cls_TMS_ConsignmentCost
                        Else
                            typConsignment.SubcontractorID = typSelectedSubconsignment.Consignment.SubcontractorID
                            typConsignment.ConsignmentCosts = typSelectedSubconsignment.Consignment.ConsignmentCosts.Clone
                        End If
                    End If

                End If

                ' The cost record is tied to exactly one parent: the quote ID for quotes or the
                ' consignment ID otherwise, with the other ID set to 0.
                If typConsignment.IsQuote Then
                    typConsignment.ConsignmentCosts.QuoteID = typConsignment.ID
                    typConsignment.ConsignmentCosts.ConsignmentID = 0
                Else
                    typConsignment.ConsignmentCosts.ConsignmentID = typConsignment.ID
                    typConsignment.ConsignmentCosts.QuoteID = 0
                End If

                'And save it.
                If clsConsignmentCost.SaveConsignmentCost(typConsignment.ConsignmentCosts, typConsignment.IsQuote, _typConnection) Then
                    ' The return value reflects the save. The live consignment already holds the
                    ' chosen costs even when the save fails.
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                Else
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                End If
                ' CarrierCost is taken from the chosen costs whether or not the save succeeded.
                Me.CarrierCost = typConsignment.ConsignmentCosts.TotalCost
            End If

        Catch ex As Exception
            typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typRetVal
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads all the subcontractors that meet the criteria of the selected pricing code
    ''' and fills them into a list.
    ''' </summary>
    ''' <param name="typSalesOrder">The sales order to calculate costs for.</param>
    ''' <param name="lstSubcontractorID">Output list of subcontractors.</param>
    ''' <returns>True if completed successfully, database error if the database
    ''' query failed.</returns>
    ''' ----------------------------------------------------------------------------
    Private Function GetAllMatchingSubcontractors(ByRef typSalesOrder As LANTAVIA.Entities.cls_SalesOrder,
                                                    ByRef lstSubcontractorID As List(Of Long)) As LANTAVIA.Enums.TrueFalseErrorType

        Dim typRetVal As LANTAVIA.Enums.TrueFalseErrorType = 0

        Try
            ' The search uses the pricing code given to the constructor.
            Dim pvPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPieceRatePricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)
            Dim typPricingSearchall As LANTAVIA.Entities.cls_PricingSearch

            '==== SEARCH THE DATABASE. ====
            Dim dtmEffectiveDate As Date
            Dim typResultsDS As System.Data.DataSet

            Dim strTableJoins As String = ""
            Dim strConditions As String = ""

            Dim iSubcontractorIndex As Integer = 0
            ' Scans the first nine code-table slots for the TransportContractor table; its 1-based
            ' position names the results column to read. For example, if the contractor is at i =
            ' 2, the column is PricingTableID_3.
            For i As Integer = 0 To 8
                If pvPricingCodeVariables.CodeTablesList(i).TableTypeEnum = LANTAVIA.Enums.enumPricingTableType.TransportContractor Then
                    iSubcontractorIndex = i + 1
                    Exit For
                End If
            Next

            If iSubcontractorIndex = 0 Then
                ' The exception is caught below, so the caller gets ErrorStatus and the handler
                ' reports the message.
                Throw New Exception("Pricing code does not contain Subcontractor")
            End If

            ' The search is built from the order's values, using its entry date as the effective
            ' date and a quantity of 1.
            typPricingSearchall = pvPricingCodeVariables.AssignValuesToPricingCode(typSalesOrder)
            dtmEffectiveDate = typSalesOrder.DateEntered
            typPricingSearchall.SearchQuantity = 1

            'SETS pvPricingCodeVariables in the PricinSearch
            pvPricingCodeVariables.AssignToPricingSearch(typPricingSearchall, dtmEffectiveDate)
            pvPricingCodeVariables.SetPricingTableSearchSetting()

            ' The parameterless setting call runs first and the Commodity MustExist setting after
            ' it, so the Commodity rule is in place when the conditions are built from
            ' TableSearchSettings.
            pvPricingCodeVariables.SetPricingTableSearchSetting(LANTAVIA.Enums.enumPricingTableType.Commodity, LANTAVIA.Enums.EnumSearchSettings.MustExist)
            strConditions = clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearchall, pvPricingCodeVariables.TableSearchSettings)

            ' The query returns whole PricingHeader rows whose IDs appear in the effective-date
            ' listing filtered by these conditions; the _PED_ alias in the conditions is rewritten
            ' to PED to match the listing SQL.
            strTableJoins = " SELECT " & vbNewLine
            strTableJoins &= " _PH_.* " & vbNewLine
            strTableJoins &= " FROM PricingHeader _PH_  " & vbNewLine
            strTableJoins &= " WHERE _PH_.ID IN ( " & vbNewLine
            strTableJoins &= " SELECT PricingHeaderID FROM ( " & vbNewLine
            strTableJoins &= clsPricing_Listing.GetSQL_EffectiveDateListing(Replace(strConditions, "_PED_", "PED"), _typConnection) & vbNewLine
            strTableJoins &= " ) AS SearchResults ) " & vbNewLine

            '==== RETURN RESULTS ====
            typResultsDS = _typConnection.dbcConnector.GetDataSet(strTableJoins)

            ' The output list is cleared only after the query has run, and is left empty when no
            ' rows come back.
            lstSubcontractorID.Clear()

            ' DatasetIsEmpty returning True means no rows, which becomes FalseStatus for the
            ' caller; False means rows exist and they are processed; an error is passed on as
            ' ErrorStatus.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(typResultsDS)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                    'Process
                    For Each typRow As System.Data.DataRowView In typResultsDS.Tables(0).DefaultView
                        Dim lSubcontractorID As Long = CLng(typRow("PricingTableID_" & iSubcontractorIndex.ToString))

                        ' Several pricing headers can name the same subcontractor, so duplicates
                        ' are dropped and each ID appears once, in order of first appearance.
                        If Not lstSubcontractorID.Contains(lSubcontractorID) Then
                            lstSubcontractorID.Add(lSubcontractorID)
                        End If
                    Next

                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
            End Select
        Catch ex As Exception
            typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typRetVal
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads all the subcontractors that meet the criteria of the selected pricing code
    ''' and fills them into a list.
    ''' </summary>
    ''' <param name="typConsignment">The consignment to calculate costs for.</param>
    ''' <param name="lstSubcontractorID">Output list of subcontractors.</param>
    ''' <returns>True if completed successfully, database error if the database
    ''' query failed.</returns>
    ''' ----------------------------------------------------------------------------
    Private Function GetAllMatchingSubcontractors(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                    ByRef lstSubcontractorID As List(Of Long)) As LANTAVIA.Enums.TrueFalseErrorType

        Dim typRetVal As LANTAVIA.Enums.TrueFalseErrorType = 0

        Try

            Dim lPricingCodeID As Long = 0
            lPricingCodeID = _lPieceRatePricingCodeID
            'This client pref appropriately names itself
            lPricingCodeID = Val(_typCostingClientPref.GetValue("CON_CHEAPEST_CARRIER_COST", LANTAVIA.Enums.EnumReturnValue.ID))
            ' The pricing code actually used is the CON_CHEAPEST_CARRIER_COST preference, not the
            ' constructor's code. Val turns a missing or non-numeric value into 0, and 0 or below
            ' ends with ErrorStatus before any query.
            If lPricingCodeID <= 0 Then
                Return LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
            End If

            Dim pvPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)
            Dim typPricingSearchall As LANTAVIA.Entities.cls_PricingSearch

            '==== SEARCH THE DATABASE. ====
            Dim dtmEffectiveDate As Date
            Dim typResultsDS As System.Data.DataSet

            Dim strTableJoins As String = ""
            Dim strConditions As String = ""

            Dim iSubcontractorIndex As Integer = 0
            ' An empty code-table list skips the scan and leaves the index at 0, which is handled
            ' just below.
            If pvPricingCodeVariables.CodeTablesList.Count > 0 Then
                For i As Integer = 0 To 8
                    If pvPricingCodeVariables.CodeTablesList(i).TableTypeEnum = LANTAVIA.Enums.enumPricingTableType.TransportContractor Then
                        iSubcontractorIndex = i + 1
                        Exit For
                    End If
                Next
            End If

            'Lowest of many is not critical, so only super users are told about a missing subcontractor table.
            If iSubcontractorIndex = 0 Then
                ' A super user gets the exception, which is caught below and turned into
                ' ErrorStatus with a handler report; any other user gets a silent FalseStatus.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    Throw New Exception("Pricing code does not contain Subcontractor")
                Else
                    'Don't do anything!
                    Return LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                End If

            End If


            ' The search is built from the consignment's values, using its entry date as the
            ' effective date and a quantity of 1.
            typPricingSearchall = pvPricingCodeVariables.AssignValuesToPricingCode(typConsignment)
            dtmEffectiveDate = typConsignment.DateEntered
            typPricingSearchall.SearchQuantity = 1

            'SETS pvPricingCodeVariables in the PricinSearch
            pvPricingCodeVariables.AssignToPricingSearch(typPricingSearchall, dtmEffectiveDate)
            ' Every table is first set to MustExist; then the contractor, subcontractor-zone and
            ' collection-method tables are switched to CannotExist before the conditions are
            ' built.
            pvPricingCodeVariables.SetPricingTableSearchSetting(LANTAVIA.Enums.EnumSearchSettings.MustExist)

            pvPricingCodeVariables.SetPricingTableSearchSetting(LANTAVIA.Enums.enumPricingTableType.TransportContractor, LANTAVIA.Enums.EnumSearchSettings.CannotExist)
            pvPricingCodeVariables.SetPricingTableSearchSetting(LANTAVIA.Enums.enumPricingTableType.SubcontractorZone, LANTAVIA.Enums.EnumSearchSettings.CannotExist)
            pvPricingCodeVariables.SetPricingTableSearchSetting(LANTAVIA.Enums.enumPricingTableType.CollectionMethod, LANTAVIA.Enums.EnumSearchSettings.CannotExist)
            strConditions = clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearchall, pvPricingCodeVariables.TableSearchSettings)

            strTableJoins = " SELECT " & vbNewLine
            strTableJoins &= " _PH_.* " & vbNewLine
            strTableJoins &= " FROM PricingHeader _PH_  " & vbNewLine
            strTableJoins &= " WHERE _PH_.ID IN ( " & vbNewLine
            strTableJoins &= " SELECT PricingHeaderID FROM ( " & vbNewLine
            strTableJoins &= clsPricing_Listing.GetSQL_EffectiveDateListing(Replace(strConditions, "_PED_", "PED"), _typConnection) & vbNewLine
            strTableJoins &= " ) AS SearchResults ) " & vbNewLine

            '==== RETURN RESULTS ====
            typResultsDS = _typConnection.dbcConnector.GetDataSet(strTableJoins)

            ' The output list is cleared only after the query, and is left empty on any outcome
            ' other than rows found.
            lstSubcontractorID.Clear()

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(typResultsDS)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                    'Process
                    For Each typRow As System.Data.DataRowView In typResultsDS.Tables(0).DefaultView
                        ' The subcontractor ID is read from the column found by the slot scan;
                        ' duplicates across pricing headers are kept only once.
                        Dim lSubcontractorID As Long = CLng(typRow("PricingTableID_" & iSubcontractorIndex.ToString))

                        If Not lstSubcontractorID.Contains(lSubcontractorID) Then
                            lstSubcontractorID.Add(lSubcontractorID)
                        End If
                    Next

                    typRetVal = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
            End Select
        Catch ex As Exception
            typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typRetVal
    End Function


    'Client pref for how we get the cost of the cheapest matching carrier
    Private Shared _typCostingClientPref As clsDefaultValueVar

End Class
