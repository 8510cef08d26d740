' Reads, builds and saves rows of the TMS_TripPlanActLine table as cls_TMS_TripPlanActLine
' objects. GetTMS_TripPlanActLine builds a SELECT with GetSQL_TMS_TripPlanActLine and maps its
' first row through Populate_TMS_TripPlanActLine. SaveTripPlanActLines picks the UPDATE or INSERT
' builder for each object and runs the statements one at a time. Times are written in UTC,
' converted with clsTimeZone unless the caller says they already are, and the SELECT converts them
' back to the trip plan's time zone. Each SQL builder returns an EXEC LogCriticalError statement
' instead of throwing, and the save loop looks for that prefix.
Option Strict On
Option Explicit On
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsTripPlanActLine
    ' TMS_TripPlanActLine

    Public Shared Function Populate_TMS_TripPlanActLine(dtvView As DataView, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_TripPlanActLine
        ' Returned even on failure, so callers always get an object; fields left unset keep their
        ' defaults, for example ID 0.
        Dim typTripPlanActLine As New cls_TMS_TripPlanActLine
        Try
            ' A missing view or table is reported using the connector's last error, and the empty
            ' object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                With dtvView.Item(CInt(lRow))
                    typTripPlanActLine.ID = CLng(.Item("ID"))
                    typTripPlanActLine.TripPlanID = CLng(.Item("TripPlanID"))
                    ' Only the four date columns are tested for DBNull; a null in any other CLng,
                    ' CDbl or CInt column throws, the Catch reports it, and the fields after that
                    ' column keep their defaults.
                    If Not IsDBNull(.Item("LineTime")) Then typTripPlanActLine.LineTime = CDate(.Item("LineTime"))
                    ' ToString turns a DBNull into an empty string, so Location and Notes need no
                    ' null check.
                    typTripPlanActLine.Location = .Item("Location").ToString
                    typTripPlanActLine.BreakTypeID = CLng(.Item("BreakTypeID"))
                    typTripPlanActLine.BreakLength = CDbl(.Item("BreakLength"))
                    typTripPlanActLine.CompliesFlag = CInt(.Item("CompliesFlag"))
                    typTripPlanActLine.CompCompliesFlag = CInt(.Item("CompCompliesFlag"))
                    typTripPlanActLine.Odometer = CInt(.Item("Odometer"))
                    typTripPlanActLine.ReasonID = CLng(.Item("ReasonID"))
                    typTripPlanActLine.Notes = .Item("Notes").ToString
                    typTripPlanActLine.RuleID = CLng(.Item("RuleID"))
                    If Not IsDBNull(.Item("BreachTime")) Then typTripPlanActLine.BreachTime = CDate(.Item("BreachTime"))
                    ' DispLineDate and DispLineTime exist only as aliases in the SELECT built
                    ' below; they are never written back.
                    If Not IsDBNull(.Item("DispLineDate")) Then typTripPlanActLine._DispLineDate = CDate(.Item("DispLineDate"))
                    If Not IsDBNull(.Item("DispLineTime")) Then typTripPlanActLine._DispLineTime = CDate(.Item("DispLineTime"))
                    typTripPlanActLine.PreTripAnswerID = CLng(.Item("PreTripAnswerID"))
                End With
            End If
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return typTripPlanActLine
    End Function

    ''' <summary>
    ''' Runs each line's statement through its own ExecTransaction call and stops at the first
    ''' failure. Lines saved before that point stay saved. For example, with three lines where the
    ''' second fails, the first is stored, the third is never tried, and the result is False. An
    ''' empty list leaves bSuccess at its default, so it returns False.
    ''' </summary>
    Public Shared Function SaveTripPlanActLines(lstTripPlanActLines As List(Of cls_TMS_TripPlanActLine), lTimeZoneID As Long, typConnection As IConnectionVars, Optional bDoNotConvertToUTC As Boolean = False) As Boolean
        Try
            Dim strSQL As String = ""
            Dim bSuccess As Boolean
            For i As Integer = 0 To lstTripPlanActLines.Count - 1
                ' An ID above zero means an existing row to UPDATE; zero or less means a new row
                ' to INSERT, which is also the case for an object that GetTMS_TripPlanActLine did
                ' not find.
                If lstTripPlanActLines(i).ID > 0 Then
                    strSQL = GetSQL_Update_TMS_TripPlanActLine(lstTripPlanActLines(i), lTimeZoneID, bDoNotConvertToUTC, typConnection)
                Else
                    strSQL = GetSQL_Insert_TMS_TripPlanActLine(lstTripPlanActLines(i), lTimeZoneID, bDoNotConvertToUTC, typConnection)
                End If
                ' If a builder failed, strSQL holds the LogCriticalError call, so that call
                ' runs in place of the save and the line counts as failed.
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                If strSQL.StartsWith("EXEC LogCriticalError ") Then bSuccess = False
                If Not bSuccess Then Exit For
            Next
            Return bSuccess
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT text only; the caller runs it. ID is not among the columns, and only the
    ''' SQL string is returned, so the new row's ID is not set on the object here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TripPlanActLine(typTMS_TripPlanActLine As cls_TMS_TripPlanActLine,
                                                             lTimeZoneID As Long, bDoNotConvertToUTC As Boolean,
                                                             typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_TripPlanActLine
                strSQL = " INSERT INTO [TMS_TripPlanActLine] "
                ' The column list and the VALUES list must keep the same order; BreakLength comes
                ' before BreakTypeID in both.
                strSQL &= " ( "
                strSQL &= "  [TripPlanID] "
                strSQL &= ", [LineTime] "
                strSQL &= ", [Location] "
                strSQL &= ", [BreakLength] "
                strSQL &= ", [BreakTypeID] "
                strSQL &= ", [CompliesFlag] "
                strSQL &= ", [CompCompliesFlag] "
                strSQL &= ", [Odometer] "
                strSQL &= ", [ReasonID] "
                strSQL &= ", [Notes] "
                strSQL &= ", [RuleID] "
                strSQL &= ", [BreachTime] "
                strSQL &= ", [PreTripAnswerID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & CStr(.TripPlanID)
                ' When bDoNotConvertToUTC is False, LineTime and BreachTime are treated as times
                ' in lTimeZoneID and stored as UTC. The SELECT converts them back, so a round trip
                ' gives the same local time.
                If bDoNotConvertToUTC Then
                    strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LineTime)
                Else
                    strSQL &= ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                End If
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Location)
                ' The invariant culture always writes a point as the decimal mark, so 1.5 becomes
                ' "1.5" and not "1,5", which the SQL would read as two values.
                strSQL &= ", " & .BreakLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & CStr(.BreakTypeID)
                strSQL &= ", " & CStr(.CompliesFlag)
                strSQL &= ", " & CStr(.CompCompliesFlag)
                strSQL &= ", " & CStr(.Odometer)
                strSQL &= ", " & CStr(.ReasonID)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & CStr(.RuleID)
                If bDoNotConvertToUTC Then
                    strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BreachTime)
                Else
                    strSQL &= ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                End If
                strSQL &= ", " & CStr(.PreTripAnswerID)
                strSQL &= " ) "
            End With
        Catch M_Exception As Exception
            ' GetCurrentMethod here names this builder, so the logged statement shows which
            ' builder failed; SaveTripPlanActLines matches its "EXEC LogCriticalError " prefix.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID matches, using the same time conversion
    ''' rules as the insert. An ID with no matching row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TripPlanActLine(typTMS_TripPlanActLine As cls_TMS_TripPlanActLine,
                                                             lTimeZoneID As Long, bDoNotConvertToUTC As Boolean,
                                                             typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_TripPlanActLine
                strSQL = " UPDATE [TMS_TripPlanActLine] "
                strSQL &= " SET "
                strSQL &= "  [TripPlanID] = " & CStr(.TripPlanID)
                If bDoNotConvertToUTC Then
                    strSQL &= ", [LineTime] = " & typConnection.dbcConnector.Date2SQL(.LineTime)
                Else
                    strSQL &= ", [LineTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                End If
                strSQL &= ", [Location] = " & typConnection.dbcConnector.Str2SQL(.Location)
                strSQL &= ", [BreakLength] = " & .BreakLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [BreakTypeID] = " & CStr(.BreakTypeID)
                strSQL &= ", [CompliesFlag] = " & CStr(.CompliesFlag)
                strSQL &= ", [CompCompliesFlag] = " & CStr(.CompCompliesFlag)
                strSQL &= ", [Odometer] = " & CStr(.Odometer)
                strSQL &= ", [ReasonID] = " & CStr(.ReasonID)
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [RuleID] = " & CStr(.RuleID)
                If bDoNotConvertToUTC Then
                    strSQL &= ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(.BreachTime)
                Else
                    strSQL &= ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                End If
                strSQL &= ", [PreTripAnswerID] = " & CStr(.PreTripAnswerID)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= CStr(.ID)
            End With
        Catch M_Exception As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Matches on TripPlanID, so the statement removes every line of one trip plan. It only builds
    ''' the text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanActLines(ByVal lTripPlanID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TMS_TripPlanActLine] "
            strSQL &= " WHERE "
            strSQL &= " [TripPlanID] = " & CStr(lTripPlanID)
        Catch M_Exception As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Removes only the single row with the object's ID; the other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanActLine(typTripPlanActLine As cls_TMS_TripPlanActLine, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TMS_TripPlanActLine] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & CStr(typTripPlanActLine.ID)
        Catch M_Exception As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the joins, so it must start with a space and bring its
    ''' own WHERE or ORDER BY keywords. An iTopRows of zero or less, the default -1, adds no TOP and
    ''' returns every match.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TripPlanActLine(ByVal sCondition As String, typConnection As IConnectionVars, Optional iTopRows As Integer = -1, Optional bDoNotConvertTimes As Boolean = False) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " SELECT  "
            If iTopRows > 0 Then strSQL &= " TOP " & CStr(iTopRows)
            strSQL &= "  [TMS_TripPlanActLine].[ID] "
            strSQL &= ", [TMS_TripPlanActLine].[TripPlanID] "
            ' With conversion on, stored UTC times are shifted by the plan's time zone. With
            ' bDoNotConvertTimes set, the raw stored values come back. The column aliases must
            ' match the names Populate_TMS_TripPlanActLine reads.
            If Not bDoNotConvertTimes Then
                strSQL &= ", dbo.ConvertFromUTCDate([LineTime], TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS [LineTime] "
            Else
                strSQL &= ", [LineTime] "
            End If
            strSQL &= ", [TMS_TripPlanActLine].[Location] "
            strSQL &= ", [TMS_TripPlanActLine].[BreakLength] "
            strSQL &= ", [TMS_TripPlanActLine].[BreakTypeID] "
            strSQL &= ", [TMS_TripPlanActLine].[CompliesFlag] "
            strSQL &= ", [TMS_TripPlanActLine].[CompCompliesFlag] "
            strSQL &= ", [TMS_TripPlanActLine].[Odometer] "
            strSQL &= ", [TMS_TripPlanActLine].[ReasonID] "
            strSQL &= ", [TMS_TripPlanActLine].[Notes] "
            strSQL &= ", [TMS_TripPlanActLine].[RuleID] "
            strSQL &= ", [TMS_TripPlanActLine].[PreTripAnswerID] "
            If Not bDoNotConvertTimes Then
                strSQL &= ", dbo.ConvertFromUTCDate([BreachTime], TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS BreachTime "
            Else
                strSQL &= ", [BreachTime] "
            End If
            If Not bDoNotConvertTimes Then
                ' Both display columns get the same converted LineTime; the caller's object keeps
                ' them in separate fields.
                strSQL &= ", dbo.ConvertFromUTCDate(LineTime, TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS DispLineDate "
                strSQL &= ", dbo.ConvertFromUTCDate(LineTime, TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS DispLineTime "
            Else
                strSQL &= ", [LineTime] AS DispLineDate "
                strSQL &= ", [LineTime] AS DispLineTime "
            End If
            strSQL &= " FROM [TMS_TripPlanActLine] "
            ' LEFT JOINs keep lines whose trip plan or time zone row is missing; the conversion
            ' then gets nulls for the time zone arguments.
            strSQL &= " LEFT JOIN TMS_TripPlan ON TMS_TripPlan.ID = TMS_TripPlanActLine.TripPlanID "
            strSQL &= " LEFT JOIN TimeZone ON TimeZone.ID = TMS_TripPlan.TimeZoneID "
            strSQL &= sCondition
        Catch M_Exception As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Asks for TOP 1 and maps row 0, so when several rows match, the one returned depends on the
    ''' order in sSearchClause. When none match, the result is a new default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_TripPlanActLine(ByVal sSearchClause As String, typConnection As IConnectionVars, Optional bDoNotConvertTimes As Boolean = False) As cls_TMS_TripPlanActLine
        Dim typTripPlanActLine As New cls_TMS_TripPlanActLine
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_TripPlanActLine(sSearchClause, typConnection, 1, bDoNotConvertTimes)
            typTripPlanActLine = Populate_TMS_TripPlanActLine(typConnection.dbcConnector.GetDataView(strSQL), typConnection)
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical)
        End Try
        Return typTripPlanActLine
    End Function

End Class
