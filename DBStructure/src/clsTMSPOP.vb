' Loads, saves and processes proof-of-pickup records from the TMS_POP table. Each record holds a
' driver, a reason, a position, an optional signature image, a consignment or transport package, a
' manifest and several dates. The shared data methods build SQL text with the GetSQL_* functions,
' run it through typConnection.dbcConnector, and map DataSet rows onto cls_TMSPOP objects; the
' list loader also attaches each record's unprocessed item lines. ProcessPDAPickups walks every
' unprocessed record and turns each item line into tracking statuses, barcode scan logs, events,
' fleet records and reprice requests, then stamps the lines and the record as processed.
' StartProcessPDAPickups wraps that run for an instance, raising events and then closing and
' disposing the connection. Failures go to typConnection.chlHandler.Err_Handler instead of
' propagating, so callers receive blank objects, empty strings or False.
Option Explicit On

Imports LANTAVIA
Imports Microsoft.VisualBasic.FileIO
Imports LANTAVIA.Interfaces
Imports System.Runtime.InteropServices
Imports LANTAVIA.Enums
Imports LANTAVIA.Utilities
Imports System.Reflection
Imports LANTAVIA.UI.Windows.Forms
Imports LANTAVIA.Entities
Imports System.Diagnostics.EventLog

''' <summary>
''' The data functions are shared and stateless; only _typConsignmentDefaults is shared state. The
''' two events and StartProcessPDAPickups need an instance.
''' </summary>
Public Class clsTMSPOP
    Public Shared Function Get_Unprocessed_POPs() As List(Of clsTMSPOP)
    End Function
    ''' <summary>
    ''' Maps every row of the first table to a cls_TMSPOP. An empty dataset gives an empty list. On
    ''' an exception, the rows mapped before the failing one stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_TMS_POPs(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMSPOP)
        Dim lstUserRoles As New List(Of cls_TMSPOP)
        Dim enumDatasetIsEmpty As TrueFalseErrorType

        Try
            enumDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty returns three states: Error_ reports the connector's stored
            ' exception, True_ leaves the list empty, and False_ maps the rows.
            Select Case enumDatasetIsEmpty
                Case TrueFalseErrorType.Error_
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True_
                    'Do nothing
                Case TrueFalseErrorType.False_
                    'Process rows
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typItem As New cls_TMSPOP
                        With dtrRow
                            ' ID, driver, reason, position, consignment, manifest and package
                            ' columns are assigned without a DBNull check, so a null in any of
                            ' them throws and ends the loop through the Catch.
                            typItem.ID = .Item("ID")
                            typItem.DriverID = .Item("DriverID")
                            typItem.ReasonID = .Item("ReasonID")
                            typItem.ReasonNote = .Item("ReasonNote").ToString
                            typItem.Lat = .Item("Lat")
                            typItem.Long = .Item("Long")
                            ' The stored signature is binary, so it is turned back into an image;
                            ' a null column leaves Signature as Nothing, which the insert and
                            ' update builders read as "no signature".
                            If Not IsDBNull(.Item("Signature")) Then
                                typItem.Signature = clsImages.BytesToImage(CType(.Item("Signature"), Byte()), typConnection)
                            Else
                                typItem.Signature = Nothing
                            End If
                            typItem.ConsignmentID = .Item("ConsignmentID")
                            typItem.ManifestID = .Item("ManifestID")
                            ' Null date columns are skipped, so those properties keep the Date
                            ' default of year 1. ProcessPDAPickups tests DateArrived.Year > 1 to
                            ' tell a real arrival date from this default.
                            If Not IsDBNull(.Item("DateTime")) Then typItem.DateTime = .Item("DateTime")
                            If Not IsDBNull(.Item("DateArrived")) Then typItem.DateArrived = .Item("DateArrived")
                            If Not IsDBNull(.Item("ProcessedDatetime")) Then typItem.ProcessedDatetime = .Item("ProcessedDatetime")
                            typItem.TransportPackageID = .Item("TransportPackageID")
                            ' Only item lines whose ProcessedDateTime is still null are attached.
                            ' For ID 42 the clause is " WHERE TMS_POP_CNItemLine.POPID = 42 AND
                            ' TMS_POP_CNItemLine.ProcessedDateTime IS NULL". Lines stamped by an
                            ' earlier run are therefore never handed back to ProcessPDAPickups.
                            typItem.POPCNItemLines = clsTMSPOPCNItemLine.GetTMS_POP_CNItemLines(" WHERE TMS_POP_CNItemLine.POPID = " & typItem.ID.ToString & " AND TMS_POP_CNItemLine.ProcessedDateTime IS NULL", typConnection)

                            lstUserRoles.Add(typItem)
                        End With
                    Next
            End Select

        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        Populate_TMS_POPs = lstUserRoles
    End Function
    ''' <summary>
    ''' Maps the single row at iRow, first row by default, and does not load POPCNItemLines. An
    ''' empty dataset or an iRow past the last row returns a new blank object with ID 0, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function Populate_TMS_POP(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMSPOP
        Dim typTMS_POP As New cls_TMSPOP
        Dim enumDatasetIsEmpty As TrueFalseErrorType

        Try
            enumDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case enumDatasetIsEmpty
                Case TrueFalseErrorType.Error_
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True_
                    'Do nothing
                Case TrueFalseErrorType.False_
                    'Process the row
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTMS_POP.ID = .Item("ID")
                        typTMS_POP.DriverID = .Item("DriverID")
                        typTMS_POP.ReasonID = .Item("ReasonID")
                        typTMS_POP.ReasonNote = .Item("ReasonNote").ToString
                        typTMS_POP.Lat = .Item("Lat")
                        typTMS_POP.Long = .Item("Long")
                        If Not IsDBNull(.Item("Signature")) Then
                            typTMS_POP.Signature = clsImages.BytesToImage(CType(.Item("Signature"), Byte()), typConnection)
                        Else
                            typTMS_POP.Signature = Nothing
                        End If
                        typTMS_POP.ConsignmentID = .Item("ConsignmentID")
                        typTMS_POP.ManifestID = .Item("ManifestID")
                        If Not IsDBNull(.Item("DateTime")) Then typTMS_POP.DateTime = .Item("DateTime")
                        If Not IsDBNull(.Item("DateArrived")) Then typTMS_POP.DateArrived = .Item("DateArrived")
                        If Not IsDBNull(.Item("ProcessedDatetime")) Then typTMS_POP.ProcessedDatetime = .Item("ProcessedDatetime")
                        typTMS_POP.TransportPackageID = .Item("TransportPackageID")
                    End With
            End Select

        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        Populate_TMS_POP = typTMS_POP
    End Function
    ''' <summary>
    ''' Runs the UPDATE in its own transaction and returns True only when both the execution and the
    ''' commit succeed. A failure at either step, or any exception, rolls back and reports through
    ''' Err_Handler.
    ''' </summary>
    Public Shared Function UpdateTMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As IConnectionVars) As Boolean
        Dim bProceed As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' Set the sql
            sSQL = clsTMSPOP.GetSQL_Update_TMS_POP(typTMS_POP, typConnection)
            ' The signature is sent as the @POPImage parameter because image bytes cannot be
            ' written into SQL text. GetSQL_Update_TMS_POP adds "[Signature] = @POPImage" under
            ' the same test, so the parameter and the SQL stay in step.
            If typTMS_POP.Signature IsNot Nothing Then
                Dim htParams As New Hashtable

                htParams("@POPImage") = clsImages.ImageToBytes(typTMS_POP.Signature, EImageDocType.POP, typConnection)

                bProceed = typConnection.dbcConnector.ExecTransaction(sSQL, htParams)
            Else
                bProceed = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bProceed Then
                ' The commit result replaces bProceed, so a failed commit still reaches the
                ' rollback below.
                bProceed = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bProceed Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        UpdateTMS_POP = bProceed
    End Function
    Public Shared Function InsertTMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As IConnectionVars) As Boolean
        Dim bProceed As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' Set the sql
            sSQL = clsTMSPOP.GetSQL_Insert_TMS_POP(typTMS_POP, typConnection)
            If typTMS_POP.Signature IsNot Nothing Then
                Dim htParams As New Hashtable

                htParams("@POPImage") = clsImages.ImageToBytes(typTMS_POP.Signature, EImageDocType.POP, typConnection)

                bProceed = typConnection.dbcConnector.ExecTransaction(sSQL, htParams)
            Else
                bProceed = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bProceed Then
                bProceed = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bProceed Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it is reported, so a later
                ' GetErrorException check does not see this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Exc As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        InsertTMS_POP = bProceed
    End Function
    ''' <summary>
    ''' Builds the INSERT text. ID is not in the column list, so the key comes from the table. An
    ''' empty ReasonNote is reported and yields "" with no SQL built.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_POP
                If typTMS_POP.ReasonNote = "" Then
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[ReasonNote] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [TMS_POP] "
                sSQL += " ( "
                sSQL += "  [DriverID] "
                sSQL += ", [ReasonID] "
                sSQL += ", [ReasonNote] "
                sSQL += ", [Lat] "
                sSQL += ", [Long] "
                sSQL += ", [ConsignmentID] "
                sSQL += ", [ManifestID] "
                sSQL += ", [DateTime] "
                sSQL += ", [DateArrived] "
                sSQL += ", [ProcessedDatetime] "
                sSQL += ", [TransportPackageID] "
                ' The column list and the VALUES list both test Signature, so a record without an
                ' image gets neither the [Signature] column nor the @POPImage placeholder.
                If typTMS_POP.Signature IsNot Nothing Then
                    sSQL += ", [Signature] "
                End If
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .DriverID.ToString
                sSQL += ", " & .ReasonID.ToString
                ' ReasonNote goes through Str2SQL and the three dates through Date2SQL. Numeric
                ' fields are written as their ToString text.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                sSQL += ", " & .Lat.ToString
                sSQL += ", " & .Long.ToString
                sSQL += ", " & .ConsignmentID.ToString
                sSQL += ", " & .ManifestID.ToString
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateTime)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateArrived)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                sSQL += ", " & .TransportPackageID.ToString
                If typTMS_POP.Signature IsNot Nothing Then
                    sSQL += ", @POPImage "
                End If
                sSQL += " ) "
            End With
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        GetSQL_Insert_TMS_POP = sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID, keyed on [ID]. When Signature is
    ''' Nothing the [Signature] column is left out, so the stored image is kept.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_POP
                sSQL = " UPDATE [TMS_POP] "
                sSQL += " SET "
                sSQL += "  [DriverID] = " & .DriverID.ToString
                sSQL += ", [ReasonID] = " & .ReasonID.ToString
                sSQL += ", [ReasonNote] = " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                sSQL += ", [Lat] = " & .Lat.ToString
                sSQL += ", [Long] = " & .Long.ToString
                If typTMS_POP.Signature IsNot Nothing Then
                    ' This placeholder must match the "@POPImage" key that UpdateTMS_POP adds to
                    ' its parameter table.
                    sSQL += ", [Signature]  = @POPImage"
                End If
                sSQL += ", [ConsignmentID] = " & .ConsignmentID.ToString
                sSQL += ", [ManifestID] = " & .ManifestID.ToString
                sSQL += ", [DateTime] = " & typConnection.dbcConnector.Date2SQL(.DateTime)
                sSQL += ", [DateArrived] = " & typConnection.dbcConnector.Date2SQL(.DateArrived)
                sSQL += ", [ProcessedDatetime] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                sSQL += ", [TransportPackageID] = " & .TransportPackageID.ToString
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += .ID.ToString
            End With
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        GetSQL_Update_TMS_POP = sSQL
    End Function
    ''' <summary>
    ''' Only returns the DELETE text for the record's ID; nothing here runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_POP] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_POP.ID.ToString
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        GetSQL_Delete_TMS_POP = sSQL
    End Function
    ''' <summary>
    ''' Returns the SELECT for all TMS_POP columns with sCondition appended after " FROM [TMS_POP]
    ''' ". The condition must be a complete clause such as "WHERE [ID] = 7"; an empty condition
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_POP(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [DriverID] "
            sSQL += ", [ReasonID] "
            sSQL += ", [ReasonNote] "
            sSQL += ", [Lat] "
            sSQL += ", [Long] "
            sSQL += ", [Signature] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [ManifestID] "
            sSQL += ", [DateTime] "
            sSQL += ", [DateArrived] "
            sSQL += ", [ProcessedDatetime] "
            sSQL += ", [TransportPackageID] "
            sSQL += " FROM [TMS_POP] "
            sSQL += sCondition
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        GetSQL_TMS_POP = sSQL
    End Function
    ''' <summary>
    ''' Turns the ID into " WHERE [ID] = 7" for ID 7 and delegates to the string overload. A missing
    ''' row gives a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_POP(ByVal lTMS_POPID As Long, ByVal typConnection As IConnectionVars) As cls_TMSPOP
        Dim typTMS_POP As New cls_TMSPOP

        Try
            typTMS_POP = GetTMS_POP(" WHERE [ID] = " & lTMS_POPID.ToString, typConnection)
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        GetTMS_POP = typTMS_POP
    End Function
    ''' <summary>
    ''' Selects with the caller's clause and maps only the first returned row, without item lines.
    ''' Extra matches are ignored.
    ''' </summary>
    Public Shared Function GetTMS_POP(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMSPOP
        Dim typTMS_POP As New cls_TMSPOP

        Try
            ' Define and execute a sql string to select the matching rows
            Dim sSQL As String = ""

            sSQL = clsTMSPOP.GetSQL_TMS_POP(typConnection, sSearchClause)

            typTMS_POP = Populate_TMS_POP(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        GetTMS_POP = typTMS_POP
    End Function
    ''' <summary>
    ''' Selects with the caller's clause and maps every row through Populate_TMS_POPs, so each
    ''' record arrives with its unprocessed item lines.
    ''' </summary>
    Public Shared Function GetTMS_POPs(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMSPOP)
        Dim typTMS_POP As New List(Of cls_TMSPOP)

        Try
            ' Define and execute a sql string to select the matching rows
            Dim sSQL As String = ""

            sSQL = clsTMSPOP.GetSQL_TMS_POP(typConnection, sSearchClause)

            typTMS_POP = Populate_TMS_POPs(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        GetTMS_POPs = typTMS_POP
    End Function

    ''' <summary>
    ''' Consignment default values, created on the first ProcessPDAPickups call and kept for later
    ''' calls. Its Connection is reassigned on every run so lookups use the current connection.
    ''' </summary>
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Carries the consignment IDs collected during a run that need repricing.
    ''' </summary>
    Public Event ConsignmentRepriceRequired(ByVal sender As Object, ByVal e As RepriceRequiredEventArgs)
    Public Event ProcessingComplete As EventHandler
    ''' <summary>
    ''' Runs ProcessPDAPickups and returns its Boolean as an Object; when an exception reaches the
    ''' Catch, nothing is returned, so the result is Nothing. The connection is closed and disposed
    ''' on both paths, so the caller must not reuse it afterwards.
    ''' </summary>
    Public Function StartProcessPDAPickups(ByVal typConnection As IConnectionVars) As Object
        Try
            Dim lstRepriceConsignments As New List(Of Long)

            ' ProcessPDAPickups replaces lstRepriceConsignments through ByRef, so the list read
            ' below is the one it filled.
            Dim bSuccessfullyCompleted As Boolean = ProcessPDAPickups(typConnection, lstRepriceConsignments)

            ' The reprice event is raised only when at least one consignment was collected; it
            ' fires before the connection is disposed, so handlers receive a live typConnection.
            If lstRepriceConsignments.Count > 0 Then
                RaiseEvent ConsignmentRepriceRequired(Me, New RepriceRequiredEventArgs(lstRepriceConsignments, typConnection))
            End If

            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                CType(typConnection, IDisposable).Dispose()
            Else
                ' With no connector left, the run is recorded in the local Windows Application
                ' event log. The event source is registered first if it does not yet exist on this
                ' machine.
                If Not SourceExists("LANTAVIA", ".") Then CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                Dim typLogEvent As EventLog = New EventLog("Application", ".", "LANTAVIA")
                typLogEvent.WriteEntry(MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.Error)
            End If

            RaiseEvent ProcessingComplete(Me, New EventArgs)
            Return bSuccessfullyCompleted
        Catch Exc As Exception
            Dim sErr As String
            ' When no handler is available, the method name, application folder, whether
            ' typConnection itself is Nothing, and the full exception text are written to the
            ' event log.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                sErr = ""
                sErr = MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sErr &= " is not nothing "
                Else
                    sErr &= " is nothing "
                End If
                sErr &= String.Format(", error received is: {0}{1}", System.Environment.NewLine, Exc.ToString)
                If Not SourceExists("LANTAVIA", ".") Then CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                Dim typLogEvent As EventLog = New EventLog("Application", ".", "LANTAVIA")
                typLogEvent.WriteEntry(sErr, EventLogEntryType.Error)
            Else
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            End If
            ' Dispose leaves dbcConnector Nothing, so a connection already closed above is not
            ' closed again.
            If typConnection IsNot Nothing AndAlso typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                CType(typConnection, IDisposable).Dispose()
            End If
            ' ProcessingComplete is raised on the failure path as well, so listeners always see
            ' the end of a run.
            RaiseEvent ProcessingComplete(Me, New EventArgs)
        End Try
    End Function
    ''' <summary>
    ''' Processes every unprocessed record in turn. For each: record its manifest, resolve the
    ''' driver's user, set the pickup arrival date, act on each item line by its reason, handle
    ''' reprice and extra charges, then stamp the record. Rejected pickups are removed and alerted
    ''' after all records. The result is whatever bSuccess last held, so it reflects the most recent
    ''' step; with no unprocessed records it stays False.
    ''' </summary>
    Public Shared Function ProcessPDAPickups(ByVal typConnection As IConnectionVars, ByRef lstRepriceConsignments As List(Of Long)) As Boolean
        Dim bSuccess As Boolean = False
        ' The logged-in user is saved so the Finally block can restore it after this run switches
        ' chlHandler.UserID to each driver's user.
        Dim lMySelectedUserID As Long = typConnection.chlHandler.UserID

        Try
            Dim lstManifestIDs As New List(Of Long)
            Dim lThisUserID As Long = 0
            Dim lDriverID As Long = 0
            Dim typTrackingParams As New clsTrackingParams(typConnection)
            Dim lstRejectPickupJobs As New List(Of Long)
            Dim lstRejectPickupManifestLineTrackings As New List(Of Long)
            Dim sManifestSQL As String = ""
            Dim bRepriceConsignment As Boolean = False
            Dim dicDepotsByManifestID As New Dictionary(Of Long, cls_TMS_Manifest)

            ' The caller's list is replaced, not appended to, so IDs passed in are discarded.
            lstRepriceConsignments = New List(Of Long)

            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If
            _typConsignmentDefaults.Connection = typConnection

            ' Clears any earlier connector error so the GetErrorException checks in this run only
            ' see failures from this run.
            typConnection.dbcConnector.ClearErrorException()

            ' Each record arrives with only its unprocessed item lines attached.
            Dim lstPOPs = GetTMS_POPs("WHERE ProcessedDateTime IS NULL", typConnection)

            For Each typTMS_POP In lstPOPs
                ' Each distinct manifest is loaded once. The manifest supplies ToDepotID for
                ' package fleet tracking later, and the ID list drives the next-job check at the
                ' end.
                If Not lstManifestIDs.Contains(typTMS_POP.ManifestID) Then
                    lstManifestIDs.Add(typTMS_POP.ManifestID)
                    dicDepotsByManifestID.Add(typTMS_POP.ManifestID, DBStructure.clsTMS_Manifest.GetTMS_Manifest(typTMS_POP.ManifestID, typConnection, True))
                End If
                ' A user lookup is repeated only when the driver changes, the driver is 0, or the
                ' last lookup gave no user. Consecutive POPs from the same driver reuse the cached
                ' user. The chosen user is written to chlHandler.UserID so that the later
                ' tracking, scan and event calls run under the driver's user. It is set back
                ' when the method ends.
                If typTMS_POP.DriverID <> lDriverID Or typTMS_POP.DriverID = 0 Or lThisUserID = 0 Then
                    ' Get the ManifestLineID
                    Dim lManifestLineID As Long
                    ' The first item line's ManifestLineID lets GetUserID_FromDriver find the
                    ' driver through the manifest when DriverID is 0. A record with no lines
                    ' passes 0, and with driver 0 that yields user 0.
                    If typTMS_POP.POPCNItemLines.Count > 0 Then
                        lManifestLineID = typTMS_POP.POPCNItemLines(0).ManifestLineID
                    Else
                        lManifestLineID = 0
                    End If

                    lThisUserID = GetUserID_FromDriver(typTMS_POP.DriverID, lManifestLineID, typConnection)
                    lDriverID = typTMS_POP.DriverID
                    ' CInt throws an OverflowException for a user ID above Int32.MaxValue, which
                    ' ends the run through the Catch.
                    typConnection.chlHandler.UserID = CInt(lThisUserID)
                End If

                ' Year 1 is the Date default left by a null DateArrived column, so only a loaded
                ' arrival date updates the consignment. It is written in "yyyy/MM/dd HH:mm:ss"
                ' form together with the resolved user.
                If typTMS_POP.DateArrived.Year > 1 Then
                    'Update the pickup arrived date for the consignment
                    If typTMS_POP.TransportPackageID > 0 Then
                        ' For a transport package, every consignment joined to the package through
                        ' TMS_TransportPackageLine gets the arrival date; otherwise only the
                        ' record's own consignment is updated.
                        sManifestSQL = "Update TMS_Consignment Set PickupArrivedDate = '" & Format(typTMS_POP.DateArrived, "yyyy/MM/dd HH:mm:ss") & "'"
                        sManifestSQL &= ", PickupArrivedUserID = " & lThisUserID
                        sManifestSQL &= " FROM TMS_Consignment "
                        sManifestSQL &= " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.ConsignmentID = TMS_Consignment.ID"
                        sManifestSQL &= " WHERE TMS_TransportPackageLine.TransportPackageID = " & typTMS_POP.TransportPackageID
                    Else
                        sManifestSQL = "Update TMS_Consignment Set PickupArrivedDate = '" & Format(typTMS_POP.DateArrived, "yyyy/MM/dd HH:mm:ss") & "'"
                        sManifestSQL &= ", PickupArrivedUserID = " & lThisUserID
                        sManifestSQL &= " Where ID = " & typTMS_POP.ConsignmentID
                    End If
                    ' A failed update is reported, but the record's item lines are still
                    ' processed.
                    bSuccess = typConnection.dbcConnector.ExecSQL(sManifestSQL)
                    If Not bSuccess Then
                        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If  'if the date arrived is less or equal to "1/1/01" then do nothing

                ' These dictionaries are recreated for each record and keyed by the record's
                ' single ConsignmentID. Every line of one record therefore shares one GUID per
                ' event kind, which ties that record's events together.
                Dim dicEventGUIDsByConsignmentID = New Dictionary(Of Long, Guid)
                Dim dicTailliftEventGUIDsByConsignmentID = New Dictionary(Of Long, Guid)
                Dim dicExchangeableEventGuidsByConsignmentID = New Dictionary(Of Long, Guid)

                ' For a transport package (TransportPackageID > 0), the package-wide steps run
                ' only for the first item line. For a plain consignment (ID 0), every line takes
                ' its own actions.
                Dim blnFirstLineAction As Boolean = True

                For Each typTMSPopCNItemLine In typTMS_POP.POPCNItemLines
                    ' The consignment is fetched fresh for each item line.
                    Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typTMS_POP.ConsignmentID, typConnection, True, False)

                    Dim blnDirectDelivery = typConsignment.DirectDeliveryFlag
                    Dim typCNItemLine As cls_TMS_CNItemLine = clsCNItemLine.GetTMS_CNItemLine(typTMSPopCNItemLine.CNItemLineID, typConnection)

                    ' A line ReasonID of 0 means a successful pickup. Any other value is resolved
                    ' to a parameter name and matched against the not-picked-up and reject
                    ' reasons; any other name leaves the line without an outcome action.
                    If typTMSPopCNItemLine.ReasonID = 0 Then
                        'Successful Pick-up
                        Dim typManifestLine As cls_TMS_ManifestLine = clsManifestLine.GetTMS_ManifestLine(typTMSPopCNItemLine.ManifestLineID, typConnection)
                        ' For later lines of a package this block is skipped, and bSuccess keeps
                        ' the value from the previous step.
                        If typTMS_POP.TransportPackageID = 0 OrElse blnFirstLineAction = True Then
                            ' The new tracking status depends on the manifest line type:
                            ' PickupEmptyContainer becomes PickupPerformed, CollectEmptyContainer
                            ' becomes BackloadPickupPerformed, and every other type becomes
                            ' DeliveryPerformed.
                            If typManifestLine.ManifestType = e_ManifestType.PickupEmptyContainer Then
                                bSuccess = clsTMS_Manifest.SetManifestLineTo(typTMSPopCNItemLine.ManifestLineID, e_TrackingStatus.PickupPerformed, typTrackingParams, typTMSPopCNItemLine._FreightTypeID, typConnection, False, 0)
                            ElseIf typManifestLine.ManifestType = e_ManifestType.CollectEmptyContainer Then
                                bSuccess = clsTMS_Manifest.SetManifestLineTo(typTMSPopCNItemLine.ManifestLineID, e_TrackingStatus.BackloadPickupPerformed, typTrackingParams, typTMSPopCNItemLine._FreightTypeID, typConnection, False, 0)
                            Else
                                bSuccess = clsTMS_Manifest.SetManifestLineTo(typTMSPopCNItemLine.ManifestLineID, e_TrackingStatus.DeliveryPerformed, typTrackingParams, typTMSPopCNItemLine._FreightTypeID, typConnection, False, 0)
                            End If
                        End If

                        If bSuccess Then

                            ' Check if the tail lift and sideloaders on pickup flags changed and if so update the consignment and create events where necessary
                            If clsClientPreferences.GetClientPrefDefaultID("PDA_SHOW_TAIL_LIFT_CHECKBOXES", typConnection) = clsYesNoVar.Yes(typConnection) AndAlso typTMSPopCNItemLine._ConsignmentID > 0 _
                                AndAlso Not lstRepriceConsignments.Contains(typTMSPopCNItemLine._ConsignmentID) Then

                                ' Runs only when the tail-lift preference is Yes, the line has a
                                ' consignment and that consignment is not already queued for
                                ' reprice. Each flag entered on the device that differs from the
                                ' consignment's stored flag is passed to ChangePickupUnloadFlags
                                ' together with lstRepriceConsignments.
                                If typTMSPopCNItemLine.TailLiftOnPickupFlag <> typTMSPopCNItemLine._ConsignTailLiftOnPickupFlag Then
                                    bSuccess = clsTMSPOD.ChangePickupUnloadFlags("TailLiftOnPickupFlag", typTMSPopCNItemLine._ConsignmentID, typTMSPopCNItemLine.TailLiftOnPickupFlag, typConnection, lstRepriceConsignments)
                                End If
                                If typTMSPopCNItemLine.SideLoaderOnPickupFlag <> typTMSPopCNItemLine._ConsignSideLoaderOnPickupFlag Then
                                    bSuccess = clsTMSPOD.ChangePickupUnloadFlags("SideLoaderOnPickupFlag", typTMSPopCNItemLine._ConsignmentID, typTMSPopCNItemLine.SideLoaderOnPickupFlag, typConnection, lstRepriceConsignments)
                                End If
                            End If

                            If typTMS_POP.TransportPackageID > 0 Then
                                ' Package-wide scan logs and DeliveryCompleted events are written
                                ' once per package, under the resolved user.
                                If blnFirstLineAction Then
                                    'Event and barcode scans for package 
                                    Call clsTransportPackage.CreateBarcodeScanLogs(typConnection, typTMS_POP.TransportPackageID, eBarcodeScanAction.DelPerformed, typTMS_POP.ManifestID, lThisUserID)
                                    Call clsEvent.CreateTransportPackageConsignmentEvents(eEventType.DeliveryCompleted, typTMS_POP.TransportPackageID, typTMS_POP.ManifestID, typConnection, typConnection.dbcConnector.IsInTransaction)

                                End If
                            Else 'Consignment pickup
                                ' A line tied to an item logs that item's barcode through the
                                ' local helper; a line without one logs at consignment level
                                ' through clsTMSPOD.
                                If typTMSPopCNItemLine.CNItemLineID > 0 Then
                                    bSuccess = InsertBarcodeScanLog(typConnection, typCNItemLine.Barcode, typTMS_POP.ConsignmentID, typTMS_POP.ManifestID, typTMSPopCNItemLine.ManifestLineID, eBarcodeScanAction.DelPerformed, lDriverID, lThisUserID)
                                Else
                                    bSuccess = clsTMSPOD.InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction, typTMS_POP.ConsignmentID, typTMS_POP.ManifestID, eBarcodeScanAction.DelPerformed, 0)
                                End If


                                ' Adds the GUID on first use, so every DeliveryCompleted event for
                                ' this consignment in this record reuses it.
                                If Not dicEventGUIDsByConsignmentID.ContainsKey(typTMS_POP.ConsignmentID) Then
                                    dicEventGUIDsByConsignmentID.Add(typTMS_POP.ConsignmentID, Guid.NewGuid)
                                End If
                                Call clsEvent.CreateConsignmentEvent(eEventType.DeliveryCompleted, typTMS_POP.ConsignmentID, typTMSPopCNItemLine.CNItemLineID, typTMS_POP.ManifestID, dicEventGUIDsByConsignmentID(typTMS_POP.ConsignmentID), typConnection, typConnection.dbcConnector.IsInTransaction, typTMSPopCNItemLine.ManifestLineID, 0)

                                ' The consignment is fetched again after the scan and event
                                ' writes. A positive StockOrderID adds an
                                ' ExchangeableItemCollected event under its own GUID, carrying the
                                ' stock order ID.
                                typConsignment = clsConsignment.GetConsignment(typTMS_POP.ConsignmentID, typConnection, True, False)

                                If typConsignment.StockOrderID > 0 Then
                                    If Not dicExchangeableEventGuidsByConsignmentID.ContainsKey(typTMS_POP.ConsignmentID) Then
                                        dicExchangeableEventGuidsByConsignmentID.Add(typTMS_POP.ConsignmentID, Guid.NewGuid)
                                    End If
                                    Call clsEvent.CreateConsignmentEvent(eEventType.ExchangeableItemCollected, typTMS_POP.ConsignmentID, typTMSPopCNItemLine.CNItemLineID, typTMS_POP.ManifestID, dicExchangeableEventGuidsByConsignmentID(typTMS_POP.ConsignmentID), typConnection, typConnection.dbcConnector.IsInTransaction, typTMSPopCNItemLine.ManifestLineID, typConsignment.StockOrderID)
                                End If

                            End If


                        End If
                    ElseIf clsParamVar.GetParamName(typConnection, typTMSPopCNItemLine.ReasonID) = "PDA_NOT_PICKEDUP_REASON" Then
                        'Unsuccessful Pick-up

                        If typTMS_POP.TransportPackageID = 0 OrElse blnFirstLineAction = True Then
                            ' Only lines of a consignment, or the first line of a package, set the
                            ' NotPickedUp status; later package lines count as successful so the
                            ' logging below still runs.
                            bSuccess = clsTMS_Manifest.SetManifestLineTo(typTMSPopCNItemLine.ManifestLineID, e_TrackingStatus.NotPickedUp, typTrackingParams, typTMSPopCNItemLine._FreightTypeID, typConnection, False, 0)
                        Else
                            bSuccess = True
                        End If

                        If bSuccess Then
                            If typTMS_POP.TransportPackageID > 0 Then
                                'Event and barcode scans for package    
                                Call clsTransportPackage.CreateBarcodeScanLogs(typConnection, typTMS_POP.TransportPackageID, eBarcodeScanAction.NotPickedUp, typTMS_POP.ManifestID, lThisUserID)
                                Call clsEvent.CreateTransportPackageConsignmentEvents(eEventType.UnableToPickup, typTMS_POP.TransportPackageID, typTMS_POP.ManifestID, typConnection, typConnection.dbcConnector.IsInTransaction)

                            Else
                                If typTMSPopCNItemLine.CNItemLineID > 0 Then
                                    bSuccess = InsertBarcodeScanLog(typConnection, typCNItemLine.Barcode, typTMS_POP.ConsignmentID, typTMS_POP.ManifestID, typTMSPopCNItemLine.ManifestLineID, eBarcodeScanAction.NotPickedUp, lDriverID, lThisUserID)
                                Else
                                    bSuccess = clsTMSPOD.InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction, typTMS_POP.ConsignmentID, typTMS_POP.ManifestID, eBarcodeScanAction.NotPickedUp, 0)
                                End If

                                If Not dicEventGUIDsByConsignmentID.ContainsKey(typTMS_POP.ConsignmentID) Then
                                    dicEventGUIDsByConsignmentID.Add(typTMS_POP.ConsignmentID, Guid.NewGuid)
                                End If
                                Call clsEvent.CreateConsignmentEvent(eEventType.UnableToPickup, typTMS_POP.ConsignmentID, typTMSPopCNItemLine.CNItemLineID, typTMS_POP.ManifestID, dicEventGUIDsByConsignmentID(typTMS_POP.ConsignmentID), typConnection, typConnection.dbcConnector.IsInTransaction, typTMSPopCNItemLine.ManifestLineID, 0)

                                ' When the DISALLOW_CONSIGNMENT_REATTEMPT default is Yes, the
                                ' consignment is closed as NotPickedUp with NoCharge and queued
                                ' for reprice. A ConsignPickupUndelivered event is then added
                                ' under its own GUID.
                                If _typConsignmentDefaults.GetValue_DefaultValue("DISALLOW_CONSIGNMENT_REATTEMPT") = clsYesNoVar.Yes(typConnection) Then
                                    If bSuccess Then
                                        'Update the consignment and mark it as undeliverable
                                        bSuccess = clsConsignment.UpdateConsigmmentStatus(typTMS_POP.ConsignmentID, eConsignOperStatus.NotPickedUp, typConnection, eConsignFinStatus.NoCharge, False, False, DateTime.MinValue, -1)
                                        'to set PopUpRepriceOnSave flag whenever necessary (before changes, it did not happen always)
                                        bRepriceConsignment = True
                                        If Not lstRepriceConsignments.Contains(typTMS_POP.ConsignmentID) Then lstRepriceConsignments.Add(typTMS_POP.ConsignmentID)

                                    End If
                                    If bSuccess Then
                                        If Not dicTailliftEventGUIDsByConsignmentID.ContainsKey(typTMS_POP.ConsignmentID) Then
                                            dicTailliftEventGUIDsByConsignmentID.Add(typTMS_POP.ConsignmentID, Guid.NewGuid)
                                        End If
                                        Call clsEvent.CreateConsignmentEvent(eEventType.ConsignPickupUndelivered, typTMS_POP.ConsignmentID, typTMSPopCNItemLine.CNItemLineID, typTMS_POP.ManifestID, dicTailliftEventGUIDsByConsignmentID(typTMS_POP.ConsignmentID), typConnection, typConnection.dbcConnector.IsInTransaction, typTMSPopCNItemLine.ManifestLineID, 0)
                                    End If
                                End If
                            End If
                        End If
                    ElseIf clsParamVar.GetParamName(typConnection, typTMSPopCNItemLine.ReasonID) = "PDA_REJECT_PICKUP_REASON" Then
                        'Rejected pickups get removed from the manifest during end processing, like pickup reattempts. 
                        If typTMS_POP.TransportPackageID = 0 OrElse blnFirstLineAction Then
                            ' Rejected lines are only collected here. Their tracking is removed
                            ' and the depot alerted after every record has been processed; each
                            ' record ID is listed once.
                            lstRejectPickupManifestLineTrackings.Add(typTMSPopCNItemLine.ManifestLineID)
                            If Not lstRejectPickupJobs.Contains(typTMS_POP.ID) Then lstRejectPickupJobs.Add(typTMS_POP.ID)
                        End If
                    End If

                    If typTMS_POP.TransportPackageID > 0 Then
                        ' Package lines mark the package NotActualDelivered. Only the first line
                        ' adds a package fleet record, which uses the depot from the manifest
                        ' loaded earlier; consignment lines add a consignment fleet record for
                        ' each line.
                        clsTransportPackage.UpdateTMS_TransportPackageStatus(typTMS_POP.TransportPackageID, eTransportPackageStatus.NotActualDelivered, typConnection, False)
                        'Fleet tracking update for transport package manifest
                        If blnFirstLineAction Then clsTMS_FleetTracking.CreateLatestTrackingRecordForFleetFromPackage(typConnection, typTMS_POP.TransportPackageID, typTMS_POP.DateArrived, typTMS_POP.ManifestID, dicDepotsByManifestID(typTMS_POP.ManifestID).ToDepotID, False)
                    Else
                        'Fleet tracking update for individual consignment manifest
                        clsTMS_FleetTracking.CreateLatestTrackingRecordForFleet(typConnection, typTMS_POP.ConsignmentID, typTMS_POP.DateArrived, typTMS_POP.ManifestID, 0, 0)
                    End If

                    ' TMSPOPCNItemLine are updated after the CreateTransportPackageConsignmentEvents call queries the ConsignmentID and ManifestLineID 
                    typTMSPopCNItemLine.ProcessedDatetime = Now
                    ' Stamping and saving the line excludes it from later runs, because the
                    ' item-line loader only selects lines whose ProcessedDateTime is null.
                    clsTMSPOPCNItemLine.UpdateTMS_POP_CNItemLine(typTMSPopCNItemLine, typConnection)

                    ' Cleared after the first line so the package-wide steps above are not
                    ' repeated.
                    blnFirstLineAction = False
                Next

                'only need reprice ONCE
                If typTMS_POP.DateArrived.Year > 1 AndAlso _typConsignmentDefaults.GetValue_DefaultValue("PRICE_BY_PICKUP_DATE") = clsYesNoVar.Yes(typConnection) AndAlso Not lstRepriceConsignments.Contains(typTMS_POP.ConsignmentID) Then
                    ' Queued only when an arrival date exists, the PRICE_BY_PICKUP_DATE default is
                    ' Yes, and the consignment is not already in the reprice list.
                    Call clsConsignment.QueueForReprice(typTMS_POP.ConsignmentID, typConnection)

                End If

                'POD processing indicates success 
                'need to delete the extra charges
                If bSuccess Then
                    ' Runs only if the most recent step succeeded. The driver's extra charges for
                    ' this record are saved first, and only after a successful save are the
                    ' PDA_DriverExtraCharges rows for this record deleted.
                    bSuccess = clsTMSPOD.SaveDriverExtraCharges("", typTMS_POP.ID, typConnection, bRepriceConsignment)
                    If bSuccess Then
                        sManifestSQL = "DELETE FROM PDA_DriverExtraCharges WHERE POPID= " & typTMS_POP.ID.ToString
                        bSuccess = typConnection.dbcConnector.ExecSQL(sManifestSQL)
                    End If
                    ' The reprice flag adds the consignment here if the earlier steps have not
                    ' already listed it.
                    If bRepriceConsignment AndAlso Not lstRepriceConsignments.Contains(typTMS_POP.ConsignmentID) Then lstRepriceConsignments.Add(typTMS_POP.ConsignmentID)
                End If

                'Success is not required at this level - prefer to return a value to indicate success
                typTMS_POP.ProcessedDatetime = Now
                ' The record is stamped even when its steps failed, and the update result is
                ' ignored. The "ProcessedDateTime IS NULL" query will therefore not pick it up
                ' again.
                Call DBStructure.clsTMSPOP.UpdateTMS_POP(typTMS_POP, typConnection)
            Next

            ' Both lists grow together in the reject branch, so this runs when any line was
            ' rejected. The depot alert is sent only after the tracking removal succeeds.
            If lstRejectPickupManifestLineTrackings.Count > 0 And lstRejectPickupJobs.Count > 0 Then
                bSuccess = clsTMS_Manifest.RemoveAnyStatusTrackingFromManifest(lstRejectPickupManifestLineTrackings, 0, typTrackingParams, typConnection, False)
                If Not bSuccess Then
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                Else
                    'Depot alerts for rejected pickups 
                    clsTMSPOD.SendDepotRejectPickupAlert(lstRejectPickupJobs, typConnection)
                End If
            End If

            ' Runs once for each distinct manifest seen in this run, after all records are done.
            For Each lManifestID In lstManifestIDs
                'Check for next job sms (for drivers connected to a booking <taxi ride or similar> not xcs jobs)
                clsTMS_Manifest.CheckForNextJobSMSAfterPickupOrDelivery(lManifestID, typConnection)
            Next
        Catch Exc As Exception
            ' An exception ends the whole run; records already stamped stay processed.
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        Finally
            ' Set the user id back, after an exception too
            typConnection.chlHandler.UserID = CInt(lMySelectedUserID)
        End Try

        ' Returns the last value bSuccess held.
        ProcessPDAPickups = bSuccess
    End Function
    ''' <summary>
    ''' Fills a scan log through GetBarcodeScanLog and, if that succeeds, writes it through
    ''' clsTMSPOD within the connector's current transaction state. Returns False on any failure.
    ''' </summary>
    Protected Shared Function InsertBarcodeScanLog(ByVal typConnection As IConnectionVars, ByVal sBarcode As String, ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal lManifestLineID As Long, ByVal eAction As eBarcodeScanAction, ByVal lDriverID As Long, ByVal lUserID As Long) As Boolean
        Dim bSuccess As Boolean = True

        Try
            'Get the insert string for both barcode log and barcode log line
            Dim typLog As New cls_BarcodeScanLog
            bSuccess = GetBarcodeScanLog(typConnection, typLog, sBarcode, lConsignmentID, lManifestID, lManifestLineID, eAction, lDriverID, lUserID)

            If bSuccess Then
                bSuccess = clsTMSPOD.InsertBarcodeScanLog(typLog, typConnection, typConnection.dbcConnector.IsInTransaction)
            End If

        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Sets the barcode, the current time, the user and the manifest on typLog, with warehouse and
    ''' depot fixed at 0. Only these fields are assigned here.
    ''' </summary>
    Protected Shared Function GetBarcodeScanLog(ByVal typConnection As IConnectionVars, ByRef typLog As cls_BarcodeScanLog, ByVal sBarcode As String, ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal lManifestLineID As Long, ByVal eAction As eBarcodeScanAction, ByVal lDriverID As Long, ByVal lUserID As Long) As Boolean
        Dim bSuccess As Boolean = True

        Try
            With typLog
                .Barcode = sBarcode
                .ScanDate = DateTime.Now
                .UserID = lUserID
                .WarehouseID = 0
                .DepotID = 0
                .ManifestID = lManifestID
                ' The scan action ID is the BARCODE_SCAN_ACTION parameter whose NumField1 equals
                ' the enum's integer value.
                .ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", CInt(eAction), ReturnTypes.NumField1, False)
            End With
        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Finds the user linked to a driver and returns 0 when none is found. Users are ordered by
    ''' Active, then PDAUserFlag, both descending, so an active PDA user comes first.
    ''' </summary>
    Protected Shared Function GetUserID_FromDriver(ByVal lDriverID As Long, ByVal lManifestLineID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lUserID As Long = 0

        Try
            Dim sbSQL As String = ""
            If lManifestLineID > 0 And lDriverID = 0 Then
                sbSQL = "select  (Select top 1 ID FROM [User] WHERE DriverID = MNF.DriverID Order by Active DESC, PDAUserFlag DESC) as UserID "
                sbSQL &= ", MNF.DriverID "
                sbSQL &= " FROM TMS_ManifestLine MFL"
                sbSQL &= " JOIN TMS_Manifest MNF on MNF.ID = MFL.ManifestID"
                sbSQL &= " WHERE MFL.ID = " & lManifestLineID
                Dim dtsUser As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsUser) = TrueFalseErrorType.False_ Then
                    lUserID = CType(dtsUser.Tables(0).Rows(0)("UserID"), Long)
                    lDriverID = CType(dtsUser.Tables(0).Rows(0)("DriverID"), Long)
                End If
                Return lUserID
            ElseIf lDriverID > 0 Then
                sbSQL = "SELECT ID " & _
                        " FROM [User]" & _
                        " WHERE DriverID = " & lDriverID.ToString
                sbSQL &= " Order by Active DESC, PDAUserFlag DESC "
                Dim dtsUser As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsUser) = TrueFalseErrorType.False_ Then
                    lUserID = CType(dtsUser.Tables(0).Rows(0)(0), Long)
                End If
            Else
                ' Neither a driver nor a manifest line gives 0, and the caller then treats the
                ' user as not found.
                Return 0
            End If


        Catch Exc As Exception
            Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
        End Try

        Return lUserID

    End Function


End Class
