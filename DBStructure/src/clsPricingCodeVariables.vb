''' <summary>
''' The cubic conversion pricing codes that clsConsignmentPricing.GetCubicConversion searches:
''' their PRICING_CODE parameter IDs (shared) and parameter rows (whose FlagField1 marks a
''' quantity break).
''' </summary>
Public Class clsPricingCodeVariables

    ''' <summary>
    ''' Shared, so every instance reads the IDs from the latest Initialise call; each parameter is
    ''' loaded only when its ID comes back above 0, else it stays the instance created with New.
    ''' </summary>
    Public Shared lPricingCodeID_Cubic As Long
    Public Shared lPricingCodeID_Onforwarding_Cubic As Long

    Public prmCubic As New cls_Param
    Public prmOnForwardingCubicAllowance As New cls_Param

    ''' <summary>
    ''' Must run before either parameter field is read; an exception is reported and leaves the
    ''' fields set so far.
    ''' </summary>
    Public Sub Initialise(ByVal typConnection As IConnectionVars)
        Try
            lPricingCodeID_Cubic = clsPricingCode.GetPricingCodeID(enumInternalPricingCode.Transport_Con_CubicMetreConversion, typConnection)
            lPricingCodeID_Onforwarding_Cubic = clsPricingCode.GetPricingCodeID(enumInternalPricingCode.Transport_Onforwarding_Cubic, typConnection)
            If lPricingCodeID_Cubic > 0 Then prmCubic = typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID_Cubic)
            If lPricingCodeID_Onforwarding_Cubic > 0 Then prmOnForwardingCubicAllowance = typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID_Onforwarding_Cubic)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
