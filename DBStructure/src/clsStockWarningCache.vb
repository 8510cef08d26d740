' Keeps an in-memory, per-product cache of stock forecast lines built from a forecast DataView,
' and reports which products run out of stock by a given date. MergeDataViewIntoCache turns one
' product's sorted forecast rows into running stock-on-hand lines grouped by day and stores them
' with a capture time. SearchForStockForecastWarning, also reached through the default IsInCache
' property, says whether a fresh entry exists and evicts entries older than RefreshDataInterval
' hours. CollectStockForecastResults reads the cached lines up to a date, so a product must be
' merged before its results are collected. Exceptions in these methods go to the connection's
' error handler instead of propagating.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsStockWarningCache
    Implements IDisposable

    ''' <summary>
    ''' One cache entry per product ID; every public method reads or changes this one dictionary.
    ''' </summary>
    Private _typProductFWC As New Dictionary(Of Long, cls_StockForecastWarningCache) 'Key is the product 
    Private _lRefreshDataHours As Long = 24
    ''' <summary>
    ''' Age limit in hours for a cache entry. Zero or negative values are ignored and the previous
    ''' value, 24 by default, is kept.
    ''' </summary>
    Property RefreshDataInterval() As Long
        Get
            Return _lRefreshDataHours
        End Get
        Set(ByVal value As Long)
            If value > 0 Then
                _lRefreshDataHours = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading this property is not side-effect free: it runs SearchForStockForecastWarning, which
    ''' can evict a stale entry.
    ''' </summary>
    Default ReadOnly Property IsInCache(lProductID As Long, dtOnDate As Date, typConnection As IConnectionVars) As Boolean
        Get
            Return SearchForStockForecastWarning(lProductID, dtOnDate, typConnection)
        End Get
    End Property


    ''' <summary>
    ''' Returns True only when an entry was removed. A missing product or a caught exception leaves
    ''' the function's default False.
    ''' </summary>
    Public Function RemoveFromCache(lProductID As Long, typConnection As IConnectionVars) As Boolean
        Try
            If _typProductFWC.Keys.Contains(lProductID) Then
                _typProductFWC.Remove(lProductID)
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Sub MergeDataViewIntoCache(lProductID As Long, dtOnDate As DateTime, ByRef dtvViewStockForecast As DataView, typConnection As IConnectionVars)
        Try
            ' An existing entry is never rebuilt here, which also keeps the Add at the end from
            ' hitting a duplicate key. Stale entries must first be evicted by the search.
            If _typProductFWC.Keys.Contains(lProductID) Then
                'Already in the cache, no need to go through the hassle
                clsCommonFunctions.DebugWriteline("Already in cache: " & lProductID.ToString())
                Return
            End If
            If dtvViewStockForecast Is Nothing Then
                Return
            End If
            ' typcur is the running line being built; each day's line starts from the previous
            ' line's stock-on-hand.
            Dim typProductFWC As New cls_StockForecastWarningCache, typcur As New cls_StockForecastWarningCacheLine
            ' dtETA holds the last real ETA date seen; year 1 means none yet.
            Dim dtETA As DateTime = New DateTime(1, 1, 1, 0, 0, 0)

            typProductFWC.ProductID = lProductID
            typProductFWC.LastCaptureActualData = Now
            Dim ltyp As List(Of cls_StockForecastWarningCacheLine)
            '---> Determine if there are dates in the past (older than actual date) that need to be split into its own end of day line
            dtvViewStockForecast.Sort = "ProductID, LineType, ETADate "
            For Each drvFCT As DataRowView In dtvViewStockForecast
                ' Rows for other products in the view are skipped.
                If typProductFWC.ProductID = drvFCT("ProductID") Then

                    Dim dtNewEndOfDay As DateTime
                    Dim typDocType As eForecastDocumentType = CType(drvFCT("DocumentType"), eForecastDocumentType)
                    ' A null ETA becomes year 1, so it never counts as a real date in the year
                    ' checks below.
                    If IsDBNull(drvFCT("ETADate")) = False Then
                        dtNewEndOfDay = CDate(drvFCT("ETADate"))
                        If dtETA.Year <= 1900 Then
                            dtETA = dtNewEndOfDay
                        End If
                    Else
                        dtNewEndOfDay = New DateTime(1, 1, 1, 0, 0, 0)
                    End If
                    Select Case typDocType
                        ' A Product row starts a fresh running line seeded with the net stock
                        ' amount and clears the remembered ETA.
                        Case eForecastDocumentType.Product
                            'Creating a new product end of day

                            dtETA = New DateTime(1, 1, 1, 0, 0, 0)
                            typcur = New cls_StockForecastWarningCacheLine()
                            typcur.SOHQty = CDec(drvFCT("NetStockAmt"))

                            typcur.ProductID = CLng(drvFCT("ProductID"))
                            typcur._ProductCode = CStr(drvFCT("ProductCode"))
                            typcur._ProductDesc = CStr(drvFCT("ProductDesc"))
                        Case eForecastDocumentType.Stock
                    End Select


                    ' When the day changes, the current line is filed under its EndOfDay and a new
                    ' line carries its SOH forward. Example: a day-3 line at 10 is filed, then a
                    ' day-4 row with StockOut -4 starts a new line at 10 that ends at 6.
                    If (typcur.EndOfDay.Year > 1 AndAlso typcur.EndOfDay.Date <> dtNewEndOfDay.Date) Or typcur.ProductID <> drvFCT("ProductID") Then
                        'This code forces changes to happen to an existing date subtotal line
                        Dim dblParentSOH As Decimal = typcur.SOHQty
                        ' Only writes a debug line; the data is unchanged.
                        If typcur.EndOfDay.Year < 1900 Then
                            clsCommonFunctions.DebugWriteline()
                        End If
                        If typProductFWC.DateLines.Keys.Contains(typcur.EndOfDay) Then
                            ltyp = typProductFWC.DateLines(typcur.EndOfDay)
                            ltyp.Add(typcur)
                        Else
                            ltyp = New List(Of cls_StockForecastWarningCacheLine)
                            ltyp.Add(typcur)
                            typProductFWC.DateLines.Add(typcur.EndOfDay, ltyp)
                        End If
                        typcur = New cls_StockForecastWarningCacheLine()
                        typcur.ProductID = CLng(drvFCT("ProductID"))
                        typcur.EndOfDay = dtNewEndOfDay.Date
                        typcur._ProductCode = CStr(drvFCT("ProductCode"))
                        typcur._ProductDesc = CStr(drvFCT("ProductDesc"))
                        typcur.SOHQty = dblParentSOH
                    End If
                    typcur.EndOfDay = dtNewEndOfDay.Date
                    ' StockIn, StockOut and WIPQty are all added to the running quantity.
                    typcur.SOHQty += drvFCT("StockIn")
                    typcur.SOHQty += drvFCT("StockOut")  'The values are negative, we can use the Sum operator
                    typcur.SOHQty += drvFCT("WIPQty")
                    Select Case typDocType
                        Case eForecastDocumentType.Product

                        ' Stock rows file the running line under dtETA, which is the earliest real
                        ' ETA seen or the previous dated row's date.
                        Case eForecastDocumentType.Stock
                            typcur.EndOfDay = dtETA
                            If typcur.EndOfDay.Year < 1900 Then
                                clsCommonFunctions.DebugWriteline()
                            End If
                            If typProductFWC.DateLines.Keys.Contains(typcur.EndOfDay) Then
                                ltyp = typProductFWC.DateLines(typcur.EndOfDay)
                                ltyp.Add(typcur)
                            Else
                                ltyp = New List(Of cls_StockForecastWarningCacheLine)
                                ltyp.Add(typcur)
                                typProductFWC.DateLines.Add(typcur.EndOfDay, ltyp)
                            End If

                    End Select
                    ' Only real dates update dtETA, so rows without an ETA inherit the last known
                    ' one.
                    If dtNewEndOfDay.Date.Year > 1900 Then
                        dtETA = dtNewEndOfDay.Date
                    End If

                End If

            Next

            ' LastCaptureActualData was set to Now above; the search measures entry age from it.
            _typProductFWC.Add(lProductID, typProductFWC)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Function SearchForStockForecastWarning(lProductID As Long,
                                                  dtOnDate As Date,
                                                  typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            If _typProductFWC Is Nothing Then
                Return bReturn
            End If
            If _typProductFWC.Keys.Contains(lProductID) Then
                Dim typPFWC As cls_StockForecastWarningCache = _typProductFWC(lProductID)
                If typPFWC Is Nothing Then
                    Return bReturn
                End If
                ' Example: with the 24-hour default, an entry captured 25 hours ago is removed and
                ' False is returned, so the next merge for that product is no longer skipped.
                If Now.Subtract(typPFWC.LastCaptureActualData).TotalHours >= _lRefreshDataHours Then
                    'Time to refresh the data in the cache
                    RemoveFromCache(lProductID, typConnection)
                    Return bReturn
                End If

                ' Both branches return True, so the result depends only on the entry existing and
                ' being fresh.
                If typPFWC.DateLines Is Nothing OrElse typPFWC.DateLines.Count = 0 Then
                    'No data to calculate the stock forecast results 
                    Return True
                Else
                    Return True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Function CollectStockForecastResults(lProductID As Long,
                                                dtOnDate As Date,
                                                typConnection As IConnectionVars) As List(Of cls_StockForecastWarningCacheLine)
        Dim ltypResult As New List(Of cls_StockForecastWarningCacheLine)
        Try
            If _typProductFWC Is Nothing Then
                Return ltypResult
            End If

            Dim lProductExist As New List(Of Long)
            ' Only day groups on or before dtOnDate are read, newest first. An uncached product
            ' makes the indexer throw; the handler catches it and an empty list is returned.
            For Each kvp As KeyValuePair(Of DateTime, List(Of cls_StockForecastWarningCacheLine)) In (_typProductFWC(lProductID).DateLines.Where(
                    Function(x) x.Key.Date <= dtOnDate).OrderByDescending(Function(x) x.Key))
                For Each typF As cls_StockForecastWarningCacheLine In kvp.Value
                    ' Each product is decided by the first line met, which is its latest. Rounding
                    ' to three decimals means 0.0004 counts as zero. Example: day 5 at -2 and day
                    ' 3 at 10 return only the day-5 line.
                    Dim SewOnDateSOH As Decimal = Decimal.Round(typF.SOHQty, 3)
                    If lProductExist.Contains(typF.ProductID) = False And SewOnDateSOH > 0 Then
                        lProductExist.Add(typF.ProductID)
                    ElseIf lProductExist.Contains(typF.ProductID) = False And SewOnDateSOH <= 0 Then
                        lProductExist.Add(typF.ProductID)
                        ltypResult.Add(typF)
                    End If
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltypResult
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls clear the dictionary only once.
        If Not disposedValue Then
            If disposing Then
                _typProductFWC.Clear()
            End If

        End If
        disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean)
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls


#End Region

End Class
