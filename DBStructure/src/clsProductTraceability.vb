Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The traceability rules of a product (its PROD_TRACEABILITY parameter): NumField1, NumField2
''' and NumField3 hold the Yes/No ID of "batch / serial", "use-by date" and "manufacture date"
''' required (a product with any of them is traceable, as clsSalesOrder.PickSalesOrder reads
''' them); FlagField1..3 let the same be entered when not required, FlagField4 marks serialised
''' stock and FlagField5 serialising while traced; NumField4 says when it is traced
''' (eTraceableWhen, in and out when unset).
''' </summary>
Public Class clsProductTraceability

    Public Shared Function GetProductTraceabilityRule(ByVal lTraceabilityID As Long, ByVal typConnection As IConnectionVars) As cls_ProductTraceability
        Dim typRule As New cls_ProductTraceability With {.TraceableDuring = eTraceableWhen.InAndOut}
        Try
            If lTraceabilityID <= 0 Then Return typRule
            Dim prmTrace As cls_Param = typConnection.prmParameters.GetParamClass("PROD_TRACEABILITY", lTraceabilityID)
            If prmTrace Is Nothing OrElse prmTrace.ID = 0 Then Return typRule
            Dim lYesID As Long = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
            With typRule
                .BatchSerialRequired = (prmTrace.NumField1 = lYesID)
                .UseByDateRequired = (prmTrace.NumField2 = lYesID)
                .ManufactureDateRequired = (prmTrace.NumField3 = lYesID)
                .BatchSerialEnterable = .BatchSerialRequired OrElse prmTrace.FlagField1 = YesNoType.Yes
                .UseByDateEnterable = .UseByDateRequired OrElse prmTrace.FlagField2 = YesNoType.Yes
                .ManufactureDateEnterable = .ManufactureDateRequired OrElse prmTrace.FlagField3 = YesNoType.Yes
                .IsSerialised = (prmTrace.FlagField4 = YesNoType.Yes)
                .IsSerialisedDuring = (prmTrace.FlagField5 = YesNoType.Yes)
                .IsTraceable = .BatchSerialRequired OrElse .UseByDateRequired OrElse .ManufactureDateRequired
                If prmTrace.NumField4 > 0 Then .TraceableDuring = CType(CInt(prmTrace.NumField4), eTraceableWhen)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRule
    End Function

End Class
