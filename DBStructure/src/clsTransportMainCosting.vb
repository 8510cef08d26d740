' Resolves a pricing code when built and, on each Calculate call, passes a consignment, manifest
' or sales order to the matching costing engine: cheapest of many, trip rate, or general freight.
' The resolved internal pricing code picks the branch in both Calculate overloads and in
' ReturnObject. A constructor must set it before anything else. Callers set Manifest, Consignment
' and SaveCostsPerConsignment, call Calculate, then read CarrierCost and OnforwardingCost. A
' cheapest-of-many run keeps its carrier match list in the object, and ReturnObject exposes it.
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsTransportMainCosting
    Implements clsTransportCostingPublicInterface

#Region "Members"

    ''' <summary>
    ''' Inputs for the parameterless Calculate; each stays Nothing until a caller sets it through
    ''' its property.
    ''' </summary>
    Private _typManifest As cls_TMS_Manifest = Nothing
    Private _typConsignment As cls_TMS_Consignment = Nothing
    Private _typSalesOrder As cls_SalesOrder = Nothing

    Private _eMasterCostingInUse As enumInternalPricingCode
    ''' <summary>
    ''' Nothing on a Long is 0, so the constructors read a zero here as "no pricing code
    ''' configured".
    ''' </summary>
    Private _lMainPricingCodeID As Long = Nothing
    Private _lCheapestOfManyPricingCodeID As Long = Nothing

    ''' <summary>
    ''' Defaults to True and is copied onto each costing engine's SaveCostsPerConsignment before it
    ''' runs.
    ''' </summary>
    Private _bSaveCosts As Boolean = True

    Private _typConnection As IConnectionVars

    Private _decCarrierCost As Decimal
    Private _decOnforwardingCost As Decimal

    ''' <summary>
    ''' A cheapest-of-many run replaces this with a new list. It then holds that run's carrier
    ''' matches until the next such run.
    ''' </summary>
    Private _lstCarrierMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Looks up the main costing code and falls back to the TransportDefault code when the lookup
    ''' gives zero. Exceptions go to the connection's error handler and are not rethrown, so a
    ''' failed lookup can leave the object without a usable code.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)

        Try

            Me._typConnection = typConnection

            _lMainPricingCodeID = clsTransportPricingInfo.GetMainCostingCode(typConnection)

            If _lMainPricingCodeID = Nothing Then

                'make sure that the pricinc code Transport Default is always available for use
                '-----------------------------------------------------------------------------
                _eMasterCostingInUse = enumInternalPricingCode.TransportDefault
                _lMainPricingCodeID = clsPricingCode.GetPricingCodeID(_eMasterCostingInUse, _typConnection)

            Else

                ' The code ID is mapped back to its internal enum because Calculate and
                ' ReturnObject branch on the enum, not on the ID.
                _eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, _lMainPricingCodeID)

            End If

            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Takes the given pricing code as it is. Unlike the other constructors, it has no
    ''' TransportDefault fallback for a zero code.
    ''' </summary>
    Public Sub New(ByVal lPricingCode As Long, ByVal typConnection As IConnectionVars)

        Try

            Me._typConnection = typConnection

            Me._lMainPricingCodeID = lPricingCode

            _eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, Me._lMainPricingCodeID)

            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Same as the parameterless lookup, but the main costing code is chosen for the given context.
    ''' </summary>
    Public Sub New(ByVal eContext As clsTransportPricingInfo.enumMainCostingContext,
                   ByVal typConnection As IConnectionVars)

        Try

            Me._typConnection = typConnection

            _lMainPricingCodeID = clsTransportPricingInfo.GetMainCostingCode(eContext, Me._typConnection)

            If _lMainPricingCodeID = Nothing Then

                'make sure that the pricinc code Transport Default is always available for use
                '-----------------------------------------------------------------------------
                _eMasterCostingInUse = enumInternalPricingCode.TransportDefault
                _lMainPricingCodeID = clsPricingCode.GetPricingCodeID(_eMasterCostingInUse, _typConnection)

            Else

                ' Runs only when a main code was found. It resolves a second code through the
                ' cheapest-of-many context linked to eContext.
                _lCheapestOfManyPricingCodeID =
                    clsTransportPricingInfo.GetMainCostingCode(
                        clsTransportPricingInfo.GetCheapestOfManyMatchingContext(eContext, _typConnection),
                        _typConnection
                    )
                _eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, _lMainPricingCodeID)

            End If

            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

#Region "Properties"

    Public Property SaveCostsPerConsignment As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(ByVal value As Boolean)
            _bSaveCosts = value
        End Set
    End Property
    Public Property Manifest As cls_TMS_Manifest
        Get
            Return _typManifest
        End Get
        Set(ByVal value As cls_TMS_Manifest)

            _typManifest = value

        End Set
    End Property
    Public Property Consignment As cls_TMS_Consignment
        Get
            Return _typConsignment
        End Get
        Set(ByVal value As cls_TMS_Consignment)

            _typConsignment = value

        End Set
    End Property
    Public Property SalesOrder As cls_SalesOrder
        Get
            Return _typSalesOrder
        End Get
        Set(ByVal value As cls_SalesOrder)

            _typSalesOrder = value

        End Set
    End Property

    Public Property CarrierCost As Decimal Implements clsTransportCostingPublicInterface.CarrierCost
        Get
            Return _decCarrierCost
        End Get
        Set(ByVal value As Decimal)

            _decCarrierCost = value

        End Set
    End Property
    Public Property OnforwardingCost As Decimal Implements clsTransportCostingPublicInterface.OnforwardingCost
        Get
            Return _decOnforwardingCost
        End Get
        Set(ByVal value As Decimal)

            _decOnforwardingCost = value

        End Set
    End Property

    ''' <summary>
    ''' Gives back the carrier match list only under the cheapest-of-many code; every other code
    ''' returns Nothing. It is also Nothing before the first cheapest-of-many Calculate.
    ''' </summary>
    Public ReadOnly Property ReturnObject As Object

        Get

            Select Case _eMasterCostingInUse

                Case enumInternalPricingCode.TransportDefaultCheapestOfMany

                    Return _lstCarrierMatches

            End Select

            Return Nothing

        End Get
    End Property

#End Region

#Region "Calculate"

    ''' <summary>
    ''' Costs the Consignment (or, without one, the Manifest) under the resolved pricing code:
    ''' cheapest of many searches every candidate carrier, a trip rate code prices the manifest's
    ''' trip, and every other code costs through general freight. True when a cost was found;
    ''' CarrierCost and OnforwardingCost then hold it.
    ''' </summary>
    Public Function Calculate() As Boolean
        Try
            ' Costs are zeroed first so that a failed or thrown call does not report the previous
            ' call's figures.
            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0
            Select Case _eMasterCostingInUse
                Case enumInternalPricingCode.TransportDefaultCheapestOfMany
                    ' Cheapest of many works per consignment, so without one it fails without
                    ' costing anything.
                    If _typConsignment Is Nothing Then Return False
                    Dim objLowest As New clsTransportCosting_LowestOfMany(_lMainPricingCodeID, _typConnection) With {.SaveCostsPerConsignment = _bSaveCosts}
                    _lstCarrierMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
                    ' Any result other than True, including an error result, counts as failure and
                    ' leaves both costs at zero.
                    If objLowest.FindMatchingCarriers(_typConsignment, _lstCarrierMatches) <> TrueFalseErrorType.True Then Return False
                    ' The carrier cost is read from the consignment's cost totals rather than from
                    ' the engine. The onforwarding cost stays zero on this path.
                    Me._decCarrierCost = _typConsignment.ConsignmentCosts.TotalCost
                    Return True
                ' Both trip rate codes price the whole manifest through the same engine and yield
                ' only a carrier cost.
                Case enumInternalPricingCode.ManifestTripRate, enumInternalPricingCode.Transport_Cost_SubcontractorTripRate
                    If _typManifest Is Nothing Then Return False
                    Dim objTripRate As New clsTransportCosting_TripRate(_lMainPricingCodeID, _typConnection)
                    Return objTripRate.CalculateTripRate(_typManifest, Me._decCarrierCost) = TrueFalseErrorType.True
                Case Else
                    Dim objGeneral As New clsTransportCosting_GeneralFreight(_lMainPricingCodeID, _typConnection) With {.SaveCostsPerConsignment = _bSaveCosts}
                    ' Consignment and manifest are passed together, and either may still be
                    ' Nothing here.
                    Return objGeneral.CalculateCarrierCost(_typConsignment, _typManifest, Me._decCarrierCost, Me._decOnforwardingCost) = TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been passed to the error handler.
        Return False
    End Function

    ''' <summary>
    ''' Costs the sales order's freight under the resolved pricing code (the cheapest of many, or
    ''' general freight). bSaveCosts as SaveCostsPerConsignment. True when a cost was found.
    ''' </summary>
    Public Function Calculate(ByRef typSalesOrder As cls_SalesOrder, ByVal bSaveCosts As Boolean) As Boolean
        Try
            ' The flag and the order are stored on the instance, so a later parameterless
            ' Calculate uses this save setting and ReturnObject reflects this run's matches.
            Me._bSaveCosts = bSaveCosts
            Me._typSalesOrder = typSalesOrder
            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0
            If _eMasterCostingInUse = enumInternalPricingCode.TransportDefaultCheapestOfMany Then
                Dim objLowest As New clsTransportCosting_LowestOfMany(_lMainPricingCodeID, _typConnection) With {.SaveCostsPerConsignment = bSaveCosts}
                _lstCarrierMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
                If objLowest.FindMatchingCarriers(typSalesOrder, _lstCarrierMatches) <> TrueFalseErrorType.True Then Return False
                ' Here the carrier cost comes from the engine's CarrierCost, unlike the
                ' consignment path, which reads the consignment totals.
                Me._decCarrierCost = objLowest.CarrierCost
                Return True
            End If
            ' This overload has no trip rate branch, so the trip rate codes are also costed
            ' through general freight.
            Dim objGeneral As New clsTransportCosting_GeneralFreight(_lMainPricingCodeID, _typConnection) With {.SaveCostsPerConsignment = bSaveCosts}
            Return objGeneral.CalculateCarrierCost(typSalesOrder, Me._decCarrierCost, Me._decOnforwardingCost) = TrueFalseErrorType.True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region


End Class
