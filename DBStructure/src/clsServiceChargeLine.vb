' Reads and rewrites the lines of one warehouse service charge, both keyed by the charge's ID.
' GetLines fills the charge's ServiceChargeLines array from the table in ID order, optionally
' adding the service code's description and the unit's code looked up in [Param]. SaveLines
' replaces every stored line of the charge with that array and writes each new row ID back into
' it. A save after a load therefore gives each stored line a new ID rather than updating its old
' row.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of a warehouse service charge ([WMS_ServiceChargeLine]): a service code
''' (SERVICE_CODE, ChargeTypeID) charged at a rate for a quantity.
''' </summary>
Public Class clsServiceChargeLine

    ''' <summary>
    ''' Loads the charge's lines into ServiceChargeLines; with bIncludeDescriptions the service code's
    ''' description and the unit's code as well. False when the query fails.
    ''' </summary>
    Public Shared Function GetLines(ByVal typCharge As cls_WMS_ServiceCharge, ByVal bIncludeDescriptions As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Both joins are LEFT JOINs, so a line whose ChargeTypeID or UOMID has no [Param] row
            ' is still returned; its ChargeTypeDesc or UOMCode is then NULL and becomes an empty
            ' string through ToString.
            Dim sSQL As String = " SELECT [WMS_ServiceChargeLine].*, [ServiceCode].[Description] AS [ChargeTypeDesc], [UOM].[Code] AS [UOMCode] " &
                                 " FROM [WMS_ServiceChargeLine] " &
                                 " LEFT JOIN [Param] AS [ServiceCode] ON [ServiceCode].[ID] = [WMS_ServiceChargeLine].[ChargeTypeID] " &
                                 " LEFT JOIN [Param] AS [UOM] ON [UOM].[ID] = [WMS_ServiceChargeLine].[UOMID] " &
                                 " WHERE [WMS_ServiceChargeLine].[ServiceChargeID] = @ServiceChargeID ORDER BY [WMS_ServiceChargeLine].[ID] "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ServiceChargeID", typCharge.ID}})
            Dim lstLines As New List(Of cls_WMS_ServiceChargeLine)
            ' An empty result (the True case) falls through with lstLines empty, so a charge with
            ' no lines gets an empty array and True; only the Error case returns False, and it
            ' leaves ServiceChargeLines as it was.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    For Each rowLine As DataRow In dtsLines.Tables(0).Rows
                        Dim typLine As New cls_WMS_ServiceChargeLine
                        With rowLine
                            ' A NULL in any of the numeric columns makes its CLng, CDbl or CDec
                            ' throw, which the Catch reports and turns into False.
                            typLine.ID = CLng(.Item("ID"))
                            typLine.ChargeTypeID = CLng(.Item("ChargeTypeID"))
                            typLine.ProductGroupID = CLng(.Item("ProductGroupID"))
                            typLine.UOMID = CLng(.Item("UOMID"))
                            typLine.ChargeQuantity = CDbl(.Item("ChargeQuantity"))
                            typLine.ChargeRate = CDec(.Item("ChargeRate"))
                            typLine.LineTotal = CDbl(.Item("LineTotal"))
                            typLine.Tax = CDbl(.Item("Tax"))
                            typLine.TaxID = CLng(.Item("TaxID"))
                            typLine.Notes = .Item("Notes").ToString
                            ' Without bIncludeDescriptions the joined columns are still selected,
                            ' but _ChargeTypeDesc and _UOMCode keep the values a new
                            ' cls_WMS_ServiceChargeLine starts with.
                            If bIncludeDescriptions Then
                                typLine._ChargeTypeDesc = .Item("ChargeTypeDesc").ToString
                                typLine._UOMCode = .Item("UOMCode").ToString
                            End If
                        End With
                        lstLines.Add(typLine)
                    Next
            End Select
            ' The array is assigned only after every row has converted, so a failure part way
            ' through leaves the charge's previous lines in place.
            typCharge.ServiceChargeLines = lstLines.ToArray
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the charge's lines afresh, in the caller's open transaction. False on the first failure.
    ''' </summary>
    Public Shared Function SaveLines(ByVal typCharge As cls_WMS_ServiceCharge, ByVal typConnection As IConnectionVars) As Boolean
        ' Every stored line of the charge is deleted first and the array is then reinserted, so
        ' line IDs are not kept across saves; a False returned after this DELETE has run leaves
        ' the charge with only part of its lines within that transaction.
        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [WMS_ServiceChargeLine] WHERE [ServiceChargeID] = @ServiceChargeID",
                                                          New Hashtable From {{"@ServiceChargeID", typCharge.ID}}) Then Return False
        ' A Nothing array leaves the charge with no lines, and Nothing entries in the array are
        ' skipped rather than failing the save.
        If typCharge.ServiceChargeLines Is Nothing Then Return True
        For Each typLine As cls_WMS_ServiceChargeLine In typCharge.ServiceChargeLines
            If typLine Is Nothing Then Continue For
            If Not typConnection.dbcConnector.ExecTransaction(" INSERT INTO [WMS_ServiceChargeLine] ([ServiceChargeID], [ChargeTypeID], [ProductGroupID], [UOMID], [ChargeQuantity], [ChargeRate], [LineTotal], [Tax], [TaxID], [Notes]) " &
                                                              " VALUES (@ServiceChargeID, @ChargeTypeID, @ProductGroupID, @UOMID, @ChargeQuantity, @ChargeRate, @LineTotal, @Tax, @TaxID, @Notes) ",
                                                              New Hashtable From {{"@ServiceChargeID", typCharge.ID}, {"@ChargeTypeID", typLine.ChargeTypeID}, {"@ProductGroupID", typLine.ProductGroupID},
                                                                                  {"@UOMID", typLine.UOMID}, {"@ChargeQuantity", typLine.ChargeQuantity}, {"@ChargeRate", typLine.ChargeRate},
                                                                                  {"@LineTotal", typLine.LineTotal}, {"@Tax", typLine.Tax}, {"@TaxID", typLine.TaxID}, {"@Notes", If(typLine.Notes, "")}}) Then Return False
            ' Identity is read right after each INSERT, giving the in-memory line the ID of its
            ' new row.
            typLine.ID = typConnection.dbcConnector.Identity
        Next
        Return True
    End Function

End Class
