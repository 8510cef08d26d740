' Handles proof-of-delivery and barcode scan logging against a SQL database through the connection
' object's connector. GetUserID_FromDriver maps a driver to a user row. InsertBarcodeScanLog
' writes a scan-log row, either from a supplied record or from one filled by GetBarcodeScanLog,
' and opens its own transaction only when told it is not already inside one. ProcessAdditionalPOD
' reads the queued PDA update rows for one PDAUID. For each queued item it inserts a POD header
' and then a POD line linked to it by the header's identity, and it clears the queue only after
' every insert succeeds.
Imports System.Text
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Partial Public Class clsTMSPOD

#Region "Declarations"
    ''' <summary>
    ''' Signature for handlers that receive the sender together with a RepriceRequiredEventArgs.
    ''' </summary>
    Public Delegate Sub ConsignmentRepriceRequiredEventHandler(ByVal sender As Object, ByVal e As RepriceRequiredEventArgs)
#End Region

#Region "Status/Event Functions/Procedures"
#End Region

#Region "Process Functions/Procedures"
#End Region

#Region "Select/Fill Functions/Procedures"
    ''' <summary>
    ''' Returns the ID of a User row whose DriverID matches, or 0 when the driver ID is not
    ''' positive, nothing matches, or an error is reported. When several users share the driver, the
    ''' ordering picks active users first and PDA users next; e.g. rows (Active 0, PDAUserFlag 1)
    ''' and (Active 1, PDAUserFlag 0) yield the second row.
    ''' </summary>
    Protected Shared Function GetUserID_FromDriver(ByVal lDriverID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Int64
        GetUserID_FromDriver = 0
        Try
            Dim sSQL As String = ""
            ' Non-positive IDs return 0 without querying.
            If lDriverID <= 0 Then Return 0

            sSQL = "SELECT ID " _
                      & " FROM [User] " _
                      & " WHERE DriverID = " & lDriverID

            sSQL &= " Order by Active DESC, PDAUserFlag DESC "
            Dim objDs As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the first row is read, which the ORDER BY makes the preferred user.
            If typConnection.dbcConnector.DatasetIsEmpty(objDs) = TrueFalseErrorType.False Then
                GetUserID_FromDriver = CType(objDs.Tables(0).Rows(0)(0), Int64)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Insert/Update Functions/Procedures"
    ''' <summary>
    ''' Inserts one BarcodeScanlog row from the supplied record. With bIsWithinTxn False it begins,
    ''' commits or rolls back its own transaction. With True it only executes the insert and leaves
    ''' commit and rollback to the caller. ScanDate comes from the record, while DateCreated is the
    ''' server's clock.
    ''' </summary>
    Protected Friend Shared Function InsertBarcodeScanLog(ByVal typLog As cls_BarcodeScanLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                          ByVal bIsWithinTxn As Boolean) As Boolean
        InsertBarcodeScanLog = False

        Try
            If Not bIsWithinTxn Then InsertBarcodeScanLog = typConnection.dbcConnector.BeginTransaction
            Dim sSQL As New StringBuilder

            sSQL.AppendLine(" INSERT INTO BarcodeScanlog (")
            sSQL.AppendLine("   Barcode ")
            sSQL.AppendLine(" , ScanDate ")
            sSQL.AppendLine(" , WarehouseID ")
            sSQL.AppendLine(" , UserID ")
            sSQL.AppendLine(" , DepotID ")
            sSQL.AppendLine(" , ManifestID ")
            sSQL.AppendLine(" , ScanActionID ")
            sSQL.AppendLine(" , DateCreated ")
            sSQL.AppendLine(" ) VALUES ( ")
            ' Barcode and ScanDate pass through the connector's converters; the numeric IDs are
            ' concatenated directly.
            sSQL.AppendLine("  " & typConnection.dbcConnector.Str2SQL(typLog.Barcode))
            sSQL.AppendLine(" , " & typConnection.dbcConnector.Date2SQL(typLog.ScanDate))
            sSQL.AppendLine(" , " & typLog.WarehouseID)
            sSQL.AppendLine(" , " & typLog.UserID)
            sSQL.AppendLine(" , " & typLog.DepotID)
            sSQL.AppendLine(" , " & typLog.ManifestID)
            sSQL.AppendLine(" , " & typLog.ScanActionID)
            sSQL.AppendLine(" , GETDATE() ")
            sSQL.AppendLine(" ) ")

            InsertBarcodeScanLog = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
            If Not bIsWithinTxn Then
                ' Commit is tried only after a successful insert. A failed insert or commit both
                ' reach the rollback branch, which reports the connector's last error.
                If InsertBarcodeScanLog Then InsertBarcodeScanLog = typConnection.dbcConnector.CommitTransaction
                If Not InsertBarcodeScanLog Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Fills a new cls_BarcodeScanLog through GetBarcodeScanLog from the consignment, manifest,
    ''' action and optional user (default 0), then writes it with the overload above. Returns False
    ''' if filling fails, the insert fails, or an exception occurs.
    ''' </summary>
    Protected Friend Shared Function InsertBarcodeScanLog(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsWithinTxn As Boolean,
                                                          ByVal lConsignmentID As Int64, ByVal lManifestID As Int64,
                                                          ByVal eAction As LANTAVIA.Enums.eBarcodeScanAction,
                                                          Optional lUserID As Int64 = 0) As Boolean
        InsertBarcodeScanLog = True
        Try
            Dim rLog As New cls_BarcodeScanLog
            InsertBarcodeScanLog = GetBarcodeScanLog(typConnection, rLog, lConsignmentID, lManifestID, eAction, lUserID)

            If InsertBarcodeScanLog Then
                ' The transaction flag is taken from the connector's current state. Inside an open
                ' transaction the insert joins it; otherwise it commits on its own.
                InsertBarcodeScanLog = InsertBarcodeScanLog(rLog, typConnection, typConnection.dbcConnector.IsInTransaction)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            InsertBarcodeScanLog = False
        End Try
    End Function
    ''' <summary>
    ''' Header values (driver, date signed, receiver, condition, coordinates, signature) come from
    ''' rowQueue and repeat for every joined item row. Only ConsignmentID, PODReasonID and
    ''' CNItemLineID vary per row. E.g. a PDAUID with three item rows yields three POD headers and
    ''' three POD line rows. Returns False when no rows are queued.
    ''' </summary>
    Private Shared Function ProcessAdditionalPOD(sPDAUID As String, rowQueue As DataRow, typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            ' The same parameter name goes to GetSQL_Insert_POD and into the hashtable, so the raw
            ' signature bytes are bound as a parameter and not embedded in the SQL text.
            Dim sParamImageName As String = "@PODImage"
            Dim htImageParameters As New Hashtable

            ' The join returns one row per queued item for this PDAUID, each carrying the queue
            ' header columns.
            sSQL = " SELECT PUD.*, PUDI.ConsignmentID, PUDI.CNItemLineID FROM PDA_UpdateQueue PUD INNER JOIN PDA_UpdateQueueItems PUDI ON PUD.PDAUID = PUDI.PDAUID WHERE PUDI.PDAUID=" & typConnection.dbcConnector.Str2SQL(sPDAUID)

            Dim objDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(objDS) Then Return False
            For Each poSignReceived As DataRow In objDS.Tables(0).Rows
                Dim cls_POD As New cls_TMS_POD
                With cls_POD
                    .DriverID = rowQueue("DriverID")
                    .DateSigned = rowQueue("DateSigned")
                    .ReceivedBy = rowQueue("ReceivedBy")
                    .ConditionID = rowQueue("ConditionID")
                    .ConditionNote = rowQueue("ConditionNote")
                    .Latitude = rowQueue("Latitude")
                    .Longitude = rowQueue("Longitude")
                    .PDAUID = sPDAUID
                    .ConsignmentID = CType(poSignReceived("ConsignmentID"), Long)
                    .PODReasonID = CType(poSignReceived("PODReasonID"), Long)
                    ' The object gets a converted image, while the parameter below keeps the
                    ' original bytes for the insert.
                    .SignatureImage = clsImages.BytesToImage(CType(rowQueue("SignatureImage"), Byte()), typConnection)
                    htImageParameters(sParamImageName) = rowQueue("SignatureImage")
                End With

                sSQL = clsTMSPOD.GetSQL_Insert_POD(cls_POD, typConnection, sParamImageName)
                ProcessAdditionalPOD = typConnection.dbcConnector.ExecTransaction(sSQL, htImageParameters)
                ' Leaving on failure keeps the result False, so the queue deletion after the loop
                ' is skipped.
                If Not ProcessAdditionalPOD Then Exit For

                ' Identity must be read straight after the header insert and before the line
                ' insert, because it is the new POD ID the line row refers to.
                Dim lPODID As Int64 = typConnection.dbcConnector.Identity

                With cls_POD
                    .ID = lPODID
                End With

                sSQL = GetSQL_Insert_POD_LINE(cls_POD, CType(poSignReceived("CNItemLineID"), Int64), typConnection)

                ProcessAdditionalPOD = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not ProcessAdditionalPOD Then Exit For
            Next poSignReceived

            ' Queue rows for this PDAUID are cleared only once every item line's inserts have succeeded.
            If ProcessAdditionalPOD Then
                ProcessAdditionalPOD = DeleteRecordFromPDAUpdateQueueTables(sPDAUID, typConnection)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ProcessAdditionalPOD = False
        End Try
    End Function
    Public Shared Function GetSQL_Insert_POD_LINE(ByVal typPOD As cls_TMS_POD, ByVal lCNItemLineID As Int64, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_POD_LINE = ""
        Try
            With typPOD
                GetSQL_Insert_POD_LINE = " INSERT INTO [TMS_POD_CNItemLine] "
                GetSQL_Insert_POD_LINE &= " ( "
                GetSQL_Insert_POD_LINE &= "  [PODID] "
                GetSQL_Insert_POD_LINE &= ", [ConsignmentID] "
                GetSQL_Insert_POD_LINE &= ", [CNItemLineID] "
                GetSQL_Insert_POD_LINE &= " ) "
                GetSQL_Insert_POD_LINE &= " VALUES "
                GetSQL_Insert_POD_LINE &= " ( "
                GetSQL_Insert_POD_LINE &= .ID
                GetSQL_Insert_POD_LINE &= ", " & .ConsignmentID
                GetSQL_Insert_POD_LINE &= ", " & lCNItemLineID
                GetSQL_Insert_POD_LINE &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
