' Reads and writes the DeliveryRunDay table, whose rows give a delivery run an OffsetDays value
' and an optional StartTime, and maps them to cls_DeliveryRunDay objects. Saving replaces all of a
' run's days: one DELETE by DeliveryRunID, then one INSERT for each day in the run's list.
' GetDeliveryRunGridData merges the stored days into the example schedule from clsDelivCycleSetup
' by matching OffsetDays. As in clsDeliveryRunArea, exceptions are reported through chlHandler and
' become default objects, False, empty lists or fallback SQL text.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection

Public Class clsDeliveryRunDay


#Region " DeliveryRunDay Table Specific Population and Saving Procedures "

    ''' <summary>
    ''' Fills the object from one row view. ID, DeliveryRunID and OffsetDays must be non-null, or
    ''' the conversion throws and a partly filled object is returned. StartTime may be DBNull, in
    ''' which case the object's default value is kept.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunDay(ByVal rowLine As DataRowView, ByVal typConnection As IConnectionVars) As cls_DeliveryRunDay

        Dim typDeliveryRunDay As New cls_DeliveryRunDay

        Try

            With rowLine
                typDeliveryRunDay.ID = CLng(.Item("ID"))
                typDeliveryRunDay.DeliveryRunID = CLng(.Item("DeliveryRunID"))
                typDeliveryRunDay.OffsetDays = CInt(.Item("OffsetDays"))
                If Not IsDBNull(.Item("StartTime")) Then typDeliveryRunDay.StartTime = CDate(.Item("StartTime"))
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDeliveryRunDay

    End Function

    ''' <summary>
    ''' Picks row lRow, which defaults to 0, and delegates to the row overload; an out-of-range lRow
    ''' gives a default object. CInt cannot overflow here, because lRow has already been compared
    ''' with Count, which is an Integer.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunDay(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_DeliveryRunDay

        Dim typDeliveryRunDay As New cls_DeliveryRunDay

        Try

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf lRow < dtvLines.Count Then

                typDeliveryRunDay = Populate_DeliveryRunDay(dtvLines(CInt(lRow)), typConnection)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDeliveryRunDay

    End Function

    ''' <summary>
    ''' Rewrites the whole set: first every stored day of the run is deleted, then each entry of
    ''' DeliveryRunDays is inserted under the run's ID. Existing row IDs are therefore not kept, and
    ''' the update builder is not used. It returns False at the first failing statement, leaving
    ''' earlier statements executed, and like SaveDeliveryRunAreas it opens no transaction of its
    ''' own. An empty list leaves the run with no days and returns the delete's result.
    ''' </summary>
    Public Shared Function SaveDeliveryRunDays(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String
        Dim blnOK As Boolean

        Try
            '' delete all set days for out DeliveryRun, it is better than loop and inserting only new days, because it sets the Time, when day is kept from the previous set,
            sSQL = ""
            sSQL = GetSQL_Delete_DeliveryRunDay(typDeliveryRun.ID, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                For Each typDeliveryRunDay As cls_DeliveryRunDay In typDeliveryRun.DeliveryRunDays

                    ' Set before the INSERT is built, so each day points at this run whatever ID
                    ' it carried before.
                    typDeliveryRunDay.DeliveryRunID = typDeliveryRun.ID

                    sSQL = GetSQL_Insert_DeliveryRunDay(typDeliveryRunDay, typConnection)
                    blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not blnOK Then Return blnOK

                Next
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnOK = False

        End Try

        Return blnOK

    End Function

#End Region

#Region " SQL Operations - Insert_Table, Update_Table, GetTableSQL "

    ''' <summary>
    ''' StartTime is turned into a literal by the connector's Date2SQL, so its form is decided
    ''' there. The other two values are numeric literals, so run 12 with offset 2 gives VALUES ( 12,
    ''' 2, followed by the date.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DeliveryRunDay(ByVal typDeliveryRunDay As cls_DeliveryRunDay, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRunDay

                sSQL = " INSERT INTO [DeliveryRunDay] "
                sSQL &= " ( "

                '(Don't insert ID)
                sSQL &= "  [DeliveryRunID] "
                sSQL &= ", [OffsetDays] "
                sSQL &= ", [StartTime] "

                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                '(Don't insert ID)
                sSQL &= "  " & .DeliveryRunID
                sSQL &= ", " & .OffsetDays
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)

                sSQL &= " ) "

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only OffsetDays and StartTime are changed, and DeliveryRunID keeps its stored value. The ID
    ''' is appended as its own fragment, so ID 9 gives WHERE [ID] = 9.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRunDay(ByVal typDeliveryRunDay As cls_DeliveryRunDay, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""


        Try

            With typDeliveryRunDay

                sSQL = " UPDATE [DeliveryRunDay] "
                sSQL &= " SET "

                sSQL &= "  [OffsetDays] = " & .OffsetDays
                sSQL &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Targets every day of one run by DeliveryRunID rather than a single day by ID, which is what
    ''' the replace-all save relies on.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DeliveryRunDay(ByVal lDeliveryRunID As Long, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [DeliveryRunDay] "
            sSQL &= " WHERE "
            sSQL &= " [DeliveryRunID] = " & lDeliveryRunID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition follows the FROM clause exactly as given; the callers in this class pass text
    ''' like WHERE DeliveryRunID = 4.
    ''' </summary>
    Public Shared Function GetSQL_DeliveryRunDay(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "

            sSQL &= "  [ID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [OffsetDays] "
            sSQL &= ", [StartTime] "

            sSQL &= " FROM [DeliveryRunDay] "

            sSQL &= sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the example schedule for typSetup with four added columns, filled from the stored
    ''' days of lDeliveryRunID. Each schedule row starts with DeliveryRunID 0, ID 0 and Selected No.
    ''' If a stored day has the same OffsetDays, Selected becomes Yes and StartTime is copied from
    ''' that day, while ID stays 0. For example, stored offsets 0 and 2 select only the schedule
    ''' rows with those offsets. The schedule needs an OffsetDays column and must not already hold
    ''' the four added columns, or the error handler runs.
    ''' </summary>
    Public Shared Function GetDeliveryRunGridData(ByVal typSetup As cls_TMS_DelivCycleSetup, ByVal lDeliveryRunID As Long, ByVal typConnection As IConnectionVars) As DataView
        Dim dvData As DataView = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DeliveryRunDay("WHERE DeliveryRunID = " & lDeliveryRunID, typConnection) ' select schedule days for current deliveryRun

            Dim dv As DataView
            dv = typConnection.dbcConnector.GetDataView(sSQL)
            dvData = clsDelivCycleSetup.GetExampleSchedule(typSetup, typConnection) ' generates the grid
            ' Exit Function returns Nothing here, so callers must check for it.
            If dvData Is Nothing Then Exit Function
            dvData.Table.Columns.Add("DeliveryRunID", GetType(System.Int64))
            dvData.Table.Columns.Add("StartTime", GetType(System.DateTime))
            dvData.Table.Columns.Add("Selected", GetType(Integer))
            dvData.Table.Columns.Add("ID", GetType(Int64))

            For Each dvRow As DataRowView In dvData
                dvRow("DeliveryRunID") = 0
                dvRow("Selected") = YesNoType.No
                dvRow("ID") = 0
                ' A Nothing result from the day query leaves every row unselected instead of
                ' failing.
                If dv IsNot Nothing Then
                    ' The filter is replaced for each schedule row, so the view holds only the
                    ' stored days with this row's offset.
                    dv.RowFilter = "OffsetDays = " & dvRow("OffsetDays")
                    If dv.Count > 0 Then
                        dvRow("Selected") = YesNoType.Yes
                        dvRow("StartTime") = dv(0)("StartTime")
                    End If
                End If
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return dvData
    End Function

    ''' <summary>
    ''' Loads every day of a run into a new list. Indeterminate from DatasetIsEmpty means the query
    ''' failed, so the connector's error is reported and an empty list is returned. A True result,
    ''' meaning no rows, also returns an empty list, so callers cannot tell the two cases apart from
    ''' the result.
    ''' </summary>
    Public Shared Function GetDeliveryRunDaysList(ByVal lDeliveryRunID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_DeliveryRunDay)
        Try

            Dim lstDays As New List(Of cls_DeliveryRunDay)
            Dim sSQL As String = ""

            sSQL = GetSQL_DeliveryRunDay("WHERE DeliveryRunID = " & lDeliveryRunID, typConnection)

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Indeterminate
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    ' Only the first table of the data set is read.
                    Dim dvData As New DataView(dsData.Tables(0))
                    For Each dvLine As DataRowView In dvData
                        lstDays.Add(Populate_DeliveryRunDay(dvLine, typConnection))
                    Next

            End Select

            Return lstDays

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New List(Of cls_DeliveryRunDay) ' empty list on error

        End Try
    End Function

#End Region

End Class
