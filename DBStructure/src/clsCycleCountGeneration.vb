' Generates cycle count requests for one date. For each warehouse with cycle counting switched on,
' it groups the countable products by principal and category, works out how many of each group to
' count, picks that many at random and saves them as a count header with lines. The warehouse
' overload loops over warehouses and calls the per-warehouse overload, which fetches products,
' builds the groups, asks GetNumProductsToCount for each group's quota and writes the header.
' GetNumProductsToCount spreads the category's MinCounts over the principal's counting days from
' GetCountingDays, uses DoesPreviousExtraCountExist to decide on a rounding extra, and subtracts
' lines already made via GetNumberOfExistingCycleCounts. Progress goes out through StatusChanged
' and GenerationComplete, and the shared _bAbort flag set by Abort stops work between groups and
' between warehouses.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsCycleCountGeneration
    ''' <summary>
    ''' Raised by the per-warehouse overload when it loads products, when it starts building counts
    ''' and when it finishes; the text is looked up through GetMLMessage by key.
    ''' </summary>
    Public Event StatusChanged(ByVal sender As Object, ByVal e As StatusUpdatedEventArgs)
    ''' <summary>
    ''' Raised once per call of the per-warehouse overload, so the all-warehouse overload raises it
    ''' once for each warehouse it reaches; on abort or when there are no products the count is 0,
    ''' and error paths raise nothing.
    ''' </summary>
    Public Event GenerationComplete(ByVal sender As Object, ByVal e As GenerationCompletedEventArgs)
    ''' <summary>
    ''' Only ever set to True in this class, so once Abort is called every later generation run on
    ''' the same instance stops at its first check.
    ''' </summary>
    Private _bAbort As Boolean = False

    Public Class StatusUpdatedEventArgs
        Inherits EventArgs
        Public Message As String

        Sub New(ByVal sMessage As String)
            Message = sMessage
        End Sub
    End Class

    Public Class GenerationCompletedEventArgs
        Inherits EventArgs
        Public NumberCountsGenerated As Integer

        Sub New(ByVal iNumberCountsGenerated As Integer)
            NumberCountsGenerated = iNumberCountsGenerated
        End Sub
    End Class

    ''' <summary>
    ''' Groups products by principal and category; as a structure its default equality compares both
    ''' fields, so two keys with the same IDs find the same dictionary entry.
    ''' </summary>
    Private Structure CountKey
        Public PrincipalID As Long
        Public CategoryID As Long
    End Structure

    ''' <summary>
    ''' Only raises the flag; running loops notice it at their next check, so a group already being
    ''' written is finished and saved first.
    ''' </summary>
    Public Sub Abort() 'Name:Abort
        '***************************************************************************
        '*Abort
        '* History:
        '* Date      Reason
        '* 06Jun16   First Created
        '***************************************************************************
        _bAbort = True
    End Sub

    ''' <summary>
    ''' Queries the warehouses that have cycle counting on and runs the per-warehouse overload for
    ''' each, with lPrincipalID left at 0; a query error is reported through Err_Handler and ends
    ''' the run.
    ''' </summary>
    Public Sub GenerateCycleCounts(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dteGenerationDate As Date, ByVal lDefaultCategoryID As Long) 'Name:GenerateCycleCounts
        '***************************************************************************
        '*GenerateCycleCounts
        '* Runs through each warehouse and generates cycle count requirements
        '* Parameters:
        '*     typConnection - IConnectionVars
        '*     dteGenerationDate - Date
        '*     lDefaultCategoryID - Long
        '***************************************************************************

        Try
            Dim sSQL As String
            Dim dsWarehouses As DataSet

            sSQL = "SELECT ID FROM WMS_Warehouse WHERE UseCycleCounting = " & 1

            dsWarehouses = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty reports error, empty or rows; an empty warehouse list ends quietly
            ' with no events raised.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsWarehouses)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                    Exit Sub
                Case TrueFalseErrorType.True
                    'do nothing, just skip
                Case TrueFalseErrorType.False
                    For Each drWarehouse As DataRow In dsWarehouses.Tables(0).Rows
                        GenerateCycleCounts(typConnection, CLng(drWarehouse.Item("ID")), dteGenerationDate, lDefaultCategoryID)
                        ' Checked after each warehouse so an abort skips the rest; the
                        ' per-warehouse call has already raised GenerationComplete(0) by then.
                        If _bAbort Then Exit For
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the products returned by GetCycleCountProducts for this warehouse and date, buckets
    ''' them by principal and category, and for each bucket writes one header holding a random
    ''' selection sized by GetNumProductsToCount.
    ''' </summary>
    Public Sub GenerateCycleCounts(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lWarehouseID As Long, ByVal dteGenerationDate As Date, ByVal lDefaultCategoryID As Long, Optional ByVal lPrincipalID As Long = 0) 'Name:GenerateCycleCounts
        '***************************************************************************
        '*GenerateCycleCounts
        '* Runs through each product/category within the warehouse and generates cycle count requirements
        '* Parameters:
        '*     typConnection - IConnectionVars
        '*     lWarehouseID - Long
        '*     dteGenerationDate - Date
        '*     lDefaultCategoryID - Long
        '*     lPrincipalID - Long
        '***************************************************************************

        Try
            Dim sSQL As String = ""
            Dim dsProducts As DataSet
            ' Maps each principal/category pair to the product IDs still available to pick; picked
            ' IDs are removed, so no product lands twice on one header.
            Dim dicCountsToMake As New Dictionary(Of CountKey, List(Of Long))
            Dim lstProducts As New List(Of Long)
            Dim tCountKey As New CountKey
            Dim iNumCountDays As Integer
            Dim typCountHeader As cls_WMS_CycleCountHeader
            Dim typCountLine As cls_WMS_CycleCountLine
            Dim iIndex As Integer
            ' Running total of lines across every bucket of this warehouse, reported in
            ' GenerationComplete.
            Dim iNumCountsGenerated As Integer
            Dim iMax As Integer
            Dim typCycleCountSetup As cls_WMS_CycleCountSetup

            ' Read once per warehouse; only UngradedOnlyFlag is used, copied onto every header.
            typCycleCountSetup = clsCycleCountSetup.GetWMS_CycleCountSetup(typConnection)

            ' lPrincipalID is passed straight into the database function; the all-warehouse
            ' overload always passes 0.
            sSQL = "SELECT * FROM dbo.GetCycleCountProducts(" & lWarehouseID & ", " & typConnection.dbcConnector.Date2SQL(dteGenerationDate) & ", " & lPrincipalID & ")"

            dsProducts = typConnection.dbcConnector.GetDataSet(sSQL)

            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_1")))

            ' No products means nothing to count, so GenerationComplete(0) is raised after only
            ' the first status message; an error exits without any completion event.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsProducts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                    Exit Sub
                Case TrueFalseErrorType.True
                    RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                    Exit Sub
            End Select

            ' The first abort check comes after the product query, so a slow query can still be
            ' cut short before any header is built.
            If _bAbort Then
                RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                Exit Sub
            End If

            For Each drProduct As DataRow In dsProducts.Tables(0).Rows
                ' Reset before filling so no field carries over from the previous row.
                tCountKey = New CountKey
                tCountKey.PrincipalID = CLng(drProduct.Item("PrincipalID"))
                tCountKey.CategoryID = CLng(drProduct.Item("CycleCountCategoryID"))

                ' The first row for a pair creates its list and later rows append to it, keeping
                ' the row order the query returned; that order matters because picks favour the
                ' front of the list.
                If dicCountsToMake.ContainsKey(tCountKey) = False Then
                    lstProducts = New List(Of Long)
                    dicCountsToMake.Add(tCountKey, lstProducts)
                Else
                    lstProducts = dicCountsToMake(tCountKey)
                End If

                lstProducts.Add(CLng(drProduct.Item("ProductID")))
            Next

            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_2")))

            ' Abort is checked before each bucket, so buckets already written stay saved while
            ' GenerationComplete reports 0.
            For Each tCountKey In dicCountsToMake.Keys
                If _bAbort Then
                    RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                    Exit Sub
                End If

                ' iNumCountDays here receives the number of products to count for this bucket; 0
                ' or less skips the bucket and writes no header.
                iNumCountDays = GetNumProductsToCount(lWarehouseID, tCountKey.PrincipalID, tCountKey.CategoryID, dteGenerationDate, lDefaultCategoryID, typConnection)

                If iNumCountDays > 0 Then
                    ' Clamped so the loop below never asks for more products than the bucket
                    ' holds; e.g. a quota of 8 with 5 products gives 5 lines.
                    If iNumCountDays > dicCountsToMake(tCountKey).Count Then
                        iNumCountDays = dicCountsToMake(tCountKey).Count
                    End If

                    ' One header per principal/category bucket, so a principal with products in
                    ' three categories gets three headers dated the same day.
                    typCountHeader = New cls_WMS_CycleCountHeader
                    typCountHeader.CountDate = dteGenerationDate
                    typCountHeader.WarehouseID = lWarehouseID
                    typCountHeader.PrincipalID = tCountKey.PrincipalID
                    typCountHeader.UngradedOnlyFlag = typCycleCountSetup.UngradedOnlyFlag

                    For i As Integer = 0 To iNumCountDays - 1
                        ' Picks are limited to the first three-times-quota positions of what
                        ' remains, recalculated each pass because the list shrinks; e.g. quota 2
                        ' with 10 products gives iMax 6, then still 6 with 9 left, while quota 4
                        ' with 5 products gives 4, then 3, 2, 1.
                        iMax = iNumCountDays * 3
                        If iMax > dicCountsToMake(tCountKey).Count - 1 Then
                            iMax = dicCountsToMake(tCountKey).Count - 1
                        End If

                        ' GetRandom is called with bounds 0 and iMax; the product at the returned
                        ' position is read and then removed, so the same product cannot be chosen
                        ' twice.
                        iIndex = clsCommonFunctions.GetRandom(0, iMax)

                        typCountLine = New cls_WMS_CycleCountLine
                        typCountLine.PrincipalID = tCountKey.PrincipalID
                        typCountLine.ProductID = dicCountsToMake(tCountKey).Item(iIndex)
                        dicCountsToMake(tCountKey).RemoveAt(iIndex)

                        typCountHeader.CycleCountLines.Add(typCountLine)

                        ' Counted per line, not per header.
                        iNumCountsGenerated += 1
                    Next

                    ' A header is only written when it received lines; one with an ID above zero
                    ' is reactivated and updated, and any other is inserted.
                    If typCountHeader.CycleCountLines.Count > 0 Then
                        If typCountHeader.ID > 0 Then
                            typCountHeader.Active = YesNoType.Yes
                            clsCycleCountHeader.UpdateWMS_CycleCountHeader(typCountHeader, typConnection)
                        Else
                            clsCycleCountHeader.InsertWMS_CycleCountHeader(typCountHeader, typConnection)
                        End If
                    End If
                End If
            Next

            ' This final check covers an abort that arrived while the last bucket was being
            ' written.
            If _bAbort Then
                RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(0))
                Exit Sub
            End If

            RaiseEvent StatusChanged(Me, New StatusUpdatedEventArgs(typConnection.chlHandler.GetMLMessage("clsCycleCountGeneration_3")))
            ' Only a run that reaches here reports the real line total.
            RaiseEvent GenerationComplete(Me, New GenerationCompletedEventArgs(iNumCountsGenerated))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns how many products of one principal/category to count on dteGenerationDate. The
    ''' figure is stocked products times the category's MinCounts, spread over the counting days in
    ''' the principal's cycle and rounded down, plus an occasional extra, less lines already
    ''' generated for that date. It is never negative.
    ''' </summary>
    Private Function GetNumProductsToCount(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lCategoryID As Long, ByVal dteGenerationDate As Date, ByVal lDefaultCategoryID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        '***************************************************************************
        '*GetNumProductsToCount
        '* History:
        '* Date      Reason
        '* 06Jun16   First Created
        '***************************************************************************
        Try
            Dim sSQL As String = ""
            Dim dsNumProducts As DataSet
            Dim iNumProducts As Integer
            Dim iNumCounts As Integer
            Dim lstValidDays As List(Of Integer)
            Dim iNumCountDays As Integer
            Dim decNumProdsInEachCount As Decimal
            Dim iNumProdsInEachCount As Integer
            Dim iDaysBetweenExtraChecks As Integer
            Dim typCategory As cls_WMS_CycleCountCategory
            Dim iCycleCountLength As Integer

            ' Counts warehouse product records with non-zero stock in this category. The category
            ' rule is shared with the other two queries: a category set on Product wins, a Product
            ' value of 0 falls back to the warehouse record's category, and the default category
            ' also takes products with 0 at both levels.
            sSQL = "SELECT COUNT(WMS_ProdWH.ID) AS NumProducts FROM WMS_ProdWH "
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = WMS_ProdWH.ProductID "
            sSQL = sSQL & " WHERE WMS_ProdWH.WarehouseID  = " & CStr(lWarehouseID)
            sSQL = sSQL & " AND WMS_ProdWH.PrincipalID = " & lPrincipalID
            sSQL = sSQL & " AND WMS_ProdWH.SOHQty <> 0 "
            sSQL = sSQL & " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")"
            sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")"

            ' Only the default category picks up uncategorised products, so each one is counted in
            ' exactly one bucket.
            If lCategoryID = lDefaultCategoryID Then
                sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)"
            End If

            sSQL = sSQL & " )"

            dsNumProducts = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is not matched here; iNumProducts stays 0, the division below gives
            ' 0, and the final clamp returns 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsNumProducts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                    ' Return Nothing from an Integer function yields 0, so an error and zero stock
                    ' both mean no count.
                    Return Nothing
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dsNumProducts.Tables(0).Rows(0).Item("NumProducts")) Then
                        iNumProducts = CInt(dsNumProducts.Tables(0).Rows(0).Item("NumProducts"))
                    End If

                    If iNumProducts = 0 Then
                        Return Nothing
                    End If
            End Select

            typCategory = clsCycleCountCategory.GetWMS_CycleCountCategory(lCategoryID, typConnection)

            iNumCounts = typCategory.MinCounts

            ' The loop below runs from day 0 up to CycleCountLength inclusive, so a length of 27
            ' looks at 28 calendar days.
            iCycleCountLength = clsPrincipal.GetPrincipal(typConnection, lPrincipalID, True).CycleCountLength

            lstValidDays = GetCountingDays(lPrincipalID, lWarehouseID, typConnection)

            For x As Integer = 0 To iCycleCountLength
                ' Only weekdays flagged for this principal and warehouse count; e.g. Monday to
                ' Friday over 28 days starting on a Monday gives 20 counting days.
                If lstValidDays.Contains(dteGenerationDate.AddDays(x).DayOfWeek) Then iNumCountDays += 1
            Next

            ' No counting days means nothing can be scheduled, and this return also prevents a
            ' division by zero below.
            If iNumCountDays = 0 Then Return Nothing

            ' Worked example: 45 products, MinCounts 1 and 20 counting days give 2.25 per day.
            decNumProdsInEachCount = CDec(iNumProducts * iNumCounts / iNumCountDays)

            iNumProdsInEachCount = CInt(Math.Floor(decNumProdsInEachCount))

            ' Keeps only the fractional part, 0.25 in the example, after the whole part 2 is kept
            ' in iNumProdsInEachCount.
            decNumProdsInEachCount = decNumProdsInEachCount - iNumProdsInEachCount

            If decNumProdsInEachCount > 0 Then
                ' The fraction becomes a spacing: 0.25 gives one extra product every 4 counting
                ' days; the fraction is below 1, so the spacing is at least 1.
                iDaysBetweenExtraChecks = CInt(Math.Floor(1 / decNumProdsInEachCount))

                ' If no stocktake in the last 4 counting days already counted more than the
                ' rounded-down 2, today takes the extra and the quota becomes 3.
                If DoesPreviousExtraCountExist(lCategoryID, lPrincipalID, dteGenerationDate, lWarehouseID, lDefaultCategoryID, iDaysBetweenExtraChecks, lstValidDays, iNumProdsInEachCount, typConnection) = False Then
                    iNumProdsInEachCount = iNumProdsInEachCount + 1
                End If
            End If

            ' Lines already on headers for this date are subtracted, so a second run for the same
            ' day adds only the shortfall; e.g. a quota of 3 with 3 existing lines gives 0.
            iNumProdsInEachCount = iNumProdsInEachCount - GetNumberOfExistingCycleCounts(lCategoryID, lPrincipalID, dteGenerationDate, lWarehouseID, lDefaultCategoryID, typConnection)

            ' Clamped because earlier runs may already hold more lines than today's quota.
            If iNumProdsInEachCount < 0 Then iNumProdsInEachCount = 0

            Return iNumProdsInEachCount
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
            ' Any exception is reported through Err_Handler and yields 0, so the bucket is
            ' skipped.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counts lines already stored on headers for this warehouse, principal and exact count date
    ''' whose products fall in the category by the same rule as GetNumProductsToCount; it returns 0
    ''' on error or an empty result.
    ''' </summary>
    Private Function GetNumberOfExistingCycleCounts(ByVal lCategoryID As Long, ByVal lPrincipalID As Long, ByVal dteGenerationDate As Date, ByVal lWarehouseID As Long, ByVal lDefaultCategoryID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        '***************************************************************************
        '*GetNumberOfExistingCycleCounts
        '* History:
        '* Date      Reason
        '* 06Jun16   First Created
        '***************************************************************************
        Dim iNumCounts As Integer = 0

        Try
            Dim sSQL As String = ""
            Dim dsNumCounts As DataSet

            sSQL = "SELECT COUNT(WMS_CycleCountLine.ID) AS NumCounts "
            sSQL = sSQL & " FROM WMS_CycleCountLine "
            sSQL = sSQL & " INNER JOIN WMS_CycleCountHeader ON WMS_CycleCountHeader.ID = WMS_CycleCountLine.CycleCountID "
            ' Joining WMS_ProdWH on product, principal and the header's warehouse lets the
            ' warehouse-level category be tested as in the stock query.
            sSQL = sSQL & " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = WMS_CycleCountLine.ProductID "
            sSQL = sSQL & " AND WMS_ProdWH.PrincipalID = WMS_CycleCountLine.PrincipalID "
            sSQL = sSQL & " AND WMS_ProdWH.WarehouseID = WMS_CycleCountHeader.WarehouseID "
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = WMS_CycleCountLine.ProductID "
            sSQL = sSQL & " WHERE WMS_CycleCountLine.PrincipalID = " & lPrincipalID
            sSQL = sSQL & " AND WMS_CycleCountHeader.WarehouseID = " & lWarehouseID
            ' Only headers whose CountDate equals the generation date reduce the quota.
            sSQL = sSQL & " AND WMS_CycleCountHeader.CountDate = " & typConnection.dbcConnector.Date2SQL(dteGenerationDate)
            sSQL = sSQL & " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")"
            sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")"

            If lCategoryID = lDefaultCategoryID Then
                sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)"
            End If

            sSQL = sSQL & " )"

            dsNumCounts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsNumCounts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dsNumCounts.Tables(0).Rows(0).Item("NumCounts")) Then
                        iNumCounts = CInt(dsNumCounts.Tables(0).Rows(0).Item("NumCounts"))
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
        End Try

        Return iNumCounts
    End Function

    ''' <summary>
    ''' Tells whether a recent stocktake already counted more than the rounded-down daily quota for
    ''' this category, meaning the fractional extra was used within the spacing window. It returns
    ''' True when such a stocktake exists and False otherwise or on failure.
    ''' </summary>
    Private Function DoesPreviousExtraCountExist(ByVal lCategoryID As Long, ByVal lPrincipalID As Long, ByVal dteGenerationDate As Date, ByVal lWarehouseID As Long, ByVal lDefaultCategoryID As Long, ByVal iNumCountDaysPrev As Integer, ByVal lstValidDays As List(Of Integer), ByVal iExpectedCount As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        '***************************************************************************
        '*DoesPreviousExtraCountExist
        '* History:
        '* Date      Reason
        '* 06Jun16   First Created
        '***************************************************************************
        Try
            Dim sSQL As String = ""
            Dim dteCompareDate As Date
            Dim iCountDays As Integer
            Dim iDays As Integer
            Dim dsCounts As DataSet

            ' Walks back one calendar day at a time until iNumCountDaysPrev counting days are
            ' passed; e.g. spacing 4 with Monday to Friday, starting on a Monday, lands on the
            ' previous Tuesday.
            While iCountDays < iNumCountDaysPrev
                iDays = iDays + 1
                dteCompareDate = dteGenerationDate.AddDays(iDays * -1)

                If lstValidDays.Contains(dteCompareDate.DayOfWeek) Then
                    iCountDays = iCountDays + 1
                End If

                ' Stops after 201 days so a sparse day list cannot loop endlessly; the compare
                ' date then stays at that point.
                If iDays > 200 Then
                    Exit While
                End If
            End While

            sSQL = "SELECT * FROM (" & vbCrLf
            ' Stocktake lines since the compare date are grouped by Stocktake.LastUpdated, so each
            ' distinct timestamp is treated as one count event.
            sSQL = sSQL & " SELECT COUNT(StocktakeCycleCountSummary.ID) AS NumCounts, Stocktake.LastUpdated " & vbCrLf
            sSQL = sSQL & " FROM StocktakeCycleCountSummary " & vbCrLf
            sSQL = sSQL & " INNER JOIN Stocktake ON Stocktake.ID = StocktakeCycleCountSummary.StocktakeID  " & vbCrLf
            sSQL = sSQL & " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = StocktakeCycleCountSummary.ProductID " & vbCrLf
            sSQL = sSQL & " AND WMS_ProdWH.PrincipalID = StocktakeCycleCountSummary.PrincipalID " & vbCrLf
            sSQL = sSQL & " AND WMS_ProdWH.WarehouseID = Stocktake.WarehouseID " & vbCrLf
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = StocktakeCycleCountSummary.ProductID " & vbCrLf
            sSQL = sSQL & " WHERE StocktakeCycleCountSummary.PrincipalID = " & lPrincipalID & vbCrLf
            sSQL = sSQL & " AND Stocktake.WarehouseID = " & lWarehouseID & vbCrLf
            sSQL = sSQL & " AND Stocktake.LastUpdated >= " & typConnection.dbcConnector.Date2SQL(dteCompareDate) & vbCrLf
            sSQL = sSQL & " AND ((Product.CycleCountCategoryID > 0 AND Product.CycleCountCategoryID = " & lCategoryID & ")" & vbCrLf
            sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = " & lCategoryID & ")" & vbCrLf

            If lCategoryID = lDefaultCategoryID Then
                sSQL = sSQL & " OR (Product.CycleCountCategoryID = 0 AND WMS_ProdWH.CycleCountCategoryID = 0)" & vbCrLf
            End If

            sSQL = sSQL & " )" & vbCrLf
            sSQL = sSQL & " GROUP BY Stocktake.LastUpdated " & vbCrLf
            ' Only groups larger than iExpectedCount, the rounded-down quota, are kept, so a
            ' remaining group marks a count that carried the extra product.
            sSQL = sSQL & " ) AS Lines WHERE NumCounts > " & iExpectedCount & vbCrLf

            dsCounts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCounts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                    ' Return Nothing from a Boolean function gives False, so a query error lets
                    ' the extra be added.
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return False
            End Select

            ' Any remaining row means a qualifying stocktake was found.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the principal's counting weekdays for this warehouse from the first WMS_CycleCountDays
    ''' row and returns them as DayOfWeek values stored as integers, so callers can test
    ''' Date.DayOfWeek with Contains; no row or an error gives an empty list.
    ''' </summary>
    Private Function GetCountingDays(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Integer)
        '***************************************************************************
        '*GetCountingDays
        '* History:
        '* Date      Reason
        '* 06Jun16   First Created
        '***************************************************************************
        Dim lstValidDays As New List(Of Integer)

        Try
            Dim sSQL As String = ""
            Dim dsValidDays As DataSet
            Dim drValidDays As DataRow

            sSQL = "SELECT * FROM WMS_CycleCountDays WHERE PrincipalID = " & lPrincipalID & " AND WarehouseID = " & lWarehouseID

            dsValidDays = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsValidDays)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
                    Return lstValidDays
                Case TrueFalseErrorType.True
                    Return lstValidDays
            End Select

            ' Only the first matching row is used.
            drValidDays = dsValidDays.Tables(0).Rows(0)

            ' Each flag is compared with YesNoType.Yes; the order of the list does not matter,
            ' since callers only use Contains.
            If drValidDays.Item("MondayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Monday)
            End If

            If drValidDays.Item("TuesdayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Tuesday)
            End If

            If drValidDays.Item("WednesdayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Wednesday)
            End If

            If drValidDays.Item("ThursdayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Thursday)
            End If

            If drValidDays.Item("FridayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Friday)
            End If

            If drValidDays.Item("SaturdayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Saturday)
            End If

            If drValidDays.Item("SundayFlag") = YesNoType.Yes Then
                lstValidDays.Add(DayOfWeek.Sunday)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
        End Try

        Return lstValidDays
    End Function
End Class
