Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA
Public Class clsConsignmentPricing
    Implements IConsignmentPricingInterface

    Private _typPrcCodeVar As clsPricingCodeVariables   ' set the pricing variables


    ''' <summary>
    ''' Setting the handler rebuilds the whole connection from it, replacing the one given to
    ''' the constructor.
    ''' </summary>
    Public Property CentralHandler As IHandler
        Set(ByVal value As IHandler)
            Dim prmParameters As New ManageParameters.clsManageParameters() With {.CentralHandler = value}
            Me._typConnection = clsCommonFunctions.InitialiseConnectionVar(value, value.DatabaseObject, value.MultiLingualObject, prmParameters)
        End Set
        Get
            Return Me._typConnection.chlHandler

        End Get
    End Property

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Me._typConnection = typConnection
        Dim prmParameters As New ManageParameters.clsManageParameters() With {.CentralHandler = typConnection.chlHandler}
        ' This replaces the shared gcmlFunction helper for all code that uses it.
        gcmlFunction = New CommonLibrary.CommonFunctions
        Me._typPrcCodeVar = New clsPricingCodeVariables()
        Me._typPrcCodeVar.Initialise(typConnection)
    End Sub

#Region "Pricing Calculation - General Freight Pricing"

    ''' <summary>
    ''' Call the pricing model for General Freights Pricing
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <returns></returns>
    Public Overridable Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
        ' A new main pricing object is made per call, so the account's pricing code is looked
        ' up again and a charge type override from an earlier call does not carry over.
        Dim bReturn As Boolean = False
        Try
            Dim objTransportPricing As New clsTransportMainPricing(Me._typConnection)
            bReturn = objTransportPricing.Calculate(typConsignment)
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ' Calling pricing procedure from calculate fuel surcharge script. We required the price invoice script to be calculated so that correct fuel surchage is showing.
    Public Overridable Function CalculateID(ByVal lConsignmentID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' The consignment and its lines are read again from the database, so pricing works
            ' on the stored values.
            Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, Me._typConnection, False, False)
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lConsignmentID, Me._typConnection, LANTAVIA.Enums.EnumConsignmentLineTable.ConsignmentLine, False)

            Dim objTransportPricing As New clsTransportMainPricing(Me._typConnection)
            bReturn = objTransportPricing.Calculate(typConsignment)
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' The main Pricing module - This requires that Print and Invoice Pricing methods are sent and the main pricing method selected
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <returns></returns>
    Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim bReturn As Boolean = False
        Try
            Dim objTransportPricing As New clsTransportMainPricing(Me._typConnection)
            bReturn = objTransportPricing.Calculate(typSalesOrder)
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' This function is used to get Cubic conversion 
    ''' </summary>
    ''' <param name="lDebtorID"></param>
    ''' <param name="dteSearchDate"></param>
    ''' <param name="dCubic"></param>
    ''' <param name="lPricingTableID_2"></param>
    ''' <returns></returns>
    Public Overridable Function GetCubicConversion(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal dCubic As Double, ByVal lPricingTableID_2 As Long, bOnForwardPreForward As Boolean) As Decimal

        Dim decReturn As Decimal

        Try
            Dim typPricingSearch As New LANTAVIA.Entities.cls_PricingSearch

            ' Zero cubic returns zero without a price lookup.
            If dCubic = 0 Then GoTo FuntionExit

            With typPricingSearch
                ' On-forwarding uses its own cubic pricing code and quantity break flag.
                If bOnForwardPreForward = True Then
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                    .IsQuantityBreak = Me._typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1

                Else
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                    .IsQuantityBreak = Me._typPrcCodeVar.prmCubic.FlagField1

                End If

                .PricingTableID_1 = lDebtorID                                           ' Debtor ID
                .PricingTableID_2 = lPricingTableID_2                                ' Local Based
                ' The time of day is dropped so the search matches on the date alone.
                .SearchDate = dteSearchDate.Date
                .SearchQuantity = dCubic                                                    ' Volume
            End With

            clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)
            ' The result is cubic times the price card's fixed value; for example, 2 cubic at
            ' 250 gives 500. An error returns zero.
            decReturn = CDec(dCubic * typPricingSearch.FixedValue)

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

FuntionExit:
        Return decReturn

    End Function


    ''' <summary>
    ''' Core Consignment Pricing. Pricing Module handles Add-on Pricing not listed on main price card - Consignment must be saved first
    ''' As Consignment may be subject to (+8) Pricing, consignment save is being executed before pricing may be automatically applied
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <returns></returns>
    ''' <remarks>Sub-routine to write prices to order lines and calculate pricing where one waitlist has been associted with each consignment. No longer handles multiple Order Forms per consignment (Last Assciation).
    ''' To use this function, the calling function must ensure only one line is ever associated with any sales order line.
    ''' CODE AMENDMENTS HAVE NO RELEVANCE TO MULTIPLE SALES-ORDER ASSOCIATION AND HAVE BEEN DISABLED:  -  BSUPP-6 - PO LINK UPDATE</remarks>
    Public Function ConsignmentPricing(ByRef typConsignment As cls_TMS_Consignment) As Boolean

        Dim bReturn As Boolean = False
        Dim objTransportPricing As clsConsignmentPricing

        Try
            objTransportPricing = New clsConsignmentPricing(Me._typConnection)
            If Not IsNothing(objTransportPricing) Then
                bReturn = objTransportPricing.Calculate(typConsignment)
            End If
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

#End Region

    ''' <summary>
    ''' A new main pricing object is used, so cost weights follow the account's pricing code; a
    ''' charge type pricing code is not applied on this path.
    ''' </summary>
    Public Sub PopulateCostWeight(ByVal typConsignment As cls_TMS_Consignment)

        Try

            'set up the pricing object
            Dim objTransportPricing As New clsTransportMainPricing(Me._typConnection)

            'calls pricing objects that simply calculates the cost weight for the lines, and sets this value in the line property
            objTransportPricing.PopulateCostWeight(typConsignment)

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' The cubic conversion of one line, from the general freight module of the given pricing
    ''' code.
    ''' </summary>
    Public Overridable Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, ByVal lLineNumber As Long, ByVal typMainPricingCode As clsNewPricingCodeVariables) As Decimal Implements IConsignmentPricingInterface.GetCubicConversionUnit
        Try
            Dim typGeneralFreight As New clsTransportPricing_GeneralFreight(typMainPricingCode.prmPricingCode.ID, Me._typConnection)
            Return typGeneralFreight.GetCubicConversionUnit(typConsignment, lLineNumber, typMainPricingCode)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
End Class
