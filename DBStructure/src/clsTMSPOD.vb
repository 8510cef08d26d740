' Reads signed proof-of-delivery records from TMS_POD and processes queued handheld (PDA) updates:
' deliveries, non-deliveries, additional PODs and rejected pickups. StartProcessPDADeliveries and
' StartProcessRejectPickups are the instance entry points. Each one runs its shared worker, closes
' and disposes the connection, and raises ProcessingComplete. ProcessPDADeliveries first loads the
' shared condition and record-lock IDs through PopulateConsignmentVariables. It then handles each
' queue header in its own transaction and does the follow-up work (alerts, POD printing and
' emailing, manifest auto-complete, SMS checks) only after the database work. All fields are
' Shared, so every instance and every caller share the loaded IDs and default readers.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Raised by StartProcessPDADeliveries with the consignment IDs that the delivery handlers
    ''' collected. It is raised only when processing returned True and at least one ID was gathered.
    ''' </summary>
    Public Event ConsignmentRepriceRequired As ConsignmentRepriceRequiredEventHandler
    ''' <summary>
    ''' The short, damaged and late IDs are the PDA_POD_CONDITION_TYPE param IDs whose Numfield1 is
    ''' 1, 2 and 3, loaded by PopulateConsignmentVariables. They stay 0 until that runs and keep
    ''' their last values between runs.
    ''' </summary>
    Private Shared _lDlvShortID As Long
    Private Shared _lDlvDamagedID As Long
    Private Shared _lDlvLateID As Long
    ''' <summary>
    ''' Record lock type ID for consignments (eRecordLockType.CNID), loaded alongside the condition
    ''' IDs.
    ''' </summary>
    Private Shared _lConsignmentRecordLockTypeID As Long
    ''' <summary>
    ''' Replaced with an empty list for every queue header. If it holds any manifest line IDs after
    ''' that header's commit, and EMAILALERT_NON_DELIVERED_CONSIGNMENTS allows it, a depot
    ''' non-delivery alert is sent.
    ''' </summary>
    Private Shared _lManifestLineIDsNotDelivered As List(Of Long)

    ''' <summary>
    ''' Shared default-value readers. Both constructors overwrite them for every instance.
    ''' ProcessPDADeliveries recreates the manifest reader on demand when it is Nothing.
    ''' </summary>
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
    Private Shared _typManifestDefaults As clsDefaultValueVar

    Private Shared _sPODPrintLocation As String = ""
    Private Shared _sPODFileNameFormat As String = ""

    ''' <summary>
    ''' Clears the shared default readers. Because they are Shared, this also affects any other
    ''' instance already in use.
    ''' </summary>
    Public Sub New()
        _typConsignmentDefaults = Nothing
        _typManifestDefaults = Nothing
    End Sub

    ''' <summary>
    ''' Builds default-value readers for the CONSIGNMENT and MANIFEST keys on the given connection,
    ''' replacing the shared ones.
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
        _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
    End Sub

    ''' <summary>
    ''' sWhere is appended as is after "FROM TMS_POD ", so it must carry its own WHERE keyword. Only
    ''' the first returned row is read. On no rows or a query error, a new empty cls_TMS_POD comes
    ''' back, and errors are reported through Err_Handler instead of being thrown.
    ''' </summary>
    Public Shared Function GetTMSPOD(ByVal sWhere As String, typConnection As IConnectionVars, Optional bGetImage As Boolean = True, Optional bFlipImage As Boolean = True) As cls_TMS_POD

        Dim sSQL As String = ""
        Dim TMSPOD As New cls_TMS_POD

        Dim ds As DataSet
        Dim img As Image

        Try
            sSQL = " SELECT "
            sSQL &= " ID "
            sSQL &= ", DriverID "
            sSQL &= ", DateSigned "
            sSQL &= ", ReceivedBy "
            sSQL &= ", ConditionID "
            sSQL &= ", Lat "
            sSQL &= ", Long "
            sSQL &= ", SignatureImage "
            sSQL &= ", PDAUID "
            sSQL &= " FROM TMS_POD "
            sSQL &= sWhere
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns a three-way result: Error, False meaning rows exist, and True
            ' meaning empty. The True case falls through and returns the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' Only SignatureImage and PDAUID are null-checked. A DBNull in any other
                    ' column makes its conversion throw, and the outer Catch reports it and
                    ' returns the partly filled object.
                    With ds.Tables(0).Rows(0)
                        TMSPOD.ID = CLng(.Item("ID"))
                        TMSPOD.DriverID = CLng(.Item("DriverID"))
                        TMSPOD.DateSigned = CDate(.Item("DateSigned"))
                        TMSPOD.ReceivedBy = CStr(.Item("ReceivedBy"))
                        TMSPOD.ConditionID = CLng(.Item("ConditionID"))
                        TMSPOD.Latitude = CDbl(.Item("Lat"))
                        TMSPOD.Longitude = CDbl(.Item("Long"))
                        TMSPOD.SignatureImage = Nothing
                        If Not IsDBNull(.Item("SignatureImage")) And bGetImage Then
                            img = clsImages.BytesToImage(ds.Tables(0).Rows(0)("SignatureImage"), typConnection)
                            TMSPOD.SignatureImage = img
                        End If

                        If Not IsDBNull(.Item("PDAUID")) Then
                            TMSPOD.PDAUID = CStr(.Item("PDAUID"))
                        End If
                    End With
            End Select

            ' Rotation has its own Try, so a failure here only writes a debug line and the record
            ' is still returned. The 180-degree turn changes the image in place and happens only
            ' when both bGetImage and bFlipImage are True.
            Try
                If bGetImage And bFlipImage And Not TMSPOD.SignatureImage Is Nothing Then
                    TMSPOD.SignatureImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
                End If
            Catch ex As Exception
                clsCommonFunctions.DebugWriteline("Cant flip")
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return TMSPOD

    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object. It holds the Boolean from
    ''' ProcessPDADeliveries on success. The Catch path reaches the end without a Return, so callers
    ''' then get Nothing. On success the connection is closed and disposed here, so the caller must
    ''' not reuse typConnection afterwards.
    ''' </summary>
    Public Function StartProcessPDADeliveries(ByVal typConnection As IConnectionVars)
        Try
            Dim lstRepriceConsignments As New List(Of Long)

            Dim bDeliveries As Boolean = ProcessPDADeliveries(typConnection, lstRepriceConsignments)

            If bDeliveries AndAlso lstRepriceConsignments.Count > 0 Then
                RaiseEvent ConsignmentRepriceRequired(Me, New RepriceRequiredEventArgs(lstRepriceConsignments, typConnection))
            End If

            ' A connection whose dbcConnector is Nothing is treated as already disposed. This is
            ' logged to the Windows Application event log under the LANTAVIA source, and the
            ' source is created first if it does not exist.
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' If there is no database connection, we know that because there was no COM port in the config file.
                ' We then use the EventLogger to inform the user of this, no need to scare them with a messagebox and
                ' in a lot of scenarios there is no use checking if the LANTAVIA console is running as it could be using the
                ' Telnet connection to the db inside the network.
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim eventLogger As New EventLog("Application", ".", "LANTAVIA")
                eventLogger.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.[Error])

            End If
            ' ProcessingComplete is raised on both the success path and the Catch path.
            RaiseEvent ProcessingComplete(Me, New EventArgs)

            Return bDeliveries
        Catch ex As Exception

            Dim sMessage As String

            ' When the error handler cannot be used, the message goes to the event log instead. It
            ' records whether typConnection itself was Nothing and the full exception text.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                sMessage = ""
                sMessage = System.Reflection.MethodBase.GetCurrentMethod.Name() & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sMessage &= " is not nothing "
                Else
                    sMessage &= " is nothing "
                End If
                sMessage &= $", error received is: {System.Environment.NewLine}{ex.ToString()}"

                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim eventLogger As New EventLog("Application", ".", "LANTAVIA")
                eventLogger.WriteEntry(sMessage, EventLogEntryType.Error)

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If

            ' Dispose leaves dbcConnector Nothing, so a connection already closed above is not
            ' closed again.
            If typConnection IsNot Nothing AndAlso typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            End If

            RaiseEvent ProcessingComplete(Me, New EventArgs)

        End Try
    End Function

    ''' <summary>
    ''' Returns True when no queue header has items. On the Error case it returns False without
    ''' reporting. Otherwise the result is that of the last header processed. For example, with
    ''' three headers where the second fails its commit, the second is rolled back and the third
    ''' succeeds, so True is returned. lstRepriceConsignments is replaced with a new list, so any
    ''' list the caller passed in is discarded.
    ''' </summary>
    Public Shared Function ProcessPDADeliveries(ByVal typConnection As IConnectionVars, ByRef lstRepriceConsignments As List(Of Long)) As Boolean
        Dim bReturn As Boolean = False
        Dim lUserID As Long
        Dim bInTransaction As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            Dim lstConsignmentIDs As New List(Of Long)
            Dim lstManifestIDs As New List(Of Long)
            Dim lstLocalManifestID As New List(Of Long)
            Dim dsQueuedManifests As DataSet
            ' The caller's user ID is saved so it can be restored in Finally. Each header with
            ' UserID > 0 runs under that user. A header with 0 keeps the previous header's user:
            ' if row 1 has user 5 and row 2 has 0, row 2 also runs as user 5.
            lUserID = typConnection.chlHandler.UserID
            Dim lGetUserID As Long = 0
            Dim bAutoCompleteManifest As Boolean

            lstRepriceConsignments = New List(Of Long)
            typConnection.dbcConnector.ClearErrorException()
            ' Only headers that have at least one PDA_UpdateQueueItems row are fetched.
            sSQL = "SELECT * FROM PDA_UpdateQueue where PDAUID in (SELECT PDAUID from PDA_UpdateQueueItems)" & vbCrLf
            If _typManifestDefaults Is Nothing Then
                _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            _typManifestDefaults.Connection = typConnection
            If _typManifestDefaults.GetValue_DefaultValue("AUTO_COMPLETE_MANIFEST") = clsYesNoVar.Yes(typConnection) Then
                bAutoCompleteManifest = True
            End If
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error

                Case TrueFalseErrorType.True
                    bReturn = True

                Case TrueFalseErrorType.False
                    ' Loaded before any header is handled, so the handlers below see current
                    ' condition and lock type IDs.
                    PopulateConsignmentVariables(typConnection)

                    ' Distinct manifest IDs across all queued items are captured before
                    ' processing. The SMS checks and auto-complete at the end then cover every
                    ' manifest touched, including those of headers that later fail.
                    sSQL = "select PDA_UpdateQueueItems.ManifestID "
                    sSQL &= "FROM PDA_UpdateQueueItems "
                    sSQL &= "INNER JOIN PDA_UpdateQueue ON PDA_UpdateQueue.PDAUID = PDA_UpdateQueueItems.PDAUID "
                    sSQL &= "GROUP BY PDA_UpdateQueueItems.ManifestID"

                    dsQueuedManifests = typConnection.dbcConnector.GetDataSet(sSQL)
                    For Each dr As DataRow In dsQueuedManifests.Tables(0).Rows
                        lstManifestIDs.Add(CLng(dr("ManifestID")))
                    Next
                    If bAutoCompleteManifest Then
                        For Each dr As DataRow In dsQueuedManifests.Tables(0).Rows
                            lstLocalManifestID.Add(CLng(dr("ManifestID")))
                        Next
                    End If
                    For Each dr As DataRow In ds.Tables(0).Rows
                        lGetUserID = dr("UserID")
                        If lGetUserID > 0 Then
                            typConnection.chlHandler.UserID = lGetUserID
                        End If
                        ' The not-delivered lines and the consignment IDs to print are tracked per
                        ' header, so both lists start empty for each one.
                        _lManifestLineIDsNotDelivered = New List(Of Long)
                        lstConsignmentIDs = New List(Of Long)
                        ' transaction here
                        bReturn = typConnection.dbcConnector.BeginTransaction
                        If Not bReturn Then
                            Return False
                        End If
                        bInTransaction = True
                        ' This no-op update is the first write inside the header's transaction. If
                        ' it, or BeginTransaction, fails, the whole run returns False at once and
                        ' the remaining headers are left in the queue.
                        sSQL = "UPDATE PDA_UpdateQueue SET PDAUID = PDAUID where id = " & dr("ID")
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bReturn Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Return False
                        End If

                        ' A header is a non-delivery only when ALLOW_NOT_DELIVERED (default No) is
                        ' Yes, ReceivedBy is empty and there is no signature. A DBNull ReceivedBy
                        ' gives "" through ToString, so a null name with a null signature also
                        ' qualifies.
                        If (clsClientPreferences.GetClientPrefYesNo("ALLOW_NOT_DELIVERED", typConnection, YesNoType.No) = YesNoType.Yes And dr("ReceivedBy").ToString() = "" And IsDBNull(dr("SignatureImage"))) Then
                            bReturn = ProcessNonDelivery(dr("PDAUID"), lstRepriceConsignments, dr, typConnection)
                        Else
                            ' Additional PODs need the concrete clsConnectionVars. Any other
                            ' IConnectionVars implementation fails the DirectCast, and the Catch
                            ' then rolls back the open transaction.
                            If dr.Item("IsAdditionalPOD") = 1 Then
                                bReturn = CBool(ProcessAdditionalPOD(dr("PDAUID"), dr, DirectCast(typConnection, clsConnectionVars)))
                            Else
                                bReturn = ProcessDelivery(dr("PDAUID"), dr, lstConsignmentIDs, lstRepriceConsignments, typConnection, False)
                            End If
                        End If


                        ' Commit is attempted only when the handler succeeded. bInTransaction is
                        ' cleared before the outcome is checked, so the Catch never rolls back a
                        ' transaction that this block already committed or rolled back.
                        If bReturn Then
                            bReturn = typConnection.dbcConnector.CommitTransaction
                        End If
                        bInTransaction = False

                        If Not bReturn Then
                            typConnection.dbcConnector.RollbackTransaction()

                            ' A handler that returns False without recording an exception is
                            ' rolled back silently, and the loop moves on to the next header.
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        ElseIf _lManifestLineIDsNotDelivered.Count > 0 AndAlso clsClientPreferences.GetClientPrefYesNo("EMAILALERT_NON_DELIVERED_CONSIGNMENTS", typConnection, YesNoType.Yes) = YesNoType.Yes Then
                            ' only if the process has Not failed.
                            ' Non delivery alert is sent
                            ' should remain here
                            SendDepotNonDeliveryAlert(typConnection)

                        End If

                        ' Printing and emailing happen after the commit. Only ProcessDelivery is
                        ' given lstConsignmentIDs, so non-delivery and additional-POD headers
                        ' never print or email here.
                        If bReturn And lstConsignmentIDs.Count > 0 Then
                            ' will print the pod once finished with the database
                            PrintPDAPODToFile(lstConsignmentIDs, typConnection)
                            'EmaailPodtocustomomer
                            EmailPODToCustomer(lstConsignmentIDs, typConnection)
                        End If

                    Next
                    ' Auto-complete runs over the manifests captured before the loop, whatever the
                    ' outcome of the individual headers.
                    If bAutoCompleteManifest Then
                        AutoCompleteFinishedLocalManifests(lstLocalManifestID, typConnection)
                    End If
                    For Each iMan As Long In lstManifestIDs
                        clsTMS_Manifest.CheckForNextJobSMSAfterPickupOrDelivery(iMan, typConnection)
                    Next
            End Select
            ' Only reached on normal completion. The Finally below also restores the user ID on
            ' the early Return False paths and after the Catch.
            typConnection.chlHandler.UserID = lUserID
        Catch ex As Exception

            ' Only the current header's transaction is rolled back. Headers committed earlier in
            ' the loop stay committed.
            If bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            typConnection.chlHandler.UserID = lUserID
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' The Boolean from ProcessRejectPickups is ignored. Unlike the delivery entry point, the Catch
    ''' path here does not close the connection. ProcessingComplete is raised after the Try on every
    ''' path.
    ''' </summary>
    Public Sub StartProcessRejectPickups(ByVal typConnection As IConnectionVars)

        Try

            ProcessRejectPickups(typConnection)

            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' If there is no database connection, we know that because there was no COM port in the config file.
                ' We then use the EventLogger to inform the user of this, no need to scare them with a messagebox and
                ' in a lot of scenarios there is no use checking if the LANTAVIA console is running as it could be using the
                ' Telnet connection to the db inside the network.
                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim eventLogger As New EventLog("Application", ".", "LANTAVIA")
                eventLogger.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.[Error])

            End If
        Catch ex As Exception

            Dim sMessage As String

            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                sMessage = ""
                sMessage = System.Reflection.MethodBase.GetCurrentMethod.Name() & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sMessage &= " is not nothing "
                Else
                    sMessage &= " is nothing "
                End If
                sMessage &= $", error received is: {System.Environment.NewLine}{ex.ToString()}"

                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim eventLogger As New EventLog("Application", ".", "LANTAVIA")
                eventLogger.WriteEntry(sMessage, EventLogEntryType.Error)

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If

        End Try
        RaiseEvent ProcessingComplete(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Finds manifest lines still at the 'pickup' TRACKING_STATUS that have a POP item line with a
    ''' PDA_REJECT_PICKUP_REASON reason. It removes status tracking from those lines, then alerts
    ''' the depot once per distinct POP ID. Unlike ProcessPDADeliveries, it returns False when
    ''' nothing is found.
    ''' </summary>
    Public Shared Function ProcessRejectPickups(ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim sSQL As New System.Text.StringBuilder
            Dim lstManifestLineIDs As New List(Of Long)
            Dim lstPOPCIIDs As New List(Of Long)
            Dim ds As DataSet
            Dim tp As New clsTrackingParams(typConnection)
            typConnection.dbcConnector.ClearErrorException()

            sSQL.AppendLine(" select ml.id as ManifestLineID, popline.POPID AS POPID From tms_ManifestLine ml ")
            sSQL.AppendLine(" join TMS_Manifest m on m.id = ml.ManifestID ")
            sSQL.AppendLine("join tms_POP_CNItemLine popline on ml.ID = popline.ManifestLineID AND ml.LineStatusID = ")
            sSQL.AppendLine(" ( select id from param where code='pickup' and param = 'TRACKING_STATUS') ")
            sSQL.AppendLine(" join param pRejectReason on pRejectReason.ID = popline.ReasonID and pRejectReason.Param = 'PDA_REJECT_PICKUP_REASON' ")

            ds = typConnection.dbcConnector.GetDataSet(sSQL.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    PopulateConsignmentVariables(typConnection)

                    lstManifestLineIDs = (From dr As DataRow In ds.Tables(0).Rows Select CType(dr.Field(Of Long)("ManifestLineID"), Long)).ToList()
                    lstPOPCIIDs = (From dr As DataRow In ds.Tables(0).Rows Select CType(dr.Field(Of Long)("POPID"), Long)).Distinct().ToList()

                    ' The depot alert is sent only when tracking removal succeeds. A failure is
                    ' reported only if the connector recorded an exception.
                    bReturn = clsTMS_Manifest.RemoveAnyStatusTrackingFromManifest(lstManifestLineIDs, 0, tp, typConnection, False)
                    If Not bReturn Then
                        If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    Else

                        SendDepotRejectPickupAlert(lstPOPCIIDs, typConnection)

                    End If

                Case TrueFalseErrorType.True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Val reads the leading number of Numfield1, so text that is not a number counts as 0 and is
    ''' ignored. If several rows share a Numfield1 value, the last one wins. A value with no
    ''' matching row keeps the ID from an earlier run. Errors are reported but not rethrown, so
    ''' callers continue with whatever values the fields already hold.
    ''' </summary>
    Private Shared Sub PopulateConsignmentVariables(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim ds As DataSet = clsParamVar.GetDataset(typConnection, "PDA_POD_CONDITION_TYPE", True, False, False)
            For Each dr As DataRow In ds.Tables(0).Rows
                If Val(dr.Item("Numfield1").ToString()) = 1 Then
                    _lDlvShortID = CLng(dr.Item("ID"))
                End If
                If Val(dr.Item("Numfield1").ToString()) = 2 Then
                    _lDlvDamagedID = CLng(dr.Item("ID"))
                End If
                If Val(dr.Item("Numfield1").ToString()) = 3 Then
                    _lDlvLateID = CLng(dr.Item("ID"))
                End If
            Next
            _lConsignmentRecordLockTypeID = clsRecordLock.GetRecordLockTypeID(eRecordLockType.CNID, typConnection)
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

End Class
