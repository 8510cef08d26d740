Imports DBConnector
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports ManageParameters
Imports Multilingual

''' <summary>
''' Converts quantities between units by multiplying or dividing by each unit's ConversionQty to
''' or from the stock-on-hand unit. Lookup failures and exceptions are reported through
''' chlHandler, and the method then returns 0 instead of throwing.
''' </summary>
Public Class clsUnitOfMeasure
    ''' <summary>
    ''' Shared by every caller and connection. Zero means the kilogram IDs have not been
    ''' resolved yet.
    ''' </summary>
    Private Shared _lKGTypeID As Long
    Private Shared _lKGUOMID As Long
#Region "Functions"
    ''' <summary>
    ''' Gets the quantity of the UOM to keep track on the stock level.  
    ''' </summary>
    ''' <param name="lUomID">The ID that is taken to determine the conversion factor to stock level UOM.</param>
    ''' <param name="decQty">The quantity of the passed UOM.</param>
    ''' <returns>The quantity that is converted into a stock level quantity.</returns>
    Public Shared Function GetStockOnHandUOMQty(ByVal lUomID As Long, ByVal decQty As Decimal, ByVal typConnection As IConnectionVars) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            Dim typAlter As cls_ProdAltUOM

            typAlter = New cls_ProdAltUOM()

            ' A zero quantity or unit ID returns 0 before any lookup.
            If decQty = 0 Or lUomID = 0 Then
                Return 0
            End If


            typAlter = clsProdAltUOM.GetProdAltUOM(lUomID, typConnection)
            ' On an unknown unit a message is shown and Exit Function returns the default, 0.
            If typAlter.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)

                Exit Function
            Else

                ' For example, 3 of a unit with ConversionQty 12 gives 36 stock-on-hand units.
                decSOHQty = decQty * typAlter.ConversionQty
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return decSOHQty
    End Function
    ''' <summary>
    ''' Gets the quantity of the UOM to keep track on the stock level.  
    ''' </summary>
    ''' <param name="lUomID">The ID that is taken to determine the conversion factor to stock level UOM.</param>
    ''' <param name="decQty">The quantity of the passed UOM.</param>
    ''' <returns>The quantity that is converted into a stock level quantity.</returns>
    Public Shared Function GetStockOnHandUOMQty(ByVal lUomID As Long, ByVal decQty As Decimal, ByVal typConnection As IConnectionVars, ByVal decConversionQty As Decimal) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            ' A nonzero factor from the caller skips the lookup, so lUomID is not checked. A
            ' zero factor falls back to the lookup by unit ID.
            If decConversionQty <> 0 Then
                decSOHQty = decQty * decConversionQty
                Return decSOHQty
            End If
            Dim typAlter As cls_ProdAltUOM
            typAlter = New cls_ProdAltUOM
            If decQty = 0 Or lUomID = 0 Then
                Return 0
            End If
            typAlter = clsProdAltUOM.GetProdAltUOM(lUomID, typConnection)
            If typAlter.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)
                Exit Function
            Else
                decSOHQty = decQty * typAlter.ConversionQty
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try
        Return decSOHQty
    End Function
    ''' <summary>
    ''' Gets the quantity of the UOM to keep track on the stock level.  
    ''' </summary>
    ''' <param name="lParamUomID">The ID that is taken to determine the conversion factor to stock level UOM.</param>
    ''' <param name="decQty">The quantity of the passed UOM.</param>
    ''' <returns>The quantity that is converted into a stock level quantity.</returns>
    Public Shared Function GetStockOnHandUOMQty(ByVal lProductID As Long, ByVal lParamUomID As Long, ByVal decQty As Decimal, ByVal typConnection As IConnectionVars) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            Dim typAlter As cls_ProdAltUOM

            Dim lParentID As Long = -1
            typAlter = New cls_ProdAltUOM
            If decQty = 0 Or lParamUomID = 0 Then
                Return 0
            End If

            ' Looks the unit up for this product, so the factor can differ from product to
            ' product.
            typAlter = clsProdAltUOM.GetProdAltUOM(typConnection, lParentID, lProductID, lParamUomID)
            If typAlter.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)

                Exit Function
            Else
                decSOHQty = decQty * typAlter.ConversionQty
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return decSOHQty
    End Function
    ''' <summary>
    ''' Gets the quantity of the UOM to keep track on the stock level.  
    ''' </summary>
    ''' <param name="lUomID_From">The ID that is taken to determine the conversion factor to stock level UOM.</param>
    ''' <param name="decQty_From">The quantity of the passed UOM.</param>
    ''' <returns>The quantity that is converted into a stock level quantity.</returns>
    Public Shared Function GetUnitOfMeasureQty(ByVal lUomID_From As Long, ByVal lUomID_To As Long, ByVal decQty_From As Decimal, ByVal typConnection As IConnectionVars) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            ' A zero quantity returns 0 before either unit is looked up.
            If decQty_From = 0 Then
                Return 0
            End If
            Dim typUOMFrom As cls_ProdAltUOM

            typUOMFrom = clsProdAltUOM.GetProdAltUOM(lUomID_From, typConnection)
            Dim typUomTo As cls_ProdAltUOM

            typUomTo = clsProdAltUOM.GetProdAltUOM(lUomID_To, typConnection)

            ' If either unit is unknown, the method returns 0 after showing the message.
            If typUOMFrom.ID < 1 Or typUomTo.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)

                Exit Function
            Else
                If typUomTo.ConversionQty = 0 Then
                    ' Nothing converts to 0 for a Decimal return.
                    Return Nothing
                Else
                    ' For example, 2 of a unit with factor 12 into a unit with factor 6 gives
                    ' 2 * 12 / 6 = 4. A zero target factor is caught above and gives 0.
                    decSOHQty = decQty_From * typUOMFrom.ConversionQty / typUomTo.ConversionQty
                End If
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError)
        End Try

        Return decSOHQty
    End Function

    Public Shared Function GetUnitOfMeasureQty(ByVal lParamFromUOMID As Long, ByVal lParamToUOMID As Long, ByVal lProductID As Long _
                                                    , ByVal decQuantity As Decimal, ByVal typConnection As IConnectionVars) As Decimal
        Dim decQty As Decimal

        Try
            ' The same unit on both sides returns the input unchanged and does no lookup.
            If lParamFromUOMID = lParamToUOMID Then
                Return decQuantity
            End If
            Dim typFromProdUOM As cls_ProdAltUOM
            Dim typToProdUOM As cls_ProdAltUOM

            Const lParentID = -1
            typFromProdUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lParentID, lProductID, lParamFromUOMID)
            typToProdUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lParentID, lProductID, lParamToUOMID)
            ' A zero target factor gives 0 instead of dividing.
            If typToProdUOM.ConversionQty = 0 Then
                decQty = 0
            Else
                ' For example, 24 of a factor-1 unit into a factor-12 unit gives 24 * 1 / 12 =
                ' 2.
                decQty = decQuantity * typFromProdUOM.ConversionQty / typToProdUOM.ConversionQty
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return decQty

    End Function
    ''' <summary>
    ''' Gets the quantity of the Stock level value in a alternative UOM.  This is the opposite of GetStockOnHandQty.
    ''' </summary>
    ''' <param name="lToUOMID">The ID that is taken to determine the conversion factor from the stock level UOM.</param>
    ''' <param name="decQty">The quantity of the stock level UOM.</param>
    ''' <returns>The quantity from the stock level to the alternative UOM.</returns>
    Public Shared Function GetFromStockOnHandUOMQty(ByVal lToUOMID As Long, ByVal decQty As Decimal, ByVal typConnection As IConnectionVars) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            Dim typAlter As cls_ProdAltUOM

            typAlter = New cls_ProdAltUOM()

            If decQty = 0 Or lToUOMID = 0 Then
                Return 0
            End If


            typAlter = clsProdAltUOM.GetProdAltUOM(lToUOMID, typConnection)
            If typAlter.ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)

                Exit Function
            Else

                ' This is the inverse of GetStockOnHandUOMQty. For example, 36 stock units
                ' into a unit with factor 12 gives 3. A zero factor raises a divide exception,
                ' which is reported and gives 0.
                decSOHQty = decQty / typAlter.ConversionQty
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return decSOHQty

    End Function
    Public Shared Function GetFromStockOnHandUOMQty(ByVal lProductID As Long, ByVal lParamUOMID As Long, ByVal decQty As Decimal _
                            , ByVal typConnection As IConnectionVars, Optional ByVal bLogError As Boolean = True) As Decimal
        Dim decSOHQty As Decimal = 0
        Try
            Dim typAlter As cls_ProdAltUOM

            Dim lParentID As Long = -1
            typAlter = New cls_ProdAltUOM

            If decQty = 0 Or lParamUOMID = 0 Then
                Return 0
            End If


            typAlter = clsProdAltUOM.GetProdAltUOM(typConnection, lParentID, lProductID, lParamUOMID)
            If typAlter.ID < 1 Then
                ' bLogError only hides the unknown-unit message. Exceptions are still
                ' reported.
                If bLogError Then
                    typConnection.chlHandler.MLMsg_Handler("UnitOfMeasure_1", MsgBoxStyle.Exclamation)
                End If

                Exit Function
            Else
                ' A zero factor is treated as 1, so the quantity comes back unchanged.
                If typAlter.ConversionQty = 0 Then
                    decSOHQty = decQty
                Else
                    decSOHQty = decQty / typAlter.ConversionQty
                End If
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return decSOHQty

    End Function
    ''' <summary>
    ''' Reads Weight from the product's alternative-unit row for its stock-on-hand unit. Returns
    ''' 0 when there is no such row or the query fails.
    ''' </summary>
    Public Shared Function GetStockOnHandWeight(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Decimal
        Try
            Dim strSQL As String = ""
            Dim decWeight As Decimal
            Dim dstDS As DataSet

            strSQL = " SELECT Weight FROM "
            strSQL &= " Product"
            strSQL &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            strSQL &= " AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            strSQL &= " WHERE Product.ID = " & lProductID

            dstDS = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDS)
                Case TrueFalseErrorType.Err
                    'Problem has occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                                        , typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.True
                    Exit Select
                Case TrueFalseErrorType.False
                    ' Only the first row is used.
                    decWeight = dstDS.Tables(0).Rows(0)("Weight")
            End Select

            Return decWeight
        Catch excError As Exception
            ' After an exception the function falls through to its end and returns 0.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

    End Function

    Public Shared Function GetKGParamUOMID(ByVal typConnection As IConnectionVars) As Long
        Try
            ' Resolved once per process and reused for every later connection. A lookup result
            ' of 0 is tried again on the next call.
            If _lKGUOMID = 0 Then
                _lKGTypeID = typConnection.prmParameters.GetParamID("UOM_TYPE", SearchParam_Types.ParamCodeParamDesc,
                                             eUOMType.Weight_KG, SearchParam_SortByTypes.ParamCode)

                ' Depends on _lKGTypeID from the previous step, so the order of the two
                ' lookups matters.
                _lKGUOMID = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ParamCodeParamDesc,
                                             _lKGTypeID, SearchParam_SortByTypes.ParamCode)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return _lKGUOMID
    End Function
    Public Shared Function IsPallet(ByVal lUOMID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bIsPallet As Boolean = False
        Try
            Dim lTypeParamID As Long
            Dim typUOM As cls_Param
            typUOM = clsParamVar.GetClass(typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, lUOMID)
            ' FlagField1 = 1 marks the unit itself as a pallet, whatever its type.
            If typUOM.FlagField1 = 1 Then
                'Is a pallet
                Return True
            Else
                'Check if type id is Pallet
                If typUOM.NumField1 = 0 Then
                    Return False
                End If
                ' Turns the type ID into its parameter code so it can be compared with
                ' eUOMType.Pallet.
                lTypeParamID = clsParamVar.GetEnum(typConnection, "UOM_TYPE", typUOM.NumField1, ReturnTypes.Code)
                If lTypeParamID = eUOMType.Pallet Then
                    Return True
                End If
            End If
        Catch excError As Exception
            ' An exception yields False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return bIsPallet
    End Function
#End Region
End Class
