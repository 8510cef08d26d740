''' <summary>
''' Reads the days that are not available (UnavailableDates): public holidays and closed days for
''' planning and delivery, each for one warehouse/depot or (WarehouseID 0) for all.
''' </summary>
Public Class clsUnavailableDates

    ''' <summary>
    ''' The kinds of unavailable date (TypeID).
    ''' </summary>
    Public Enum eUnavailableDateTypes
        Unavailable = 1
        TMS = 2
    End Enum

    ''' <summary>
    ''' The unavailable dates matching sCondition (a complete clause with its own WHERE), in date
    ''' order.
    ''' </summary>
    Public Shared Function GetSQL_UnavailableDates(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Return "SELECT * FROM [UnavailableDates] " & sCondition & " ORDER BY [DateDayUnavail], [ID]"
    End Function

    ''' <summary>
    ''' The unavailable dates matching sCondition, grouped by day; an empty dictionary on an error.
    ''' </summary>
    Public Shared Function Get_AllUnavailableDates(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal htParameters As Hashtable = Nothing) As SortedDictionary(Of DateTime, List(Of cls_UnavailableDates))
        Dim sdDates As New SortedDictionary(Of DateTime, List(Of cls_UnavailableDates))
        Try
            Dim dtsDates As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_UnavailableDates(typConnection, sCondition), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDates)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwDate As DataRow In dtsDates.Tables(0).Rows
                        Dim typDate As New cls_UnavailableDates With {.DateDayUnavail = CDate(drwDate("DateDayUnavail")).Date,
                                                                      .WarehouseID = Val(drwDate("WarehouseID").ToString),
                                                                      .UnavailReasonID = Val(drwDate("UnavailReasonID").ToString)}
                        If Not sdDates.ContainsKey(typDate.DateDayUnavail) Then sdDates.Add(typDate.DateDayUnavail, New List(Of cls_UnavailableDates))
                        sdDates(typDate.DateDayUnavail).Add(typDate)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sdDates
    End Function

    ''' <summary>
    ''' False when the buffer (from Get_AllUnavailableDates) holds the day for the warehouse or for all
    ''' warehouses (lUnavailableDateID then gets the reason of that entry), True when the day may be
    ''' planned: the batch planning takes a shift on a day only when this answers True.
    ''' </summary>
    Public Shared Function IsDayUnavailable(ByVal dtDate As Date, ByVal lWarehouseID As Long, ByVal lWorkCentreID As Long, ByVal typShift As cls_Shift,
                                            ByVal sdBuffer As SortedDictionary(Of DateTime, List(Of cls_UnavailableDates)), ByVal typConnection As IConnectionVars,
                                            Optional ByRef lUnavailableDateID As Long = 0) As Boolean
        lUnavailableDateID = 0
        If sdBuffer Is Nothing OrElse Not sdBuffer.ContainsKey(dtDate.Date) Then Return True
        Dim typDate As cls_UnavailableDates = sdBuffer(dtDate.Date).FirstOrDefault(Function(x) x.WarehouseID = 0 OrElse x.WarehouseID = lWarehouseID)
        If typDate Is Nothing Then Return True
        lUnavailableDateID = typDate.UnavailReasonID
        Return False
    End Function

    ''' <summary>
    ''' Fills the reason of the active unavailable entry for the day and warehouse of typUnAvail
    ''' (0 when the day is available; bIncludeAllWarehouses also counts entries for all
    ''' warehouses). Nothing on an error.
    ''' </summary>
    Public Shared Function GetUnavailableStatus_ByDate(ByVal typUnAvail As cls_UnavailableDates, ByVal typConnection As IConnectionVars, ByVal bIncludeAllWarehouses As Boolean) As cls_UnavailableDates
        Try
            Dim sWarehouses As String = If(bIncludeAllWarehouses, "0, @WarehouseID", "@WarehouseID")
            Dim sdDates = Get_AllUnavailableDates(typConnection, " WHERE [Active] = 1 AND [WarehouseID] IN (" & sWarehouses & ")" &
                                                                 " AND DATEADD(dd, 0, DATEDIFF(dd, 0, [DateDayUnavail])) = @Date",
                                                  New Hashtable From {{"@WarehouseID", typUnAvail.WarehouseID}, {"@Date", If(typUnAvail.DateDayUnavail.Year > 1900, CObj(typUnAvail.DateDayUnavail.Date), DBNull.Value)}})
            typUnAvail.UnavailReasonID = If(sdDates.Count > 0, sdDates.First.Value(0).UnavailReasonID, 0)
            Return typUnAvail
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The days of the month that are not unavailable for all warehouses.
    ''' </summary>
    Public Shared Function GetAllAvailableDays(ByVal year As Integer, ByVal month As Integer, ByVal connector As IConnectionVars) As List(Of Date)
        Dim dtFirst As New Date(year, month, 1)
        Dim sdDates = Get_AllUnavailableDates(connector, " WHERE [Active] = 1 AND [WarehouseID] = 0 AND [TypeID] = " & CInt(eUnavailableDateTypes.Unavailable) &
                                                         " AND [DateDayUnavail] >= @From AND [DateDayUnavail] < @To",
                                      New Hashtable From {{"@From", If(dtFirst.Year > 1900, CObj(dtFirst), DBNull.Value)}, {"@To", If(dtFirst.AddMonths(1).Year > 1900, CObj(dtFirst.AddMonths(1)), DBNull.Value)}})
        Return Enumerable.Range(0, Date.DaysInMonth(year, month)).Select(Function(i) dtFirst.AddDays(i)).Where(Function(d) Not sdDates.ContainsKey(d)).ToList
    End Function

    ''' <summary>
    ''' How many active unavailable entries of the type (any type for AllDefinedUnavailableDates)
    ''' fall on the day, for all depots or for the sender's or receiver's depot.
    ''' </summary>
    Public Shared Function Get_UnavailableDateCount(ByVal dtDate As Date, ByVal eType As e_UnavailableDateType, ByVal lSenderDepotID As Long, ByVal lReceiverDepotID As Long,
                                                    ByVal lDebtorID As Long, ByVal lSenderReceiverID As Long, ByVal typConnection As IConnectionVars) As Integer
        Dim sCondition As String = " WHERE [Active] = 1 AND [WarehouseID] IN (0, @SenderDepotID, @ReceiverDepotID)" &
                                   " AND DATEADD(dd, 0, DATEDIFF(dd, 0, [DateDayUnavail])) = @Date"
        If eType <> e_UnavailableDateType.AllDefinedUnavailableDates Then sCondition &= " AND [TypeID] = @TypeID"
        Return Get_AllUnavailableDates(typConnection, sCondition, New Hashtable From {{"@SenderDepotID", lSenderDepotID}, {"@ReceiverDepotID", lReceiverDepotID},
                                                                                       {"@Date", If(dtDate.Year > 1900, CObj(dtDate.Date), DBNull.Value)}, {"@TypeID", CInt(eType)}}).Sum(Function(x) x.Value.Count)
    End Function

End Class
