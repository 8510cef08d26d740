' Prints the despatch label form for one customer order. The form ID comes from the order's
' principal, and output goes to the given printer or to the standard destination.
Imports System.Drawing.Printing
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsCustomerOrderLabels

  ''' <summary>
  ''' The order and principal are fetched before the ID &gt; 0 check, so that check guards only the
  ''' print call. The result is GenericPrintLANTAVIAForm's Boolean, and it stays False when the ID
  ''' is not positive or an exception is reported.
  ''' </summary>
  Public Shared Function Print(lCustomerOrderID As Long,
                               typConnection As IConnectionVars,
                               Optional pstSettings As PrinterSettings = Nothing) As Boolean
    Dim blnReturn As Boolean = False

    Try
      Dim lDespatchLabelMELNEREXFormID As Long
      Dim lPrincipalID As Long = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False).PrincipalID
      lDespatchLabelMELNEREXFormID = clsPrincipal.GetPrincipal(typConnection, lPrincipalID, True).DespatchLabelMELNEREXFormID

      Dim lSelectedOutputID As enumLANTAVIAFormsOutputDestination = enumLANTAVIAFormsOutputDestination.eStandardOutput
      If pstSettings IsNot Nothing Then lSelectedOutputID = enumLANTAVIAFormsOutputDestination.eDirectPrinter

      If lCustomerOrderID > 0 Then
        blnReturn = clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection,
                                        enumLANTAVIAFormsReportItem.reiCustomerOrder,
                                        "ID",
                                        lCustomerOrderID,
                                        pstSettings,
                                        lSelectedOutputID,
                                        1,
                                        lDespatchLabelMELNEREXFormID,
                                        Nothing)
      End If

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
      blnReturn = False
    End Try
    Return (blnReturn)
  End Function

End Class
