''' <summary>
''' Reads one alternate unit-of-measure row for a product, along with the conversion quantities of
''' the product's stock-on-hand, purchase, storage and sales units, and turns a quantity in that
''' unit into quantities in each of those four units. GetProdAltUOM_Conversion drives the flow. It
''' passes a WHERE clause to GetSQL_ProdAltUOM_Conversion, runs the resulting SQL through the
''' connector on typConnection, and hands the DataSet to Populate_ProdAltUOM_Conversion for row 0.
''' The derived values are computed only when a row with an ID above zero came back. Every method
''' reports its exceptions to the handler on typConnection instead of rethrowing, so callers always
''' get a result back, which may be an unfilled entity or a substitute SQL string.
''' </summary>
Public Class clsProdAltUOM_Conversion
    '''=============================================================================================================
    ''' <summary>
    ''' Populate a entity of ProdAltUOM Conversion with the data of a specific row from a given table
    ''' </summary>
    ''' <param name="lRow">Row Index to fill, Default = 0</param>
    ''' <param name="dtsDataset">Dataset</param>
    ''' <param name="typConnection">Connection Variables to use</param>
    ''' <returns>PopulatedEntity: Entity filled with the Query Result</returns>
    '''-------------------------------------------------------------------------------------------------------------
    Public Shared Function Populate_ProdAltUOM_Conversion(lRow As Long, dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ProdAltUOM_Conversion
        ' Created before the Try so that an entity is returned on every path; when the DataSet is
        ' empty or an error occurs, none of its fields are assigned here.
        Dim typProdAltUOM_Conversion As New LANTAVIA.Entities.cls_ProdAltUOM_Conversion
        Dim dtrRow As DataRow

        Try
            '==============================================================================
            ' Check if the DataSet is empty
            '==============================================================================
            'Validate the Data Set
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' The connector could not judge the DataSet, so its own stored exception is
                ' reported and the entity is returned unfilled.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error

                    'Handle the command error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' An empty result leaves the entity unfilled, which is what lets
                ' GetProdAltUOM_Conversion's ProdAltUOMID check skip the derived values.
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'Do nothing

                Case LANTAVIA.Enums.TrueFalseErrorType.False


                    '==============================================================================
                    ' Fill the Entity with the values of the Dataset
                    '==============================================================================
                    'Get the Data Row From the Data Set
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)

                    'Populate the cls_ProdAltUOM_Conversion
                    typProdAltUOM_Conversion.ProdAltUOMID = dtrRow.Item("ID")
                    ' The column names read here must match the names and aliases produced by
                    ' GetSQL_ProdAltUOM_Conversion. The four *_ConversionQty columns come from
                    ' LEFT JOINs and may hold DBNull when one of the product's units has no
                    ' ProdAltUOM row.
                    typProdAltUOM_Conversion.PrincipalID = dtrRow.Item("PrincipalID")
                    typProdAltUOM_Conversion.ProductID = dtrRow.Item("ProductID")
                    typProdAltUOM_Conversion.UOMID = dtrRow.Item("UOMID")
                    typProdAltUOM_Conversion.ConversionQty = dtrRow.Item("ConversionQty")
                    typProdAltUOM_Conversion.SOH_UOMID = dtrRow.Item("SOH_UOMID")
                    typProdAltUOM_Conversion.Purchase_UOMID = dtrRow.Item("Purchase_UOMID")
                    typProdAltUOM_Conversion.Storage_UOMID = dtrRow.Item("Storage_UOMID")
                    typProdAltUOM_Conversion.Sales_UOMID = dtrRow.Item("Sales_UOMID")
                    typProdAltUOM_Conversion.SOH_ConversionQty = dtrRow.Item("SOH_ConversionQty")
                    typProdAltUOM_Conversion.Purchase_ConversionQty = dtrRow.Item("Purchase_ConversionQty")
                    typProdAltUOM_Conversion.Storage_ConversionQty = dtrRow.Item("Storage_ConversionQty")
                    typProdAltUOM_Conversion.Sales_ConversionQty = dtrRow.Item("Sales_ConversionQty")

                    'Clear the Data Row
                    dtrRow = Nothing

            End Select

        Catch ex As Exception
            ' Errors such as lRow beyond the table's row count or a missing column land here; the
            ' returned entity keeps whatever fields were assigned before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '------------------------------------------------------------------------------
        ' Return Result
        '------------------------------------------------------------------------------
        Return typProdAltUOM_Conversion
    End Function


    '''=============================================================================================================
    ''' <summary>
    ''' Returns the SQL string to get a specific entity of ProdAltUOM Conversion
    ''' </summary>
    ''' <param name="sCondition">WHERE Condition to apply to the SQL String</param>
    ''' <param name="typConnection">Connection Variables to use</param>
    ''' <returns>SQLString</returns>
    '''-------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_ProdAltUOM_Conversion(sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            ' The query starts from the requested unit's ProdAltUOM row, inner-joins its Product,
            ' then joins ProdAltUOM four more times to pick up the conversion quantity of each
            ' unit the product designates. sCondition is appended verbatim at the end, so it must
            ' carry its own WHERE keyword.
            sSQLString += " SELECT " & vbNewLine
            sSQLString += "   AltUOM.ID " & vbNewLine
            sSQLString += " , AltUOM.PrincipalID " & vbNewLine
            sSQLString += " , AltUOM.ProductID " & vbNewLine
            sSQLString += " , AltUOM.UOMID " & vbNewLine
            sSQLString += " , AltUOM.ConversionQty " & vbNewLine
            sSQLString += " , P.SOH_UOMID " & vbNewLine
            sSQLString += " , SOHUOM.ConversionQty AS SOH_ConversionQty " & vbNewLine
            sSQLString += " , P.Purchase_UOMID " & vbNewLine
            sSQLString += " , PurUOM.ConversionQty AS Purchase_ConversionQty " & vbNewLine
            sSQLString += " , P.Storage_UOMID " & vbNewLine
            sSQLString += " , StoUOM.ConversionQty AS Storage_ConversionQty " & vbNewLine
            sSQLString += " , P.Sales_UOMID " & vbNewLine
            sSQLString += " , SalUOM.ConversionQty AS Sales_ConversionQty " & vbNewLine
            sSQLString += " FROM   ProdAltUOM AS AltUOM " & vbNewLine
            ' Product must match on both PrincipalID and ID; an alternate unit whose product is
            ' missing yields no row at all.
            sSQLString += " INNER JOIN Product AS P " & vbNewLine
            sSQLString += "     ON  P.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQLString += "     AND P.ID = AltUOM.ProductID " & vbNewLine
            ' LEFT JOIN keeps the row even when the product's stock-on-hand unit has no ProdAltUOM
            ' entry for this principal and product; SOH_ConversionQty is then NULL. The three
            ' joins below follow the same pattern for the purchase, storage and sales units.
            sSQLString += " LEFT JOIN ProdAltUOM AS SOHUOM " & vbNewLine
            sSQLString += "     ON  SOHUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQLString += "     AND SOHUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQLString += "     AND SOHUOM.UOMID = P.SOH_UOMID " & vbNewLine
            sSQLString += " LEFT JOIN ProdAltUOM AS PurUOM " & vbNewLine
            sSQLString += "     ON  PurUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQLString += "     AND PurUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQLString += "     AND PurUOM.UOMID = P.Purchase_UOMID " & vbNewLine
            sSQLString += " LEFT JOIN ProdAltUOM AS StoUOM " & vbNewLine
            sSQLString += "     ON  StoUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQLString += "     AND StoUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQLString += "     AND StoUOM.UOMID = P.Storage_UOMID " & vbNewLine
            sSQLString += " LEFT JOIN ProdAltUOM AS SalUOM " & vbNewLine
            sSQLString += "     ON  SalUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQLString += "     AND SalUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQLString += "     AND SalUOM.UOMID = P.Sales_UOMID " & vbNewLine

            'Add the where condition
            sSQLString += sCondition & vbNewLine

        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, named after
            ' this method, in place of a half-built query, so running the returned text logs the
            ' problem instead of failing on broken SQL.
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    '''=============================================================================================================
    ''' <summary>
    ''' Returns the ProdAltUOM Conversion found 
    ''' </summary>
    ''' <param name="dQuantity">Original Quantity in UOM</param>
    ''' <param name="lPrincipalID">PrincipalID to find</param>
    ''' <param name="lProductID">ProductID to find</param>
    ''' <param name="lUOMID">UOMID to find</param>
    ''' <param name="typConnection">Connection Variables to use</param>
    ''' <returns>cls_ProdAltUOM_Conversion. If nothing is found, then a empty entity is returned</returns>
    '''-------------------------------------------------------------------------------------------------------------
    Public Shared Function GetProdAltUOM_Conversion(dQuantity As Double, lPrincipalID As Long, _
                                                    lProductID As Long, lUOMID As Long, _
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ProdAltUOM_Conversion
        ' Replaced by Populate_ProdAltUOM_Conversion's result; kept as the return value if an
        ' exception is thrown before that call.
        Dim eProdAltUOM_Conversion As New LANTAVIA.Entities.cls_ProdAltUOM_Conversion
        Dim sSQLString As String = ""
        Dim dtsDataset As DataSet

        ' The IDs are Longs passed through CStr, so the condition holds only numbers. For example,
        ' 5, 20 and 3 produce WHERE AltUOM.PrincipalID = 5 AND AltUOM.ProductID = 20 AND
        ' AltUOM.UOMID = 3.
        Try
            '------------------------------------------------------------------------------------------
            ' Get the SQL Query
            '------------------------------------------------------------------------------------------
            sSQLString = GetSQL_ProdAltUOM_Conversion("" & _
                                                      " WHERE AltUOM.PrincipalID = " & CStr(lPrincipalID) & "" & _
                                                      " AND   AltUOM.ProductID = " & CStr(lProductID) & "" & _
                                                      " AND   AltUOM.UOMID = " & CStr(lUOMID) & "", typConnection)

            '------------------------------------------------------------------------------------------
            ' Get the conversion data
            '------------------------------------------------------------------------------------------
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
            ' Only row 0 is read; if several rows match the three IDs, the rest are ignored.
            eProdAltUOM_Conversion = Populate_ProdAltUOM_Conversion(0, dtsDataset, typConnection)

            With eProdAltUOM_Conversion
                ' An ID above zero serves as the "found" test. When it fails, none of the values
                ' below and not AltUOMFound are set by this method.
                If .ProdAltUOMID > 0 Then
                    ' Each ConversionValue is the requested unit's quantity divided by the target
                    ' unit's. For example, ConversionQty 12 with SOH_ConversionQty 1 gives 12, and
                    ' with Sales_ConversionQty 6 gives 2.
                    .SOH_ConversionValue = .ConversionQty / .SOH_ConversionQty
                    .Purchase_ConversionValue = .ConversionQty / .Purchase_ConversionQty
                    .Storage_ConversionValue = .ConversionQty / .Storage_ConversionQty
                    .Sales_ConversionValue = .ConversionQty / .Sales_ConversionQty

                    .Original_Quantity = dQuantity

                    ' The caller's quantity is multiplied before dividing, left to right. For
                    ' example, dQuantity 3, ConversionQty 12 and Sales_ConversionQty 6 give
                    ' Sales_Quantity 3 * 12 / 6 = 6; with a SOH_ConversionQty of 1, SOH_Quantity
                    ' is 36.
                    .SOH_Quantity = .Original_Quantity * .ConversionQty / .SOH_ConversionQty
                    .Purchase_Quantity = .Original_Quantity * .ConversionQty / .Purchase_ConversionQty
                    .Storage_Quantity = .Original_Quantity * .ConversionQty / .Storage_ConversionQty
                    .Sales_Quantity = .Original_Quantity * .ConversionQty / .Sales_ConversionQty

                    ' Set only after all eight derived values are assigned, so it is reached only
                    ' when every division above completed without an exception.
                    .AltUOMFound = LANTAVIA.Enums.YesNoType.Yes

                End If
            End With


        Catch ex As Exception
            ' Failures in the query, the population step or the divisions are reported here; the
            ' entity is returned holding whatever had been assigned up to that point.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eProdAltUOM_Conversion
    End Function

End Class
