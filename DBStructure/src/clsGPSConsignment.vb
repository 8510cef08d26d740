' Maps rows of the TMS_GPSConsignment table to and from cls_TMS_GPSConsignment records, and keeps
' that table in step with manifest lines so that GPS jobs are queued for add, change or delete.
' Reads go from GetTMS_GPSConsignment to GetSQL_TMS_GPSConsignment for the SELECT text, then to
' the connector's GetDataSet, then to Populate_TMS_GPSConsignment. Writes go from the Insert and
' Update methods to their GetSQL builders and then to ExecSQL. Every method takes an
' IConnectionVars: its dbcConnector runs the SQL, and its chlHandler.Err_Handler receives the
' failures these methods catch or detect. Match_TMS_GPSConsignment creates, repoints and queues
' rows from manifest data, the Set methods change one flag on many rows at once, and
' DeleteOldGPSConsignment purges rows or queues stale ones for deletion.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsGPSConsignment


    ''' <summary>
    ''' Copies row lRow of the first table in dtsDataset into a new record and returns it.
    ''' DatasetIsEmpty gives a three-way TrueFalseErrorType: FALSE fills the record, ERROR reports
    ''' the connector's stored exception, and TRUE, meaning no rows, falls through. An empty result
    ''' therefore returns an unfilled record, which Match_TMS_GPSConsignment treats as not found by
    ''' testing ID &lt;= 0. Any exception, such as an lRow past the last row or a missing column, is
    ''' reported, and the record built so far is still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_GPSConsignment(ByVal dtsDataset As DataSet,
                                                    ByVal typConnection As IConnectionVars,
                                                    Optional ByVal lRow As Long = 0) As cls_TMS_GPSConsignment

        Dim typRecord As New cls_TMS_GPSConsignment()

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FALSE
                    Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    'SETUP RECORD.
                    typRecord.ID = drwRow.Item("ID")

                    ' Columns read through ToString turn a database NULL into an empty string, so
                    ' these text fields never hold DBNull.
                    typRecord.GPSConsignmentID = drwRow.Item("GPSConsignmentID").ToString
                    typRecord.GPSUnitID = drwRow.Item("GPSUnitID").ToString
                    typRecord.GPSJobFound = drwRow.Item("GPSJobFound")
                    typRecord.GPSStatus = drwRow.Item("GPSStatus").ToString
                    typRecord.GPSText = drwRow.Item("GPSText").ToString
                    ' Nullable date columns are copied only when a value is present; a NULL leaves
                    ' the record's own default for that date.
                    If Not IsDBNull(drwRow.Item("GPSDateTime")) Then
                        typRecord.GPSDateTime = drwRow.Item("GPSDateTime")
                    End If
                    typRecord.LANTAVIAJobFound = drwRow.Item("LANTAVIAJobFound")
                    typRecord.LANTAVIATrackingID = drwRow.Item("LANTAVIATrackingID")
                    typRecord.LANTAVIAConsignmentID = drwRow.Item("LANTAVIAConsignmentID")
                    typRecord.LANTAVIAManifestID = drwRow.Item("LANTAVIAManifestID")
                    If Not IsDBNull(drwRow.Item("LANTAVIAChangedDate")) Then
                        typRecord.LANTAVIAChangedDate = drwRow.Item("LANTAVIAChangedDate")
                    End If
                    typRecord.ICSGPSRequest = drwRow.Item("ICSGPSRequest").ToString
                    If Not IsDBNull(drwRow.Item("ICSGPSRequestDate")) Then
                        typRecord.ICSGPSRequestDate = drwRow.Item("ICSGPSRequestDate")
                    End If

                    typRecord.Active = drwRow.Item("Active")
                    typRecord.GPSFleetID = drwRow.Item("GPSFleetID")
                    typRecord.LANTAVIAFleetID = drwRow.Item("LANTAVIAFleetID")
                    typRecord.LANTAVIAUnitID = drwRow.Item("LANTAVIAUnitID")
                    typRecord.LANTAVIAOrderPosition = drwRow.Item("LANTAVIAOrderPosition")
                    typRecord.GPSOrderPosition = drwRow.Item("GPSOrderPosition")
                    typRecord.Processed = drwRow.Item("Processed")
                    typRecord.ICSGPSSystemID = drwRow.Item("ICSGPSSystemID")
                    typRecord.GPSVehicle = drwRow.Item("GPSVehicle").ToString
                    typRecord.GPSDriver = drwRow.Item("GPSDriver").ToString
                    If Not IsDBNull(drwRow.Item("GPSStartTime")) Then
                        typRecord.GPSStartTime = drwRow.Item("GPSStartTime")
                    End If
                    If Not IsDBNull(drwRow.Item("GPSPickUpTime")) Then
                        typRecord.GPSPickupTime = drwRow.Item("GPSPickUpTime")
                    End If
                    If Not IsDBNull(drwRow.Item("GPSCompleteTime")) Then
                        typRecord.GPSCompleteTime = drwRow.Item("GPSCompleteTime")
                    End If

                ' The ERROR case reports the exception the connector stored rather than one thrown
                ' here, and the record comes back unfilled.
                Case TrueFalseErrorType.ERROR
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        Return typRecord
    End Function


    ''' <summary>
    ''' Builds the UPDATE text for the record's ID, executes it and returns ExecSQL's result.
    ''' Whatever the builder returns is passed to ExecSQL. That includes an empty string when
    ''' GPSConsignmentID or GPSUnitID is blank, and the LogCriticalError call the builder returns
    ''' after an exception. A False result is reported with the connector's last exception. An
    ''' exception raised here is written to the debug output and then reported.
    ''' </summary>
    Public Shared Function UpdateTMS_GPSConsignment(ByVal typTMS_GPSConsignment As cls_TMS_GPSConsignment,
                                                    ByVal typConnection As IConnectionVars,
                                                    ByVal sCalledFrom As String) As Boolean

        ' Starting from False means an exception raised before ExecSQL completes leaves the method
        ' returning False.
        UpdateTMS_GPSConsignment = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_GPSConsignment(typTMS_GPSConsignment, typConnection, sCalledFrom)

            UpdateTMS_GPSConsignment = typConnection.dbcConnector.ExecSQL(sSQL)

            If UpdateTMS_GPSConsignment = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            clsCommonFunctions.DebugWriteline("  **  clsGPSConsignment(60)  **err:" & ex.Message)
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        Return UpdateTMS_GPSConsignment
    End Function


    ''' <summary>
    ''' Executes the INSERT produced by GetSQL_Insert_TMS_GPSConsignment and returns True only when
    ''' ExecSQL succeeds. The builder returns an empty string when GPSConsignmentID or GPSUnitID is
    ''' blank, and that string is not executed. The result then stays False, so the handler is
    ''' called a second time, after the builder's own report.
    ''' </summary>
    Public Shared Function InsertTMS_GPSConsignment(ByVal typTMS_GPSConsignment As cls_TMS_GPSConsignment,
                                                    ByVal typConnection As IConnectionVars) As Boolean

        InsertTMS_GPSConsignment = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_GPSConsignment(typTMS_GPSConsignment, typConnection)

            If sSQL <> "" Then
                InsertTMS_GPSConsignment = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If InsertTMS_GPSConsignment = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

        Return InsertTMS_GPSConsignment
    End Function


    ''' <summary>
    ''' Checks the record and returns INSERT text for 21 columns, or an empty string when a required
    ''' ID is missing. A blank GPSConsignmentID is reported first, then a blank GPSUnitID; the
    ''' second message names the GPS consignment, the LANTAVIA consignment and the manifest IDs. On
    ''' the valid path the method sets fields on the record before building the text. GPSVehicle,
    ''' GPSDriver, GPSStartTime, GPSPickUpTime and GPSCompleteTime are not part of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_GPSConsignment(ByVal typTMS_GPSConsignment As cls_TMS_GPSConsignment,
                                          ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Dim sErrorMessage As String = ""

        Try
            With typTMS_GPSConsignment
                If .GPSConsignmentID = "" Then
                    'No GPSConsignmentID
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[GPSConsignmentID] cannot be empty.", Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

                Else
                    If .GPSUnitID = "" Then

                        sErrorMessage = "[GPSUnitID] cannot be empty for consignment " & .GPSConsignmentID & " (consignment ID = " & .LANTAVIAConsignmentID & ", manifest ID = " & .LANTAVIAManifestID & ")."
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, sErrorMessage, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
                    Else

                        ' With a blank status, the row is inserted with GPSJobFound = 0 whatever
                        ' the record held.
                        If .GPSStatus = "" Then
                            .GPSStatus = ""
                            .GPSJobFound = 0
                        End If
                        If .GPSText = "" Then
                            .GPSText = ""
                        End If

                        ' When the tracking ID and manifest ID are both 0, the record is marked as
                        ' not found in LANTAVIA and its changed date is set seven days back. For
                        ' example, an insert at 09:00 on the 15th stores 09:00 on the 8th.
                        If .LANTAVIATrackingID = 0 And .LANTAVIATrackingID = 0 And .LANTAVIAManifestID = 0 Then
                            .LANTAVIAJobFound = 0
                            .LANTAVIAChangedDate = Date.Now.AddDays(-7)
                        Else

                        End If
                        ' Every inserted row starts active, whatever Active value was passed in.
                        .Active = 1

                        ' The order of the bracketed columns here must match the order of the
                        ' VALUES below, one value per column.
                        sSQL = " INSERT INTO [TMS_GPSConsignment] "
                        sSQL &= " ( "
                        sSQL &= "  [GPSConsignmentID] "
                        sSQL &= ", [GPSUnitID] "
                        sSQL &= ", [GPSJobFound] "
                        sSQL &= ", [GPSStatus] "
                        sSQL &= ", [GPSText] "
                        sSQL &= ", [GPSDateTime] "
                        sSQL &= ", [LANTAVIAJobFound] "
                        sSQL &= ", [LANTAVIATrackingID] "
                        sSQL &= ", [LANTAVIAConsignmentID] "
                        sSQL &= ", [LANTAVIAManifestID] "
                        sSQL &= ", [LANTAVIAChangedDate] "
                        sSQL &= ", [ICSGPSRequest] "
                        sSQL &= ", [ICSGPSRequestDate] "
                        sSQL &= ", [Active] "
                        sSQL &= ", [GPSFleetID] "
                        sSQL &= ", [LANTAVIAFleetID] "
                        sSQL &= ", [LANTAVIAUnitID] "
                        sSQL &= ", [LANTAVIAOrderPosition] "
                        sSQL &= ", [GPSOrderPosition] "
                        sSQL &= ", [Processed] "
                        sSQL &= ", [ICSGPSSystemID] "
                        sSQL &= " ) "
                        sSQL &= " VALUES "
                        sSQL &= " ( "
                        ' Text columns go through Str2SQL and dates through Date2SQL. Numeric
                        ' fields are joined as their plain string form, so a GPSJobFound of 1
                        ' appends ", 1".
                        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.GPSConsignmentID)
                        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSUnitID)
                        sSQL &= ", " & .GPSJobFound
                        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSStatus)
                        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSText)
                        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.GPSDateTime)
                        sSQL &= ", " & .LANTAVIAJobFound
                        sSQL &= ", " & .LANTAVIATrackingID
                        sSQL &= ", " & .LANTAVIAConsignmentID
                        sSQL &= ", " & .LANTAVIAManifestID
                        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LANTAVIAChangedDate)
                        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ICSGPSRequest)
                        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ICSGPSRequestDate)
                        sSQL &= ", " & .Active
                        sSQL &= ", " & .GPSFleetID
                        sSQL &= ", " & .LANTAVIAFleetID
                        ' LANTAVIAUnitID is written as text through Str2SQL, even though it sits
                        ' among the numeric IDs.
                        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LANTAVIAUnitID)
                        sSQL &= ", " & .LANTAVIAOrderPosition
                        sSQL &= ", " & .GPSOrderPosition
                        sSQL &= ", " & .Processed
                        sSQL &= ", " & .ICSGPSSystemID

                        sSQL &= " ) "

                    End If
                End If
            End With

        Catch ex As Exception
            ' On an exception the method returns a call to the LogCriticalError procedure, such as
            ' EXEC LogCriticalError 'GetSQL_Insert_TMS_GPSConsignment'. InsertTMS_GPSConsignment
            ' then executes that call in place of an insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Returns UPDATE text that overwrites every mapped column of the row whose ID equals the
    ''' record's ID. If GPSConsignmentID or GPSUnitID is blank, it reports which one and returns an
    ''' empty string. Unlike the insert builder, it changes no fields on the record, and it includes
    ''' the vehicle, driver and three GPS time columns.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_GPSConsignment(ByVal typTMS_GPSConsignment As cls_TMS_GPSConsignment,
                                                            ByVal typConnection As IConnectionVars, ByVal sCalledFrom As String) As String

        Dim sSQL As String = ""

        Try
            With typTMS_GPSConsignment
                If .GPSConsignmentID = "" Then
                    'No GPSConsignmentID
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[GPSConsignmentID] cannot be empty.", Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

                Else
                    If .GPSUnitID = "" Then
                        'No GPSUnitID
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[GPSUnitID] cannot be empty.", Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

                    Else
                        If .GPSStatus = "" Then
                        End If
                        If .GPSText = "" Then
                        End If

                        If .ICSGPSRequest = "" Then
                        End If

                        sSQL = " UPDATE [TMS_GPSConsignment] "
                        sSQL &= " SET "
                        ' Every column is overwritten, including GPSVehicle, GPSDriver and the
                        ' three GPS times. Populate_TMS_GPSConsignment reads those five, so a
                        ' record loaded through it writes back the stored values.
                        sSQL &= "  [GPSConsignmentID] = " & typConnection.dbcConnector.Str2SQL(.GPSConsignmentID)
                        sSQL &= ", [GPSUnitID] = " & typConnection.dbcConnector.Str2SQL(.GPSUnitID)
                        sSQL &= ", [GPSJobFound] = " & .GPSJobFound
                        sSQL &= ", [GPSStatus] = " & typConnection.dbcConnector.Str2SQL(.GPSStatus)
                        sSQL &= ", [GPSText] = " & typConnection.dbcConnector.Str2SQL(.GPSText)
                        sSQL &= ", [GPSDateTime] = " & typConnection.dbcConnector.Date2SQL(.GPSDateTime)
                        sSQL &= ", [LANTAVIAJobFound] = " & .LANTAVIAJobFound
                        sSQL &= ", [LANTAVIATrackingID] = " & .LANTAVIATrackingID
                        sSQL &= ", [LANTAVIAConsignmentID] = " & .LANTAVIAConsignmentID
                        sSQL &= ", [LANTAVIAManifestID] = " & .LANTAVIAManifestID
                        sSQL &= ", [LANTAVIAChangedDate] = " & typConnection.dbcConnector.Date2SQL(.LANTAVIAChangedDate)
                        sSQL &= ", [ICSGPSRequest] = " & typConnection.dbcConnector.Str2SQL(.ICSGPSRequest)
                        sSQL &= ", [ICSGPSRequestDate] = " & typConnection.dbcConnector.Date2SQL(.ICSGPSRequestDate)
                        sSQL &= ", [Active] = " & .Active
                        sSQL &= ", [GPSFleetID] = " & .GPSFleetID
                        sSQL &= ", [LANTAVIAFleetID] = " & .LANTAVIAFleetID
                        sSQL &= ", [LANTAVIAUnitID] = " & typConnection.dbcConnector.Str2SQL(.LANTAVIAUnitID)
                        sSQL &= ", [LANTAVIAOrderPosition] = " & .LANTAVIAOrderPosition
                        sSQL &= ", [GPSOrderPosition] = " & .GPSOrderPosition
                        sSQL &= ", [Processed] = " & .Processed
                        sSQL &= ", [ICSGPSSystemID] = " & .ICSGPSSystemID
                        sSQL &= ", GPSVehicle = " & typConnection.dbcConnector.Str2SQL(.GPSVehicle)
                        sSQL &= ", GPSDriver = " & typConnection.dbcConnector.Str2SQL(.GPSDriver)
                        sSQL &= ", [GPSStartTime] = " & typConnection.dbcConnector.Date2SQL(.GPSStartTime)
                        sSQL &= ", [GPSPickUpTime] = " & typConnection.dbcConnector.Date2SQL(.GPSPickupTime)
                        sSQL &= ", [GPSCompleteTime] = " & typConnection.dbcConnector.Date2SQL(.GPSCompleteTime)

                        ' Only the record ID selects the row; an ID of 42 ends the text with "
                        ' WHERE  [ID]  = 42".
                        sSQL &= " WHERE "
                        sSQL &= " [ID] "
                        sSQL &= " = "
                        sSQL &= .ID
                    End If
                End If
            End With

        Catch ex As Exception

            ' As in the insert builder, an exception yields an EXEC LogCriticalError call naming
            ' this method, and UpdateTMS_GPSConsignment executes it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Only builds the DELETE text for the record's ID; nothing here executes it. For ID 42 the
    ''' result is " DELETE [TMS_GPSConsignment]  WHERE  [ID] = 42", and T-SQL accepts DELETE without
    ''' FROM. An exception returns the LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_GPSConsignment(ByVal typTMS_GPSConsignment As cls_TMS_GPSConsignment,
                                                            ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_TMS_GPSConsignment = ""

        Try
            GetSQL_Delete_TMS_GPSConsignment = " DELETE [TMS_GPSConsignment] "
            GetSQL_Delete_TMS_GPSConsignment &= " WHERE "
            GetSQL_Delete_TMS_GPSConsignment &= " [ID] = " & typTMS_GPSConsignment.ID

        Catch ex As Exception
            GetSQL_Delete_TMS_GPSConsignment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try
    End Function


    ''' <summary>
    ''' Returns a SELECT of the 27 columns that Populate_TMS_GPSConsignment reads, followed by
    ''' sCondition exactly as given. The condition must therefore bring its own leading space and
    ''' keyword, for example " WHERE [ID] = 42". An empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_GPSConsignment(ByVal sCondition As String,
                                            ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [GPSConsignmentID] "
            sSQL &= ", [GPSUnitID] "
            sSQL &= ", [GPSJobFound] "
            sSQL &= ", [GPSStatus] "
            sSQL &= ", [GPSText] "
            sSQL &= ", [GPSDateTime] "
            sSQL &= ", [LANTAVIAJobFound] "
            sSQL &= ", [LANTAVIATrackingID] "
            sSQL &= ", [LANTAVIAConsignmentID] "
            sSQL &= ", [LANTAVIAManifestID] "
            sSQL &= ", [LANTAVIAChangedDate] "
            sSQL &= ", [ICSGPSRequest] "
            sSQL &= ", [ICSGPSRequestDate] "
            sSQL &= ", [Active] "
            sSQL &= ", [GPSFleetID] "
            sSQL &= ", [LANTAVIAFleetID] "
            sSQL &= ", [LANTAVIAUnitID] "
            sSQL &= ", [LANTAVIAOrderPosition] "
            sSQL &= ", [GPSOrderPosition] "
            sSQL &= ", [Processed] "
            sSQL &= ", [ICSGPSSystemID] "
            sSQL &= ", [GPSVehicle] "
            sSQL &= ", [GPSDriver] "
            sSQL &= ", [GPSStartTime] "
            sSQL &= ", [GPSPickUpTime] "
            sSQL &= ", [GPSCompleteTime] "
            sSQL &= " FROM [TMS_GPSConsignment] "
            sSQL &= sCondition

        Catch ex As Exception
            clsCommonFunctions.DebugWriteline("GPSConsignment(278) " & ex.Message)
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload. A Long argument picks
    ''' this overload and a String picks the other. An ID with no matching row yields the unfilled
    ''' record from Populate_TMS_GPSConsignment.
    ''' </summary>
    Public Shared Function GetTMS_GPSConsignment(ByVal lTMS_GPSConsignmentID As Long,
                                                 ByVal typConnection As IConnectionVars) As cls_TMS_GPSConsignment

        ' Assigning a new record first means the function still returns a record if the lookup
        ' throws.
        GetTMS_GPSConsignment = New cls_TMS_GPSConsignment

        Try
            ' For ID 42 the clause passed on is " WHERE [ID] = 42".
            GetTMS_GPSConsignment = GetTMS_GPSConsignment(" WHERE [ID] = " & lTMS_GPSConsignmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try
    End Function


    ''' <summary>
    ''' Runs the SELECT for sSearchClause and maps only row 0. When several rows match, the one
    ''' returned is whichever the database lists first, unless the clause adds an ORDER BY.
    ''' </summary>
    Public Shared Function GetTMS_GPSConsignment(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_GPSConsignment

        GetTMS_GPSConsignment = New cls_TMS_GPSConsignment

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_GPSConsignment(sSearchClause, typConnection)

            GetTMS_GPSConsignment = Populate_TMS_GPSConsignment(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                    ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Clears GPSJobFound on one row or on many. A positive lGPSConsignmentID targets that row ID
    ''' and ignores lGPSSystemID. Otherwise every active row is cleared; when lGPSSystemID is
    ''' positive, only rows of that system or with system 0 are included. For example, (0, 3) ends
    ''' with "WHERE [Active] = 1 AND (ICSGPSSystemID = 0 OR ICSGPSSystemID = 3 )".
    ''' </summary>
    Public Shared Function SetGPSNotFound(ByVal lGPSConsignmentID As Long, ByVal lGPSSystemID As Long, ByVal typConnection As IConnectionVars)

        Dim sSQL As String = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET [GPSJobFound] = 0 "
        ' The UPDATE ... FROM form is T-SQL. The FROM names the same table, so it adds no join.
        sSQL &= " FROM [TMS_GPSConsignment] "
        If lGPSConsignmentID > 0 Then
            sSQL &= "WHERE [ID] = " & lGPSConsignmentID
        Else
            sSQL &= "WHERE [Active] = 1"
            If lGPSSystemID > 0 Then
                sSQL &= " AND (ICSGPSSystemID = 0 OR ICSGPSSystemID = " & lGPSSystemID & " )"
            End If
        End If

        Try
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Resets Processed to 0 using the same targeting as SetGPSNotFound, with one extra case. When
    ''' sType is "manifest", a positive first argument is matched against LANTAVIAManifestID, so
    ''' every row of that manifest is reset. Any other sType matches it against the row ID. A zero
    ''' or negative first argument ignores sType.
    ''' </summary>
    Public Shared Function SetGPSNotProcessed(ByVal lGPSConsignmentID As Long, ByVal lGPSSystemID As Long, ByVal sType As String, ByVal typConnection As IConnectionVars)

        Dim sSQL As String = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET Processed = 0 "
        sSQL &= " FROM [TMS_GPSConsignment] "
        If lGPSConsignmentID > 0 Then
            If sType = "manifest" Then
                sSQL &= "WHERE LANTAVIAManifestID = " & lGPSConsignmentID
            Else
                sSQL &= "WHERE [ID] = " & lGPSConsignmentID
            End If
        Else
            sSQL &= "WHERE [Active] = 1"
            If lGPSSystemID > 0 Then
                sSQL &= " AND (ICSGPSSystemID = 0 OR ICSGPSSystemID = " & lGPSSystemID & " )"
            End If
        End If

        Try
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Queues a 'change' request, stamped with the current local time, on every active row of one
    ''' LANTAVIA consignment whose GPSDateTime falls in the last 24 hours. Called at 14:00, it
    ''' touches rows with a GPSDateTime after 14:00 the day before. Rows inserted by
    ''' Match_TMS_GPSConsignment start with a GPSDateTime one hour in the past, so they qualify for
    ''' about 23 hours unless that time is rewritten. Both times are sent as "yyyy/MM/dd HH:mm:ss"
    ''' strings, not through Date2SQL.
    ''' </summary>
    Public Shared Function SetGPSChanged(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars)

        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_GPSConsignment] "
            sSQL &= " SET ICSGPSRequest = 'change', ICSGPSRequestDate = '" & Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & "'"
            sSQL &= "WHERE [LANTAVIAConsignmentID] = " & lConsignmentID
            ' The cutoff is exactly 24 hours before now, not midnight.
            sSQL &= "AND [Active] = 1 AND GPSDateTime > '" & Format(Date.Now.AddDays(-1), "yyyy/MM/dd HH:mm:ss") & "'"

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Sets Processed = 1 on every row of a manifest when sType is "manifest", and otherwise on the
    ''' single row with that ID. Unlike SetGPSNotProcessed, there is no fallback for a zero
    ''' argument, so 0 simply builds "WHERE [ID] = 0".
    ''' </summary>
    Public Shared Function SetGPSAsProcessed(ByVal lGPSConsignmentID As Long, ByVal sType As String, ByVal typConnection As IConnectionVars)

        Dim sSQL As String = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET "
        sSQL &= " Processed = 1 "
        sSQL &= " FROM [TMS_GPSConsignment] "
        If sType = "manifest" Then
            sSQL &= "WHERE LANTAVIAManifestID = " & lGPSConsignmentID
        Else
            sSQL &= "WHERE [ID] = " & lGPSConsignmentID
        End If

        Try
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Runs three passes and returns True if any row was written, or False on an exception. Pass
    ''' one finds manifest lines that no GPS row tracks yet and picks a GPS-capable fleet for each.
    ''' It then inserts a row queued as "add", or updates the row that already holds that
    ''' consignment number. Pass two re-syncs tracked rows whose line moved, changed manifest or
    ''' order position, or whose GPS job is not found, and queues "change" or "changegps". Pass
    ''' three queues "delete" on rows whose tracking line no longer exists.
    ''' </summary>
    Public Shared Function Match_TMS_GPSConsignment(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As Boolean

        Dim bChanged As Boolean = False
        Dim sSQL As String
        Dim lTmsLineID As Long
        Dim sConsignmentNumber As String
        Dim lManifestID As Long
        Dim lFleetID As Long
        Dim lFleetIDCheck As Long
        Dim sUnitID As String
        Dim lGPSSystemID As Integer
        Dim sGPSUnitID As String
        Dim sAdditionalInfo As String
        Dim dtManifestDate As Date
        Dim typManifestLine As cls_TMS_ManifestLine
        Dim typTMS_Manifest As cls_TMS_Manifest
        Dim typFleet As cls_Fleet
        Dim dstTable As DataSet
        Dim typNewTMSGPSConsignment As cls_TMS_GPSConsignment
        Dim sToday As String
        Dim oToday As Date
        Dim sStartDate As String
        Dim sEndDate As String
        Dim lManifestSTat As Long
        Dim lManifestSTatFin As Long

        Try

            sSQL = ""
            lTmsLineID = 0
            sConsignmentNumber = ""
            lManifestID = 0
            lFleetID = 0
            lFleetIDCheck = 0
            sUnitID = ""
            lGPSSystemID = 0
            sAdditionalInfo = ""
            typManifestLine = New cls_TMS_ManifestLine
            typTMS_Manifest = New cls_TMS_Manifest
            typFleet = New cls_Fleet
            typNewTMSGPSConsignment = New cls_TMS_GPSConsignment
            ' sToday and sEndDate are date-only strings, so the window in the first query starts
            ' at midnight today and stops just before midnight 21 days later.
            sToday = Format(Date.Today, "yyyy/MM/dd")
            oToday = Date.Today
            sStartDate = Format(oToday.AddDays(1), "yyyy/MM/dd")
            sEndDate = Format(Date.Today.AddDays(21), "yyyy/MM/dd")
            lManifestSTat = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 1)
            lManifestSTatFin = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0)

            ' Lists lines on manifests whose estimated start, actual start or entry date falls in
            ' that window. If today is day 1 of a 31-day month, such a date from day 1 up to, but
            ' not including, day 22 qualifies. The NOT EXISTS drops lines whose ID is already
            ' stored as some row's LANTAVIATrackingID. Lines are handled in ascending ID order.
            sSQL = " SELECT TMS_ManifestLine.ID TRKID, TMS_ManifestLine.ManifestFleetID, MANF.FleetID as MANFFleetID, "
            sSQL &= " ManifestID, TMS_Consignment.Consignment_Number ConNum "

            sSQL &= " FROM TMS_ManifestLine "
            sSQL &= " JOIN TMS_Manifest AS MANF ON (MANF.ID = TMS_ManifestLine.ManifestID)"
            sSQL &= " JOIN TMS_Consignment ON (TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID)"
            sSQL &= " WHERE "
            sSQL &= "  (  ( MANF.EstStartDateTime >= '" & sToday & "' AND MANF.EstStartDateTime < '" & sEndDate & "' ) "
            sSQL &= "  OR  ( MANF.ActStartDateTime >= '" & sToday & "' AND MANF.ActStartDateTime < '" & sEndDate & "' ) "
            sSQL &= "  OR  ( MANF.DateEntered >= '" & sToday & "' AND MANF.DateEntered < '" & sEndDate & "' ) "
            sSQL &= " )"
            sSQL &= " AND NOT EXISTS (Select NULL from TMS_GPSConsignment WHERE TMS_GPSConsignment.LANTAVIATrackingID = TMS_ManifestLine.ID) "

            sSQL &= " ORDER BY TMS_ManifestLine.ID "

            dstTable = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTable)
                Case TrueFalseErrorType.FALSE

                Case TrueFalseErrorType.ERROR
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End Select

            ' For each untracked line, the manifest and the line are loaded fresh. sUnitID,
            ' lGPSSystemID and typFleet are reset so nothing carries over from the previous line.
            For Each dtrRow As DataRow In dstTable.Tables(0).Rows
                lTmsLineID = dtrRow.Item("TRKID")
                lManifestID = dtrRow.Item("ManifestID")
                sConsignmentNumber = dtrRow.Item("ConNum")

                typTMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False)
                typManifestLine = clsManifestLine.GetTMS_ManifestLine(lTmsLineID, typConnection)
                sUnitID = ""
                lGPSSystemID = 0
                typFleet = New cls_Fleet
                ' The fleet is chosen in this order: the manifest's FleetID, then the line's
                ' ManifestFleetID, then the first fleet listed for the manifest in
                ' TMS_ManifestFleet that has a GPS unit or a GPS system ID, ordered by system then
                ' unit. A failure in that last lookup is swallowed and leaves the fleet at 0.
                lFleetID = typTMS_Manifest.FleetID
                If lFleetID = 0 Then
                    lFleetID = typManifestLine.ManifestFleetID
                End If
                If lFleetID = 0 Then
                    sSQL = " SELECT TOP 1 FleetID FROM TMS_ManifestFleet "
                    sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                    sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lManifestID
                    sSQL &= " AND (Fleet.GPSUnit > ' ' OR Fleet.GPSSystemID > 0) "
                    sSQL &= " ORDER BY GPSSystemID, GPSUnit "
                    Try
                        dstTable = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dstTable) = TrueFalseErrorType.FALSE Then
                            lFleetID = dstTable.Tables(0).Rows(0).Item("FleetID")
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' A fleet is kept only if its trimmed GPSUnit is non-empty and its GPSSystemID is
                ' non-zero. Otherwise the fleet drops to 0 and the line is skipped without a row.
                ' The fallback query accepted either condition, but this check needs both.
                If lFleetID <> 0 Then
                    typFleet = clsFleet.GetFleet(lFleetID, typConnection)
                    If typFleet.GPSUnit.Trim <= "" Or typFleet.GPSSystemID = 0 Then
                        lFleetID = 0
                    End If
                End If
                If lFleetID <> 0 Then
                    ' The GPS row is keyed by the consignment number, not by the line ID. If a row
                    ' already holds this number, for example because the consignment sits on
                    ' another line, that row is loaded and repointed to the current line, and no
                    ' second row is inserted.
                    sGPSUnitID = sConsignmentNumber
                    typNewTMSGPSConsignment = GetTMS_GPSConsignment(" WHERE GPSConsignmentID = " & typConnection.dbcConnector.Str2SQL(sGPSUnitID), typConnection)
                    With typNewTMSGPSConsignment
                        If .LANTAVIAUnitID <> typFleet.GPSUnit Then
                            clsCommonFunctions.DebugWriteline("clsGPSConsignment(582) change unit:" & .LANTAVIAUnitID & " " & sUnitID & " " & .LANTAVIAConsignmentID)
                        End If
                        ' These LANTAVIA-side fields always come from the current line and fleet.
                        ' LANTAVIAChangedDate takes the line's LastMovementDate without the
                        ' one-second offset that pass two adds.
                        .LANTAVIAUnitID = typFleet.GPSUnit.Trim
                        .GPSConsignmentID = sGPSUnitID
                        .ICSGPSRequestDate = Date.Now
                        .LANTAVIATrackingID = typManifestLine.ID
                        .LANTAVIAConsignmentID = typManifestLine.ConsignmentID
                        .LANTAVIAManifestID = typManifestLine.ManifestID
                        .LANTAVIAFleetID = lFleetID
                        .ICSGPSSystemID = typFleet.GPSSystemID
                        .LANTAVIAChangedDate = typManifestLine.LastMovementDate
                        .LANTAVIAOrderPosition = typManifestLine.OrderPosition
                        .ICSGPSRequest = "change"
                        ' For an existing row, the request stays "change" when the fleet's unit
                        ' matches the stored GPSUnitID and becomes "changegps" when it differs.
                        If .LANTAVIAUnitID <> .GPSUnitID Then .ICSGPSRequest = "changegps"

                        ' An ID of 0 or less means the lookup found no row, so the GPS-side fields
                        ' are given starting values.
                        If .ID <= 0 Then
                            ' GPSDateTime is set an hour back, so a row created at 09:00 stores
                            ' 08:00.
                            .GPSDateTime = Date.Now.AddHours(-1)
                            .GPSJobFound = 0
                            .GPSStatus = ""
                            .GPSText = ""
                            .GPSFleetID = 0
                            ' A new record is always queued as "add", which overrides the change
                            ' or changegps set just above. GPSUnitID is then set to the same unit
                            ' as LANTAVIAUnitID.
                            .ICSGPSRequest = "add"
                            .GPSOrderPosition = .LANTAVIAOrderPosition
                            .GPSUnitID = typFleet.GPSUnit.Trim
                        Else
                        End If
                        ' Both branches mark the LANTAVIA job as found and reset Processed to 0.
                        .LANTAVIAJobFound = 1
                        .Processed = 0
                    End With
                    ' When the line's ID is non-zero, the insert builder's seven-day back-dating
                    ' is not triggered, so LANTAVIAChangedDate keeps the line's LastMovementDate.
                    If typNewTMSGPSConsignment.ID <= 0 Then
                        InsertTMS_GPSConsignment(typNewTMSGPSConsignment, typConnection)
                    Else
                        UpdateTMS_GPSConsignment(typNewTMSGPSConsignment, typConnection, "Match_TMS_GPSConsignment1")
                    End If
                    ' True is recorded once a write has been attempted for the line; the Boolean
                    ' from Insert or Update is not consulted.
                    bChanged = True
                End If


            Next

            'Update [TMS_GPSConsignment] if [TMS_ManifestLine].[LastMovementDate] changed because consignment has been scanned
            sSQL = " SELECT  TMS_ManifestLine.ID TRKID, TMS_ManifestLine.ManifestID, "
            sSQL &= " TMS_GPSConsignment.ID as GPSID"
            sSQL &= " FROM [TMS_ManifestLine] "
            sSQL &= " JOIN TMS_GPSConsignment ON TMS_ManifestLine.ID = TMS_GPSConsignment.LANTAVIATrackingID "
            sSQL &= " JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_GPSConsignment.LANTAVIAManifestID "
            ' Only rows whose stored LANTAVIAManifestID points at a manifest entered today or
            ' later are checked. Such a row qualifies if the line moved after LANTAVIAChangedDate,
            ' now sits on another manifest, or has an order position that differs from
            ' GPSOrderPosition. It also qualifies if GPSJobFound is 0.
            sSQL &= " WHERE TMS_Manifest.DateEntered >= " & typConnection.dbcConnector.Date2SQL(Today)
            sSQL &= " AND (TMS_ManifestLine.LastMovementDate > TMS_GPSConsignment.LANTAVIAChangedDate "
            sSQL &= " OR TMS_ManifestLine.ManifestID <> TMS_GPSConsignment.LANTAVIAManifestID "
            sSQL &= " OR TMS_ManifestLine.OrderPosition <> TMS_GPSConsignment.GPSOrderPosition "
            sSQL &= " OR TMS_GPSConsignment.GPSJobFound = 0 "
            sSQL &= " )"
            sSQL &= " ORDER BY TMS_ManifestLine.ID "

            Try
                dstTable = typConnection.dbcConnector.GetDataSet(sSQL)
            Catch ex As Exception
            End Try

            ' For each candidate, the line and the GPS row are reloaded by ID. The fleet and GPS
            ' system start from the values stored on the row.
            For Each dtrRow As DataRow In dstTable.Tables(0).Rows
                lTmsLineID = dtrRow.Item("TRKID")
                lManifestID = dtrRow.Item("ManifestID")
                Dim lTMSGPSCon As Long = dtrRow.Item("GPSID")
                typManifestLine = clsManifestLine.GetTMS_ManifestLine(lTmsLineID, typConnection)
                typNewTMSGPSConsignment = GetTMS_GPSConsignment(lTMSGPSCon, typConnection)
                lFleetID = typNewTMSGPSConsignment.LANTAVIATrackingID
                lFleetID = typNewTMSGPSConsignment.LANTAVIAFleetID
                lGPSSystemID = typNewTMSGPSConsignment.ICSGPSSystemID
                dtManifestDate = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False).DateEntered.Date
                ' A record is skipped only when the GPS job is not found and one of two cases
                ' holds. Either the GPS status is deleted or completed, or nothing on the line has
                ' changed and the manifest was entered before today. dtManifestDate comes from the
                ' line's current manifest, which can differ from the LANTAVIAManifestID the query
                ' joined on.
                If typNewTMSGPSConsignment.GPSJobFound = 0 AndAlso
                ((typNewTMSGPSConsignment.GPSStatus = "deleted" Or typNewTMSGPSConsignment.GPSStatus = "completed") OrElse
                 ((typManifestLine.LastMovementDate <= typNewTMSGPSConsignment.LANTAVIAChangedDate And
                   typManifestLine.ManifestID = typNewTMSGPSConsignment.LANTAVIAManifestID And
                   typManifestLine.OrderPosition = typNewTMSGPSConsignment.GPSOrderPosition) AndAlso
                  dtManifestDate < Date.Today)) Then
                    Continue For
                End If

                sAdditionalInfo = " "
                If typNewTMSGPSConsignment.GPSJobFound = 0 Then
                    sAdditionalInfo = " GPSJobFound=0 "
                End If
                If typManifestLine.LastMovementDate > typNewTMSGPSConsignment.LANTAVIAChangedDate Then
                    sAdditionalInfo &= " LastMovementvChanged:" & Format(typManifestLine.LastMovementDate, "yyyy/MM/dd HH:mm:ss")
                End If
                If typManifestLine.ManifestID <> typNewTMSGPSConsignment.LANTAVIAManifestID Then
                    sAdditionalInfo &= " ManifestID changed:" & typManifestLine.ManifestID
                End If
                If typManifestLine.OrderPosition <> typNewTMSGPSConsignment.GPSOrderPosition Then
                    sAdditionalInfo &= " Order position changed to:" & typManifestLine.OrderPosition
                End If
                sUnitID = ""

                ' The row's stored fleet is tried first, but only if it is still listed in
                ' TMS_ManifestFleet for the line's current manifest. Its GPS unit and system then
                ' come from the Fleet table.
                sSQL = " SELECT TOP 1 Fleet.GPSUnit, FleetID, Fleet.GPSSystemID "
                sSQL &= " FROM [TMS_ManifestFleet] "
                sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lManifestID
                sSQL &= " AND Fleet.ID = " & lFleetID
                dstTable = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dstTable) = TrueFalseErrorType.FALSE Then
                    With dstTable.Tables(0).Rows(0)
                        sUnitID = .Item("GPSUnit").ToString
                        lGPSSystemID = .Item("GPSSystemID").ToString
                    End With
                End If

                ' Fall back to the first GPS-capable fleet on the manifest. If none is found
                ' either, LANTAVIAUnitID is cleared, and the request becomes changegps whenever
                ' GPSUnitID is set.
                If sUnitID = "" Then
                    sSQL = " SELECT TOP 1 Fleet.GPSUnit, Fleet.ID, Fleet.GPSSystemID  "
                    sSQL &= " FROM [TMS_ManifestFleet] "
                    sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                    sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lManifestID
                    sSQL &= " AND (Fleet.GPSUnit > ' ' OR Fleet.GPSSystemID > 0)  "
                    sSQL &= " ORDER BY GPSSystemID, GPSUnit "
                    dstTable = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dstTable) = TrueFalseErrorType.FALSE Then
                        With dstTable.Tables(0).Rows(0)
                            sUnitID = .Item("GPSUnit").ToString
                            lFleetID = .Item("ID")
                            lGPSSystemID = .Item("GPSSystemID")
                        End With
                    End If

                End If
                ' The row is repointed to the line's current manifest, fleet, system and unit, and
                ' queued as "change".
                With typNewTMSGPSConsignment
                    .LANTAVIATrackingID = typManifestLine.ID
                    .LANTAVIAConsignmentID = typManifestLine.ConsignmentID
                    .LANTAVIAManifestID = lManifestID
                    .LANTAVIAFleetID = lFleetID
                    .ICSGPSSystemID = lGPSSystemID
                    .LANTAVIAUnitID = sUnitID
                    .ICSGPSRequest = "change"
                    .ICSGPSRequestDate = Date.Now
                    .LANTAVIAChangedDate = typManifestLine.LastMovementDate
                    ' Adding one second makes the stored LANTAVIAChangedDate strictly later than
                    ' LastMovementDate, so the "LastMovementDate > LANTAVIAChangedDate" test in the
                    ' query above stays false until the line moves again more than a second later.
                    ' For example, a movement at 10:15:30.4 stores 10:15:31.4.
                    .LANTAVIAChangedDate = .LANTAVIAChangedDate.AddSeconds(1)
                    If .LANTAVIAUnitID <> .GPSUnitID Then .ICSGPSRequest = "changegps"
                    .LANTAVIAJobFound = 1
                    .Processed = 0

                End With
                ' Pass two only updates, never inserts, since every candidate came from an
                ' existing row ID.
                UpdateTMS_GPSConsignment(typNewTMSGPSConsignment, typConnection, "Match_TMS_GPSConsignment2")
                bChanged = True

            Next

            ' Finds rows whose LANTAVIATrackingID matches no manifest line. Rows already queued
            ' for delete that are still active and unprocessed are left out, so a pending delete
            ' is not restamped on every run.
            sSQL = " SELECT TMS_GPSConsignment.ID as GPSID "
            sSQL &= " FROM TMS_GPSConsignment "
            sSQL &= " WHERE NOT EXISTS (Select NULL from TMS_ManifestLine WHERE TMS_ManifestLine.ID = TMS_GPSConsignment.LANTAVIATrackingID ) "
            sSQL &= " AND NOT (ICSGPSRequest = 'delete' AND Active = 1 AND Processed = 0) "
            sSQL &= " ORDER BY TMS_GPSConsignment.ID "

            dstTable = typConnection.dbcConnector.GetDataSet(sSQL)

            For Each dtrRow As DataRow In dstTable.Tables(0).Rows
                typNewTMSGPSConsignment = GetTMS_GPSConsignment(CLng(dtrRow.Item("GPSID")), typConnection)

                ' Each orphan is queued as delete, made active, marked not found on the LANTAVIA
                ' side and set unprocessed.
                With typNewTMSGPSConsignment
                    .ICSGPSRequest = "delete"
                    .ICSGPSRequestDate = Date.Now
                    .LANTAVIAJobFound = 0
                    .Active = 1
                    .Processed = 0

                End With
                UpdateTMS_GPSConsignment(typNewTMSGPSConsignment, typConnection, "Match_TMS_GPSConsignment3")
                bChanged = True

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
            ' Any exception ends the run and returns False, even if rows were already written
            ' earlier in it.
            Return False

        End Try

        Return bChanged

    End Function


    ''' <summary>
    ''' Works in two steps. First it deletes every row where both GPSJobFound and LANTAVIAJobFound
    ''' are 0. It then walks rows one at a time in ID order and queues "delete" on each row with
    ''' GPSJobFound = 1 that passes two checks. Its manifest status must differ from the
    ''' MANIFEST_STATUS parameter. Its LANTAVIAChangedDate, ICSGPSRequestDate and GPSDateTime must
    ''' all fall before midnight seven days ago.
    ''' </summary>
    Public Shared Function DeleteOldGPSConsignment(ByVal typConnection As IConnectionVars)

        Dim sSQL As String = ""
        Dim lManifestStatusID As Long = 0
        Dim lID As Long = 0
        Dim typTMSGPSConsignment As New cls_TMS_GPSConsignment
        Dim dstTable As DataSet
        ' Holds the date seven days back as "yyyy/MM/dd". On the 15th it is the 8th, so the
        ' comparisons below exclude anything from midnight on the 8th onward.
        Dim sToday As String = Format(Date.Today.AddDays(-7), "yyyy/MM/dd")
        Try
            ' If the parameter lookup fails, the status stays 0, and the filter then keeps only
            ' manifests whose StatusID is not 0.
            lManifestStatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 1)
        Catch ex As Exception

        End Try
        sSQL = " Delete From TMS_GPSConsignment "
        ' This removes rows outright when neither side has the job, whatever Processed or
        ' ICSGPSRequest hold. A record queued for delete by Match_TMS_GPSConsignment has
        ' LANTAVIAJobFound = 0, so it disappears here if GPSJobFound is also 0. Inserts with no
        ' tracking or manifest ID match too once GPSJobFound is 0.
        sSQL &= " WHERE GPSJobFound = 0 "
        sSQL &= " AND LANTAVIAJobFound = 0 "

        Try
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 ex, Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        ' Starting at -1 lets the first query search from the lowest IDs. Each pass then asks for
        ' the first qualifying ID above the last one handled, so no row is handled twice. The loop
        ' ends when the query returns nothing or fails.
        lID = -1
        Do While lID <> 0
            sSQL = " SELECT TOP 1 TMS_GPSConsignment.ID GPSID "
            sSQL &= " FROM TMS_GPSConsignment "
            ' The extra conditions sit in the JOIN's ON clause; for an inner join this filters the
            ' same way a WHERE would.
            sSQL &= " JOIN TMS_Manifest ON (TMS_Manifest.ID = LANTAVIAManifestID)"
            sSQL &= " AND TMS_Manifest.StatusID <> " & lManifestStatusID
            sSQL &= " AND TMS_GPSConsignment.ID > " & lID
            sSQL &= " AND TMS_GPSConsignment.LANTAVIAChangedDate < '" & sToday & "'"
            sSQL &= " AND TMS_GPSConsignment.ICSGPSRequestDate < '" & sToday & "'"
            sSQL &= " AND TMS_GPSConsignment.GPSDateTime < '" & sToday & "'"
            sSQL &= " AND TMS_GPSConsignment.GPSJobfound = 1 "
            sSQL &= " ORDER BY TMS_GPSConsignment.ID "
            Try
                dstTable = typConnection.dbcConnector.GetDataSet(sSQL)
                lID = 0
                If typConnection.dbcConnector.DatasetIsEmpty(dstTable) = TrueFalseErrorType.FALSE Then
                    lID = dstTable.Tables(0).Rows(0).Item("GPSID")
                Else

                End If
            Catch ex As Exception
                clsCommonFunctions.DebugWriteline("clsGPSConsignment (837):" & ex.Message)
                lID = 0
            End Try
            If lID <= 0 Then Exit Do
            typTMSGPSConsignment = GetTMS_GPSConsignment(lID, typConnection)
            ' Only the request and its date change, and the rest of the row is written back as
            ' loaded. The new request date also takes the row out of this query's date filter.
            typTMSGPSConsignment.ICSGPSRequest = "delete"
            typTMSGPSConsignment.ICSGPSRequestDate = Date.Now
            UpdateTMS_GPSConsignment(typTMSGPSConsignment, typConnection, "DeleteOldGPSConsignment")
        Loop

    End Function

End Class
