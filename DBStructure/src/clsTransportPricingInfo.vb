''' <summary>
''' Where the transport pricing and costing look up their main pricing code. Each is a client
''' preference whose DefaultID holds the PRICING_CODE ID, in the way CON_CHEAPEST_CARRIER_COST
''' names the code the cheapest-carrier search uses. A preference left unset gives 0, and the
''' callers then fall back to their built-in default code.
''' </summary>
Public Class clsTransportPricingInfo

    ''' <summary>
    ''' What a costing run is for. Standard costs a consignment or manifest; CheapestCarrierConsignment
    ''' costs one candidate carrier of a consignment while the cheapest of many is searched.
    ''' </summary>
    Public Enum enumMainCostingContext
        Standard = 0
        CheapestCarrierConsignment = 1
    End Enum

    ''' <summary>
    ''' Client preference holding the main pricing code of consignment (customer) pricing.
    ''' </summary>
    Public Const MainPricingCodePreference As String = "TMS_MAIN_PRICING_CODE"

    ''' <summary>
    ''' The main costing code for the standard context.
    ''' </summary>
    Public Shared Function GetMainCostingCode(ByVal typConnection As IConnectionVars) As Long
        Return GetMainCostingCode(enumMainCostingContext.Standard, typConnection)
    End Function

    ''' <summary>
    ''' The main costing code configured for the context; 0 when none is set.
    ''' </summary>
    Public Shared Function GetMainCostingCode(ByVal eContext As enumMainCostingContext, ByVal typConnection As IConnectionVars) As Long
        Try
            Return clsClientPreferences.GetClientPrefDefaultID(GetMainCostingPreference(eContext), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The client preference that holds the main costing code of each context.
    ''' </summary>
    Public Shared Function GetMainCostingPreference(ByVal eContext As enumMainCostingContext) As String
        Select Case eContext
            Case enumMainCostingContext.CheapestCarrierConsignment
                Return "TMS_CHEAPEST_CARRIER_MAIN_COSTING_CODE"
            Case Else
                Return "TMS_MAIN_COSTING_CODE"
        End Select
    End Function

    ''' <summary>
    ''' The context whose main costing code prices each candidate carrier when the given context
    ''' searches the cheapest of many.
    ''' </summary>
    Public Shared Function GetCheapestOfManyMatchingContext(ByVal eContext As enumMainCostingContext, ByVal typConnection As IConnectionVars) As enumMainCostingContext
        Return enumMainCostingContext.CheapestCarrierConsignment
    End Function

    ''' <summary>
    ''' The main pricing code of consignment pricing; 0 when none is set.
    ''' </summary>
    Public Shared Function GetMainPricingCode(ByVal typConnection As IConnectionVars) As Long
        Try
            Return clsClientPreferences.GetClientPrefDefaultID(MainPricingCodePreference, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' True when the main pricing works line by line, which the general freight models do
    ''' (clsTransportMainPricing hands IPC_GENERAL and IPC_DHL, and an unset code, to
    ''' clsTransportPricing_GeneralFreight).
    ''' </summary>
    Public Shared Function DoesMainPricingCalculateEachLine(ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lPricingCodeID As Long = GetMainPricingCode(typConnection)
            If lPricingCodeID = 0 Then Return True
            Select Case clsPricingCode.GetPricingCodeInternalEnum(typConnection, lPricingCodeID)
                Case enumInternalPricingCode.IPC_GENERAL, enumInternalPricingCode.IPC_DHL
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
