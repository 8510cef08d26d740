' Maps rows of the TMS_DelivCycleSetup table to cls_TMS_DelivCycleSetup objects and builds a
' preview of delivery dates from one setup. The GetSQL_ functions only build T-SQL text. The Get,
' Insert and Update functions pass that text to the connector held in the IConnectionVars argument
' and report failures through its chlHandler. A read goes from GetTMS_DelivCycleSetup through the
' SELECT builder and the connector's dataset into Populate_TMS_DelivCycleSetup, which reads the
' same column names the SELECT lists. GetExampleSchedule needs a filled setup and calls
' GetStartingSequenceNo before its loop, so the preview numbering starts where today falls in the
' current cycle; every member is Shared and nothing is kept between calls.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsDelivCycleSetup

    ''' <summary>
    ''' Reads row lRow (default 0, the first row) of the first table into a new object and returns
    ''' that object in every case. It comes back filled when the dataset has rows, and left as newly
    ''' created when DatasetIsEmpty reports True. It can come back partly filled when a conversion
    ''' throws, because the fields are assigned one by one before the Catch runs.
    ''' </summary>
    Public Shared Function Populate_TMS_DelivCycleSetup(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
            Optional ByVal lRow As Long = 0) As cls_TMS_DelivCycleSetup
    
        '---------------------------------------------------------------------------------------
        ' Description: Populate cls_TMS_DelivCycleSetup object with data from dataset
        '
        '---------------------------------------------------------------------------------------
    
        Dim typTMS_DelivCycleSetup As New cls_TMS_DelivCycleSetup
        Dim drdRow As DataRow
        Dim trtnDatasetCheck As TrueFalseErrorType

        Try
            ' DatasetIsEmpty answers with three states. False means rows are present. Error means
            ' the check itself failed and the connector holds the exception. True (empty) matches
            ' no Case, so the unfilled object is returned without any report.
            trtnDatasetCheck = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case trtnDatasetCheck
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' An lRow beyond the last row throws here and is reported by the Catch below,
                    ' leaving the object unfilled.
                    drdRow = dtsDataset.Tables(0).Rows(lRow)

                    typTMS_DelivCycleSetup.ID = CType(drdRow("ID"), Long)
                    ' StartDate and LastUpdated are the only columns checked for DBNull. When
                    ' null, the property keeps the Date default of year 1, which
                    ' GetExampleSchedule treats as no start date. A null in any other column makes
                    ' CType throw.
                    If Not IsDBNull(drdRow("StartDate")) Then
                        typTMS_DelivCycleSetup.StartDate = CType(drdRow("StartDate"), Date)
                    End If
                    typTMS_DelivCycleSetup.NumCycleWeeks = CType(drdRow("NumCycleWeeks"), Integer)
                    ' The weekday flags are read as integers and are later compared with
                    ' YesNoType.Yes by GetExampleSchedule and GetStartingSequenceNo.
                    typTMS_DelivCycleSetup.Monday_Valid = CType(drdRow("Monday_Valid"), Integer)
                    typTMS_DelivCycleSetup.Tuesday_Valid = CType(drdRow("Tuesday_Valid"), Integer)
                    typTMS_DelivCycleSetup.Wednesday_Valid = CType(drdRow("Wednesday_Valid"), Integer)
                    typTMS_DelivCycleSetup.Thursday_Valid = CType(drdRow("Thursday_Valid"), Integer)
                    typTMS_DelivCycleSetup.Friday_valid = CType(drdRow("Friday_valid"), Integer)
                    typTMS_DelivCycleSetup.Saturday_valid = CType(drdRow("Saturday_valid"), Integer)
                    typTMS_DelivCycleSetup.Sunday_valid = CType(drdRow("Sunday_valid"), Integer)
                    If Not IsDBNull(drdRow("LastUpdated")) Then
                        typTMS_DelivCycleSetup.LastUpdated = CType(drdRow("LastUpdated"), Date)
                    End If
                    typTMS_DelivCycleSetup.LastUserID = CType(drdRow("LastUserID"), Long)
                    drdRow = Nothing

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (typTMS_DelivCycleSetup)

    End Function
    ''' <summary>
    ''' Writes every data column of the row whose ID equals the object's ID, and returns True only
    ''' when ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateTMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        '---------------------------------------------------------------------------------------
        ' Description: Updates the cls_TMS_DelivCycleSetup record
        '
        '---------------------------------------------------------------------------------------

        Dim blnUpdateOK As Boolean = False
        Dim strSQLQuery As String = ""

        Try
            strSQLQuery = GetSQL_Update_TMS_DelivCycleSetup(typTMS_DelivCycleSetup, typConnection)
            blnUpdateOK = typConnection.dbcConnector.ExecSQL(strSQLQuery)

            ' A False from ExecSQL is not an exception here, so the connector's stored exception
            ' is passed to the handler instead.
            If Not blnUpdateOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (blnUpdateOK)

    End Function

    ''' <summary>
    ''' Adds a new row built from the object. On success it writes the database-assigned key back
    ''' into the passed object's ID, so the same object can then be given to the update or delete
    ''' builders.
    ''' </summary>
    Public Shared Function InsertTMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        '---------------------------------------------------------------------------------------
        ' Description: Inserts the cls_TMS_DelivCycleSetup record
        '
        '---------------------------------------------------------------------------------------

        Dim blnInsertOK As Boolean = False
        Dim strSQLQuery As String = ""

        Try
            strSQLQuery = GetSQL_Insert_TMS_DelivCycleSetup(typTMS_DelivCycleSetup, typConnection)
            blnInsertOK = typConnection.dbcConnector.ExecSQL(strSQLQuery)

            If blnInsertOK Then
                ' The key is read only after a successful insert and before any other statement
                ' goes through the connector.
                typTMS_DelivCycleSetup.ID = typConnection.dbcConnector.Identity()
            End If

            If Not blnInsertOK Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (blnInsertOK)

    End Function
    ''' <summary>
    ''' ID is left out of the column list so the database supplies it. The object's LastUpdated and
    ''' LastUserID are ignored and replaced by the server's getdate() and the handler's UserID.
    ''' Numbers are appended as their text, e.g. NumCycleWeeks 2 adds ", 2", and StartDate is
    ''' formatted by Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        '---------------------------------------------------------------------------------------
        ' Description: Builds the insert SQL query
        '
        '---------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            With typTMS_DelivCycleSetup
                sSQL = " INSERT INTO [TMS_DelivCycleSetup] "
                sSQL &= " ( "
                sSQL &= "  [StartDate] "
                sSQL &= ", [NumCycleWeeks] "
                sSQL &= ", [Monday_Valid] "
                sSQL &= ", [Tuesday_Valid] "
                sSQL &= ", [Wednesday_Valid] "
                sSQL &= ", [Thursday_Valid] "
                sSQL &= ", [Friday_valid] "
                sSQL &= ", [Saturday_valid] "
                sSQL &= ", [Sunday_valid] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & .NumCycleWeeks
                sSQL &= ", " & .Monday_Valid
                sSQL &= ", " & .Tuesday_Valid
                sSQL &= ", " & .Wednesday_Valid
                sSQL &= ", " & .Thursday_Valid
                sSQL &= ", " & .Friday_valid
                sSQL &= ", " & .Saturday_valid
                sSQL &= ", " & .Sunday_valid
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= " ) "

            End With

        Catch exError As Exception
            ' On failure the text returned is a LogCriticalError call naming this function, so a
            ' caller that executes the result runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function
    ''' <summary>
    ''' Sets every data column from the object but finds the row by .ID, so the object must carry an
    ''' ID from Populate_TMS_DelivCycleSetup or InsertTMS_DelivCycleSetup. As in the insert,
    ''' LastUpdated and LastUserID come from getdate() and the handler rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        '---------------------------------------------------------------------------------------
        ' Description: Builds the update SQL query
        '
        '---------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            With typTMS_DelivCycleSetup
                sSQL = " UPDATE [TMS_DelivCycleSetup] "
                sSQL &= " SET "
                sSQL &= "  [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [NumCycleWeeks] = " & .NumCycleWeeks
                sSQL &= ", [Monday_Valid] = " & .Monday_Valid
                sSQL &= ", [Tuesday_Valid] = " & .Tuesday_Valid
                sSQL &= ", [Wednesday_Valid] = " & .Wednesday_Valid
                sSQL &= ", [Thursday_Valid] = " & .Thursday_Valid
                sSQL &= ", [Friday_valid] = " & .Friday_valid
                sSQL &= ", [Saturday_valid] = " & .Saturday_valid
                sSQL &= ", [Sunday_valid] = " & .Sunday_valid
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch exError As Exception
            ' Same LogCriticalError fallback as the insert builder, so a failed build never hands
            ' an UPDATE to the caller.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function
    ''' <summary>
    ''' Only builds the statement; nothing in this class executes it. Only ID is used, so a setup
    ''' with ID 42 gives " DELETE [TMS_DelivCycleSetup]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        '---------------------------------------------------------------------------------------
        ' Description: Builds the delete SQL query
        '
        '---------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_DelivCycleSetup] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_DelivCycleSetup.ID

        Catch exError As Exception
            ' Same LogCriticalError fallback as the other builders.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function
    ''' <summary>
    ''' sCondition is appended as given straight after the table name. It must therefore start with
    ''' a space and carry its own WHERE or ORDER BY, e.g. " WHERE [ID] = 5", and an empty string
    ''' selects every row. The columns listed are the ones Populate_TMS_DelivCycleSetup reads by
    ''' name.
    ''' </summary>
    Public Shared Function GetSQL_TMS_DelivCycleSetup(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        '---------------------------------------------------------------------------------------
        ' Description: Set the SQL Query For TMS_DelivCycleSetup
        '
        '---------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StartDate] "
            sSQL &= ", [NumCycleWeeks] "
            sSQL &= ", [Monday_Valid] "
            sSQL &= ", [Tuesday_Valid] "
            sSQL &= ", [Wednesday_Valid] "
            sSQL &= ", [Thursday_Valid] "
            sSQL &= ", [Friday_valid] "
            sSQL &= ", [Saturday_valid] "
            sSQL &= ", [Sunday_valid] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= " FROM [TMS_DelivCycleSetup] "
            sSQL &= sCondition

        Catch exError As Exception
            ' On failure the caller receives the LogCriticalError call instead of a SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Runs the SELECT and fills the object from the first returned row only, because Populate is
    ''' called with its default lRow of 0. When nothing matches, the caller gets an unfilled object
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetTMS_DelivCycleSetup(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_DelivCycleSetup

        '---------------------------------------------------------------------------------------
        ' Description: Returns the TMS_DelivCycleSetup of specific condition
        '
        '---------------------------------------------------------------------------------------

        Dim typTMS_DelivCycleSetup As New cls_TMS_DelivCycleSetup
        Dim strSQLQuery As String = ""

        Try
            strSQLQuery = GetSQL_TMS_DelivCycleSetup(sCondition, typConnection)
            typTMS_DelivCycleSetup = Populate_TMS_DelivCycleSetup(typConnection.dbcConnector.GetDataSet(strSQLQuery), typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (typTMS_DelivCycleSetup)

    End Function

    ''' <summary>
    ''' Returns a view covering one full cycle of dates starting today, with one row per allowed
    ''' weekday. Each row holds the date's delivery sequence number and its day offset within its
    ''' cycle. On an early exit or an error, the view is still returned over the four-column table,
    ''' which may then be empty.
    ''' </summary>
    Public Shared Function GetExampleSchedule(ByVal typDelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        ' For each date in the example schedule, this can be in the past or future, gather some data.
        ' We use this as a preview of dates.  To add additional columns you should ONLY add them at
        ' the end until we complete a thorough search of where this is called in case there is an assumption
        ' that the column numbers are always in sequence.

        Dim iNumDaysInCycle As Integer
        Dim iRemainder As Integer
        ' Count of allowed days in one cycle, filled ByRef by GetStartingSequenceNo. It bounds the
        ' sequence numbers before they wrap to 1.
        Dim iMaxSequenceNo As Integer
        Dim iDeliveryInSequence As Integer
        Dim iDaysSinceCalendarStart As Integer

        Dim dvwExampleSchedule As DataView = Nothing   ' The table containing the calculated data.

        Try

            ' First define the table containing the calculated data
            Dim dtbExampleSchedule As DataTable = New DataTable("Table")
            dtbExampleSchedule.Columns.Add("DayName", GetType(String))
            dtbExampleSchedule.Columns.Add("SequenceNo", GetType(String))
            dtbExampleSchedule.Columns.Add("ExampleDate", GetType(Date))
            dtbExampleSchedule.Columns.Add("OffsetDays", GetType(Integer))        ' New - Column number 3


            dvwExampleSchedule = New DataView(dtbExampleSchedule)

            ' If the start date is after today, we can't calculate the example.
            If typDelivCycleSetup.StartDate.Date > Today Then
                ' A start date later than today would give a negative day count, so the preview is
                ' left empty.
                Exit Try
            End If
            ' Year 1 is the Date default that Populate leaves when StartDate is DBNull, meaning no
            ' start date was stored.
            If typDelivCycleSetup.StartDate.Year = 1 Then
                Exit Try
            End If

            ' check that there are cycle weeks defined
            If typDelivCycleSetup.NumCycleWeeks = 0 Then
                ' Zero weeks would make the Integer Mod below divide by zero.
                Exit Try
            End If

            ' E.g. 2 cycle weeks give 14 days.
            iNumDaysInCycle = (typDelivCycleSetup.NumCycleWeeks * 7)

            ' If we get here then we have a start date in the past, and a number of days in the cycle (at least 7)
            ' So, we now calculate which matching days exist in the cycle
            ' e.g. if days in total = 7, remainder = 5, days since start = 12  ... then there are 2 matching days in the cycle
            iDaysSinceCalendarStart = Today.Subtract(typDelivCycleSetup.StartDate.Date).Days
            ' iRemainder is today's zero-based position in the cycle it falls in. With a 14-day
            ' cycle and a start 30 days ago, 30 Mod 14 = 2, so the current cycle began two days
            ' before today.
            iRemainder = iDaysSinceCalendarStart Mod iNumDaysInCycle

            ' Now that we know the remainder, we will find the last delivery sequence no., and return
            ' the last sequence no. (iMaxSequenceNo)

            Dim iOffsetDays_In_Cycle As Integer
            Dim dtExampleDate As Date
            Dim drNew As DataRow
            Dim blnValidDay As Boolean

            ' Today's position in the cycle, which is carried to each later date and wraps to 0
            ' below to fill the OffsetDays column.
            iOffsetDays_In_Cycle = iRemainder

            dtExampleDate = Today


            ' We need to ensure we obtain the entire valid days for the full cycle.
            iDeliveryInSequence = GetStartingSequenceNo(typDelivCycleSetup, iNumDaysInCycle, iRemainder, iMaxSequenceNo, typConnection)
            ' One is taken off because the loop adds one before writing each allowed day. The
            ' first allowed date from today then gets exactly the number returned.
            iDeliveryInSequence = iDeliveryInSequence - 1

            ' Walks iNumDaysInCycle dates forward from today, covering the rest of the current
            ' cycle and the start of the next. For example, take one cycle week with Monday,
            ' Wednesday and Friday allowed, and today a Wednesday with remainder 2. The start
            ' number is then 2 and the max is 3, giving rows Wednesday 02 offset 2, Friday 03
            ' offset 4, and next Monday 01 offset 0.
            For iVar As Integer = 0 To iNumDaysInCycle - 1

                ' Reset for each date. A weekday flag holding anything other than YesNoType.Yes
                ' leaves that date out of the preview.
                blnValidDay = False


                ' First check if the particular day is allowed within the cycle
                ' i.e. the user may have disallowed the thursdays of a delivery cycle
                Select Case dtExampleDate.DayOfWeek
                    Case DayOfWeek.Monday
                        If typDelivCycleSetup.Monday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Tuesday
                        If typDelivCycleSetup.Tuesday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Wednesday
                        If typDelivCycleSetup.Wednesday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Thursday
                        If typDelivCycleSetup.Thursday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Friday
                        If typDelivCycleSetup.Friday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Saturday
                        If typDelivCycleSetup.Saturday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Sunday
                        If typDelivCycleSetup.Sunday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                End Select


                If blnValidDay = True Then
                    iDeliveryInSequence = iDeliveryInSequence + 1
                    ' Numbering restarts at 1 after iMaxSequenceNo, which is where the next
                    ' cycle's first allowed day falls, since every cycle has the same allowed
                    ' weekdays.
                    If iDeliveryInSequence > iMaxSequenceNo Then
                        iDeliveryInSequence = 1
                    End If

                    drNew = dtbExampleSchedule.NewRow

                    drNew("ExampleDate") = dtExampleDate
                    ' Zero-padded to two digits in a text column, e.g. 3 becomes "03".
                    drNew("SequenceNo") = iDeliveryInSequence.ToString("00")
                    ' The DayName text comes from the processor's FormatDate using the
                    ' DATE_DayOnly format key.
                    drNew("DayName") = typConnection.mlpProcessor.FormatDate(dtExampleDate, "DATE_DayOnly")
                    ' Offset of this date within its own cycle, where 0 is the cycle's first day.
                    drNew("OffsetDays") = iOffsetDays_In_Cycle

                    dtbExampleSchedule.Rows.Add(drNew)

                End If

                dtExampleDate = dtExampleDate.AddDays(1)
                iOffsetDays_In_Cycle = iOffsetDays_In_Cycle + 1
                ' Wraps at the cycle length, e.g. with 7 days an offset of 6 is followed by 0.
                If iOffsetDays_In_Cycle >= iNumDaysInCycle Then
                    iOffsetDays_In_Cycle = 0
                End If
            Next


        Catch exError As Exception
            ' Errors are reported, and the view is still returned with whatever rows were added
            ' before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return dvwExampleSchedule

    End Function

    ''' <summary>
    ''' Walks the cycle that contains today, from its first day (today minus iRemainder) for
    ''' iNumDaysInCycle days, numbering each allowed weekday 1, 2, 3 and so on. It returns the
    ''' number given to today, or when today is not an allowed day, one more than the allowed days
    ''' before today in the cycle. It also sets iMaxSeqNo to the
    ''' count of allowed days in the whole cycle, which is 0 when no weekday is allowed.
    ''' </summary>
    Private Shared Function GetStartingSequenceNo(ByVal typDelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal iNumDaysInCycle As Integer, ByVal iRemainder As Integer, ByRef iMaxSeqNo As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer

        'This function calculates the sequence no. so that the sequence nos. match the delivery cycle dates - ie:

        '      e.g    DATES | S | M | T | W | T | F | S | S | M | T | W | T | F | S | S | M | T | W | T | F | S | S
        'SEQUENCE_NUMBERS |   |   |   |   | 1 | 2 | 3 | 4 | 5 |   | 1 | 2 | 3 | 4 | 5 
        '                |   |   |   |   |<-------------------->|<->---------------------------------------->|
        '                                                          iNumDays            iRemainder              iNumDays
        'Tuesday here should have a sequence No. of 3, and the final number of 4 should be returned as the first parameter (iMax).

        Dim iSeqCount As Integer = 1
        ' Running count of allowed days met so far in the walk; by the end it is the cycle's
        ' total.
        Dim iTempSeqNo As Integer
        Dim dtToday As Date
        Dim blnValidDay As Boolean

        Try

            iTempSeqNo = 0
            ' The walk starts on the first day of the current cycle, e.g. remainder 2 with today a
            ' Wednesday starts it on Monday. dtToday then moves one day per pass, so it equals
            ' Today only on pass iRemainder.
            dtToday = Today.AddDays(iRemainder * -1)

            ' The walk covers the whole cycle, not only the days up to today, so that the full
            ' count can be returned through iMaxSeqNo.
            For iDateCounter As Integer = 0 To iNumDaysInCycle - 1

                blnValidDay = False

                Select Case dtToday.DayOfWeek
                    Case DayOfWeek.Monday
                        If typDelivCycleSetup.Monday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Tuesday
                        If typDelivCycleSetup.Tuesday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Wednesday
                        If typDelivCycleSetup.Wednesday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Thursday
                        If typDelivCycleSetup.Thursday_Valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Friday
                        If typDelivCycleSetup.Friday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Saturday
                        If typDelivCycleSetup.Saturday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                    Case DayOfWeek.Sunday
                        If typDelivCycleSetup.Sunday_valid = YesNoType.Yes Then
                            blnValidDay = True
                        End If
                End Select

                If blnValidDay = True Then
                    iTempSeqNo = iTempSeqNo + 1
                    ' When today is allowed, the number it receives is the starting one.
                    If dtToday = Today Then
                        iSeqCount = iTempSeqNo
                    End If
                End If
                ' When today is not allowed, the next allowed day gets the following number. E.g.
                ' with Monday and Wednesday allowed and today a Tuesday, one day has been counted,
                ' so 2 is returned and Wednesday gets it.
                If blnValidDay = False AndAlso dtToday = Today Then
                    iSeqCount = iTempSeqNo + 1
                End If

                dtToday = dtToday.AddDays(1)

            Next iDateCounter

            ' Set only when the loop completes; after an error the caller's variable keeps its
            ' earlier value.
            iMaxSeqNo = iTempSeqNo

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        ' This keeps its initial 1 only if an error stops the walk before it reaches today.
        Return iSeqCount

    End Function

End Class
