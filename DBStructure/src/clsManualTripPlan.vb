' Reads, saves and changes the status of manual trip plan records and their plan lines by building
' SQL text and running it through the connection's dbcConnector. Reads go from
' GetSQL_TMS_ManualTripPlan to GetDataSet to Populate_TMS_ManualTripPlanList, which maps each row
' and loads that plan's lines through clsManualTripPlanLine. Saves go through
' SaveTMS_ManualTripPlan, which looks the ID up and then inserts or updates. Both paths put the
' header statement and the line statements into one batch and run it in a single transaction, with
' @TripPlanID declared ahead of the line statements. Further shared methods guard status changes,
' check driver overlaps, renumber manifest lines and copy planned times onto consignments.
' Failures go to chlHandler.Err_Handler rather than being thrown, and the caller gets False, an
' empty list or a default object.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

''' <summary>
''' Every member except GetDetails is Shared; GetDetails is the iGetDetails lookup and works through
''' the handler it is given rather than an IConnectionVars.
''' </summary>
Public Class clsManualTripPlan
Implements iGetDetails

    ''' <summary>
    ''' Maps the first table of the dataset into plan objects, one per row, and runs one more query
    ''' per row to load that plan's lines. An empty dataset yields an empty list. An error from the
    ''' connector is reported and also yields an empty list. An exception partway through is
    ''' reported, and the rows mapped before it stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_TMS_ManualTripPlanList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManualTripPlan)
        Dim lstResult As New List(Of cls_TMS_ManualTripPlan)

        Try
            ' DatasetIsEmpty gives a three-way result; the True (empty) case has no branch here,
            ' so lstResult is returned with nothing in it.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only Tables(0) is read; any further tables in the dataset are ignored.
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTripPlanManual As New cls_TMS_ManualTripPlan
                        ' Only the four date columns are checked for DBNull, and only TripPlanNo
                        ' and Notes go through ToString; every other column is assigned exactly as
                        ' it comes from the row.
                        typTripPlanManual.ID = dtrRow.Item("ID")
                        typTripPlanManual.TripPlanNo = dtrRow.Item("TripPlanNo").ToString
                        typTripPlanManual.ManifestID = dtrRow.Item("ManifestID")
                        typTripPlanManual.RouteCodeID = dtrRow.Item("RouteCodeID")
                        typTripPlanManual.FromDepotID = dtrRow.Item("FromDepotID")
                        typTripPlanManual.ToDepotID = dtrRow.Item("ToDepotID")
                        typTripPlanManual.FleetID = dtrRow.Item("FleetID")
                        typTripPlanManual.DriverID = dtrRow.Item("DriverID")
                        typTripPlanManual.TotalKm = dtrRow.Item("TotalKm")
                        typTripPlanManual.EstimatedDrivingTime = dtrRow.Item("EstimatedDrivingTime")
                        typTripPlanManual.EstimatedOtherTime = dtrRow.Item("EstimatedOtherTime")
                        typTripPlanManual.EstimatedTotalTripTime = dtrRow.Item("EstimatedTotalTripTime")
                        typTripPlanManual.StatusID = dtrRow.Item("StatusID")
                        typTripPlanManual.TimeZoneID = dtrRow.Item("TimeZoneID")
                        ' When a date column is DBNull the property is not set, so it keeps
                        ' whatever value a new cls_TMS_ManualTripPlan holds.
                        If Not IsDBNull(dtrRow.Item("EstimatedStartDateTime")) Then
                            typTripPlanManual.EstimatedStartDateTime = dtrRow.Item("EstimatedStartDateTime")
                        End If
                        If Not IsDBNull(dtrRow.Item("EstimatedFinishDateTime")) Then
                            typTripPlanManual.EstimatedFinishDateTime = dtrRow.Item("EstimatedFinishDateTime")
                        End If
                        ' ToString turns a DBNull Notes value into an empty string instead of
                        ' failing.
                        typTripPlanManual.Notes = dtrRow.Item("Notes").ToString
                        typTripPlanManual.CreatedByID = dtrRow.Item("CreatedByID")
                        If Not IsDBNull(dtrRow.Item("DateCreated")) Then
                            typTripPlanManual.DateCreated = dtrRow.Item("DateCreated")
                        End If
                        typTripPlanManual.LastUpdatedByID = dtrRow.Item("LastUpdatedByID")
                        If Not IsDBNull(dtrRow.Item("LastUpdated")) Then
                            typTripPlanManual.LastUpdated = dtrRow.Item("LastUpdated")
                        End If
                        ' The condition is built from the ID just read. For ID 42 it reads WHERE
                        ' ManualTripPlanID = 42, and the plan's own lines are attached before the
                        ' plan is added to the list.
                        typTripPlanManual._PlanLines = clsManualTripPlanLine.GetTMS_ManualTripPlanLineList(String.Format("WHERE ManualTripPlanID = {0}", typTripPlanManual.ID), typConnection)
                        lstResult.Add(typTripPlanManual)

                        dtrRow = Nothing
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' After an exception this can be a partial list, holding only the rows mapped before the
        ' fault.
        Return lstResult

    End Function

    '******************************************************
    'Name:               TMS_ManualTripPlan
    'Purpose:     Update / Insert element in database
    '******************************************************
    Public Shared Function UpdateTMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan,
                                    ByVal typConnection As IConnectionVars) As Boolean


        ' Runs the header UPDATE, the line inserts, the line updates and the line deletes as one
        ' batch in one transaction. It returns True only when both the batch and the commit
        ' succeed, and rolls back otherwise.
        Dim bIsSuccessful As Boolean = False

        Try
            ' The transaction is opened before any SQL is built, so every early exit below has to
            ' roll back, as the one at 82 does.
            typConnection.dbcConnector.BeginTransaction()
            ' Declares @TripPlanID and sets it to the header ID, the same variable the insert path
            ' sets from SCOPE_IDENTITY. Either way the appended line statements run with it in
            ' scope. For ID 42 the batch starts "DECLARE @TripPlanID AS BIGINT" followed by
            ' "SELECT @TripPlanID = 42".
            Dim sSQL As String = "DECLARE @TripPlanID AS BIGINT" & vbNewLine
            sSQL &= String.Format("SELECT @TripPlanID = {0}", typTMS_ManualTripPlan.ID) & vbNewLine
            Dim sHeaderSQL As String = GetSQL_Update_TMS_ManualTripPlan(typTMS_ManualTripPlan, typConnection)
            ' GetSQL_Update_TMS_ManualTripPlan returns "" only for a blank TripPlanNo, and it has
            ' already reported that, so this only rolls back. Its exception fallback returns
            ' non-empty text and so does not stop here.
            If sHeaderSQL = "" Then
                typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If
            sSQL &= sHeaderSQL

            For Each lline As cls_TMS_ManualTripPlanLine In typTMS_ManualTripPlan._PlanLines
                ' A line ID of -1 marks a new line, which gets an INSERT, and a positive ID gets
                ' an UPDATE. A line with ID 0 or any other negative value is left out of the
                ' batch.
                If lline.ID = -1 Then
                    sSQL &= vbNewLine & clsManualTripPlanLine.GetSQL_Insert_TMS_ManualTripPlanLine(lline, typConnection)
                ElseIf lline.ID > 0 Then
                    sSQL &= vbNewLine & clsManualTripPlanLine.GetSQL_Update_TMS_ManualTripPlanLine(lline, typConnection)
                End If
            Next
            ' Deletes are appended after the inserts and updates, inside the same batch and
            ' transaction, so a failure in any of them undoes all of them.
            For Each lline As cls_TMS_ManualTripPlanLine In typTMS_ManualTripPlan._PlanLinesToDelete
                sSQL &= vbNewLine & clsManualTripPlanLine.GetSQL_Delete_TMS_ManualTripPlanLine(lline, typConnection)
            Next
            ' The whole text goes to the server as a single call; nothing is written line by line.
            bIsSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is tried only when the batch ran. A failure of either one falls through to
            ' the rollback and to a report of the connector's last error.
            If bIsSuccessful Then bIsSuccessful = typConnection.dbcConnector.CommitTransaction()
            If bIsSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            ' An exception thrown anywhere after BeginTransaction also rolls back, so no partial
            ' save stays open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsSuccessful
    End Function

    '******************************************************
    'Name:               TMS_ManualTripPlan
    'Purpose:     Update / Insert element in database
    '******************************************************
    Public Shared Function InsertTMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan,
                                    ByVal typConnection As IConnectionVars) As Boolean


        ' Builds one batch and runs it in one transaction. The batch sets a generated number into
        ' @TripPlanNo, inserts the header with it, captures the new ID in @TripPlanID, and then
        ' inserts every line. _PlanLinesToDelete is not used on this path, and every line is
        ' inserted whatever its ID.
        Dim bIsSuccessful As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = "DECLARE @TripPlanNo AS NVARCHAR(20)" & vbNewLine
            ' GenerateNumber's result is pasted in as SQL text inside parentheses, so the server
            ' computes the number when the batch runs, within this transaction, and the header
            ' INSERT reads it from @TripPlanNo.
            sSQL &= "SELECT @TripPlanNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "MANUAL_TRIP_PLAN", "", "", False, "", 0, False) & ")" & vbNewLine
            ' The header INSERT has to come after the @TripPlanNo assignment, because its VALUES
            ' list names that variable.
            sSQL &= GetSQL_Insert_TMS_ManualTripPlan(typTMS_ManualTripPlan, typConnection)

            sSQL &= "DECLARE @TripPlanID AS BIGINT" & vbNewLine
            ' SCOPE_IDENTITY returns the last identity value generated in this scope, so this line
            ' must stay directly after the header INSERT. Any other INSERT placed between them
            ' would change the ID the lines receive.
            sSQL &= "SELECT @TripPlanID = SCOPE_IDENTITY()" & vbNewLine
            For Each lline As cls_TMS_ManualTripPlanLine In typTMS_ManualTripPlan._PlanLines
                sSQL &= vbNewLine & clsManualTripPlanLine.GetSQL_Insert_TMS_ManualTripPlanLine(lline, typConnection)
            Next

            bIsSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsSuccessful Then bIsSuccessful = typConnection.dbcConnector.CommitTransaction()
            If bIsSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been reported here; the
                ' update path does not clear it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsSuccessful
    End Function

    ''' <summary>
    ''' Chooses between insert and update by looking the ID up in the database, not by the value of
    ''' the ID itself. No match returns a fresh object, whose ID is compared with 0. The lookup also
    ''' loads that plan's lines, which are not used here. If the lookup fails and returns Nothing,
    ''' the .ID access raises, and the Catch returns False without saving anything.
    ''' </summary>
    Public Shared Function SaveTMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan, ByVal typConnection As IConnectionVars) As Boolean

        Dim bIsSuccessful As Boolean = False

        Try
            If GetTMS_ManualTripPlan(typTMS_ManualTripPlan.ID, typConnection).ID = 0 Then
                bIsSuccessful = InsertTMS_ManualTripPlan(typTMS_ManualTripPlan, typConnection)
            Else
                bIsSuccessful = UpdateTMS_ManualTripPlan(typTMS_ManualTripPlan, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsSuccessful

    End Function

    '***************************************************************************
    'Name:               GetSQL_Insert_TMS_ManualTripPlan
    'Purpose:    Create a SQL command for inserting data
    'Parameters:         typTMS_ManualTripPlan - cls_TMS_ManualTripPlan object
    'Returns:            String containing SQL Command
    '***************************************************************************
    Public Shared Function GetSQL_Insert_TMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan,
                                                            ByVal typConnection As IConnectionVars) As String

        ' The column list and the VALUES list are matched by position, so a column added to one
        ' must be added to the other at the same place. TripPlanNo comes from @TripPlanNo, so this
        ' text only works in a batch that declares that variable first, as
        ' InsertTMS_ManualTripPlan does.
        Dim sSQL As String = "" ' StoreProcedure command

        Try
            With typTMS_ManualTripPlan
                sSQL = " INSERT INTO [TMS_ManualTripPlan] "
                sSQL &= " ( "
                sSQL &= "  [TripPlanNo] "
                sSQL &= ", [ManifestID] "
                sSQL &= ", [RouteCodeID] "
                sSQL &= ", [FromDepotID] "
                sSQL &= ", [ToDepotID] "
                sSQL &= ", [FleetID] "
                sSQL &= ", [DriverID] "
                sSQL &= ", [TotalKm] "
                sSQL &= ", [EstimatedDrivingTime] "
                sSQL &= ", [EstimatedOtherTime] "
                sSQL &= ", [EstimatedTotalTripTime] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [TimeZoneID] "
                sSQL &= ", [EstimatedStartDateTime] "
                sSQL &= ", [EstimatedFinishDateTime] "
                sSQL &= ", [Notes] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= " @TripPlanNo"
                ' Whole-number IDs are joined using VB's default string conversion, with no
                ' quoting.
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & .RouteCodeID
                sSQL &= ", " & .FromDepotID
                sSQL &= ", " & .ToDepotID
                sSQL &= ", " & .FleetID
                sSQL &= ", " & .DriverID
                ' InvariantCulture keeps "." as the decimal point. TotalKm 12.5 stays "12.5";
                ' under a culture using decimal commas it would become "12,5" and add an extra
                ' value to the list.
                sSQL &= ", " & .TotalKm.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .EstimatedDrivingTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .EstimatedOtherTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .EstimatedTotalTripTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .StatusID
                sSQL &= ", " & .TimeZoneID
                ' Date2SQL and Str2SQL on the connector turn dates and strings into SQL literals.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EstimatedStartDateTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EstimatedFinishDateTime)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .CreatedByID
                ' DateCreated comes from the object, while LastUpdated on 226 takes the server
                ' time from GetDate().
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= ", GetDate() "

                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives an EXEC LogCriticalError statement in place of
            ' the INSERT. The insert path adds it to its batch without checking for it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return whatever we have
        Return (sSQL)
    End Function
    '***************************************************************************
    'Name:               GetSQL_Update_TMS_ManualTripPlan
    'Purpose:     Create a SQL command for updating data
    'Parameters:         typTMS_ManualTripPlan - cls_TMS_ManualTripPlan object
    'Returns:            String containing SQL Command
    '***************************************************************************
    Public Shared Function GetSQL_Update_TMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan, ByVal typConnection As IConnectionVars) As String

        ' Builds an UPDATE of every column except ID, matched on [ID], using the same value
        ' formatting as the insert builder.
        Dim sSQL As String = ""

        Try
            With typTMS_ManualTripPlan
                ' An empty TripPlanNo is reported and yields empty text, and the caller then runs
                ' no update.
                If .TripPlanNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[TripPlanNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [TMS_ManualTripPlan] "
                sSQL &= " SET "
                ' Unlike the insert builder, TripPlanNo is written from the object, so an existing
                ' plan keeps whatever number the object holds.
                sSQL &= " [TripPlanNo] = " & typConnection.dbcConnector.Str2SQL(.TripPlanNo)
                sSQL &= ", [ManifestID] = " & .ManifestID
                sSQL &= ", [RouteCodeID] = " & .RouteCodeID
                sSQL &= ", [FromDepotID] = " & .FromDepotID
                sSQL &= ", [ToDepotID] = " & .ToDepotID
                sSQL &= ", [FleetID] = " & .FleetID
                sSQL &= ", [DriverID] = " & .DriverID
                sSQL &= ", [TotalKm] = " & .TotalKm.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [EstimatedDrivingTime] = " & .EstimatedDrivingTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [EstimatedOtherTime] = " & .EstimatedOtherTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [EstimatedTotalTripTime] = " & .EstimatedTotalTripTime.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [TimeZoneID] = " & .TimeZoneID
                sSQL &= ", [EstimatedStartDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstimatedStartDateTime)
                sSQL &= ", [EstimatedFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(.EstimatedFinishDateTime)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [CreatedByID] = " & .CreatedByID
                ' DateCreated and CreatedByID are written again on every update, so the object
                ' must still carry the loaded values; Populate fills DateCreated only when the
                ' column is not null.
                sSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= " WHERE "
                ' An ID that matches no row updates nothing, and the statement still runs without
                ' error.
                sSQL &= " [ID] = " & .ID

            End With
        Catch ex As Exception
            ' Like the insert builder, an exception returns a LogCriticalError call rather than
            ' "", so the blank check in UpdateTMS_ManualTripPlan does not catch it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return whatever we have
        Return (sSQL)
    End Function
    '***************************************************************************
    'Name:               GetSQL_Delete_TMS_ManualTripPlan
    'Purpose:     Create a SQL command for deleting data
    'Parameters:         typTMS_ManualTripPlan - cls_TMS_ManualTripPlan object
    'Returns:            String containing SQL Command
    '***************************************************************************
    Public Shared Function GetSQL_Delete_TMS_ManualTripPlan(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan, ByVal typConnection As IConnectionVars) As String

        ' The DELETE touches only the header row matched by [ID]; this statement contains nothing
        ' for the plan's lines.
        Dim sSQL As String

        Try
            sSQL = " DELETE [TMS_ManualTripPlan] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_ManualTripPlan.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return whatever we have
        Return (sSQL)
    End Function
    '***************************************************************************
    'Name:               GetSQL_TMS_ManualTripPlan
    'Purpose:    Create a SQL command for retrieving data
    'Parameters:         sCondition - Selection criteria
    'Returns:            String containing SQL Command
    '***************************************************************************
    Public Shared Function GetSQL_TMS_ManualTripPlan(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' Column names here must match the ones Populate_TMS_ManualTripPlanList reads by name. The
        ' default empty condition selects every row.
        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TripPlanNo] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [RouteCodeID] "
            sSQL &= ", [FromDepotID] "
            sSQL &= ", [ToDepotID] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [DriverID] "
            sSQL &= ", [TotalKm] "
            sSQL &= ", [EstimatedDrivingTime] "
            sSQL &= ", [EstimatedOtherTime] "
            sSQL &= ", [EstimatedTotalTripTime] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [TimeZoneID] "
            sSQL &= ", [EstimatedStartDateTime] "
            sSQL &= ", [EstimatedFinishDateTime] "
            sSQL &= ", [Notes] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [TMS_ManualTripPlan] "
            ' sCondition is appended exactly as given, so it must start with a space and its own
            ' WHERE or ORDER BY, as in " WHERE [ID] = 5".
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return whatever we have
        Return (sSQL)
    End Function

    '****************************************
    'Name:               TMS_ManualTripPlan
    'Purpose:    Initializes a TMS_ManualTripPlan object
    '            based on ID
    'Parameters:         lTMS_ManualTripPlanID - TMS_ManualTripPlan ID
    'Returns:            TMS_ManualTripPlan object
    '****************************************
    Public Shared Function GetTMS_ManualTripPlan(ByVal lTMS_ManualTripPlanID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ManualTripPlan

        ' Loads one plan by ID and then loads its lines a second time; the list assigned at 371
        ' replaces the one Populate already attached. When no row matches, the fresh object
        ' returned by the clause overload gets the (empty) line list. When that overload fails and
        ' returns Nothing, the assignment at 371 raises and the Catch reports it.
        Dim typTms_ManualTripPlan As New cls_TMS_ManualTripPlan 'Return object

        Try
            ' For ID 7 the clause is " WHERE [ID] = 7", which the other overload appends to the
            ' SELECT.
            typTms_ManualTripPlan = GetTMS_ManualTripPlan(" WHERE [ID] = " & lTMS_ManualTripPlanID, typConnection)
            typTms_ManualTripPlan._PlanLines = clsManualTripPlanLine.GetTMS_ManualTripPlanLineList(" WHERE [ManualTripPlanID] = " & lTMS_ManualTripPlanID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTms_ManualTripPlan
    End Function

    '****************************************
    'Name:               TMS_ManualTripPlan
    'Purpose:    Initializes a TMS_ManualTripPlan object
    '            based on a selection criteria
    'Parameters:         sSearchClause - Selection criteria
    'Returns:            TMS_ManualTripPlan object
    '****************************************
    Public Shared Function GetTMS_ManualTripPlan(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ManualTripPlan

        ' Returns the first mapped plan, or a fresh cls_TMS_ManualTripPlan when nothing matched,
        ' or Nothing after an exception. Callers that read .ID directly have to allow for that
        ' Nothing. With no ORDER BY in the clause, the first row is whichever row the server
        ' returns first.
        Try

            Dim typTms_ManualTripPlan As New List(Of cls_TMS_ManualTripPlan) 'Return object
            Dim sSQL As String = GetSQL_TMS_ManualTripPlan(typConnection, sSearchClause)
            typTms_ManualTripPlan = Populate_TMS_ManualTripPlanList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typTms_ManualTripPlan.Count > 0 Then Return typTms_ManualTripPlan(0)
            Return New cls_TMS_ManualTripPlan
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    '****************************************
    'Name:               TMS_ManualTripPlan
    'Purpose:    Creates a collection of TMS_ManualTripPlan
    '          objects based on a selection criteria
    'Parameters:         sSearchClause - Selection criteria
    'Returns:            collection of TMS_ManualTripPlan objects
    '****************************************
    Public Shared Function GetTMS_ManualTripPlanList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManualTripPlan)

        ' Failures are reported and leave an empty or partial list, so an empty result does not
        ' tell "no match" apart from an error.
        Dim typTms_ManualTripPlan As New List(Of cls_TMS_ManualTripPlan) ' Collection of TMS_ManualTripPlan
        Try
            Dim sSQL As String = GetSQL_TMS_ManualTripPlan(typConnection, sSearchClause)
            typTms_ManualTripPlan = Populate_TMS_ManualTripPlanList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return whatever we have
        Return (typTms_ManualTripPlan)
    End Function

    '****************************************
    'Name:               IsExist_TMS_ManualTripPlan
    'Purpose:    Checks if an element with the same code
    '          already exists
    'Parameters:         sCode - manual trip plan number
    '          lExceptID - TMS_ManualTripPlanID with wich we will
    '               exclude from our search(optional)
    'Returns:            True if there is a duplicate
    '          False if not
    '****************************************
    Public Shared Function IsExist_TMS_ManualTripPlan(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        ' Returns True when any other plan already has this TripPlanNo. Saving plan 15 with
        ' lExceptID 15 adds AND [ID] <> 15, so the plan does not count itself. The default 0
        ' excludes only a row whose ID is 0. A database error returns False, which looks the same
        ' as "no duplicate".
        Dim bIsExist As Boolean = False

        Try

            Dim sSQL As String = GetSQL_TMS_ManualTripPlan(typConnection, " WHERE [TripPlanNo] = " & typConnection.dbcConnector.Str2SQL(sCode) &
                                                    " AND [ID] <> " & lExceptID)
            Dim dtsTripPlanDetails As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlanDetails)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return (False)
                Case TrueFalseErrorType.False
                    Return (True)
                Case TrueFalseErrorType.True
                    Return (False)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (bIsExist)
    End Function

    ''' <summary>
    ''' Moves a plan from the status the caller expects to eNewStatus. The current StatusID is read
    ''' first, and if it differs the user gets message clsTripPlan_3 and False. The UPDATE also
    ''' requires StatusID = lExistStatusID, so a change made by someone between the read and the
    ''' write makes it match no rows. If the read fails it is reported, and if no row is found
    ''' nothing is shown; in both cases the UPDATE still runs.
    ''' </summary>
    Public Shared Function UpdateTripPlanStatus(ByVal lTripPlanID As Long, ByVal lExistStatusID As Long, ByVal eNewStatus As eTripPlanStatus, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            'check status
            sSQL = "SELECT StatusID FROM TMS_ManualTripPlan WHERE ID = " & lTripPlanID
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    ' Rows(0) is safe here because this branch runs only when DatasetIsEmpty said
                    ' the data is not empty.
                    If dtsDataSet.Tables(0).Rows(0).Item("StatusID") <> lExistStatusID Then
                        typConnection.chlHandler.MLMsg_Handler("clsTripPlan_3", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select

            sSQL = "UPDATE TMS_ManualTripPlan"
            ' The enum value is turned into the database status ID through clsTripPlanStatusVar
            ' with ReturnTypes.ID.
            sSQL &= " SET StatusID = " & clsTripPlanStatusVar.GetValue(eNewStatus, typConnection, ReturnTypes.ID)
            sSQL &= " WHERE ID = " & lTripPlanID
            sSQL &= " AND StatusID = " & lExistStatusID

            ' The result is whatever ExecSQL reports for the statement.
            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the driver has no other New or Approved plan whose times meet this plan's
    ''' times. It returns False after showing message clsTripPlan_1 with the clashing plan number,
    ''' or after a reported error. The plan's start and finish are converted to UTC from its
    ''' TimeZoneID and then compared with the stored columns as they are.
    ''' </summary>
    Private Shared Function ValidateOverlap(ByVal typTMS_ManualTripPlan As cls_TMS_ManualTripPlan, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 TMS_ManualTripPlan.TripPlanNo "
            sSQL &= "FROM "
            sSQL &= " TMS_ManualTripPlan "
            sSQL &= " WHERE DriverID = " & typTMS_ManualTripPlan.DriverID
            ' Excluding the plan's own ID keeps an update from clashing with itself; a new plan's
            ' ID excludes nothing unless some row has that same ID.
            sSQL &= " AND TMS_ManualTripPlan.ID <> " & typTMS_ManualTripPlan.ID 'Avoid compare with yourself if is an update
            sSQL &= " AND ( "
            ' There are two overlap tests. The first: the new start falls inside an existing plan
            ' (existing 08:00–12:00, new 11:00–14:00). The second: an existing start falls inside
            ' the new plan (new 06:00–09:00, existing starts at 08:00). Because both tests use <=
            ' and >=, a plan that starts at the exact minute another one finishes still counts as
            ' a clash.
            sSQL &= "(  TMS_ManualTripPlan.EstimatedStartDateTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_ManualTripPlan.EstimatedStartDateTime, typTMS_ManualTripPlan.TimeZoneID, typConnection))
            sSQL &= " AND TMS_ManualTripPlan.EstimatedFinishDateTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_ManualTripPlan.EstimatedStartDateTime, typTMS_ManualTripPlan.TimeZoneID, typConnection))
            sSQL &= ") OR ( "
            sSQL &= " TMS_ManualTripPlan.EstimatedStartDateTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_ManualTripPlan.EstimatedStartDateTime, typTMS_ManualTripPlan.TimeZoneID, typConnection))
            sSQL &= " AND TMS_ManualTripPlan.EstimatedStartDateTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_ManualTripPlan.EstimatedFinishDateTime, typTMS_ManualTripPlan.TimeZoneID, typConnection))
            sSQL &= " ) ) "
            ' Only plans in New or Approved status count as clashes; plans in any other status are
            ' ignored.
            sSQL &= " AND StatusID IN (" & clsTripPlanStatusVar.GetValue(eTripPlanStatus.New, typConnection, ReturnTypes.ID)
            sSQL &= ", " & clsTripPlanStatusVar.GetValue(eTripPlanStatus.Approved, typConnection, ReturnTypes.ID)
            sSQL &= " )"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return True
                Case TrueFalseErrorType.False
                    ' TOP 1 limits the message to one clashing plan even when there are several.
                    typConnection.chlHandler.MLMsg_Handler("clsTripPlan_1", MsgBoxStyle.Exclamation, dtsDataset.Tables(0).Rows(0).Item("TripPlanNo").ToString)
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Resolves a trip plan either by ID or by TripPlanNo, and fills lID, sCode and sDescription
    ''' only when exactly one row matches. Any other eSearch value returns False. sDescription is
    ''' always set to "".
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            ' TOP 2 is enough to tell a single match from an ambiguous one without reading every
            ' duplicate; 560 rejects the second case.
            sSQL &= " SELECT TOP 2"
            sSQL &= "  [TMS_ManualTripPlan].[ID] "
            sSQL &= ", [TMS_ManualTripPlan].TripPlanNo "
            sSQL &= " FROM [TMS_ManualTripPlan] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [TMS_ManualTripPlan].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " TripPlanNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Else
                        Return False
                End Select
                ' The driver filter applies only to code searches. Val reads the leading number,
                ' so "12abc" filters on DriverID 12, while "" or "abc" gives 0 and adds no filter.
                If Val(sSearch1) > 0 Then sSQL &= " AND DriverID = " & Val(sSearch1).ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code is not unique for this search. The method returns
                    ' False with the ByRef arguments left as they came in.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsDataset.Tables(0).Rows(0).Item("TripPlanNo").ToString
                    sDescription = ""
                    ' lID is overwritten even in an ID search, so it always ends up holding the
                    ' value stored in the row.
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' For every manual trip plan on the manifest, numbers the plan lines by Position and writes
    ''' those numbers 1..n into OrderPosition of the manifest line with the same consignment and
    ''' manifest. It also stamps LastMovementDate with the server time.
    ''' </summary>
    Public Shared Function UpdateManifestLineOrderPosition(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = " With UpdateData As "
            sSQL &= " ( SELECT TMS_ManifestLine.ID as RowID "
            ' ROW_NUMBER runs after the inner joins and has no PARTITION BY, so lines from every
            ' plan on the manifest share one sequence. Lines with no matching manifest line are
            ' dropped first. Positions 10, 20 and 30 become 1, 2 and 3.
            sSQL &= " , ROW_NUMBER() OVER (ORDER BY TMS_ManualTripPlanLine.Position) AS Position "
            sSQL &= " FROM TMS_ManualTripPlan "
            sSQL &= " inner join TMS_ManualTripPlanLine ON TMS_ManualTripPlan.ID = TMS_ManualTripPlanLine.ManualTripPlanID "
            sSQL &= " inner join TMS_ManifestLine ON TMS_ManualTripPlanLine.ConsignmentID = TMS_ManifestLine.ConsignmentID and TMS_ManualTripPlan.ManifestID = TMS_ManifestLine.ManifestID "
            sSQL &= " where TMS_ManualTripPlan.ManifestID = " & lManifestID
            sSQL &= " ) "
            sSQL &= " UPDATE TMS_ManifestLine SET OrderPosition = UpdateData.Position "
            sSQL &= " , LastMovementDate = GetDate() "
            sSQL &= " FROM UpdateData "
            ' The CTE's RowID is the manifest line ID, so each computed position goes to exactly
            ' the manifest line it was numbered for.
            sSQL &= " inner join TMS_ManifestLine on UpdateData.RowID = TMS_ManifestLine.ID "

            'EXECUTE
            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies planned times from plan lines onto consignments on the given manifest, using two
    ''' UPDATE statements sent in one ExecSQL call. Pickup lines set PickupDate and
    ''' PickupScheduledTime where ManifestType is 1, and delivery lines set DeliveryDate and
    ''' DeliveryScheduledTime where ManifestType is 3. In both statements the date comes from
    ''' StartTime cast to DATE and the time from ArriveTime.
    ''' </summary>
    Public Shared Function UpdateConsignmentDates(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            ' The activity ID is found in two steps. First the TRIP_PLAN_ACTIVITY_TYPE parameter
            ' for the enum code is looked up, then the TRIP_PLAN_ACTIVITY parameter for that
            ' result. The second step's ID is what is compared with
            ' TMS_ManualTripPlanLine.ActivityID.
            Dim iPickupActivityID As Long = clsParamVar.GetID(typConnection, "TRIP_PLAN_ACTIVITY_TYPE", enumTripPlanActivityType.JobPickup, ReturnTypes.Code, False)
            Dim iDeliveryActivityID As Long = clsParamVar.GetID(typConnection, "TRIP_PLAN_ACTIVITY_TYPE", enumTripPlanActivityType.JobDelivery, ReturnTypes.Code, False)

            Dim typPickupActivity As cls_Param = clsParamVar.GetClass(typConnection, "TRIP_PLAN_ACTIVITY", ReturnTypes.Code, iPickupActivityID, False)
            Dim typDeliveryActivity As cls_Param = clsParamVar.GetClass(typConnection, "TRIP_PLAN_ACTIVITY", ReturnTypes.Code, iDeliveryActivityID, False)

            'UPDATE CONSIGNMENT
            sSQL = " UPDATE TMS_Consignment "
            sSQL &= " SET "
            sSQL &= "   PickupDate = CAST(TMS_ManualTripPlanLine.StartTime AS DATE) "
            sSQL &= " , PickupScheduledTime = TMS_ManualTripPlanLine.ArriveTime "
            sSQL &= " FROM TMS_ManualTripPlan "
            sSQL &= " JOIN TMS_ManualTripPlanLine on TMS_ManualTripPlan.ID = TMS_ManualTripPlanLine.ManualTripPlanID "
            sSQL &= " JOIN TMS_Consignment on TMS_ManualTripPlanLine.ConsignmentID = TMS_Consignment.ID "
            ' Joining TMS_ManifestLine on both consignment and manifest limits the update to
            ' consignments that are actually on this manifest.
            sSQL &= " JOIN TMS_ManifestLine on TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID and TMS_ManualTripPlan.ManifestID = TMS_ManifestLine.ManifestID "

            sSQL &= " WHERE TMS_ManualTripPlan.ManifestID = " & lManifestID
            sSQL &= " AND ManifestType = 1 "
            ' vbNewLine separates the pickup UPDATE from the delivery UPDATE that follows it in
            ' the same text.
            sSQL &= " AND TMS_ManualTripPlanLine.ActivityID = " & typPickupActivity.ID & vbNewLine

            sSQL &= " UPDATE TMS_Consignment "
            sSQL &= " SET "
            sSQL &= "   DeliveryDate = CAST(TMS_ManualTripPlanLine.StartTime AS DATE) "
            sSQL &= " , DeliveryScheduledTime = TMS_ManualTripPlanLine.ArriveTime "
            sSQL &= " FROM TMS_ManualTripPlan "
            sSQL &= " JOIN TMS_ManualTripPlanLine on TMS_ManualTripPlan.ID = TMS_ManualTripPlanLine.ManualTripPlanID "
            sSQL &= " JOIN TMS_Consignment on TMS_ManualTripPlanLine.ConsignmentID = TMS_Consignment.ID "
            sSQL &= " JOIN TMS_ManifestLine on TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID and TMS_ManualTripPlan.ManifestID = TMS_ManifestLine.ManifestID "

            sSQL &= " WHERE TMS_ManualTripPlan.ManifestID = " & lManifestID
            sSQL &= " AND ManifestType = 3 "
            ' The delivery statement repeats the same joins as the pickup one; only the columns
            ' set, the manifest type and the activity differ.
            sSQL &= " AND TMS_ManualTripPlanLine.ActivityID = " & typDeliveryActivity.ID & vbNewLine

            'EXECUTE
            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            ' Any failure, including a failed parameter lookup above, is reported and gives False,
            ' and no update has run.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

End Class
