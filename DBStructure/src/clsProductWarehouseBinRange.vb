' Maps rows of the WMS_ProdWHBinRange table to cls_WMS_ProdWHBinRange objects and builds the SQL
' that reads, inserts, updates and deletes them. Reads go through GetSQL_WMS_ProdWHBinRange, which
' wraps a joined select in a derived table, then through GetDataSet, then
' Populate_WMS_ProdWHBinRange, which turns one row into an object. InsertWMS_ProdWHBinRange and
' UpdateWMS_ProdWHBinRange run their statement at once, while SaveProductWarehouseRanges only
' returns concatenated statement text for the caller to run. GetMyBinsRange picks the best-ranked
' range whose aisle, bay and height bounds contain a given bin. Every method catches its own
' exceptions and reports them to the connection's handler, returning an empty object, False, "-1"
' or an error-logging statement instead of throwing.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Imports CentralHandlerLibrary

Public Class clsProductWarehouseBinRange

#Region " Methods "

    'START: Select Function
    Public Shared Function Populate_WMS_ProdWHBinRange(ByVal typConnection As IConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_WMS_ProdWHBinRange
        ' Returned as a new empty object whenever the dataset has no rows or reading fails, so a
        ' default object is what callers see for both a missing row and an error.
        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange
        Try
            'Connection Settings
            Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
            'Handler Settings
            Dim chlHandler As Handler = typConnection.chlHandler

            ' Only the False_ result (the dataset has rows) fills the object; Error_ reports the
            ' connector's stored exception, and any other result leaves every property at its
            ' default.
            Select Case dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False_

                    ' lRow must be below the row count of the first table; an out-of-range index
                    ' throws, the outer Catch reports it, and the object returned keeps whatever
                    ' was assigned before the failure.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWMS_ProdWHBinRange.ID = .Item("ID") ' There returns an object
                        typWMS_ProdWHBinRange.ProductWarehouseID = .Item("ProductWarehouseID") ' There returns an object
                        ' ToString turns a DBNull value into an empty string instead of throwing.
                        typWMS_ProdWHBinRange.Ranking = .Item("Ranking").ToString
                        typWMS_ProdWHBinRange.BinLocationFromID = .Item("BinLocationFromID") ' There returns an object
                        typWMS_ProdWHBinRange.BinLocationToID = .Item("BinLocationToID") ' There returns an object
                        ' MinStockLevel and MaxStockLevel each have their own Try, so a null or
                        ' unconvertible value leaves that property at its default while the rest
                        ' of the row is still read; a failure on any other column jumps to the
                        ' outer Catch.
                        Try
                            typWMS_ProdWHBinRange.MinStockLevel = .Item("MinStockLevel") ' There returns an object
                        Catch ex As Exception
                        End Try
                        Try
                            typWMS_ProdWHBinRange.MaxStockLevel = .Item("MaxStockLevel") ' There returns an object
                        Catch ex As Exception

                        End Try
                        typWMS_ProdWHBinRange.ReplenishMethodID = .Item("ReplenishMethodID") ' There returns an object
                        ' The select built by GetSQL_WMS_ProdWHBinRange always supplies a constant
                        ' 0 here, so for rows read through it this flag comes from comparing 0
                        ' with YesNoType.Yes, not from stored data.
                        typWMS_ProdWHBinRange._IsDeleted = (.Item("IsDeleted") = YesNoType.Yes)
                    End With

                Case TrueFalseErrorType.Error_
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try

        Return typWMS_ProdWHBinRange
    End Function

#Region "Update/Insert/Delete"

    ''' <summary>
    ''' Runs the statement immediately and returns True only when ExecSQL reports success; any
    ''' failure leaves the result False and is reported to the handler.
    ''' </summary>
    Public Shared Function UpdateWMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, ByVal typConnection As IConnectionVars) As Boolean
        ' Nothing assigned to a Boolean is False, so the function returns False unless the success
        ' branch runs.
        Dim bReturn As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = clsProductWarehouseBinRange.GetSQL_Update_WMS_ProdWHBinRange(typWMS_ProdWHBinRange, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Passes no ProductWarehouseID override, so the inserted row takes its ProductWarehouseID from
    ''' the object itself.
    ''' </summary>
    Public Shared Function InsertWMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = clsProductWarehouseBinRange.GetSQL_Insert_WMS_ProdWHBinRange(typWMS_ProdWHBinRange, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Values are concatenated without quotes, so each property must render as a valid SQL literal;
    ''' the ID column is not listed, so the new row's ID is left to the database.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, ByVal typConnection As IConnectionVars, Optional sProductWarehouseIDSQL As String = "") As String
        Dim sSQL As String = ""
        Try
            With typWMS_ProdWHBinRange
                sSQL = " INSERT INTO [WMS_ProdWHBinRange] "
                sSQL += " ( "
                sSQL += "  [ProductWarehouseID] "
                sSQL += ", [Ranking] "
                sSQL += ", [BinLocationFromID] "
                sSQL += ", [BinLocationToID] "
                sSQL += ", [MinStockLevel] "
                sSQL += ", [MaxStockLevel] "
                sSQL += ", [ReplenishMethodID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Any non-empty text here is placed verbatim as SQL in place of the object's
                ' ProductWarehouseID; for example "@PWID" gives "VALUES (  @PWID, 3, ...".
                If sProductWarehouseIDSQL.Length > 0 Then
                    sSQL += "  " & sProductWarehouseIDSQL
                Else
                    sSQL += "  " & .ProductWarehouseID
                End If
                sSQL += ", " & .Ranking
                sSQL += ", " & .BinLocationFromID
                sSQL += ", " & .BinLocationToID
                sSQL += ", " & .MinStockLevel
                sSQL += ", " & .MaxStockLevel
                sSQL += ", " & .ReplenishMethodID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the text returned is an EXEC LogCriticalError statement naming this
            ' method, so a batch built by concatenating these results still holds runnable SQL
            ' instead of a half-built insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_WMS_ProdWHBinRange(ByVal typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ProdWHBinRange
                sSQL = " UPDATE [WMS_ProdWHBinRange] "
                sSQL += " SET "

                ' Every column except ID is overwritten from the object, so all properties must be
                ' filled before calling, not only the changed ones.
                sSQL += " [ProductWarehouseID] = " & .ProductWarehouseID & ", "
                sSQL += " [Ranking] = " & .Ranking
                sSQL += ", [BinLocationFromID] = " & .BinLocationFromID
                sSQL += ", [BinLocationToID] = " & .BinLocationToID
                sSQL += ", [MinStockLevel] = " & .MinStockLevel
                sSQL += ", [MaxStockLevel] = " & .MaxStockLevel
                sSQL += ", [ReplenishMethodID] = " & .ReplenishMethodID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_WMS_ProdWHBinRange(typWMS_ProdWHBinRange As cls_WMS_ProdWHBinRange, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' T-SQL accepts DELETE without FROM; each builder starts its text with a space, which
            ' keeps statements apart when SaveProductWarehouseRanges joins them with no separator.
            sSQL = " DELETE [WMS_ProdWHBinRange] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_ProdWHBinRange.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

#End Region

    ''' <summary>
    ''' The inner select joins Param for the replenish method code and WMS_BinLocation twice, as the
    ''' From and To bins with their _ML rows; wrapping it as a derived table lets sCondition filter
    ''' and sort on computed aliases such as BinLocationFromAisle.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBinRange(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
            'Handler Settings
            Dim chlHandler As Handler = typConnection.chlHandler
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += " [WMS_ProdWHBinRange].[ID], "
            sSQL += " [ProductWarehouseID], "
            sSQL += " [Ranking], "
            sSQL += " [BinLocationFromID], "
            sSQL += " [BinLocationToID], "
            sSQL += " [MinStockLevel], "
            sSQL += " [MaxStockLevel], "
            sSQL += " [ReplenishMethodID], "
            sSQL += " PRM.Code as ReplenishMethod , "
            ' The generated text sits between comma-terminated select items, so it has to end in a
            ' comma to keep the statement valid; its column is aliased BinLocationFromCode.
            sSQL += chlHandler.GenerateMLFieldStatement("Code", "FromBinLocation", "FromBinLocation_ML", "BinLocationFromCode")
            sSQL += " [FromBinLocation].[Aisle] AS [BinLocationFromAisle], "
            sSQL += " [FromBinLocation].[Bay] AS [BinLocationFromBay], "
            sSQL += " [FromBinLocation].[Height] AS [BinLocationFromHeight], "
            sSQL += chlHandler.GenerateMLFieldStatement("Code", "ToBinLocation", "ToBinLocation_ML", "BinLocationToCode")
            sSQL += " [ToBinLocation].[Aisle] AS [BinLocationToAisle], "
            sSQL += " [ToBinLocation].[Bay] AS [BinLocationToBay], "
            sSQL += " [ToBinLocation].[Height] AS [BinLocationToHeight], "
            ' A constant column gives Populate_WMS_ProdWHBinRange an IsDeleted field to read;
            ' deletion is marked only on the object before SaveProductWarehouseRanges.
            sSQL += " 0 AS [IsDeleted] "
            sSQL += " FROM [WMS_ProdWHBinRange] "
            ' LEFT JOINs keep a range even when its replenish method or either bin has no matching
            ' row; those columns then come back as NULL.
            sSQL += " LEFT JOIN Param AS PRM ON PRM.ID = ReplenishMethodID "
            sSQL += " LEFT JOIN [WMS_BinLocation] AS [FromBinLocation] ON "
            sSQL += " FromBinLocation.ID = WMS_ProdWHBinRange.BinLocationFromID "
            sSQL += " LEFT JOIN [WMS_BinLocation_ML] AS [FromBinLocation_ML] ON "
            sSQL += " [FromBinLocation_ML].[WMS_BinLocationID] = [FromBinLocation].[ID] "
            ' The language filter is part of the join condition, not the WHERE, so a bin with no
            ' translation in the current language still yields its range row.
            sSQL += " AND [FromBinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL += " LEFT JOIN [WMS_BinLocation] AS [ToBinLocation] ON "
            sSQL += " ToBinLocation.ID = WMS_ProdWHBinRange.BinLocationToID "
            sSQL += " LEFT JOIN [WMS_BinLocation_ML] AS [ToBinLocation_ML] ON "
            sSQL += " [ToBinLocation_ML].[WMS_BinLocationID] = [ToBinLocation].[ID] "
            sSQL += " AND [ToBinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID

            sSQL += " ) as WMS_ProdWHBinRange "
            ' sCondition is appended verbatim as raw SQL after the derived table, so it must be a
            ' complete WHERE and/or ORDER BY clause or empty; [ID] in it refers to the alias
            ' [WMS_ProdWHBinRange].[ID].
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The parameter order (Long, connection) picks this overload, which forwards a WHERE clause to
    ''' the (String, connection) overload.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal lWMS_ProdWHBinRangeID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBinRange
        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange
        Try
            typWMS_ProdWHBinRange = GetWMS_ProdWHBinRange(" WHERE [ID] = " & lWMS_ProdWHBinRangeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
        Return typWMS_ProdWHBinRange
    End Function

    ''' <summary>
    ''' Builds the ID filter itself and reads row 0; if no row has that ID, the default empty object
    ''' is returned.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal typConnection As IConnectionVars, ByVal lWMS_ProdWHBinRangeID As Long) As cls_WMS_ProdWHBinRange
        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange
        Try
            'Populate
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, " WHERE [ID] = " & lWMS_ProdWHBinRangeID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsDataset, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
        Return typWMS_ProdWHBinRange
    End Function

    ''' <summary>
    ''' Only row 0 is read, so a search matching several ranges returns the first one in the order
    ''' the search text sets.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal typConnection As IConnectionVars, ByVal sSearch As String) As cls_WMS_ProdWHBinRange
        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange
        Try
            'Populate
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sSearch)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsDataset, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
        Return typWMS_ProdWHBinRange
    End Function

    ''' <summary>
    ''' Same as the (connection, String) overload with the parameters swapped; the order of
    ''' arguments alone decides which overload runs.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBinRange(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWHBinRange
        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange
        Try
            'Populate
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typWMS_ProdWHBinRange = Populate_WMS_ProdWHBinRange(typConnection, dtsDataset, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
        Return typWMS_ProdWHBinRange
    End Function

    ''' <summary>
    ''' Replaces BinRanges with one object per dataset row, in row order; returns False only when
    ''' the connector reports an error or an exception is caught.
    ''' </summary>
    Public Shared Function PopulateBinRanges(ByVal dtsDataset As DataSet, ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' ReDim without Preserve throws away the previous entries, including any flagged for
            ' deletion but not yet saved; a bound of -1 makes an empty array, so no rows leave
            ' BinRanges empty, not Nothing.
            ReDim typProductWarehouse.BinRanges(-1)

            ' For example, three rows give indices 0 to 2.
            If dtsDataset.Tables(0).Rows.Count > 0 Then ReDim typProductWarehouse.BinRanges(0 To dtsDataset.Tables(0).Rows.Count - 1)

            For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typProductWarehouse.BinRanges(i) = Populate_WMS_ProdWHBinRange(typConnection, dtsDataset, i)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills typProductWarehouse.BinRanges in ascending Ranking order and also returns the same
    ''' rows as a DataSet; Nothing is returned only when an exception is caught here.
    ''' </summary>
    Public Shared Function GetProductWarehouseBinRanges(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, "WHERE ProductWarehouseID = " & typProductWarehouse.ID & " ORDER BY Ranking")
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            PopulateBinRanges(dtsDataset, typProductWarehouse, typConnection)

            gcmlFunction.SetDefault(dtsDataset, "")

            Return dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one SQL batch for all ranges but does not execute it; returns "-1" when an exception
    ''' is caught, so callers must check for that before running the text.
    ''' </summary>
    Public Shared Function SaveProductWarehouseRanges(ByVal typProductWarehouse As cls_WMS_ProdWH, ByVal typConnection As IConnectionVars, Optional sProductWarehouseIDSQL As String = "") As String
        Dim sSQL As String = ""
        Try
            ' A Nothing array becomes an empty one, so the loop runs zero times and an empty
            ' string is returned.
            If typProductWarehouse.BinRanges Is Nothing Then ReDim typProductWarehouse.BinRanges(-1)
            For i As Integer = 0 To typProductWarehouse.BinRanges.Length - 1
                ' Every range is tied to the parent's current ID before its SQL is built; when
                ' sProductWarehouseIDSQL is given, inserts use that SQL text instead of this
                ' value.
                typProductWarehouse.BinRanges(i).ProductWarehouseID = typProductWarehouse.ID

                ' A deleted range with ID 0 or below was never stored, so it produces no SQL; for
                ' ranges {ID 5 deleted, ID 7, ID 0} and no override the batch is DELETE 5, then
                ' UPDATE 7, then INSERT.
                If typProductWarehouse.BinRanges(i)._IsDeleted Then
                    If typProductWarehouse.BinRanges(i).ID > 0 Then
                        sSQL += clsProductWarehouseBinRange.GetSQL_Delete_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(i), typConnection)
                    End If
                ElseIf typProductWarehouse.BinRanges(i).ID > 0 And sProductWarehouseIDSQL = "" Then
                    sSQL += clsProductWarehouseBinRange.GetSQL_Update_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(i), typConnection)
                Else
                    sSQL += clsProductWarehouseBinRange.GetSQL_Insert_WMS_ProdWHBinRange(typProductWarehouse.BinRanges(i), typConnection, sProductWarehouseIDSQL)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return "-1"
        Finally

        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a default object when the product-warehouse has no ranges at all, a range with ID -1
    ''' when ranges exist but none contains the bin, and otherwise the lowest-ranked containing
    ''' range.
    ''' </summary>
    Public Shared Function GetMyBinsRange(ByVal typConnection As IConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lBinLocation As Long, Optional lPrincipalID As Long = -1) As cls_WMS_ProdWHBinRange
        Dim sSQL As String = ""
        Dim sCondition As String = ""

        Dim dtsData As DataSet
        Dim typBinLocation As cls_WMS_BinLocation
        Dim lProductWarehouseID As Long

        Dim lBinRangesCount As Integer = 0

        Dim typWMS_ProdWHBinRange As New cls_WMS_ProdWHBinRange

        Try
            'Connection Settings
            Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
            'Handler Settings
            Dim chlHandler As Handler = typConnection.chlHandler

            typBinLocation = clsBinLocation.GetWMS_BinLocation(lBinLocation, typConnection, False)
            ' lPrincipalID is passed through as given, including its -1 default.
            lProductWarehouseID = clsProductWarehouse.GetWMS_ProdWHID(lWarehouseID, lPrincipalID, lProductID, typConnection)

            sSQL = "SELECT COUNT(ID) From WMS_ProdWHBinRange"
            sSQL += " WHERE ProductWarehouseID = " & lProductWarehouseID
            dtsData = dbcConnector.GetDataSet(sSQL)


            If dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False_ Then
                If IsDBNull(dtsData.Tables(0).Rows(0).Item(0)) = False Then
                    ' COUNT always returns one row; the DBNull check keeps lBinRangesCount at 0 if
                    ' that value is null.
                    lBinRangesCount = dtsData.Tables(0).Rows(0).Item(0)
                End If
            End If

            ' Returns before the range query, so "no ranges configured" keeps the default ID while
            ' "no match" is marked with -1 further down.
            If lBinRangesCount = 0 Then Return typWMS_ProdWHBinRange

            sCondition = "WHERE ProductWarehouseID = " & lProductWarehouseID
            With typBinLocation
                sCondition += " AND ( "
                ' Each dimension is checked on its own, not as an ordered position: bin aisle 3,
                ' bay 5, height 2 lies in a range from (2,1,1) to (4,9,3) but not in one from
                ' (2,6,1) to (4,9,3), because bay 5 is below 6.
                sCondition += " BinLocationFromAisle <= " & .Aisle
                sCondition += " AND BinLocationToAisle >= " & .Aisle
                sCondition += " AND BinLocationFromBay <= " & .Bay
                sCondition += " AND BinLocationToBay >= " & .Bay
                sCondition += " AND BinLocationFromHeight <= " & .Height
                sCondition += " AND BinLocationToHeight >= " & .Height
                sCondition += " )"
            End With
            ' Ascending order puts the lowest Ranking in row 0, which is the range chosen.
            sCondition += " ORDER BY Ranking "


            Dim lWMS_ProdWHBinRangeID As Long = 0
            sSQL = GetSQL_WMS_ProdWHBinRange(typConnection, sCondition)
            dtsData = dbcConnector.GetDataSet(sSQL)
            If dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False_ Then
                lWMS_ProdWHBinRangeID = dtsData.Tables(0).Rows(0).Item("ID")
                ' The chosen range is reloaded by ID through the (connection, Long) overload, a
                ' second query, rather than being filled from the row already fetched.
                typWMS_ProdWHBinRange = GetWMS_ProdWHBinRange(typConnection, lWMS_ProdWHBinRangeID)
            End If

            ' No containing range leaves the ID at 0, so the returned object is marked with -1.
            If lWMS_ProdWHBinRangeID = 0 Then typWMS_ProdWHBinRange.ID = -1


            Return typWMS_ProdWHBinRange
        Catch ex As Exception
            ' Writes the last SQL built to debug output before reporting, so a failing query can
            ' be seen.
            clsCommonFunctions.DebugWriteline("clsProductBinRange(442)" + sSQL)

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try
        Return typWMS_ProdWHBinRange

    End Function

#End Region

End Class
