''' <summary>
''' Maps rows of the StockReOrderLine table to and from LANTAVIA.Entities.cls_StockReOrderLine
''' objects through shared methods that keep no state of their own. A read by ID runs through the ID
''' overload of GetStockReOrderLine, then the clause overload, then GetSQL_StockReOrderLine to build
''' the SELECT, then dbcConnector.GetDataSet, and finally Populate_StockReOrderLine, which copies
''' one row into a new entity. Inserts and updates build their statement with the matching GetSQL_
''' builder and run it through dbcConnector.ExecSQL, while the delete builders only return text for
''' the caller to execute. Each method catches exceptions and passes them to
''' typConnection.chlHandler.Err_Handler, so callers receive an entity, False, an empty list or
''' substitute SQL text rather than an exception.
''' </summary>
Public Class clsStockReOrderLine

#Region "Public Methods"

    ''' <summary>
    ''' This function returns a cls_StockReOrderLine object
    ''' </summary>
    ''' <param name="dtsDataset">DataSet</param>
    ''' <param name="typConnection">IConnectionVars</param>
    ''' <returns>cls_StockReOrderLine</returns>
    Public Shared Function Populate_StockReOrderLine(ByVal dtsDataset As DataSet,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                      Optional lRow As Long = 0) As LANTAVIA.Entities.cls_StockReOrderLine
        ' The entity is created before the Try so that an empty dataset, a connector error or an
        ' exception partway through the copy still returns this same object, holding whichever
        ' fields were assigned before the failure.
        Dim typStockReOrderLine As New LANTAVIA.Entities.cls_StockReOrderLine

        Try

            ' DatasetIsEmpty has three outcomes that matter here: Undefined means the connector
            ' failed and its stored exception is reported, _False means rows exist and are copied,
            ' and any other value leaves the entity as constructed.
            Dim enumDatasetIsEmpty As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enumDatasetIsEmpty = LANTAVIA.Enums.TrueFalseErrorType.Undefined Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)

            ElseIf enumDatasetIsEmpty = LANTAVIA.Enums.TrueFalseErrorType._False Then

                ' lRow selects which row of the first table is copied; the default 0 takes the
                ' first row, which is what the lookup methods rely on. An index past the last row
                ' throws and ends up in the Catch below.
                With dtsDataset.Tables(0).Rows(lRow)

                    ' Key columns pass through CLng, so a DBNull in any of them throws there,
                    ' stops the copy at that column and is reported by the Catch.
                    typStockReOrderLine.ID = CLng(.Item("ID"))

                    typStockReOrderLine.StockReOrderID = CLng(.Item("StockReOrderID"))

                    typStockReOrderLine.ProductID = CLng(.Item("ProductID"))

                    typStockReOrderLine.ProductUOMID = CLng(.Item("ProductUOMID"))

                    ' Quantity, price and flag columns are assigned without an explicit conversion
                    ' and rely on implicit conversion to whatever type each property declares.
                    typStockReOrderLine.OrderQty = .Item("OrderQty")

                    typStockReOrderLine.CostPrice = .Item("CostPrice")

                    typStockReOrderLine.SupplierID = CLng(.Item("SupplierID"))

                    typStockReOrderLine.PurchaseUOMID = CLng(.Item("PurchaseUOMID"))

                    typStockReOrderLine.WarehouseID = CLng(.Item("WarehouseID"))

                    ' The stored flag is read back as-is; the insert and update builders write it
                    ' through CInt, and GetManuallyAddedProducts compares the column against
                    ' YesNoType._Yes.
                    typStockReOrderLine.ManuallyAddedLine = .Item("ManuallyAddedLine")

                    typStockReOrderLine.StorageUOMID = CLng(.Item("StorageUOMID"))

                    typStockReOrderLine.SOHQty = .Item("SOHQty")

                    typStockReOrderLine.InTransitQty = .Item("InTransitQty")

                    typStockReOrderLine.CommittedQty = .Item("CommittedQty")

                    typStockReOrderLine.OnOrderQty = .Item("OnOrderQty")

                    typStockReOrderLine.MinStockLevel = .Item("MinStockLevel")

                    typStockReOrderLine.MaxStockLevel = .Item("MaxStockLevel")

                    typStockReOrderLine.CalcReorder = .Item("CalcReorder")

                    typStockReOrderLine.StorageConversion = .Item("StorageConversion")

                    typStockReOrderLine.StorageQty = .Item("StorageQty")

                    typStockReOrderLine.SourceSOHQty = .Item("SourceSOHQty")

                    typStockReOrderLine.SourceAvailQty = .Item("SourceAvailQty")

                    typStockReOrderLine.OrdersOnTheWay = .Item("OrdersOnTheWay")

                    typStockReOrderLine.WIPQty = .Item("WIPQty")

                End With

            End If

        Catch ex As Exception
            ' Any exception during the copy, including a column name missing from the result set,
            ' is reported here, and the partly filled entity is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typStockReOrderLine

    End Function

    ''' <summary>
    '''  This function updates an existing cls_StockReOrderLine object
    ''' </summary>
    Public Shared Function UpdateStockReOrderLine(ByVal typStockReOrderLine As LANTAVIA.Entities.cls_StockReOrderLine, _
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Starts as False and is only set from ExecSQL, so every exception path returns False.
        Dim bProcessSucces As Boolean = False
        Dim sSQL As String = ""

        Try
            ' If building fails, the builder returns an EXEC LogCriticalError statement instead of
            ' an UPDATE, and that statement is what ExecSQL then runs.
            sSQL = GetSQL_Update_StockReOrderLine(typStockReOrderLine, typConnection)

            ' ExecSQL reports failure through its return value, so the error detail comes from the
            ' connector's GetErrorException rather than from a caught exception.
            bProcessSucces = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bProcessSucces Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                            typConnection.dbcConnector.GetErrorException, _
                                                                            MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bProcessSucces

    End Function

    ''' <summary>
    ''' This function inserts a new row in the database based on a given cls_StockReOrderLine object
    ''' </summary>
    Public Shared Function InsertStockReOrderLine(ByVal typStockReOrderLine As LANTAVIA.Entities.cls_StockReOrderLine, _
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Remains False unless ExecSQL reports success.
        Dim bProcessSucces As Boolean = False
        Dim sSQL As String = ""

        Try
            '-----------------------------
            'INSERT SQL COMMAND
            '-----------------------------
            sSQL = GetSQL_Insert_StockReOrderLine(typStockReOrderLine, typConnection)

            ' The builder is called without sSQL_StockReOrderID, so the entity's own
            ' StockReOrderID is written; the new row's ID is not copied back into the entity.
            bProcessSucces = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bProcessSucces Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                            typConnection.dbcConnector.GetErrorException, _
                                                                            MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bProcessSucces

    End Function

    ''' <summary>
    ''' Returns the InsertSQL for the StockReOrderLine
    ''' </summary>
    ''' <param name="typStockReOrderLine">cls_StockReOrderLine</param>
    Public Shared Function GetSQL_Insert_StockReOrderLine(ByVal typStockReOrderLine As LANTAVIA.Entities.cls_StockReOrderLine, _
                                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                          Optional ByVal sSQL_StockReOrderID As String = "") As String
        ' The column list and the VALUES list must stay in the same order, and the trailing
        ' numbers pair each column with its value. ID is left out of both lists, so its value
        ' comes from the database side.
        Dim sSQL As String = ""

        Try
            With typStockReOrderLine

                sSQL = " INSERT INTO [StockReOrderLine] "
                sSQL += " ( "

                sSQL += "  [StockReOrderID] " '1
                sSQL += ", [ProductID] " '2
                sSQL += ", [ProductUOMID] " '3
                sSQL += ", [OrderQty] " '4
                sSQL += ", [CostPrice] " '5
                sSQL += ", [SupplierID] " '6
                sSQL += ", [PurchaseUOMID] " '7
                sSQL += ", [WarehouseID] " '8
                sSQL += ", [ManuallyAddedLine] " '9
                sSQL += ", [StorageUOMID] " '10
                sSQL += ", [SOHQty] " '11
                sSQL += ", [InTransitQty] " '12
                sSQL += ", [CommittedQty] " '13
                sSQL += ", [OnOrderQty] " '14
                sSQL += ", [MinStockLevel] " '15
                sSQL += ", [MaxStockLevel] " '16
                sSQL += ", [CalcReorder] " '17
                sSQL += ", [StorageConversion] " '18
                sSQL += ", [StorageQty] " '19
                sSQL += ", [SourceSOHQty] " '20
                sSQL += ", [SourceAvailQty] " '21
                sSQL += ", [OrdersOnTheWay] " '22
                sSQL += ", [WIPQty] " '23

                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "

                ' A non-empty sSQL_StockReOrderID is placed verbatim in the parent-key position,
                ' so any SQL expression text can stand in for it. For example, passing "@NewID"
                ' gives "VALUES (  @NewID, ..." while an empty string writes the entity's numeric
                ' StockReOrderID.
                If sSQL_StockReOrderID = "" Then
                    sSQL += "  " & .StockReOrderID '1
                Else
                    sSQL += "  " & sSQL_StockReOrderID '1
                End If
                sSQL += ", " & .ProductID '2
                sSQL += ", " & .ProductUOMID '3
                ' Values are joined with & and receive no quotes, so each property must render as
                ' a valid SQL numeric literal.
                sSQL += ", " & .OrderQty '4
                sSQL += ", " & .CostPrice '5
                sSQL += ", " & .SupplierID '6
                sSQL += ", " & .PurchaseUOMID '7
                sSQL += ", " & .WarehouseID '8
                ' CInt turns the flag into a number so that it writes as a numeric literal; if the
                ' property is a VB Boolean, True becomes -1 and False becomes 0.
                sSQL += ", " & CInt(.ManuallyAddedLine) '9
                sSQL += ", " & .StorageUOMID '10
                sSQL += ", " & .SOHQty '11
                sSQL += ", " & .InTransitQty '12
                sSQL += ", " & .CommittedQty '13
                sSQL += ", " & .OnOrderQty '14
                sSQL += ", " & .MinStockLevel '15
                sSQL += ", " & .MaxStockLevel '16
                sSQL += ", " & .CalcReorder '17
                sSQL += ", " & .StorageConversion '18
                sSQL += ", " & .StorageQty '19
                sSQL += ", " & .SourceSOHQty '20
                sSQL += ", " & .SourceAvailQty '21
                sSQL += ", " & .OrdersOnTheWay '22
                sSQL += ", " & .WIPQty '23

                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On an exception the partly built INSERT is discarded and the method returns a call
            ' to LogCriticalError carrying this method's name, so a caller that executes the
            ' result runs that call instead of a truncated statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' This function returns the update SQL for an StockReOrderLine object
    ''' </summary>
    Public Shared Function GetSQL_Update_StockReOrderLine(ByVal typStockReOrderLine As LANTAVIA.Entities.cls_StockReOrderLine, _
                                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Every one of the 23 non-key columns is set from the entity, so the row is overwritten as
        ' a whole, and fields the caller never loaded are written with whatever value the entity
        ' currently holds.
        Dim sSQL As String = ""

        Try
            With typStockReOrderLine

                sSQL = " UPDATE [StockReOrderLine] "
                sSQL += " SET "

                sSQL += "  [StockReOrderID] = " & .StockReOrderID '1
                sSQL += ", [ProductID] = " & .ProductID '2
                sSQL += ", [ProductUOMID] = " & .ProductUOMID '3
                sSQL += ", [OrderQty] = " & .OrderQty '4
                sSQL += ", [CostPrice] = " & .CostPrice '5
                sSQL += ", [SupplierID] = " & .SupplierID '6
                sSQL += ", [PurchaseUOMID] = " & .PurchaseUOMID '7
                sSQL += ", [WarehouseID] = " & .WarehouseID '8
                sSQL += ", [ManuallyAddedLine] = " & CInt(.ManuallyAddedLine) '9
                sSQL += ", [StorageUOMID] = " & .StorageUOMID '10
                sSQL += ", [SOHQty] = " & .SOHQty '11
                sSQL += ", [InTransitQty] = " & .InTransitQty '12
                sSQL += ", [CommittedQty] = " & .CommittedQty '13
                sSQL += ", [OnOrderQty] = " & .OnOrderQty '14
                sSQL += ", [MinStockLevel] = " & .MinStockLevel '15
                sSQL += ", [MaxStockLevel] = " & .MaxStockLevel '16
                sSQL += ", [CalcReorder] = " & .CalcReorder '17
                sSQL += ", [StorageConversion] = " & .StorageConversion '18
                sSQL += ", [StorageQty] = " & .StorageQty '19
                sSQL += ", [SourceSOHQty] = " & .SourceSOHQty '20
                sSQL += ", [SourceAvailQty] = " & .SourceAvailQty '21
                sSQL += ", [OrdersOnTheWay] = " & .OrdersOnTheWay '22
                sSQL += ", [WIPQty] = " & .WIPQty '23


                ' Only the row whose ID equals the entity's ID is targeted; an entity with ID 42
                ' produces "... WHERE  [ID]  = 42".
                sSQL += " WHERE "

                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            ' Same fallback as the insert builder, and UpdateStockReOrderLine will pass this text
            ' straight to ExecSQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' This function returns the delete SQL for an StockReOrderLine object
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLine(ByVal typStockReOrderLine As LANTAVIA.Entities.cls_StockReOrderLine, _
                                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' T-SQL accepts DELETE without FROM. This builder only returns the text and never
            ' executes it.
            sSQL = " DELETE [StockReOrderLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typStockReOrderLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' This function returns the delete SQL for StockReOrderLine objects based in StockReOrderID
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLine(ByVal lStockReOrderID As Long, _
                                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Removes every line of one parent reorder; 7 produces " DELETE [StockReOrderLine]  WHERE
        ' [StockReOrderID] = 7".
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [StockReOrderLine] "
            sSQL += " WHERE "
            sSQL += " [StockReOrderID] = " & lStockReOrderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' This function returns the delete SQL for StockReOrderLine objects based in StockReOrderLineID
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockReOrderLineByStockReOrderLineID(ByVal lStockReOrderLineID As Long, _
                                                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Has the same effect as the entity overload but takes the line ID directly. It needs its
        ' own name because a (Long, IConnectionVars) signature already deletes by parent key.
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [StockReOrderLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & lStockReOrderLineID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' This function returns the select SQL for an StockReOrderLine object
    ''' </summary>
    ''' <param name="typConnection">IConnectionVars</param>
    ''' <param name="sCondition">string optional statement to filter StockReOrderLine objects</param>
    ''' <returns>string containing SQL script for cls_StockReOrderLine</returns>
    Public Shared Function GetSQL_StockReOrderLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                   Optional ByVal sCondition As String = "") As String
        ' Populate_StockReOrderLine reads columns by name, so the select order here can change
        ' without breaking it, but every column Populate reads must remain in this list.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "

            sSQL += "  [ID] " '1
            sSQL += ", [StockReOrderID] " '2
            sSQL += ", [ProductID] " '3
            sSQL += ", [ProductUOMID] " '4
            sSQL += ", [OrderQty] " '5
            sSQL += ", [CostPrice] " '6
            sSQL += ", [SupplierID] " '7
            sSQL += ", [PurchaseUOMID] " '8
            sSQL += ", [WarehouseID] " '9
            sSQL += ", [ManuallyAddedLine] " '10
            sSQL += ", [StorageUOMID] " '11
            sSQL += ", [SOHQty] " '12
            sSQL += ", [InTransitQty] " '13
            sSQL += ", [CommittedQty] " '14
            sSQL += ", [OnOrderQty] " '15
            sSQL += ", [MinStockLevel] " '16
            sSQL += ", [MaxStockLevel] " '17
            sSQL += ", [CalcReorder] " '18
            sSQL += ", [StorageConversion] " '19
            sSQL += ", [StorageQty] " '20
            sSQL += ", [SourceSOHQty] " '21
            sSQL += ", [SourceAvailQty] " '22
            sSQL += ", [OrdersOnTheWay] " '23
            sSQL += ", [WIPQty] " '24

            sSQL += " FROM [StockReOrderLine] "
            ' sCondition is appended directly after the table name and must therefore carry its
            ' own leading keyword, such as WHERE or ORDER BY. For example, " WHERE [ID] = 5" gives
            ' "FROM [StockReOrderLine]  WHERE [ID] = 5", and an empty string selects every row.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This function returns a StockReOrderLine object that meets the given condition
    ''' </summary>
    ''' <param name="lStockReOrderLineID">long</param>
    ''' <param name="typConnection">IConnectionVars</param>
    ''' <returns>cls_StockReOrderLine</returns>
    Public Shared Function GetStockReOrderLine(ByVal lStockReOrderLineID As Long, _
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_StockReOrderLine
        ' Created up front so that an exception in the lookup still returns a fresh entity rather
        ' than Nothing.
        Dim typStockReOrderLine As New LANTAVIA.Entities.cls_StockReOrderLine
        Try
            ' Builds the WHERE clause from the numeric ID and delegates to the string overload,
            ' which does the query and the copy.
            typStockReOrderLine = GetStockReOrderLine(" WHERE [ID] = " & lStockReOrderLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typStockReOrderLine
    End Function

    ''' <summary>
    ''' This function returns a cls_StockReOrderLine object that meets the given condition
    ''' </summary>
    Public Shared Function GetStockReOrderLine(ByVal sSearchClause As String,
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_StockReOrderLine
        Dim typStockReOrderLine As New LANTAVIA.Entities.cls_StockReOrderLine
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_StockReOrderLine(typConnection, sSearchClause)

            ' Populate copies only row 0, so a clause matching several rows yields whichever row
            ' the database returns first, and no match yields an unfilled entity.
            typStockReOrderLine = Populate_StockReOrderLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return typStockReOrderLine

    End Function

    ''' <summary>
    ''' Returns a list of Manually Added products
    ''' </summary>
    Public Shared Function GetManuallyAddedProducts(ByVal lStockReOrderID As Long,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
        ' Assigning to the function name sets the return value, and the list exists before the
        ' Try, so errors and empty results both return an empty list rather than Nothing.
        GetManuallyAddedProducts = New List(Of Long)
        Try
            ' DISTINCT makes a product that sits on several manually added lines of the same
            ' reorder appear only once; the enum value is concatenated as its number.
            Dim sSQL As String = "SELECT DISTINCT ProductID FROM StockReOrderLine WHERE ManuallyAddedLine = " & LANTAVIA.Enums.YesNoType._Yes & " AND StockReOrderID = " & lStockReOrderID

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result matches no case and leaves the list empty, while Undefined reports
            ' the connector's stored error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case LANTAVIA.Enums.TrueFalseErrorType._False
                    For Each drw As DataRow In dts.Tables(0).Rows
                        ' Each ProductID value is converted implicitly to Long when added, so a
                        ' DBNull here throws and is reported by the Catch, keeping the IDs already
                        ' added.
                        GetManuallyAddedProducts.Add(drw("ProductID"))
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Undefined
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
