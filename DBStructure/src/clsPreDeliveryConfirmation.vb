' Loads, saves and checks pre-delivery confirmations, each a header for one manifest and one
' sender/receiver with lines that point at a customer order or a stock order. Reads go through
' GetSQL_TMS_PreDeliveryConfirmation and Populate_TMS_PreDeliveryConfirmation, and the lines are
' attached afterwards by clsPreDeliveryConfirmationLine.GetLines. Saving goes through
' InsertOrUpdate_PreDeliveryConfirmation, which first asks about an already completed
' confirmation, then runs RemoveInvalidFromManifest in its own transaction, then inserts or
' updates the header and lines in a second transaction, where UpdateInstructions copies text onto
' the referenced orders and their consignments. Two shared flags cache client preferences after
' their first read. The validation queries list documents whose latest confirmation is not
' Complete within the manifest's estimated dates, and the email and SMS requests reuse or create a
' confirmation and log its sending.
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsPreDeliveryConfirmation

    ''' <summary>
    ''' Shared cache of the COPY_PREDEL_INSTRUCTIONS client preference. It stays Not_Set until the
    ''' first UpdateInstructions call reads it, then holds Yes or No for every later call in the
    ''' process, whatever connection is passed, so a changed preference is not picked up until this
    ''' shared state is reset.
    ''' </summary>
    Private Shared _ynCopyInstructions As YesNoType = YesNoType.Not_Set
    ''' <summary>
    ''' Shared cache of the COPY_PRE_DELIVERY_LINES client preference, filled once by
    ''' UpdateInstructions in the same way as _ynCopyInstructions and kept for every later call.
    ''' </summary>
    Private Shared _ynCopyPreDelLines As YesNoType = YesNoType.Not_Set

    ''' <summary>
    ''' Maps row lRow (the first row by default) of the data set's first table onto a new header
    ''' object. Lines are not loaded here; GetTMS_PreDeliveryConfirmation adds them afterwards when
    ''' the header has an ID. On an empty data set, an error state or an exception, the object is
    ''' returned with its defaults, or partly filled, so callers detect "not found" by ID being 0.
    ''' </summary>
    Public Shared Function Populate_TMS_PreDeliveryConfirmation(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_TMS_PreDeliveryConfirmation

        Dim typTMS_PreDeliveryConfirmation As New cls_TMS_PreDeliveryConfirmation

        Try

            'Check for an empty dataset.
            Dim tftDatasetIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty returning Not_Set is treated as a failure and reported. True (no
            ' rows) falls through and leaves the defaults in place without a message.
            If tftDatasetIsEmpty = TrueFalseErrorType.Not_Set Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf tftDatasetIsEmpty = TrueFalseErrorType.False Then

                ' An lRow past the last row throws, which the Catch reports, and the caller then
                ' gets an object with whatever was filled so far.
                With dtsDataset.Tables(0).Rows(lRow)

                    ' The ID and user ID columns are assigned without a DBNull check, so a null in
                    ' any of them throws into the Catch, while the date columns below keep their
                    ' default values when null.
                    typTMS_PreDeliveryConfirmation.ID = .Item("ID")
                    typTMS_PreDeliveryConfirmation.SenderReceiverID = .Item("SenderReceiverID")
                    typTMS_PreDeliveryConfirmation.ManifestID = .Item("ManifestID")
                    If Not IsDBNull(.Item("ManifestStartDate")) Then typTMS_PreDeliveryConfirmation.ManifestStartDate = .Item("ManifestStartDate")
                    If Not IsDBNull(.Item("ManifestFinishDate")) Then typTMS_PreDeliveryConfirmation.ManifestFinishDate = .Item("ManifestFinishDate")
                    If Not IsDBNull(.Item("ConsignmentDeliveryDate")) Then typTMS_PreDeliveryConfirmation.ConsignmentDeliveryDate = .Item("ConsignmentDeliveryDate")
                    If Not IsDBNull(.Item("DateCreated")) Then typTMS_PreDeliveryConfirmation.DateCreated = .Item("DateCreated")
                    typTMS_PreDeliveryConfirmation.CreatedByID = .Item("CreatedByID")
                    If Not IsDBNull(.Item("LastUpdated")) Then typTMS_PreDeliveryConfirmation.LastUpdated = .Item("LastUpdated")
                    typTMS_PreDeliveryConfirmation.UpdatedByID = .Item("UpdatedByID")
                    ' ToString turns DBNull into an empty string, so these text columns never fail
                    ' on null. SenderReceiverCode and SenderReceiverName come from a LEFT JOIN in
                    ' GetSQL_TMS_PreDeliveryConfirmation and are empty when no SenderReceiver row
                    ' matches.
                    typTMS_PreDeliveryConfirmation.BookedWith = .Item("BookedWith").ToString
                    typTMS_PreDeliveryConfirmation._SenderReceiverCode = .Item("SenderReceiverCode").ToString
                    typTMS_PreDeliveryConfirmation._SenderReceiverName = .Item("SenderReceiverName").ToString

                End With

            End If

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_PreDeliveryConfirmation

    End Function
    ''' <summary>
    ''' Updates the header and saves every line inside one transaction: lines with ID 0 are
    ''' inserted, others updated, and after each saved line UpdateInstructions prepends text to the
    ''' referenced order and consignment. The first failing step stops the loop, the transaction is
    ''' rolled back and the connector's error is reported. Used for a confirmation that already has
    ''' a completed record and again after a request email has been sent.
    ''' </summary>
    Public Shared Function UpdateTMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars) As Boolean

        UpdateTMS_PreDeliveryConfirmation = False

        Try

            Dim sSQL As String = ""

            ' Start a new transaction.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
            ' The header update's result gates the loop, so when it fails no line is touched and
            ' the rollback below runs.
            UpdateTMS_PreDeliveryConfirmation = typConnection.dbcConnector.ExecTransaction(sSQL)

            For Each Line In typTMS_PreDeliveryConfirmation.Lines
                If Not UpdateTMS_PreDeliveryConfirmation Then Exit For
                ' The header ID is pushed onto each line before saving so newly inserted lines are
                ' linked to this header.
                Line.PreDeliveryConfirmationID = typTMS_PreDeliveryConfirmation.ID
                ' ID 0 marks a line not yet stored; IsConfirmed_PreDeliveryConfirmation copies
                ' stored IDs onto matching lines, so only unmatched lines take the insert path.
                If Line.ID = 0 Then
                    UpdateTMS_PreDeliveryConfirmation = clsPreDeliveryConfirmationLine.InsertTMS_PreDeliveryConfirmationLine(Line, typConnection, True)
                Else
                    UpdateTMS_PreDeliveryConfirmation = clsPreDeliveryConfirmationLine.UpdateTMS_PreDeliveryConfirmationLine(Line, typConnection, True)
                End If

                ' Instructions are copied only after the line itself saved, and that result
                ' becomes the overall result checked at the top of the next iteration.
                If UpdateTMS_PreDeliveryConfirmation Then UpdateTMS_PreDeliveryConfirmation = UpdateInstructions(Line, typConnection)

            Next

            ' Commit happens only when every step succeeded; a failed commit also falls into the
            ' rollback branch below.
            If UpdateTMS_PreDeliveryConfirmation Then UpdateTMS_PreDeliveryConfirmation = typConnection.dbcConnector.CommitTransaction
            If Not UpdateTMS_PreDeliveryConfirmation Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As System.Exception

            ' The exception path rolls back the transaction opened above, undoing the header and
            ' any lines already saved.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Builds and runs SQL that puts confirmation text in front of the Instructions of the line's
    ''' order and of that order's consignment. The text is made of up to two SQL string expressions
    ''' joined with " + ": a call to dbo.GetPreDeliveryAsTextV2 when COPY_PRE_DELIVERY_LINES is on,
    ''' and the line's notes when COPY_PREDEL_INSTRUCTIONS is on and the notes changed. For
    ''' ReferenceTableID 42 with both parts the expression starts " dbo.GetPreDeliveryAsTextV2(42, "
    ''' followed by the type ID and ",1)  + " and the Str2SQL form of the notes. It runs through
    ''' ExecTransaction, as do the callers' header and line saves.
    ''' </summary>
    Public Shared Function UpdateInstructions(typLine As cls_TMS_PreDeliveryConfirmationLine, typConnection As IConnectionVars) As Boolean

        UpdateInstructions = False

        Try

            Dim bSuccess As Boolean = False
            Dim sSQL As String = ""
            Dim sInstructions As String = ""

            ' The preference is read only while the shared flag is Not_Set; any value other than
            ' the Yes ID from clsYesNoVar counts as No.
            If _ynCopyInstructions = YesNoType.Not_Set Then 'Only populate once 
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PREDEL_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyInstructions = YesNoType.Yes
                Else
                    _ynCopyInstructions = YesNoType.No
                End If
            End If

            If _ynCopyPreDelLines = YesNoType.Not_Set Then 'Only populate once 
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PRE_DELIVERY_LINES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyPreDelLines = YesNoType.Yes
                Else
                    _ynCopyPreDelLines = YesNoType.No
                End If
            End If

            ' With both copy options off nothing is written, and True lets the calling save carry
            ' on with the next line.
            If _ynCopyInstructions = YesNoType.No And _ynCopyPreDelLines = YesNoType.No Then
                Return True
            End If

            ' The function call is placed in the SQL unquoted, so the database produces the text
            ' when the UPDATE runs; nothing is evaluated in this code.
            If _ynCopyPreDelLines = YesNoType.Yes Then
                sInstructions = " dbo.GetPreDeliveryAsTextV2(" & typLine.ReferenceTableID & ", " & typLine.ReferenceTableTypeID & ",1) "
            End If

            ' Notes are added only when they are not empty and differ from _OriginalNotes, so
            ' saving an unchanged line does not prepend the same notes again.
            If _ynCopyInstructions = YesNoType.Yes And typLine.Notes <> "" And typLine.Notes <> typLine._OriginalNotes Then
                ' The " + " only goes in when the line text is already there, so a notes-only
                ' expression has no leading operator.
                If sInstructions <> "" Then sInstructions &= " + "
                ' vbNewLine is added so the notes end on their own line in front of any existing
                ' instructions.
                sInstructions &= typConnection.dbcConnector.Str2SQL(typLine.Notes & vbNewLine)
            End If

            ' Reached when only COPY_PREDEL_INSTRUCTIONS is on and the notes are empty or
            ' unchanged, so neither part above added text.
            If sInstructions = "" Then
                sInstructions = typConnection.dbcConnector.Str2SQL(sInstructions)
            End If

            ' Only the customer order and stock order types add SQL; for any other type sSQL is
            ' still empty when ExecTransaction is called.
            Select Case typLine.ReferenceTableTypeID
                Case enumDocumentType.CustomerOrder
                    '- Update Cust Order Instructions:
                    sSQL &= " UPDATE CustomerOrder " & vbNewLine
                    ' The CASE replaces empty instructions with the new text and otherwise puts
                    ' the new text first, so the newest confirmation text stays at the top. CAST
                    ' to NVarchar(Max) lets the column be compared with '' and concatenated as an
                    ' ordinary string.
                    sSQL &= "   SET Instructions = " & vbNewLine
                    sSQL &= "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbNewLine
                    sSQL &= "           " & sInstructions & vbNewLine
                    sSQL &= "       ELSE " & vbNewLine
                    sSQL &= "           " & sInstructions & " + CAST (Instructions AS NVarchar(Max)) " & vbNewLine
                    sSQL &= "       END " & vbNewLine
                    sSQL &= " WHERE ID = " & typLine.ReferenceTableID & vbNewLine
                    '- UPDATE TMS_Consignment:
                    sSQL &= " UPDATE TMS_Consignment " & vbNewLine
                    sSQL &= "   SET Instructions = " & vbNewLine
                    sSQL &= "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbNewLine
                    sSQL &= "           " & sInstructions & vbNewLine
                    sSQL &= "       ELSE " & vbNewLine
                    sSQL &= "           " & sInstructions & " + CAST (Instructions AS NVarchar(Max)) " & vbNewLine
                    sSQL &= "       END " & vbNewLine
                    ' The consignment is found through the order's own ConsignmentID, so the same
                    ' text lands on the consignment that carries this customer order.
                    sSQL &= " WHERE ID = (SELECT ConsignmentID FROM CustomerOrder WHERE ID = " & typLine.ReferenceTableID & ")" & vbNewLine

                ' Same two-statement pattern as the customer order case, applied to the StockOrder
                ' row and its consignment.
                Case enumDocumentType.StockOrder
                    '- Update Stock Order  Instructions:
                    sSQL &= " UPDATE StockOrder " & vbNewLine
                    sSQL &= "   SET Instructions = " & vbNewLine
                    sSQL &= "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbNewLine
                    sSQL &= "           " & sInstructions & vbNewLine
                    sSQL &= "       ELSE " & vbNewLine
                    sSQL &= "           " & sInstructions & " + CAST (Instructions AS NVarchar(Max)) " & vbNewLine
                    sSQL &= "       END " & vbNewLine
                    sSQL &= " WHERE ID = " & typLine.ReferenceTableID & vbNewLine
                    '- UPDATE TMS_Consignment:
                    sSQL &= " UPDATE TMS_Consignment " & vbNewLine
                    sSQL &= "   SET Instructions = " & vbNewLine
                    sSQL &= "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbNewLine
                    sSQL &= "           " & sInstructions & vbNewLine
                    sSQL &= "       ELSE " & vbNewLine
                    sSQL &= "           " & sInstructions & " + CAST (Instructions AS NVarchar(Max)) " & vbNewLine
                    sSQL &= "       END " & vbNewLine
                    ' The consignment is reached through StockOrder.ConsignmentID, so the stock
                    ' order and its consignment receive identical text.
                    sSQL &= " WHERE ID = (SELECT ConsignmentID FROM StockOrder WHERE ID = " & typLine.ReferenceTableID & ")" & vbNewLine

            End Select

            ' Both UPDATE statements go in one batch; the returned flag is what the caller uses to
            ' decide between commit and rollback.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            UpdateInstructions = bSuccess

        Catch ex As Exception
            ' No rollback here; returning False makes the calling save stop its loop and roll
            ' back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateInstructions = False
        End Try
    End Function
    ''' <summary>
    ''' Works in two passes over the lines. The first pass resolves each line's result and marks
    ''' customer and stock order lines to come off the manifest when their confirmed date fails
    ''' IsWithinManifestDeliveryDates and the result is Pending, Complete or Invalid. If any are
    ''' marked, the manifest lock is checked and the user confirms the consignment list. The second
    ''' pass, in one transaction, removes the marked orders' manifest lines through
    ''' clsTMS_Manifest.RemoveTrackingFromManifest and collects date updates for consignments and
    ''' orders, then runs the collected SQL and commits or rolls back.
    ''' </summary>
    Public Shared Function RemoveInvalidFromManifest(typConnection As IConnectionVars, typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation) As Boolean

        'Remove any ADVICE received as invalid from the manifest.
        RemoveInvalidFromManifest = False

        Try

            Dim sSQLTracking As String = String.Empty
            Dim sSQLConsignment As String = String.Empty
            Dim lstConsignmentsWithInvalidResults As New List(Of Long)
            Dim dtvTracking As DataView
            Dim lstConsignmentNumbers As New List(Of String)

            ' With no header, no lines or no manifest there is nothing to take off a manifest, and
            ' True lets InsertOrUpdate_PreDeliveryConfirmation go on with the save.
            If typTMS_PreDeliveryConfirmation Is Nothing OrElse typTMS_PreDeliveryConfirmation.Lines Is Nothing OrElse typTMS_PreDeliveryConfirmation.Lines.Count = 0 Then
                Return True
            End If

            If typTMS_PreDeliveryConfirmation.ManifestID = 0 Then
                Return True
            End If

            'Getting the manifest lines with invalid type 
            For Each line In typTMS_PreDeliveryConfirmation.Lines

                ' Reset first so a flag left by an earlier call on the same object cannot carry
                ' into this one.
                line._RemoveFromManifest = False
                ' ConfirmResultID is the ID of a PREDELIVERY_CONFIRM_RESULT Param entry; GetValue
                ' returns that entry's value and Val turns it into the result code, giving 0 for
                ' text that is not numeric.
                line._eResult = CInt(Val(clsParamVar.GetValue(typConnection, "PREDELIVERY_CONFIRM_RESULT", ReturnTypes.ID, line.ConfirmResultID, ReturnTypes.ID, False, False)))
                ' The document type is cached on the line so the second pass can pick the table
                ' without reading ReferenceTableTypeID again.
                line._eDocumentType = CInt(line.ReferenceTableTypeID)

                Select Case line._eDocumentType

                    Case enumDocumentType.CustomerOrder, enumDocumentType.StockOrder
                        ' The time part is dropped before the date check. Results other than the
                        ' three listed leave the line on the manifest even when the date check
                        ' fails.
                        If Not typTMS_PreDeliveryConfirmation.IsWithinManifestDeliveryDates(line.ConfirmedDeliveryDate.Date) Then
                            Select Case line._eResult

                                Case enumResult.Pending,
                                     enumResult.Complete,
                                     enumResult.Invalid
                                    'removing from manifest:
                                    line._RemoveFromManifest = True
                                    lstConsignmentNumbers.Add(line._ConsignmentNumber)

                            End Select

                        End If

                    Case Else
                        ' A line of any other document type ends the whole call with False before
                        ' any lock check or change, which stops
                        ' InsertOrUpdate_PreDeliveryConfirmation from saving.
                        Return False

                End Select

            Next

            'Check consignment lines are not locked
            Dim sLockCheckMessage As String = ""
            ' The lock check and prompt only happen when something is to be removed; otherwise the
            ' code goes straight to the date updates.
            If lstConsignmentNumbers.Any Then
                Dim typLock_Manifest As cls_RecordLock
                Dim bTryNoLock As Boolean = False
                Dim sLockCheckDetails As String = ""
                Dim bSilent As Boolean = False
                Dim bContinueWithoutSaving As Boolean = False

                ' The Param lookup turns the manifest lock type into its record lock type ID. Any
                ' CheckLock result other than False, a lock or an error, shows the manifest number
                ' with the lock message and returns False with nothing changed.
                typLock_Manifest = clsRecordLock.Populate(clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.Manifest, ReturnTypes.NumField1, False), typTMS_PreDeliveryConfirmation.ManifestID, typConnection, "")
                If clsRecordLock.CheckLock(typLock_Manifest, bTryNoLock, typConnection, sLockCheckMessage, sLockCheckDetails, bSilent, bContinueWithoutSaving, 0) <> TrueFalseErrorType.False Then
                    typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_3", vbExclamation, {typTMS_PreDeliveryConfirmation._ManifestNumber, sLockCheckMessage})
                    Return False
                End If

                ' The consignment numbers are joined with a comma and line break, so ["C1", "C2"]
                ' shows as "C1," and "C2" on two lines; two lines on one consignment list it
                ' twice. Answering No returns False with nothing changed.
                Dim message As MsgBoxResult = typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_1", vbYesNo, {String.Join("," & vbCrLf, lstConsignmentNumbers)})
                If message = vbNo Then
                    Return False
                End If

            End If

            ' The record lock type IDs for consignments and both order types are resolved once
            ' here rather than for every line.
            Dim oTracking As New clsTrackingParams(typConnection)
            Dim lRecordLockType_Cons As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.Consignment, ReturnTypes.NumField1, False)
            Dim lRecordLockType_CustOrder As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.CustomerOrder, ReturnTypes.NumField1, False)
            Dim lRecordLockType_StockOrder As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.StockOrder, ReturnTypes.NumField1, False)
            Dim sLockMessage As String = ""
            Dim sDeleteLockMessage As String = ""
            Dim sTableName As String = ""
            sSQLConsignment = ""

            ' The flag starts as the BeginTransaction result, so a transaction that fails to open
            ' skips the loop and goes to the rollback branch.
            RemoveInvalidFromManifest = typConnection.dbcConnector.BeginTransaction()

            For Each line In typTMS_PreDeliveryConfirmation.Lines

                ' After the first failure no further line is processed.
                If Not RemoveInvalidFromManifest Then Exit For
                If line._RemoveFromManifest Then

                    'deleting every from invalid list from the manifest:
                    Select Case line._eDocumentType
                        Case enumDocumentType.CustomerOrder
                            sTableName = " CustomerOrder "
                        Case enumDocumentType.StockOrder
                            sTableName = " StockOrder "
                        ' Cannot be reached for lines that passed the first loop, because any
                        ' other type already returned False there.
                        Case Else
                            RemoveInvalidFromManifest = False
                            sTableName = ""
                            Exit Try
                    End Select

                    ' Lists the manifest lines on this manifest that carry the order's
                    ' consignment, limited to StockTransfer and Consignment manifest types. The
                    ' WHERE conditions on ML columns make the LEFT JOINs act as inner joins, so an
                    ' order with no consignment or no matching manifest line gives no rows.
                    sSQLTracking = " SELECT " & vbNewLine
                    sSQLTracking &= "   Doc.ConsignmentID "
                    sSQLTracking &= " , Doc.ID as OrderID "
                    sSQLTracking &= " , Doc.OrderNo + '-' + Doc.BackOrderNo AS OrderNo "
                    sSQLTracking &= " , C.Consignment_Number  "
                    sSQLTracking &= " , ML.ID AS ManifestLineID "
                    sSQLTracking &= " , ML.ManifestFleetID  "
                    sSQLTracking &= " , ML.ManifestID "
                    sSQLTracking &= " , ML.ManifestType " & vbNewLine
                    sSQLTracking &= " FROM " & sTableName & " Doc " & vbNewLine
                    sSQLTracking &= " LEFT JOIN TMS_Consignment C ON C.ID = Doc.ConsignmentID " & vbNewLine
                    sSQLTracking &= " LEFT JOIN TMS_ManifestLine ML ON ML.ConsignmentID = C.ID " & vbNewLine
                    sSQLTracking &= " WHERE Doc.ID = " & line.ReferenceTableID.ToString
                    sSQLTracking &= " AND ML.ManifestID = " & typTMS_PreDeliveryConfirmation.ManifestID
                    sSQLTracking &= " AND ML.ManifestType IN (" & e_ManifestType.StockTransfer & ", " & e_ManifestType.Consignment & ")"

                    dtvTracking = typConnection.dbcConnector.GetDataView(sSQLTracking)
                    ' A missing view counts as failure and discards the date SQL collected so far;
                    ' an empty view only means nothing is on this manifest and processing
                    ' continues.
                    If dtvTracking Is Nothing OrElse dtvTracking.Table Is Nothing Then
                        RemoveInvalidFromManifest = False
                        sSQLConsignment = ""
                        Exit For
                    Else
                        For Each oRow As DataRowView In dtvTracking
                            Dim eManifestType As e_ManifestType = oRow.Item("ManifestType")
                            ' Each manifest line is removed with the shared oTracking and True as
                            ' the last argument; the first failure ends this inner loop and,
                            ' through the flag, the outer one.
                            RemoveInvalidFromManifest = clsTMS_Manifest.RemoveTrackingFromManifest(oRow.Item("ManifestLineID"), oRow.Item("ManifestFleetID"),
                                                                                                eManifestType, oTracking, oRow.Item("ManifestID"), typConnection, True)

                            If Not RemoveInvalidFromManifest Then
                                Exit For
                            End If
                        Next
                    End If

                End If
                ' The date updates below run for every line while the flag holds, not only for the
                ' lines that were taken off the manifest.
                If RemoveInvalidFromManifest Then

                    ' A year above 1900 counts as a real confirmed date; a line whose
                    ' ConfirmedDeliveryDate is Nothing has year 1 and gets no date update.
                    Select Case line.ConfirmedDeliveryDate.Year > 1900
                        Case True
                            ' The consignment is only updated when the line knows its consignment
                            ' ID: customer orders get a new delivery date, stock orders a new
                            ' pickup date.
                            If line._ConsignmentID > 0 Then
                                'update delivery date or pickup date:
                                If clsRecordLock.CheckLock(lRecordLockType_Cons, line._ConsignmentID, True, typConnection, sLockMessage, sDeleteLockMessage, 0) <> TrueFalseErrorType.False Then
                                    ' A locked consignment is skipped with a warning; the loop
                                    ' goes on and the save can still succeed without that date
                                    ' change.
                                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_2", vbExclamation, {sDeleteLockMessage, sLockMessage})
                                Else
                                    Select Case line._eDocumentType

                                        Case enumDocumentType.CustomerOrder
                                            sSQLConsignment &= clsConsignment.GetSQL_Update_DeliveryDate(line._ConsignmentID, line.ConfirmedDeliveryDate.Date, typConnection) & vbNewLine

                                        Case enumDocumentType.StockOrder
                                            sSQLConsignment &= clsConsignment.GetSQL_Update_PickupDate(line._ConsignmentID, line.ConfirmedDeliveryDate.Date, typConnection) & vbNewLine

                                        Case Else
                                            RemoveInvalidFromManifest = False
                                            Exit Try

                                    End Select
                                End If
                            End If

                            ' The order's own date follows: CustomerOrder.DeliveryDate for
                            ' customer orders and StockOrder.ETADate for stock orders, each
                            ' skipped with a warning when that order is locked.
                            If line._eDocumentType = enumDocumentType.CustomerOrder Then
                                If clsRecordLock.CheckLock(lRecordLockType_CustOrder, line.ReferenceTableID, True, typConnection, sLockMessage, sDeleteLockMessage, 0) <> TrueFalseErrorType.False Then
                                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_3", vbExclamation, {sDeleteLockMessage, sLockMessage})
                                Else
                                    sSQLConsignment &= clsPreDeliveryConfirmation.GetSQL_Update_DeliveryDate(line.ReferenceTableID, line.ConfirmedDeliveryDate.Date, typConnection) & vbNewLine
                                End If

                            ElseIf line._eDocumentType = enumDocumentType.StockOrder Then
                                If clsRecordLock.CheckLock(lRecordLockType_StockOrder, line.ReferenceTableID, True, typConnection, sLockMessage, sDeleteLockMessage, 0) <> TrueFalseErrorType.False Then
                                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_8", vbExclamation, {sDeleteLockMessage, sLockMessage})
                                Else
                                    sSQLConsignment &= clsPreDeliveryConfirmation.GetSQL_Update_ETADate(line.ReferenceTableID, line.ConfirmedDeliveryDate.Date, typConnection) & vbNewLine
                                End If

                            End If

                    End Select

                End If

            Next

            ' All collected date SQL runs as one batch inside the transaction, and only when
            ' something was collected.
            If RemoveInvalidFromManifest AndAlso sSQLConsignment <> "" Then RemoveInvalidFromManifest = typConnection.dbcConnector.ExecTransaction(sSQLConsignment)

            ' Commit only when removal and date updates all succeeded; otherwise the whole
            ' transaction, manifest removals included, is rolled back and the connector's error is
            ' reported and then cleared.
            If RemoveInvalidFromManifest Then RemoveInvalidFromManifest = typConnection.dbcConnector.CommitTransaction()
            If Not RemoveInvalidFromManifest Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns " UPDATE CustomerOrder SET DeliveryDate = " plus the Date2SQL form of the date and "
    ''' WHERE ID = " plus the ID, e.g. ID 17 ends in " WHERE ID = 17". On an exception it returns an
    ''' EXEC LogCriticalError statement naming this method, so a batch that includes it runs that
    ''' procedure in place of the update.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryDate(lCustomerOrderID As Long, dtNewDate As Date, typConnection As IConnectionVars) As String

        GetSQL_Update_DeliveryDate = ""

        Try

            GetSQL_Update_DeliveryDate = " UPDATE CustomerOrder SET DeliveryDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
            GetSQL_Update_DeliveryDate &= " WHERE ID = " & lCustomerOrderID

        Catch ex As System.Exception
            GetSQL_Update_DeliveryDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetSQL_Update_DeliveryDate but sets StockOrder.ETADate, including the EXEC
    ''' LogCriticalError text returned on an exception.
    ''' </summary>
    Public Shared Function GetSQL_Update_ETADate(lStockOrderID As Long, dteNewDate As Date, typConnection As IConnectionVars) As String

        GetSQL_Update_ETADate = ""

        Try

            GetSQL_Update_ETADate = " UPDATE StockOrder SET ETADate = " & typConnection.dbcConnector.Date2SQL(dteNewDate)
            GetSQL_Update_ETADate &= " WHERE ID = " & lStockOrderID

        Catch ex As System.Exception
            GetSQL_Update_ETADate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Saves a confirmation as a whole. If a completed confirmation already exists for the manifest
    ''' and sender/receiver, the user must agree to change it, and that check also copies the stored
    ''' IDs onto this object. RemoveInvalidFromManifest then runs and commits on its own; only after
    ''' it succeeds is the header updated through UpdateTMS_PreDeliveryConfirmation or inserted here
    ''' with all its lines in a new transaction. Returns False on refusal, on any failed step or on
    ''' an exception.
    ''' </summary>
    Public Shared Function InsertOrUpdate_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars) As Boolean

        InsertOrUpdate_PreDeliveryConfirmation = False

        Try

            Dim sSQL As String = ""
            ' IsConfirmed_PreDeliveryConfirmation has no declared return type, so it returns
            ' Object and needs CBool here.
            Dim bConfirmRecordExists As Boolean = CBool(IsConfirmed_PreDeliveryConfirmation(typConnection, typTMS_PreDeliveryConfirmation))

            If bConfirmRecordExists Then
                Dim ans = typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_2", MsgBoxStyle.YesNo, {typTMS_PreDeliveryConfirmation._SenderReceiverCode, typTMS_PreDeliveryConfirmation._ManifestNumber})
                If ans = MsgBoxResult.No Then
                    Return False
                End If
            End If

            ' Exit Try leaves the result False, so a refused or failed manifest clean-up stops the
            ' save before any header or line is written.
            If Not RemoveInvalidFromManifest(typConnection, typTMS_PreDeliveryConfirmation) Then Exit Try

            ' The existing-record branch hands over to the update method, which opens its own
            ' transaction.
            If bConfirmRecordExists Then
                Return UpdateTMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
            End If

            ' Start a new transaction.
            InsertOrUpdate_PreDeliveryConfirmation = typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
            InsertOrUpdate_PreDeliveryConfirmation = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The new header's identity is read straight after the insert, before any line insert,
            ' and becomes the foreign key for the lines.
            typTMS_PreDeliveryConfirmation.ID = typConnection.dbcConnector.Identity()

            For Each Line In typTMS_PreDeliveryConfirmation.Lines
                If Not InsertOrUpdate_PreDeliveryConfirmation Then Exit For
                Line.PreDeliveryConfirmationID = typTMS_PreDeliveryConfirmation.ID
                ' In this path every line is inserted, whatever ID it holds, followed by its
                ' instruction copy.
                InsertOrUpdate_PreDeliveryConfirmation = clsPreDeliveryConfirmationLine.InsertTMS_PreDeliveryConfirmationLine(Line, typConnection, True)
                If InsertOrUpdate_PreDeliveryConfirmation Then InsertOrUpdate_PreDeliveryConfirmation = UpdateInstructions(Line, typConnection)
            Next

            If InsertOrUpdate_PreDeliveryConfirmation Then InsertOrUpdate_PreDeliveryConfirmation = typConnection.dbcConnector.CommitTransaction()
            If Not InsertOrUpdate_PreDeliveryConfirmation Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As System.Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the header and all its lines in one batch run through ExecSQL, without the
    ''' transaction calls used by the save methods. The function has no declared return type, so
    ''' callers get the Boolean result as an Object.
    ''' </summary>
    Public Shared Function DeletePreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars)

        DeletePreDeliveryConfirmation = False

        Try

            Dim sSQL As String

            sSQL = GetSQL_Delete_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection) & vbNewLine

            For Each line In typTMS_PreDeliveryConfirmation.Lines
                ' Each line adds its own delete statement after the header delete, all in the same
                ' batch.
                sSQL &= clsPreDeliveryConfirmationLine.GetSQL_Delete_TMS_PreDeliveryConfirmationLine(line, typConnection) & vbNewLine
            Next
            DeletePreDeliveryConfirmation = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Builds the INSERT for a new header. DateCreated comes from the server's GETDATE() and
    ''' CreatedByID from the handler's UserID, not from the object; LastUpdated and UpdatedByID are
    ''' left out, and the identity is read afterwards by the caller.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars) As String

        GetSQL_Insert_TMS_PreDeliveryConfirmation = ""

        Try

            With typTMS_PreDeliveryConfirmation

                GetSQL_Insert_TMS_PreDeliveryConfirmation = " INSERT INTO [TMS_PreDeliveryConfirmation] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= " ( "

                GetSQL_Insert_TMS_PreDeliveryConfirmation &= "  [SenderReceiverID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [ManifestID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [ManifestStartDate] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [ManifestFinishDate] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [ConsignmentDeliveryDate] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [DateCreated] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [CreatedByID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", [BookedWith] "

                GetSQL_Insert_TMS_PreDeliveryConfirmation &= " ) "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= " VALUES "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= " ( "

                GetSQL_Insert_TMS_PreDeliveryConfirmation &= "  " & .SenderReceiverID
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & .ManifestID
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & typConnection.dbcConnector.Date2SQL(.ManifestStartDate)
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & typConnection.dbcConnector.Date2SQL(.ManifestFinishDate)
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & typConnection.dbcConnector.Date2SQL(.ConsignmentDeliveryDate)
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & "GETDATE() "
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_PreDeliveryConfirmation &= ", " & typConnection.dbcConnector.Str2SQL(.BookedWith)

                GetSQL_Insert_TMS_PreDeliveryConfirmation &= " ) "

            End With

        Catch ex As System.Exception

            GetSQL_Insert_TMS_PreDeliveryConfirmation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Builds the UPDATE for an existing header, matched on its ID. LastUpdated comes from the
    ''' server's getdate() and UpdatedByID from the handler's UserID, while DateCreated and
    ''' CreatedByID are not changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars) As String

        GetSQL_Update_TMS_PreDeliveryConfirmation = ""

        Try

            With typTMS_PreDeliveryConfirmation

                GetSQL_Update_TMS_PreDeliveryConfirmation = " UPDATE [TMS_PreDeliveryConfirmation] "
                GetSQL_Update_TMS_PreDeliveryConfirmation &= " SET "

                GetSQL_Update_TMS_PreDeliveryConfirmation &= "  [SenderReceiverID] = " & .SenderReceiverID
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [ManifestID] = " & .ManifestID
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [ManifestStartDate] = " & typConnection.dbcConnector.Date2SQL(.ManifestStartDate)
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [ManifestFinishDate] = " & typConnection.dbcConnector.Date2SQL(.ManifestFinishDate)
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [ConsignmentDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConsignmentDeliveryDate)
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_PreDeliveryConfirmation &= ", [BookedWith] = " & typConnection.dbcConnector.Str2SQL(.BookedWith)

                GetSQL_Update_TMS_PreDeliveryConfirmation &= " WHERE "
                GetSQL_Update_TMS_PreDeliveryConfirmation &= " [ID] "

                GetSQL_Update_TMS_PreDeliveryConfirmation &= " = "
                GetSQL_Update_TMS_PreDeliveryConfirmation &= .ID

            End With

        Catch ex As System.Exception

            GetSQL_Update_TMS_PreDeliveryConfirmation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Builds the DELETE for one header row by ID; the lines are deleted by separate statements
    ''' from the line class.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars) As String

        GetSQL_Delete_TMS_PreDeliveryConfirmation = ""

        Try

            GetSQL_Delete_TMS_PreDeliveryConfirmation = " DELETE [TMS_PreDeliveryConfirmation] "
            GetSQL_Delete_TMS_PreDeliveryConfirmation &= " WHERE "
            GetSQL_Delete_TMS_PreDeliveryConfirmation &= " [ID] = " & typTMS_PreDeliveryConfirmation.ID

        Catch ex As System.Exception

            GetSQL_Delete_TMS_PreDeliveryConfirmation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Wraps the header query with the SenderReceiver code and name in a derived table named
    ''' TMS_PreDeliveryConfirmation and appends sCondition unchanged. Because of that alias a
    ''' condition may be a WHERE on these column names or begin with JOIN clauses that refer to
    ''' TMS_PreDeliveryConfirmation.ID, as IsConfirmed_PreDeliveryConfirmation and
    ''' EmailConfirmationRequest do. An empty condition selects every header.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreDeliveryConfirmation(typConnection As IConnectionVars, Optional sCondition As String = "") As String

        GetSQL_TMS_PreDeliveryConfirmation = ""

        Try

            GetSQL_TMS_PreDeliveryConfirmation = " SELECT * FROM ("
            GetSQL_TMS_PreDeliveryConfirmation &= " SELECT "
            GetSQL_TMS_PreDeliveryConfirmation &= "  PDC.[ID] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[SenderReceiverID] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[ManifestID] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[ManifestStartDate] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[ManifestFinishDate] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[ConsignmentDeliveryDate] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[DateCreated] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[CreatedByID] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[LastUpdated] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[UpdatedByID] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", PDC.[BookedWith] "
            GetSQL_TMS_PreDeliveryConfirmation &= ", SR.Code AS SenderReceiverCode "
            GetSQL_TMS_PreDeliveryConfirmation &= ", SR.Name AS SenderReceiverName "
            GetSQL_TMS_PreDeliveryConfirmation &= " FROM [TMS_PreDeliveryConfirmation] PDC "
            GetSQL_TMS_PreDeliveryConfirmation &= " LEFT JOIN [SenderReceiver] SR ON SR.ID = PDC.SenderReceiverID "
            GetSQL_TMS_PreDeliveryConfirmation &= " ) AS TMS_PreDeliveryConfirmation "
            GetSQL_TMS_PreDeliveryConfirmation &= sCondition


        Catch ex As System.Exception

            GetSQL_TMS_PreDeliveryConfirmation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Loads one confirmation with its lines by ID through the search-clause overload; an ID that
    ''' matches nothing gives an object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_PreDeliveryConfirmation(lTMS_PreDeliveryConfirmationID As Long, typConnection As IConnectionVars) As cls_TMS_PreDeliveryConfirmation

        GetTMS_PreDeliveryConfirmation = New cls_TMS_PreDeliveryConfirmation

        Try

            GetTMS_PreDeliveryConfirmation = GetTMS_PreDeliveryConfirmation(" WHERE [ID] = " & lTMS_PreDeliveryConfirmationID, typConnection)

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Loads the header from the first row the clause returns, so an ORDER BY in the clause decides
    ''' which header wins when several rows match. Lines are loaded only when a header was found.
    ''' </summary>
    Public Shared Function GetTMS_PreDeliveryConfirmation(sSearchClause As String, typConnection As IConnectionVars) As cls_TMS_PreDeliveryConfirmation

        GetTMS_PreDeliveryConfirmation = New cls_TMS_PreDeliveryConfirmation

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_PreDeliveryConfirmation(typConnection, sSearchClause)
            GetTMS_PreDeliveryConfirmation = Populate_TMS_PreDeliveryConfirmation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If GetTMS_PreDeliveryConfirmation.ID > 0 Then
                GetTMS_PreDeliveryConfirmation.Lines = clsPreDeliveryConfirmationLine.GetLines(GetTMS_PreDeliveryConfirmation.ID, typConnection)
            End If

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Checks every Consignment-type manifest line on the manifest whose consignment receiver has
    ''' PreDeliveryConfirmation set. For each, it takes the newest confirmation line for the
    ''' customer order from confirmations of the same manifest and receiver; a row passes only when
    ''' that line's date is in the manifest range and its result is Complete. Failing consignment
    ''' and order pairs are listed in sOrders. Returns True when every row passes or when no row
    ''' needs confirming, and False on a failure or an error.
    ''' </summary>
    Public Shared Function ValidatePreDeliveryConfirmation(lManifestID As Long, ByRef sOrders As String, typConnection As IConnectionVars) As Boolean

        'validate if all documents have predeliveryconfirmation

        ValidatePreDeliveryConfirmation = False

        Try

            Dim ds As DataSet
            Dim sSQL As String = ""
            Dim tftDataSetEmpty As TrueFalseErrorType
            Dim resultEnumValue As enumResult

            sSQL = ""
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "   CO.OrderNo + '-' + CO.BackOrderNo AS OrderNo " & vbNewLine
            sSQL &= " , C.Consignment_Number " & vbNewLine
            sSQL &= " , C.ReceiverID " & vbNewLine
            sSQL &= " , ML.ID AS ManifestLineID" & vbNewLine
            sSQL &= " , ML.ManifestFleetID " & vbNewLine
            sSQL &= " , ML.ManifestID " & vbNewLine
            sSQL &= " , ML.ManifestType " & vbNewLine
            sSQL &= " , SR.Code" & vbNewLine
            sSQL &= " , SR.PreDeliveryConfirmation" & vbNewLine
            sSQL &= " , PDCL.DateCreated " & vbNewLine
            sSQL &= " , PDCL.ConfirmResultID " & vbNewLine
            sSQL &= " , M.EstStartDateTime " & vbNewLine
            sSQL &= " , M.EstFinishDateTime " & vbNewLine
            sSQL &= " , PDCL.ConfirmedDeliveryDate " & vbNewLine
            sSQL &= " , PDCL.ResultCode " & vbNewLine
            ' ISNULL to 0 means an order with no confirmation at all fails both tests and is
            ' listed.
            sSQL &= " , ISNULL(PDCL.ResultEnumValue,0) AS ResultEnumValue " & vbNewLine
            sSQL &= " , ISNULL(PDCL.DateInManifestRange,0) AS DateInManifestRange " & vbNewLine
            sSQL &= " FROM TMS_ManifestLine ML " & vbNewLine
            sSQL &= " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbNewLine
            sSQL &= " LEFT JOIN CustomerOrderLine COL ON COL.ID = CNIL.CustomerOrderLineID " & vbNewLine
            sSQL &= " LEFT JOIN CustomerOrder CO ON CO.ID = COL.CustomerOrderID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Consignment C ON C.ID = ML.ConsignmentID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Manifest M ON M.ID = ML.ManifestID " & vbNewLine
            ' The INNER JOIN drops manifest lines whose receiver does not require pre-delivery
            ' confirmation.
            sSQL &= " INNER JOIN SenderReceiver SR ON SR.ID = C.ReceiverID AND SR.PreDeliveryConfirmation = 1" & vbNewLine
            sSQL &= " OUTER APPLY" & vbNewLine
            sSQL &= " ( SELECT TOP 1 " & vbNewLine
            sSQL &= "   PDCL.ConfirmResultID " & vbNewLine
            sSQL &= "   , PDCL.ConfirmedDeliveryDate " & vbNewLine
            sSQL &= "   , PDCL.DateCreated " & vbNewLine
            sSQL &= "   , PRESULT.Code AS ResultCode" & vbNewLine
            sSQL &= "   , PRESULT.Description AS ResultDesc " & vbNewLine
            sSQL &= "   , CAST(PRESULT.NumField1 AS INT) AS ResultEnumValue     " & vbNewLine
            sSQL &= "   , CASE " & vbNewLine
            ' DATEDIFF in days ignores the time, so the range is inclusive at both ends: with the
            ' estimated start on day 10, finish on day 12 and confirmation on day 12 at 18:00,
            ' both differences are 0 or more and the flag is 1.
            sSQL &= "       WHEN DATEDIFF(d,M.EstStartDateTime,PDCL.ConfirmedDeliveryDate) >= 0 " & vbNewLine
            sSQL &= "        AND DATEDIFF(d,PDCL.ConfirmedDeliveryDate,M.EstFinishDateTime) >= 0  " & vbNewLine
            sSQL &= "     THEN 1 ELSE 0 END AS DateInManifestRange " & vbNewLine
            sSQL &= "   FROM TMS_PreDeliveryConfirmationLine PDCL " & vbNewLine
            sSQL &= "   INNER JOIN TMS_PreDeliveryConfirmation PDC ON PDC.ID = PDCL.PreDeliveryConfirmationID " & vbNewLine
            sSQL &= "         AND PDC.ManifestID = ML.ManifestID  " & vbNewLine
            sSQL &= "         AND PDC.SenderReceiverID = C.ReceiverID " & vbNewLine
            sSQL &= "   LEFT JOIN Param PRESULT ON PRESULT.ID = PDCL.ConfirmResultID AND PRESULT.Param = 'PREDELIVERY_CONFIRM_RESULT' " & vbNewLine
            sSQL &= "   WHERE PDCL.ReferenceTableID = CO.ID AND PDCL.ReferenceTableTypeID = 1 -- 1 Cust Order " & vbNewLine
            ' TOP 1 with DateCreated DESC picks the newest confirmation line, so an older Complete
            ' result is ignored once a newer line exists.
            sSQL &= "   ORDER BY PDCL.DateCreated DESC" & vbNewLine
            sSQL &= " ) AS PDCL" & vbNewLine

            sSQL &= " WHERE ML.ManifestType = " & e_ManifestType.Consignment & vbNewLine
            sSQL &= " AND M.ID = " & lManifestID & vbNewLine
            sSQL &= " ORDER BY Consignment_Number, CO.OrderNo + '-' + CO.BackOrderNo" & vbNewLine

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            tftDataSetEmpty = typConnection.dbcConnector.DatasetIsEmpty(ds)
            Select Case tftDataSetEmpty

                Case TrueFalseErrorType.Not_Set
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    ValidatePreDeliveryConfirmation = True

                Case TrueFalseErrorType.False
                    ValidatePreDeliveryConfirmation = True
                    sOrders = ""
                    For Each row As DataRow In ds.Tables(0).Rows
                        resultEnumValue = CInt(Val(row.Item("ResultEnumValue").ToString))
                        ' A row passes only with both DateInManifestRange = 1 and the Complete
                        ' result code; anything else marks the whole check as failed.
                        If Not (row.Item("DateInManifestRange") = 1 And resultEnumValue = enumResult.Complete) Then
                            Dim sOrder As String = row.Item("Consignment_Number").ToString & vbTab & vbTab & row.Item("OrderNo").ToString & vbNewLine
                            ' Contains stops the same consignment and order pair from being listed
                            ' twice when several manifest lines carry it.
                            If Not sOrders.Contains(sOrder) Then sOrders = sOrders & sOrder
                            ValidatePreDeliveryConfirmation = False
                        End If
                    Next

            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Like ValidatePreDeliveryConfirmation but covering StockTransfer and Consignment manifest
    ''' lines and both customer and stock order documents. Customer order lines are checked against
    ''' the consignment receiver, stock order lines against its sender, each only when that party
    ''' has PreDeliveryConfirmation set. Failing documents are listed in sDocuments as consignment,
    ''' type description and document number; True means all listed documents passed or none needed
    ''' checking.
    ''' </summary>
    Public Shared Function ValidatePrePickupDelivConfirmation(lManifestID As Long, ByRef sDocuments As String, typConnection As IConnectionVars) As Boolean

        ValidatePrePickupDelivConfirmation = False

        Try

            Dim ds As DataSet
            Dim sSQL As String = ""
            Dim tftDataSetEmpty As TrueFalseErrorType
            Dim resultEnumValue As enumResult

            ' When the USE_CONSIGN_PRE_DELIV preference is Yes this check passes straight away
            ' without querying.
            If clsClientPreferences.GetClientPrefDefaultID("USE_CONSIGN_PRE_DELIV", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Return True
            End If

            sSQL = ""
            sSQL &= " SELECT * FROM ( " & vbNewLine
            sSQL &= "  SELECT " & vbNewLine
            sSQL &= " 	  CASE " & vbNewLine
            ' The document type is worked out from which order line ID on the item line is above
            ' 0, with customer order lines taking precedence.
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN 1 " & vbNewLine
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN 2 " & vbNewLine
            sSQL &= " 		ELSE 0 " & vbNewLine
            sSQL &= " 	  END AS DocumentType " & vbNewLine
            sSQL &= " 	, CASE " & vbNewLine
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN 'Cust. Order' " & vbNewLine
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN 'Stock Order' " & vbNewLine
            sSQL &= " 		ELSE '' " & vbNewLine
            sSQL &= " 	  END AS DocumentTypeDesc " & vbNewLine
            sSQL &= " 	, CASE " & vbNewLine
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN CO.OrderNo + '-' + CO.BackOrderNo " & vbNewLine
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN SO.OrderNo + '-' + SO.BackOrderNo " & vbNewLine
            sSQL &= " 		ELSE '' " & vbNewLine
            sSQL &= " 	  END AS DocumentNo " & vbNewLine
            sSQL &= " 	, C.Consignment_Number " & vbNewLine
            sSQL &= " 	, ML.ID AS ManifestLineID " & vbNewLine
            sSQL &= " 	, ML.ManifestFleetID " & vbNewLine
            sSQL &= " 	, ML.ManifestID " & vbNewLine
            sSQL &= " 	, ML.ManifestType " & vbNewLine
            sSQL &= " 	, M.EstStartDateTime " & vbNewLine
            sSQL &= " 	, M.EstFinishDateTime " & vbNewLine
            sSQL &= " 	, ISNULL(CustSR.ID, StockSr.ID) AS SenderReceiverID " & vbNewLine
            sSQL &= " 	, ISNULL(CustSR.Code, StockSR.Code) AS SenderReceiverCode " & vbNewLine
            sSQL &= "   , ISNULL(CustSR.PreDeliveryConfirmation, StockSR.PreDeliveryConfirmation) AS PreDeliveryConfirmation " & vbNewLine
            sSQL &= " 	, PDCL.DateCreated " & vbNewLine
            sSQL &= "	, PDCL.ConfirmResultID " & vbNewLine
            sSQL &= " 	, PDCL.ConfirmedDeliveryDate " & vbNewLine
            sSQL &= " 	, PDCL.ResultCode " & vbNewLine
            sSQL &= " 	, ISNULL(PDCL.ResultEnumValue,0) AS ResultEnumValue " & vbNewLine
            sSQL &= " 	, ISNULL(PDCL.DateInManifestRange,0) AS DateInManifestRange " & vbNewLine
            sSQL &= " FROM TMS_ManifestLine ML " & vbNewLine
            sSQL &= " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Consignment C ON C.ID = ML.ConsignmentID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Manifest M ON M.ID = ML.ManifestID " & vbNewLine
            ' CustSR joins only for customer order item lines and StockSR only for stock order
            ' item lines, each only when that party requires confirmation; the WHERE further down
            ' keeps rows where one of them matched.
            sSQL &= " LEFT JOIN SenderReceiver CustSR " & vbNewLine
            sSQL &= "   		ON (CustSR.ID = C.ReceiverID AND CNIL.CustomerOrderLineID > 0)  " & vbNewLine
            sSQL &= " 					AND CustSR.PreDeliveryConfirmation = 1 " & vbNewLine
            sSQL &= " LEFT JOIN SenderReceiver StockSR " & vbNewLine
            sSQL &= "    		ON (StockSR.ID = C.SenderID AND CNIL.StockOrderLineID > 0) " & vbNewLine
            sSQL &= "  					AND StockSR.PreDeliveryConfirmation = 1 " & vbNewLine
            sSQL &= " LEFT JOIN CustomerOrderLine COL ON COL.ID = CNIL.CustomerOrderLineID AND CNIL.CustomerOrderLineID > 0 " & vbNewLine
            sSQL &= " LEFT JOIN CustomerOrder CO ON CO.ID = COL.CustomerOrderID " & vbNewLine
            sSQL &= " LEFT JOIN StockOrderLine SOL ON SOL.ID = CNIL.StockOrderLineID AND CNIL.StockOrderLineID > 0 " & vbNewLine
            sSQL &= " LEFT JOIN StockOrder SO ON SO.ID = SOL.StockOrderID " & vbNewLine
            sSQL &= " OUTER APPLY  " & vbNewLine
            sSQL &= " (	SELECT TOP 1 " & vbNewLine
            sSQL &= "         PDCL.ConfirmResultID " & vbNewLine
            sSQL &= " 		, PDCL.ConfirmedDeliveryDate " & vbNewLine
            sSQL &= " 		, PDCL.DateCreated " & vbNewLine
            sSQL &= " 		, PDCL.ReferenceTableTypeID AS DocumentType " & vbNewLine
            sSQL &= " 		, P_Result.Code AS ResultCode " & vbNewLine
            sSQL &= " 		, P_Result.Description AS ResultDesc " & vbNewLine
            sSQL &= " 		, CAST(P_Result.NumField1 AS INT) AS ResultEnumValue " & vbNewLine
            sSQL &= " 		, CASE " & vbNewLine
            sSQL &= " 			WHEN DATEDIFF(d,M.EstStartDateTime,PDCL.ConfirmedDeliveryDate) >= 0 " & vbNewLine
            sSQL &= " 			AND DATEDIFF(d,PDCL.ConfirmedDeliveryDate,M.EstFinishDateTime) >= 0 " & vbNewLine
            sSQL &= " 				THEN 1 ELSE 0 END AS DateInManifestRange " & vbNewLine
            sSQL &= " 	FROM TMS_PreDeliveryConfirmationLine PDCL " & vbNewLine
            sSQL &= " 	INNER JOIN TMS_PreDeliveryConfirmation PDC ON PDC.ID = PDCL.PreDeliveryConfirmationID " & vbNewLine
            sSQL &= " 			AND PDC.ManifestID = ML.ManifestID " & vbNewLine
            ' The confirmation must belong to the same manifest and to the receiver for customer
            ' orders or the sender for stock orders, matching the party chosen in the joins above.
            sSQL &= " 			AND (PDC.SenderReceiverID = C.ReceiverID AND PDCL.ReferenceTableTypeID = 1 " & vbNewLine
            sSQL &= " 				OR PDC.SenderReceiverID = C.SenderID AND PDCL.ReferenceTableTypeID = 2) " & vbNewLine
            sSQL &= " 	LEFT JOIN Param P_Result ON P_Result.ID = PDCL.ConfirmResultID AND P_Result.Param = 'PREDELIVERY_CONFIRM_RESULT' " & vbNewLine
            sSQL &= "   WHERE ((PDCL.ReferenceTableID = CO.ID AND PDCL.ReferenceTableTypeID = 1) " & vbNewLine
            sSQL &= " 	   OR  (PDCL.ReferenceTableID = SO.ID AND PDCL.ReferenceTableTypeID = 2)) " & vbNewLine
            ' As in the customer-order check, TOP 1 by newest DateCreated makes the latest
            ' confirmation line decide the result.
            sSQL &= " 	ORDER BY PDCL.DateCreated DESC " & vbNewLine
            sSQL &= " ) AS PDCL " & vbNewLine

            sSQL &= " WHERE ML.ManifestType IN (" & e_ManifestType.StockTransfer & ", " & e_ManifestType.Consignment & ")" & vbNewLine
            sSQL &= " AND M.ID = " & lManifestID & vbNewLine
            sSQL &= " AND (CustSR.ID IS NOT NULL OR StockSR.ID IS NOT NULL) " & vbNewLine
            sSQL &= " ) AS Documents " & vbNewLine
            sSQL &= " ORDER BY Consignment_Number, DocumentType, DocumentNo " & vbNewLine

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            tftDataSetEmpty = typConnection.dbcConnector.DatasetIsEmpty(ds)

            Select Case tftDataSetEmpty

                Case TrueFalseErrorType.Not_Set
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    ValidatePrePickupDelivConfirmation = True

                Case TrueFalseErrorType.False
                    ValidatePrePickupDelivConfirmation = True
                    sDocuments = ""
                    For Each row As DataRow In ds.Tables(0).Rows
                        resultEnumValue = CInt(Val(row.Item("ResultEnumValue").ToString))
                        ' Same pass rule as the customer-order check: in the manifest date range
                        ' and the Complete result, otherwise listed and failed.
                        If Not (row.Item("DateInManifestRange") = 1 And resultEnumValue = enumResult.Complete) Then
                            Dim sDocument As String = row.Item("Consignment_Number").ToString & vbTab & row.Item("DocumentTypeDesc").ToString & vbTab & row.Item("DocumentNo").ToString & vbNewLine
                            If Not sDocuments.Contains(sDocument) Then sDocuments = sDocuments & sDocument
                            ValidatePrePickupDelivConfirmation = False
                        End If
                    Next
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sends a confirmation request for one manifest and sender/receiver. Nothing happens without
    ''' both IDs or a default email for the sender/receiver. A completed confirmation only produces
    ''' a message; an existing unfinished one is reused; otherwise a new one is built from a stored
    ''' grid query and saved. After a successful send every line is set to Email_Sent and saved
    ''' again; if sending fails, a confirmation created in this call is deleted. The
    ''' bInfoMessagesOnly flag only chooses between information and exclamation message styles.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(typConnection As IConnectionVars, lManifestID As Long, lSenderReceiverID As Long, bInfoMessagesOnly As Boolean) As Boolean
        EmailConfirmationRequest = False

        Try
            ' modelled on clsLegalEntity.EmailClientPreferences

            If lManifestID = 0 Or lSenderReceiverID = 0 Then Exit Try

            Dim bNewPreDeliv As Boolean = False
            Dim oPreDeliveryConfirmation = New cls_TMS_PreDeliveryConfirmation
            Dim oPreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine
            Dim oSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)

            Dim lstEmailToSend As New List(Of cls_Email)
            Dim sSQL As String = ""
            Dim msgStyle As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then msgStyle = MsgBoxStyle.Exclamation


            lstEmailToSend = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, lSenderReceiverID, typConnection)
            If lstEmailToSend Is Nothing OrElse lstEmailToSend.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", msgStyle, {oSenderReceiver.Name})
                Exit Try
            End If

            ' Take seniority for IsConfirmed:
            sSQL = " 		LEFT JOIN TMS_PreDeliveryConfirmationLine PDCL " & vbCrLf &
                   " 		ON PDCL.PreDeliveryConfirmationID = TMS_PreDeliveryConfirmation.ID AND PDCL.ReferenceTableTypeID = 1 -- Cust Order" & vbCrLf &
                   " 		LEFT JOIN Param PRESULT ON PRESULT.ID = PDCL.ConfirmResultID" & vbCrLf &
                   "       WHERE ManifestID = " & lManifestID & " AND SenderReceiverID = " & lSenderReceiverID & vbCrLf &
                   "       ORDER BY CASE WHEN ISNULL(PRESULT.Numfield1,0) = 1 THEN 1 ELSE 0 END DESC " & vbCrLf

            ' The join repeats the header once per customer order line, and only the first row
            ' becomes the header.
            oPreDeliveryConfirmation = GetTMS_PreDeliveryConfirmation(sSQL, typConnection) ' Else create one
            ' When a header was loaded, this compares its stored Complete lines with the lines
            ' just loaded; a match means the request is not needed.
            If CBool(IsConfirmed_PreDeliveryConfirmation(typConnection, oPreDeliveryConfirmation)) Then
                typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_4", msgStyle, New String() {})
                Exit Try
            End If

            ' An existing confirmation that is not complete is reused as it is; only when none was
            ' found is a new one built.
            If oPreDeliveryConfirmation.ID <= 0 Then       ' only true if Confirmed function returned nothing
                oPreDeliveryConfirmation = New cls_TMS_PreDeliveryConfirmation
                oPreDeliveryConfirmation.ManifestID = lManifestID
                oPreDeliveryConfirmation.SenderReceiverID = lSenderReceiverID
                oPreDeliveryConfirmation.Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)
                oPreDeliveryConfirmation._SenderReceiverCode = oSenderReceiver.Code
                oPreDeliveryConfirmation._SenderReceiverName = oSenderReceiver.Name

                ' The stored grid statement named grdPrePickupDeliveryConfirmation_Lines supplies
                ' the lines; if it is missing the call ends with False and no message.
                Dim sql As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPrePickupDeliveryConfirmation_Lines'", typConnection)
                If sql.ID = 0 Then Exit Try

                sSQL = sql.SQL_Statement
                ' The placeholders are replaced as plain text before the query runs.
                sSQL = sSQL.Replace("%SenderReceiverID%", lSenderReceiverID.ToString)
                sSQL = sSQL.Replace("%ManifestID%", lManifestID.ToString)
                sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

                Dim dtView As DataView = typConnection.dbcConnector.GetDataView(sSQL)

                For Each rowTMS_PreDeliveryConfirmationLine As DataRowView In dtView

                    oPreDeliveryConfirmationLine = New cls_TMS_PreDeliveryConfirmationLine
                    ' Each new line starts with the Param ID for Pending, no confirmed date and
                    ' attempt 1, taking its notes, document and consignment from the grid row.
                    oPreDeliveryConfirmationLine.ConfirmResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", enumResult.Pending, ReturnTypes.NumField1, False)
                    With oPreDeliveryConfirmationLine
                        oPreDeliveryConfirmationLine.ConfirmedDeliveryDate = Nothing
                        .Notes = rowTMS_PreDeliveryConfirmationLine.Item("Notes").ToString
                        .ReferenceTableTypeID = rowTMS_PreDeliveryConfirmationLine.Item("DocumentType")
                        .ReferenceTableID = rowTMS_PreDeliveryConfirmationLine.Item("DocumentID")
                        .AttemptNumber = 1
                        ._ConsignmentID = rowTMS_PreDeliveryConfirmationLine.Item("ConsignmentID")
                        ._ConsignmentNumber = rowTMS_PreDeliveryConfirmationLine.Item("Consignment_Number")
                        ._eResult = enumResult.Pending
                    End With

                    oPreDeliveryConfirmation.Lines.Add(oPreDeliveryConfirmationLine)
                Next

                ' The new confirmation is saved through the full save path, manifest clean-up
                ' included; a failed save ends the call before anything is emailed.
                EmailConfirmationRequest = InsertOrUpdate_PreDeliveryConfirmation(oPreDeliveryConfirmation, typConnection)
                If Not EmailConfirmationRequest Then Exit Try
                bNewPreDeliv = True
            End If

            'MAIN ACTION:
            EmailConfirmationRequest = EmailConfirmationRequest(typConnection, oPreDeliveryConfirmation, bInfoMessagesOnly)
            If EmailConfirmationRequest Then
                For Each line As cls_TMS_PreDeliveryConfirmationLine In oPreDeliveryConfirmation.Lines
                    ' After sending, every line is set to the Param ID for Email_Sent with its
                    ' confirmed date cleared, and the update saves these changes.
                    line.ConfirmResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", enumResult.Email_Sent, ReturnTypes.NumField1, False)
                    line.ConfirmedDeliveryDate = Nothing
                    line._eResult = enumResult.Email_Sent
                Next
                EmailConfirmationRequest = UpdateTMS_PreDeliveryConfirmation(oPreDeliveryConfirmation, typConnection)
            Else
                ' Only a confirmation created in this call is deleted when sending fails; a reused
                ' one is kept, and the delete's own result is ignored.
                If bNewPreDeliv Then DeletePreDeliveryConfirmation(oPreDeliveryConfirmation, typConnection)
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sends the request email for an already stored confirmation. It needs a stored ID, a
    ''' PreDeliveryConfirmation email template and at least one receiver address; any missing item
    ''' shows a message and returns False. The send goes through clsEmailLog.PreDeliveryConfirmation
    ''' with the API run type, and the Using block disposes that object afterwards.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(typConnection As IConnectionVars, typConfirm As cls_TMS_PreDeliveryConfirmation, bInfoMessagesOnly As Boolean) As Boolean

        EmailConfirmationRequest = False

        Try
            If typConfirm.ID = 0 Then Exit Try

            Dim lstEmailToSend As List(Of cls_Email)
            Dim msgStyle As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then msgStyle = MsgBoxStyle.Exclamation
            If Not clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.PreDeliveryConfirmation, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_19", msgStyle, {typConfirm._SenderReceiverName})
                Exit Try
            End If

            lstEmailToSend = clsEmail_PreDeliveryConfirmation.GetPreDeliveryConfirmation_ReceiverEmail(typConfirm, typConnection, 0)
            If lstEmailToSend Is Nothing OrElse lstEmailToSend.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", msgStyle, {typConfirm._SenderReceiverName})
                Exit Try
            End If

            Using oEmailLog As New clsEmailLog.PreDeliveryConfirmation(typConnection)
                EmailConfirmationRequest = oEmailLog.EmailPreDeliveryConfirmation(typConfirm, EnumEmailLogRunType.API)
            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Queues an SMS request for a stored confirmation. The SMS template is found through the Param
    ''' ID of the PreDeliveryConfirmation export type, and the sender/receiver must have a telephone
    ''' of the template's receiver telephone type; when either is missing a message is shown and
    ''' False returned. Otherwise the result of clsSMSLog.CreateSMSLog is returned.
    ''' </summary>
    Public Shared Function SMSConfirmationRequest(typConnection As IConnectionVars, typPreDelivery As cls_TMS_PreDeliveryConfirmation, bInfoMessagesOnly As Boolean) As Boolean
        SMSConfirmationRequest = False

        Try

            If typPreDelivery.ID = 0 Then Exit Try

            Dim lstTelephone As List(Of cls_Telephone)
            Dim msgStyle As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then msgStyle = MsgBoxStyle.Exclamation

            Dim lSMSTemplateTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.PreDeliveryConfirmation, ReturnTypes.NumField1, False)
            Dim SMSTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lSMSTemplateTypeID, typConnection)
            If SMSTemplate.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_52", msgStyle, New String() {})
                Exit Try
            End If

            ' Get the phone number
            lstTelephone = clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SenderReceiver, typPreDelivery.SenderReceiverID, SMSTemplate.ReceiverTelephoneTypeID)
            If lstTelephone Is Nothing OrElse lstTelephone.Count = 0 Then
                Dim oSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_53", msgStyle, {oSenderReceiver.Name})
                Exit Try
            End If

            SMSConfirmationRequest = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.PreDeliveryConfirmation, typPreDelivery.ID, typConnection, 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Looks for a stored header on the same manifest and sender/receiver that has at least one
    ''' line whose ConfirmResultID is the Param ID for Complete. For each stored line matching a
    ''' given line on document type and reference ID whose own result resolves to Complete, it
    ''' copies the header ID and the line's ID and foreign key onto the given object and returns
    ''' True. That side effect makes a later UpdateTMS_PreDeliveryConfirmation target the stored
    ''' rows. No declared return type, so callers apply CBool.
    ''' </summary>
    Private Shared Function IsConfirmed_PreDeliveryConfirmation(typConnection As IConnectionVars, typTMS_PreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation)

        IsConfirmed_PreDeliveryConfirmation = False

        Try

            Dim typPreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation
            Dim sSQLString As String = ""

            sSQLString = ""
            sSQLString &= " INNER JOIN TMS_PreDeliveryConfirmationLine PLINE ON PLINE.PreDeliveryConfirmationID = TMS_PreDeliveryConfirmation.ID " & vbNewLine
            sSQLString &= "       AND PLINE.ConfirmResultID = " & clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", enumResult.Complete, ReturnTypes.NumField1, False) & vbNewLine
            sSQLString &= " WHERE ManifestID = " & typTMS_PreDeliveryConfirmation.ManifestID & vbNewLine
            sSQLString &= " AND SenderReceiverID = " & typTMS_PreDeliveryConfirmation.SenderReceiverID & vbNewLine
            ' The INNER JOIN can repeat the header row, but only the first row is used, and the
            ' loaded Lines hold every line of that header, not only the Complete ones.
            typPreDeliveryConfirmation = GetTMS_PreDeliveryConfirmation(sSQLString, typConnection)

            If typPreDeliveryConfirmation.ID > 0 Then

                For Each confirmLine As cls_TMS_PreDeliveryConfirmationLine In typPreDeliveryConfirmation.Lines

                    For Each preDelivLine As cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines

                        If preDelivLine.ReferenceTableTypeID = confirmLine.ReferenceTableTypeID AndAlso preDelivLine.ReferenceTableID = confirmLine.ReferenceTableID Then

                            ' The result is resolved again per line, since the loaded lines hold
                            ' only their Param ID; non-Complete stored lines leave the matching
                            ' given line untouched, so it keeps its own ID.
                            confirmLine._eResult = CInt(Val(clsParamVar.GetValue(typConnection, "PREDELIVERY_CONFIRM_RESULT", ReturnTypes.ID, confirmLine.ConfirmResultID, ReturnTypes.ID, False, False)))

                            If confirmLine._eResult = enumResult.Complete Then

                                ' The header ID is overwritten only when at least one matching
                                ' Complete line is found.
                                typTMS_PreDeliveryConfirmation.ID = typPreDeliveryConfirmation.ID

                                'return true if there is at least one complete entry in the details grid:
                                IsConfirmed_PreDeliveryConfirmation = True

                                preDelivLine.ID = confirmLine.ID
                                preDelivLine.PreDeliveryConfirmationID = confirmLine.PreDeliveryConfirmationID

                            End If

                        End If

                    Next

                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
    ''' <summary>
    ''' Returns True when any confirmation line references the consignment's customer order or stock
    ''' order. The two TOP 1 queries are combined with UNION ALL, so either match gives a row. When
    ''' DatasetIsEmpty reports an error, the error is shown and the function returns False, the
    ''' Boolean default.
    ''' </summary>
    Public Shared Function IsExistConsignmentPreDelivery(lConsignmentID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim ds As DataSet
            Dim sSQL As String

            sSQL = "SELECT TOP 1 TMS_Consignment.ID FROM TMS_Consignment "
            sSQL &= " INNER JOIN TMS_PreDeliveryConfirmationLine ON TMS_PreDeliveryConfirmationLine.ReferenceTableID = TMS_Consignment.CustomerOrderID "
            sSQL &= " AND ReferenceTableTypeID = " & enumDocumentType.CustomerOrder
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & vbNewLine
            sSQL &= " UNION ALL " & vbNewLine
            sSQL &= "SELECT TOP 1 TMS_Consignment.ID FROM TMS_Consignment "
            sSQL &= " INNER JOIN TMS_PreDeliveryConfirmationLine ON TMS_PreDeliveryConfirmationLine.ReferenceTableID = TMS_Consignment.StockOrderID "
            sSQL &= " AND ReferenceTableTypeID = " & enumDocumentType.StockOrder
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.Not_Set
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    Return False


                Case TrueFalseErrorType.False
                    Return True

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
