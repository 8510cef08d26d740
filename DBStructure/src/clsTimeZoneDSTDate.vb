' Reads, writes and replaces rows of the TimeZoneDSTDate table for time zone objects through the
' connection's connector. SQL text is built by the GetSQL_ functions and run by the Insert, Update
' and Save functions. Reads go from GetTimeZoneDSTDate through GetSQL_TimeZoneDSTDate and the
' connector's DataView into Populate_TimeZoneDSTDate. Errors go to the connection's handler
' instead of being raised, so callers see a False result, a default object, or a logging statement
' in place of the expected SQL.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin

Public Class clsTimeZoneDSTDate

    ''' <summary>
    ''' Maps row lRow of the view onto a new object. If the view has no row at that index, the
    ''' object comes back with its default values.
    ''' </summary>
    Public Shared Function Populate_TimeZoneDSTDate(ByVal dtvView As DataView,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                            Optional ByVal lRow As Long = 0) As cls_TimeZoneDSTDate

        Dim typTimeZoneDSTDate As New cls_TimeZoneDSTDate
        Try
            If dtvView Is Nothing OrElse
                    dtvView.Table Is Nothing Then
                ' A missing view or table is reported with the connector's last stored exception,
                ' not a new one, and the empty object is still returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                ' lRow is a Long but the view indexer takes an Integer, so values past Integer
                ' range throw here and end up in the Catch.
                With dtvView.Item(CInt(lRow))
                    ' ID and TimeZoneID are converted without a DBNull check, so a null in either
                    ' throws. The Catch then returns the object with whatever fields were set
                    ' before the failure.
                    typTimeZoneDSTDate.ID = CLng(.Item("ID"))
                    typTimeZoneDSTDate.TimeZoneID = CLng(.Item("TimeZoneID"))
                    ' Null dates are skipped, so StartDate and EndDate keep the object's default
                    ' values rather than failing.
                    If Not IsDBNull(.Item("StartDate")) Then typTimeZoneDSTDate.StartDate = CDate(.Item("StartDate"))
                    If Not IsDBNull(.Item("EndDate")) Then typTimeZoneDSTDate.EndDate = CDate(.Item("EndDate"))
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTimeZoneDSTDate
    End Function

    Public Shared Function UpdateTimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TimeZoneDSTDate(typTimeZoneDSTDate, typConnection)

            ' ExecSQL's Boolean is the result. On False the connector's stored exception is passed
            ' to the handler so the cause is reported.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Shared Function InsertTimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TimeZoneDSTDate(typTimeZoneDSTDate, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Replaces every DST row of a time zone: all its existing rows are deleted, then each entry in
    ''' DSTDates is inserted. The function name holds the return value, so an exception returns
    ''' whatever result was last assigned, or False if nothing was assigned yet.
    ''' </summary>
    Public Shared Function SaveTimeZoneDSTDates(ByVal typTimeZone As cls_TimeZone,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_TimeZoneDSTDate(typTimeZone.ID, typConnection)
            SaveTimeZoneDSTDates = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' If the delete fails, nothing is inserted and False is returned.
            If SaveTimeZoneDSTDates = False Then Exit Function

            'INSERT TimeZoneDSTDate
            For l As Integer = 0 To typTimeZone.DSTDates.Count - 1 Step 1
                ' Copies the parent ID onto each child before building its SQL. For a time zone
                ' with ID 7 and two dates, the steps are DELETE WHERE [TimeZoneID] = 7, then two
                ' INSERTs whose TimeZoneID value is 7.
                typTimeZone.DSTDates.Item(l).TimeZoneID = typTimeZone.ID
                sSQL = GetSQL_Insert_TimeZoneDSTDate(typTimeZone.DSTDates.Item(l), typConnection)
                SaveTimeZoneDSTDates = typConnection.dbcConnector.ExecTransaction(sSQL)
                If SaveTimeZoneDSTDates = False Then Exit For
            Next l

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_TimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate,
                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTimeZoneDSTDate
                ' The ID column is not listed, so its value is left for the database to supply.
                sSQL = " INSERT INTO [TimeZoneDSTDate] "
                sSQL &= " ( "
                sSQL &= "  [TimeZoneID] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .TimeZoneID
                ' Date2SQL formats each date for the connector's SQL dialect. This includes dates
                ' left at their default by Populate_TimeZoneDSTDate.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the returned text calls the LogCriticalError procedure with this
            ' method's name. A caller that executes the result therefore runs that procedure
            ' instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_TimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate,
                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTimeZoneDSTDate
                sSQL = " UPDATE [TimeZoneDSTDate] "
                sSQL &= " SET "
                sSQL &= "  [TimeZoneID] = " & .TimeZoneID
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Matches on ID, so an object whose ID was never loaded updates only rows whose ID
                ' equals the type's default value.
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_TimeZoneDSTDate(ByVal lTimeZoneID As Long,
                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TimeZoneDSTDate] "
            sSQL &= " WHERE "
            ' Removes all DST rows for the given time zone ID, not a single row.
            ' SaveTimeZoneDSTDates relies on this before re-inserting.
            sSQL &= " [TimeZoneID] = " & lTimeZoneID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_TimeZoneDSTDate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TimeZoneID] "
            sSQL &= ", [StartDate] "
            sSQL &= ", [EndDate] "
            sSQL &= " FROM [TimeZoneDSTDate] "
            ' sCondition is appended exactly as given, for example " WHERE [ID] = 5". The FROM
            ' clause ends in a space, so a condition without a leading space still forms valid
            ' SQL.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an ID filter and passes it to the overload that takes a search clause. A missing ID
    ''' returns a default object.
    ''' </summary>
    Public Shared Function GetTimeZoneDSTDate(ByVal lTimeZoneDSTDateID As Long,
                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TimeZoneDSTDate
        Dim typtimeZoneDSTDate As New cls_TimeZoneDSTDate

        Try
            typtimeZoneDSTDate = GetTimeZoneDSTDate(" WHERE [ID] = " & lTimeZoneDSTDateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typtimeZoneDSTDate
    End Function

    Public Shared Function GetTimeZoneDSTDate(ByVal sSearchClause As String,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TimeZoneDSTDate
        Dim typtimeZoneDSTDate As New cls_TimeZoneDSTDate
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TimeZoneDSTDate(typConnection, sSearchClause)

            Dim dvView = typConnection.dbcConnector.GetDataView(sSQL)
            ' Only the first row (lRow defaults to 0) is mapped. A clause that matches several
            ' rows returns just one, and a clause with no match returns the default object.
            typtimeZoneDSTDate = Populate_TimeZoneDSTDate(dvView, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typtimeZoneDSTDate
    End Function

End Class
