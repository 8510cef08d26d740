Public Class clsConsignmentTemplateExtraCharge
    Inherits clsConsignmentExtraCharge

#Region "Save and Delete"
    ''' <summary>
    ''' The result is either the whole batch or an empty string, and never partial text, because
    ''' sSQL is copied to the result only after the loop ends. For example, ID 42 with two charge
    ''' lines gives the DELETE for 42 and then two INSERTs, with a line break after each of the
    ''' three statements.
    ''' </summary>
    Public Shared Function SaveConsignmentExtraChargeLines(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        SaveConsignmentExtraChargeLines = ""
        Try
            If Not typConsignment.ExtraChargeLines Is Nothing Then
                Dim sSQL As String = ""
                With typConsignment
                    ' With an ID of zero or less, no DELETE is written and the batch holds only
                    ' INSERTs. With a positive ID and an empty array, the batch is the DELETE
                    ' alone, which clears the stored charges.
                    If .ID > 0 Then
                        sSQL = " DELETE FROM TMS_ConsignmentTemplateExtraCharges WHERE ConsignmentID = " & .ID & vbNewLine
                    End If
                    ' The INSERTs follow array order. If building one line fails, the builder
                    ' returns a LogCriticalError call in its place and the loop carries on with
                    ' the next line.
                    For iLoop As Integer = 0 To .ExtraChargeLines.Length - 1
                        sSQL = sSQL & GetSQL_Insert_TMS_ConsignmentExtraCharges(.ExtraChargeLines(iLoop), typConnection) & vbNewLine

                    Next
                End With
                SaveConsignmentExtraChargeLines = sSQL
            End If
        Catch ex As Exception
            ' After a failure the function returns the empty string set at entry, the same value
            ' it returns when ExtraChargeLines is Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function GetSQL_Insert_TMS_ConsignmentExtraCharges(typTMS_ConsignmentExtraCharges As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_TMS_ConsignmentExtraCharges = ""
        Try
            With typTMS_ConsignmentExtraCharges
                GetSQL_Insert_TMS_ConsignmentExtraCharges = " INSERT INTO [TMS_ConsignmentTemplateExtraCharges] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ( "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [ChargeID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Description] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Priority] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Quantity] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [FixedAmount] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Rate] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [TaxID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [TaxAmount] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Total] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Comment] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [Override] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [GLAccountID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulated] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulatedByContext] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", [AutoPopulatedLinkID] "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ) "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " VALUES "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ( "
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & "  @ConsignmentID "
                ' Numeric values are written unquoted; amounts use the invariant culture. Only
                ' Description and Comment pass through Str2SQL.
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .ChargeID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .Priority
                ' Because of the invariant culture, a quantity of 2.5 is written as 2.5 and not as
                ' 2,5, which would read as two separate values inside VALUES.
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & System.Convert.ToString(.Quantity, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & System.Convert.ToString(.FixedAmount, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & System.Convert.ToString(.Rate, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .TaxID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & System.Convert.ToString(.TaxAmount, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & System.Convert.ToString(.Total, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                ' For a Boolean, CInt gives -1 for True and 0 for False, so this flag appears in
                ' the SQL text as -1 or 0.
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & CInt(.Override)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .GLAccountID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & CInt(.AutoPopulated)
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .AutoPopulatedByContext
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & ", " & .AutoPopulatedLinkID
                GetSQL_Insert_TMS_ConsignmentExtraCharges = GetSQL_Insert_TMS_ConsignmentExtraCharges & " ) "
            End With
        Catch ex As Exception
            ' On an exception the method returns an EXEC of LogCriticalError naming this method.
            ' The batch then holds a logging call where the INSERT would have been, not an empty
            ' or half-built statement.
            GetSQL_Insert_TMS_ConsignmentExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
End Class
